Imports System.Data.Odbc
Imports System.Data.OleDb

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Runs one sync pass for the source configured in INI section
    ''' "Database&lt;DataBaseNumber&gt;". It reads every row of the configured ODBC table and writes
    ''' the mapped columns into the destination table of the sync database through OLE DB. The
    ''' result is True only when both connections tested fine and the read-and-write block finished
    ''' without reaching its outer Catch. Row-level failures do not change the result; they only
    ''' skip that row.
    ''' </summary>
    Private Function SyncronisiereDataBaseODBC(ByVal DataBaseNumber As Integer) As Boolean
        'Quelldaten in Sync-Datenbank schreiben
        Dim SyncSuccessful As Boolean 'Einzelsynchro war erfolgreich
        ' These counters track successful INSERTs and UPDATEs. They feed ToolStripStatusLabel2 and
        ' ToolStripStatusLabel4 and the Trial limit further down.
        Dim CountToInsert As Long = 0
        Dim CountToUpdate As Long = 0
        Dim ODbcConnection As OdbcConnection 'Verbindung 
        Dim gcmd As New OdbcCommand 'die Sql Kommando fuer die Datenbasis abzugragen
        Dim dbConnect As OleDbConnection 'Verbindung 
        Dim DbCommand As New OleDbCommand 'die Sql Kommando fuer die lokale Synchro Datenbank
        Dim ConnectionIsOK As Boolean 'Prüft ob Datenbasis erreichbar ist
        Dim grea As OdbcDataReader 'War der sql Befehl erfolgreich? Enthält die Werte
        Dim DataBaseConnectionStr As String
        Dim CreateConnenctionString As String 'Verbindungsstring der Datenbasis
        Dim InsertString As String
        Dim InsertField As String
        Dim ValueToInsert As String
        Dim UpdateField As String
        Dim UpdateString As String
        Dim InsertValue As String
        Dim FieldDelete As Boolean = False
        Dim IDField As Integer
        ' Each setting is read from the section named after the source number. For example,
        ' DataBaseNumber 2 reads section "Database2".
        Dim Passwort As String = Get_InI("Database" & DataBaseNumber, "Passwort", "")
        Dim Benutzername As String = Get_InI("Database" & DataBaseNumber, "Benutzername", "")
        Dim Database As String = Get_InI("Database" & DataBaseNumber, "Datenbank", "")
        Dim Table As String = Get_InI("Database" & DataBaseNumber, "TabellenName", "")
        ' Each FeldN setting holds a 1-based column position in the source result set. Subtracting
        ' 1 turns it into the 0-based ordinal that grea.Item expects. For example, "3" becomes 2.
        ' The default "0", or any text that Val reads as 0, becomes -1, which marks the
        ' destination column as unmapped and skipped.
        Dim Field1 As Integer = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld1", "0")) - 1)
        Dim Field2 As Integer = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld2", "0")) - 1)
        Dim Field3 As Integer = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld3", "0")) - 1)
        Dim Field4 As Integer = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld4", "0")) - 1)
        Dim Field5 As Integer = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld5", "0")) - 1)
        Dim Field6 As Integer = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld6", "0")) - 1)
        Dim Field7 As Integer = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld7", "0")) - 1)
        Dim Field8 As Integer = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld8", "0")) - 1)
        Dim Field9 As Integer = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld9", "0")) - 1)
        Dim Field10 As Integer = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld10", "0")) - 1)
        Dim Field11 As Integer = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld11", "0")) - 1)
        Dim Field12 As Integer = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld12", "0")) - 1)
        Dim Field13 As Integer = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld13", "0")) - 1)
        ' The destination table in the sync database. It falls back to a fixed table name when
        ' ZielTabelle is not set.
        Dim Destination As String = Get_InI("Database" & DataBaseNumber, "ZielTabelle", "DalmetroKontakte")
        ' When this is set, it is placed in front of the source table name as a qualifier, as in
        ' "user.table", in the SELECT below.
        Dim UserName As String = Get_InI("Database" & DataBaseNumber, "TabellenUsername", "")

        ' DeleteBevor = 1 asks for all rows of this source to be removed from the destination
        ' before reading. Two more cases below also force this.
        If Val(Get_InI("Database" & DataBaseNumber, "DeleteBevor", "0")) = 1 Then
            FieldDelete = True
        End If

        ' Without a positive IDFeld, rows cannot be matched to earlier imports. So the destination
        ' is cleared and every row is inserted fresh. IDField = -1 also turns off the ID block in
        ' the row loop.
        If Val(Get_InI("Database" & DataBaseNumber, "IDFeld", "0")) <= 0 Then
            FieldDelete = True
            IDField = -1
        Else
            IDField = CInt(Val(Get_InI("Database" & DataBaseNumber, "IDFeld", "0")) - 1)
        End If

        ' Selection decides whether the SELECT gets an ORDER BY. Order holds the sort column name.
        Dim Selection As Boolean = False
        Dim Order As String = ""

        ' A sort field counts as chosen only when it is neither empty nor the literal "Bitte
        ' wählen". Choosing one also forces the delete-before-insert mode.
        If Not Get_InI("Database" & DataBaseNumber, "SortierFeldName", "") = "" _
            And Not Get_InI("Database" & DataBaseNumber, "SortierFeldName", "") = "Bitte wählen" Then
            Selection = True
            FieldDelete = True
            Label35.Text = ""
            Order = Get_InI("Database" & DataBaseNumber, "SortierFeldName", "")
        Else
            Label35.Text = ""
        End If


        GetExtension(DataBaseNumber)

        ' The progress bar, both counters and the cancel flag are reset before each run. This way
        ' a previous run's values or a pending stop do not carry over.
        ToolStripProgressBar1.Value = ToolStripProgressBar1.Minimum
        ToolStripStatusLabel2.Text = 0
        ToolStripStatusLabel4.Text = 0
        CancelRunning = False
        Button3.Text = "Stop"
        ' Both connection strings are built before the reachability tests below. If either test
        ' fails, the whole sync block is skipped, SyncSuccessful stays False and only the final
        ' cleanup runs.
        CreateConnenctionString = CreateConnenctionODBC(Database, Benutzername, Passwort)
        DataBaseConnectionStr = CreateSyncConnectionStrg()
        'wird die verbindung direkt getestet wird die Programmoberfläche eingefroren, deswegen wird sie nach aussen verlagert

        SyncSuccessful = False
        Dim SourceConnectionIsOk As Boolean = TestConnectionODBC(CreateConnenctionString) 'Datenbasis kann erreicht werden
        ConnectionIsOK = TestConnection(DataBaseConnectionStr)  'Synchro Datbank kann erreicht werden
        If SourceConnectionIsOk And ConnectionIsOK Then 'Wenn beide Datenbanken erreichbar sind führe Synchro durch


            ' The connection objects are created before the Try block. This lets the outer Catch
            ' call Close on them even when Open throws.
            ODbcConnection = New OdbcConnection(CreateConnenctionString)
            dbConnect = New OleDbConnection(DataBaseConnectionStr)
            gcmd.Connection = ODbcConnection

            ' The SELECT always takes all columns, because the mapping works by column position,
            ' not by name.
            If Selection Then
                If UserName <> "" Then
                    ' With a qualifier, the sort column is prefixed with the table name only. For
                    ' example, table T, user U and order O give "SELECT * FROM U.T ORDER BY T.O
                    ' ASC".
                    gcmd.CommandText = "SELECT * FROM " & UserName + "." + Table & " ORDER BY " & Table & "." & Order & " ASC"
                    Label35.Text = ""
                Else
                    gcmd.CommandText = "SELECT * FROM " & Table & " ORDER BY " & Order
                End If
            Else
                If UserName <> "" Then
                    gcmd.CommandText = "SELECT * FROM " & UserName + "." + Table
                Else
                    gcmd.CommandText = "SELECT * FROM " & Table
                End If
            End If

            ' Running stays True until the final cleanup after the Try block. That cleanup resets
            ' it however the block ends.
            Running = True
            If Not CreateConnenctionString = "" Then
                Try
                    ' The sync database is opened first. If it fails, the ODBC side is never
                    ' opened, and the Catch closes both.
                    dbConnect.Open()
                    ODbcConnection.Open()

                    ' The delete runs before the reader starts. Inserts in the loop therefore
                    ' cannot collide with rows left over from earlier runs of this source.
                    If FieldDelete Then ' Alle Einträge die aus der Datenbank stammen löschen
                        Try
                            ' A source number of 0 or less clears the entire destination table.
                            ' Any positive number deletes only the rows whose FromDatabase equals
                            ' that number, leaving other sources' rows in place.
                            If DataBaseNumber <= 0 Then
                                InsertString = "Delete From [" & Destination & "];"
                            Else
                                InsertString = "Delete From [" & Destination & "] where ([FromDatabase] IN (" & DataBaseNumber & "));"
                            End If
                            DbCommand.Connection = dbConnect
                            ' FieldDelete is overwritten with the outcome of the delete. If the
                            ' delete reports False, the loop falls back to the existence check and
                            ' UPDATE path for rows with an ID. If the call throws instead,
                            ' FieldDelete stays True.
                            FieldDelete = ExeCuteQuery(InsertString, DbCommand)
                        Catch ex As Exception
                            ' The last frame of the exception's trace is used for method, file and
                            ' line. The error is shown in a message box inside the IDE and written
                            ' to the log file otherwise. A failed delete does not stop the sync.
                            Dim st As StackTrace = New StackTrace(ex, True)
                            Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
                            Dim iLine As Integer = sf.GetFileLineNumber()
                            Dim sMethod As String = sf.GetMethod().Name
                            Dim sFile As String = sf.GetFileName()

                            ' Display a message box to the user including the error and the location
                            ' it occured, trimming to just the file name itself.
                            If IsExecutedInIDE() Then
                                MessageBox.Show("Fehler in " & ExtractFileName(sFile) & vbNewLine & "Methode: " & sMethod & vbNewLine & "Zeile " & iLine & vbNewLine & "Meldung:" & ex.Message, PKtName, MessageBoxButtons.OK)
                            Else
                                WriteErrorLogFile(sMethod, ExtractFileName(sFile), iLine, ex.Message)
                            End If
                        End Try
                    End If

                    ' Reading starts only after the optional delete, on the same ODBC connection
                    ' that was opened above.
                    grea = gcmd.ExecuteReader
                    If grea.HasRows Then 'Daten wurden gefunden
                        While grea.Read() ' Jede Zeile in loop durchgehen

                            ' Button2 is selected again on every row, together with the
                            ' ProgressBarValue call at the end of the loop body.
                            Button2.Select()
                            ' The four builders start empty for each row. Values from the previous
                            ' row can never leak into this row's INSERT or UPDATE.
                            UpdateString = ""    'Der String eines Updates
                            UpdateField = ""     'Die benennung beim Update
                            ValueToInsert = ""   'Der String der mit allen Werten eingefügt wird
                            InsertField = ""     'Die bennenung der Felder
                            Try
                                ' Every mapped field follows the same steps. Skip it when unmapped
                                ' or when the source value is empty. Otherwise put the configured
                                ' prefix in front, cut the result to 50 with LeftStrg, pass it
                                ' through SQLExpr and wrap it in single quotes. Then append it to
                                ' the column list, the value list and the SET list in the same
                                ' order, so the INSERT's columns and values stay aligned.
                                If Field1 >= 0 Then
                                    If Not grea.Item(Field1).ToString = "" Then
                                        ' The prefix is joined before the cut, so it counts toward
                                        ' the 50. For example, prefix "X " and value "Y" give 'X
                                        ' Y'.
                                        InsertValue = "'" & SQLExpr(LeftStrg(Ext1 & grea.Item(Field1).ToString, 50)) & "'"

                                        ValueToInsert = AppendText(ValueToInsert, InsertValue, ",", False)
                                        InsertField = AppendText(InsertField, "Firma", ",", False)
                                        UpdateField = AppendText(UpdateField, "Firma = " & InsertValue, ", ", False)
                                    End If
                                End If
                                If Field2 >= 0 Then
                                    If Not grea.Item(Field2).ToString = "" Then
                                        InsertValue = "'" & SQLExpr(LeftStrg(Ext2 & grea.Item(Field2).ToString, 50)) & "'"

                                        ValueToInsert = AppendText(ValueToInsert, InsertValue, ",", False)
                                        InsertField = AppendText(InsertField, "Name", ",", False)
                                        UpdateField = AppendText(UpdateField, "Name = " & InsertValue, ", ", False)
                                    End If
                                End If
                                If Field3 >= 0 Then
                                    If Not grea.Item(Field3).ToString = "" Then
                                        InsertValue = "'" & SQLExpr(LeftStrg(Ext3 & grea.Item(Field3).ToString, 50)) & "'"

                                        ValueToInsert = AppendText(ValueToInsert, InsertValue, ",", False)
                                        InsertField = AppendText(InsertField, "Vorname", ",", False)
                                        UpdateField = AppendText(UpdateField, "Vorname = " & InsertValue, ", ", False)
                                    End If
                                End If
                                If Field4 >= 0 Then
                                    If Not grea.Item(Field4).ToString = "" Then
                                        ' The phone columns (fields 4 to 7) first go through
                                        ' Get_Telefonnumber with the configured area-code and
                                        ' format settings. The formatted number, not the raw
                                        ' value, receives the prefix.
                                        InsertValue = "'" & SQLExpr(LeftStrg(Ext4 & Get_Telefonnumber(grea.Item(Field4).ToString, SVorwahlenExist, TelefonnummernFormat, False), 50)) & "'"

                                        ValueToInsert = AppendText(ValueToInsert, InsertValue, ",", False)
                                        InsertField = AppendText(InsertField, "Telefon_Privat", ",", False)
                                        UpdateField = AppendText(UpdateField, "Telefon_Privat = " & InsertValue, ", ", False)
                                    End If
                                End If
                                If Field5 >= 0 Then
                                    If Not grea.Item(Field5).ToString = "" Then
                                        InsertValue = "'" & SQLExpr(LeftStrg(Ext5 & Get_Telefonnumber(grea.Item(Field5).ToString, SVorwahlenExist, TelefonnummernFormat, False), 50)) & "'"

                                        ValueToInsert = AppendText(ValueToInsert, InsertValue, ",", False)
                                        InsertField = AppendText(InsertField, "Telefon_Geschaeft", ",", False)
                                        UpdateField = AppendText(UpdateField, "Telefon_Geschaeft = " & InsertValue, ", ", False)
                                    End If
                                End If
                                If Field6 >= 0 Then
                                    If Not grea.Item(Field6).ToString = "" Then
                                        InsertValue = "'" & SQLExpr(LeftStrg(Ext6 & Get_Telefonnumber(grea.Item(Field6).ToString, SVorwahlenExist, TelefonnummernFormat, False), 50)) & "'"

                                        ValueToInsert = AppendText(ValueToInsert, InsertValue, ",", False)
                                        InsertField = AppendText(InsertField, "Mobiltelefon1", ",", False)
                                        UpdateField = AppendText(UpdateField, "Mobiltelefon1 = " & InsertValue, ", ", False)
                                    End If
                                End If
                                If Field7 >= 0 Then
                                    If Not grea.Item(Field7).ToString = "" Then
                                        InsertValue = "'" & SQLExpr(LeftStrg(Ext7 & Get_Telefonnumber(grea.Item(Field7).ToString, SVorwahlenExist, TelefonnummernFormat, False), 50)) & "'"

                                        ValueToInsert = AppendText(ValueToInsert, InsertValue, ",", False)
                                        InsertField = AppendText(InsertField, "Mobiltelefon2", ",", False)
                                        UpdateField = AppendText(UpdateField, "Mobiltelefon2 =" & InsertValue, ", ", False)
                                    End If
                                End If
                                If Field8 >= 0 Then
                                    If Not grea.Item(Field8).ToString = "" Then
                                        InsertValue = "'" & SQLExpr(LeftStrg(Ext8 & grea.Item(Field8).ToString, 50)) & "'"

                                        ValueToInsert = AppendText(ValueToInsert, InsertValue, ",", False)
                                        InsertField = AppendText(InsertField, "Strasse", ",", False)
                                        UpdateField = AppendText(UpdateField, "Strasse = " & InsertValue, ", ", False)
                                    End If
                                End If
                                If Field9 >= 0 Then
                                    If Not grea.Item(Field9).ToString = "" Then
                                        InsertValue = "'" & SQLExpr(LeftStrg(Ext9 & grea.Item(Field9).ToString, 50)) & "'"

                                        ValueToInsert = AppendText(ValueToInsert, InsertValue, ",", False)
                                        InsertField = AppendText(InsertField, "PLZ", ",", False)
                                        UpdateField = AppendText(UpdateField, "PLZ = " & InsertValue, ", ", False)
                                    End If
                                End If

                                If Field10 >= 0 Then
                                    If Not grea.Item(Field10).ToString = "" Then
                                        InsertValue = "'" & SQLExpr(LeftStrg(Ext10 & grea.Item(Field10).ToString, 50)) & "'"

                                        ValueToInsert = AppendText(ValueToInsert, InsertValue, ",", False)
                                        InsertField = AppendText(InsertField, "Ort", ",", False)
                                        UpdateField = AppendText(UpdateField, "Ort = " & InsertValue, ", ", False)
                                    End If
                                End If

                                If Field11 >= 0 Then
                                    ' Email is the one field gated by ValidateEmail instead of an
                                    ' empty check. It is skipped when ValidateEmail returns "",
                                    ' but the raw column value is what gets written.
                                    If Not ValidateEmail(grea.Item(Field11).ToString) = ("") Then
                                        InsertValue = "'" & SQLExpr(LeftStrg(Ext11 & grea.Item(Field11).ToString, 50)) & "'"

                                        ValueToInsert = AppendText(ValueToInsert, InsertValue, ",", False)
                                        InsertField = AppendText(InsertField, "Email", ",", False)
                                        UpdateField = AppendText(UpdateField, "EMail = " & InsertValue, ", ", False)
                                    End If
                                End If


                                If Field12 >= 0 Then
                                    If Not grea.Item(Field12).ToString = "" Then
                                        InsertValue = "'" & SQLExpr(LeftStrg(Ext12 & grea.Item(Field12).ToString, 50)) & "'"

                                        ValueToInsert = AppendText(ValueToInsert, InsertValue, ",", False)
                                        InsertField = AppendText(InsertField, "Extra1", ",", False)
                                        UpdateField = AppendText(UpdateField, "Extra1 = " & InsertValue, ", ", False)
                                    End If
                                End If

                                If Field13 >= 0 Then
                                    If Not grea.Item(Field13).ToString = "" Then
                                        InsertValue = "'" & SQLExpr(LeftStrg(Ext13 & grea.Item(Field13).ToString, 50)) & "'"

                                        ValueToInsert = AppendText(ValueToInsert, InsertValue, ",", False)
                                        InsertField = AppendText(InsertField, "Extra2", ",", False)
                                        UpdateField = AppendText(UpdateField, "Extra2 = " & InsertValue, ", ", False)
                                    End If
                                End If

                                ' The ID is used only when it is present and numeric. It is
                                ' appended unquoted to the INSERT lists but never added to
                                ' UpdateField, so an UPDATE never changes IDNumber.
                                If IDField >= 0 Then
                                    If Not grea.Item(IDField).ToString = "" Then
                                        If IsNumeric(grea.Item(IDField).ToString) Then
                                            ValueToInsert = AppendText(ValueToInsert, grea.Item(IDField).ToString, ",", False)
                                            InsertField = AppendText(InsertField, "IDNumber", ",", False)
                                            ' UpdateString being non-empty marks that this row has
                                            ' a usable ID. It holds the lookup for an existing row
                                            ' with the same IDNumber from this same source.
                                            UpdateString = "Select * from [" & Destination & "] where ([IDNumber] IN (" & grea.Item(IDField).ToString & ") AND [FromDatabase] IN (" & DataBaseNumber & "))"
                                        End If
                                    End If
                                End If

                            Catch ex As Exception
                                ' A failure while reading any column of this row ends up here. It
                                ' is logged like the delete error, and the row is dropped without
                                ' stopping the loop.
                                Dim st As StackTrace = New StackTrace(ex, True)
                                Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
                                Dim iLine As Integer = sf.GetFileLineNumber()
                                Dim sMethod As String = sf.GetMethod().Name
                                Dim sFile As String = sf.GetFileName()

                                ' Display a message box to the user including the error and the location
                                ' it occured, trimming to just the file name itself.
                                If IsExecutedInIDE() Then
                                    MessageBox.Show("Fehler in " & ExtractFileName(sFile) & vbNewLine & "Methode: " & sMethod & vbNewLine & "Zeile " & iLine & vbNewLine & "Meldung:" & ex.Message, PKtName, MessageBoxButtons.OK)
                                Else
                                    WriteErrorLogFile(sMethod, ExtractFileName(sFile), iLine, ex.Message)
                                End If
                                UpdateField = "" ' Die Zeile wurde nicht ganz gelesen und wird nicht eingetragen
                            End Try


                            ' A row is written only if at least one non-ID field was mapped. For
                            ' example, a row whose only value is its numeric ID has a non-empty
                            ' ValueToInsert but an empty UpdateField, so it is skipped.
                            If Not ValueToInsert = "" And Not UpdateField = "" Then 'wenn überhaupt Daten vorliegen den EIntrag vornehmen
                                ' The source number is added unquoted as FromDatabase. The deletes
                                ' and the ID lookups filter on this column.
                                ValueToInsert = AppendText(ValueToInsert, DataBaseNumber, ",", False)
                                InsertField = AppendText(InsertField, "FromDatabase", ",", False)
                                ' When the destination was just cleared, or the row has no usable
                                ' ID, there is nothing to match against, so the row is always
                                ' inserted.
                                If FieldDelete = True Or UpdateString = "" Then 'Die sollen nur aus dieser Datenbank Datenbank kommen. Zuvor wurden die löschen sich bereits geleert
                                    InsertString = "INSERT INTO [" & Destination & "] (" & InsertField & ") VALUES (" & ValueToInsert & ");"
                                    DbCommand.Connection = dbConnect
                                    If ExeCuteQuery(InsertString, DbCommand) Then
                                        CountToInsert += 1
                                        ToolStripStatusLabel2.Text = CountToInsert
                                    End If
                                Else
                                    ' DbRowExist runs the lookup prepared in UpdateString. A match
                                    ' makes the row an UPDATE instead of a second INSERT.
                                    If Not DbRowExist(UpdateString, dbConnect) Then ' Einen zweiten Gleichen Eintrag nicht nochmal eintragen.
                                        InsertString = "INSERT INTO [" & Destination & "] (" & InsertField & ") VALUES (" & ValueToInsert & ");"
                                        DbCommand.Connection = dbConnect
                                        If ExeCuteQuery(InsertString, DbCommand) Then
                                            CountToInsert += 1
                                            ToolStripStatusLabel2.Text = CountToInsert
                                        End If
                                    Else
                                        ' Reading IDField again is valid here. This branch is
                                        ' reached only when UpdateString was set, which requires
                                        ' IDField >= 0 and a numeric value. The WHERE clause
                                        ' repeats the lookup's ID and source filter.
                                        InsertString = "UPDATE [" & Destination & "] SET " & UpdateField & " WHERE ([IDNumber] IN (" & grea.Item(IDField).ToString & ") AND [FromDatabase] IN (" & DataBaseNumber & "));"
                                        DbCommand.Connection = dbConnect
                                        If ExeCuteQuery(InsertString, DbCommand) Then
                                            CountToUpdate += 1
                                            ToolStripStatusLabel4.Text = CountToUpdate
                                        End If
                                    End If
                                End If
                            End If
                            ' In trial mode the loop stops once either counter reaches 100. For
                            ' example, 100 inserts end the run even if there are no updates.
                            If Trial Then
                                If CountToInsert >= 100 Or CountToUpdate >= 100 Then
                                    Exit While
                                End If
                            End If
                            ' The loop checks the stop conditions after each written row. The
                            ' current row is always finished before the loop exits.
                            If Not ThreadIsRunning Then
                                Exit While
                            End If
                            If CancelRunning Then
                                Exit While
                            End If

                            ' The progress bar is advanced once per row read, whether or not the
                            ' row was written.
                            ProgressBarValue()
                        End While
                    End If
                    ' DoEvents after each close keeps the form responsive during the shutdown
                    ' steps.
                    grea.Close()
                    Application.DoEvents()
                    ODbcConnection.Close()
                    Application.DoEvents()
                    dbConnect.Close()
                    Application.DoEvents()

                    ' This is reached both when the loop runs to the end and when Trial,
                    ' ThreadIsRunning or CancelRunning ended it early. So a cancelled run still
                    ' reports success.
                    SyncSuccessful = True
                Catch ex As Exception
                    ' Both connections are closed before logging, so an error partway through the
                    ' loop does not leave either one open.
                    ODbcConnection.Close()
                    dbConnect.Close()
                    Dim st As StackTrace = New StackTrace(ex, True)
                    Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
                    Dim iLine As Integer = sf.GetFileLineNumber()
                    Dim sMethod As String = sf.GetMethod().Name
                    Dim sFile As String = sf.GetFileName()

                    ' Display a message box to the user including the error and the location
                    ' it occured, trimming to just the file name itself.
                    If IsExecutedInIDE() Then
                        MessageBox.Show("Fehler in " & ExtractFileName(sFile) & vbNewLine & "Methode: " & sMethod & vbNewLine & "Zeile " & iLine & vbNewLine & "Meldung:" & ex.Message, PKtName, MessageBoxButtons.OK)
                    Else
                        WriteErrorLogFile(sMethod, ExtractFileName(sFile), iLine, ex.Message)
                    End If
                End Try
            End If
        End If


        ' These resets run on every path, including the path where a connection test failed.
        ToolStripProgressBar1.Value = ToolStripProgressBar1.Minimum

        Running = False

        ' False means a connection test failed, the connection string was empty, or the outer
        ' Catch was hit.
        Return SyncSuccessful
    End Function
    ''' <summary>
    ''' Reads the text prefixes Ext1 to Ext13 for source DataBaseNumber. They are kept in the same
    ''' order as Field1 to Field13, from Firma through Extra2, and the sync prepends them to each
    ''' mapped value.
    ''' </summary>
    Private Sub GetExtension_1(ByVal DataBaseNumber As Integer)

        Ext1 = Get_InI("Database" & DataBaseNumber, "Firma", "")
        If Ext1 <> "" Then
            ' A non-empty prefix gets a trailing space so it stays separated from the value. For
            ' example, "Dr" followed by "Muster" gives "Dr Muster". An unset prefix stays "",
            ' which leaves the value unchanged.
            Ext1 = Ext1 & " "
        End If
        Ext2 = Get_InI("Database" & DataBaseNumber, "Nachname", "")
        If Ext2 <> "" Then
            Ext2 = Ext2 & " "
        End If
        Ext3 = Get_InI("Database" & DataBaseNumber, "Vorname", "")
        If Ext3 <> "" Then
            Ext3 = Ext3 & " "
        End If
        Ext4 = Get_InI("Database" & DataBaseNumber, "TelefonPrivat", "")
        If Ext4 <> "" Then
            Ext4 = Ext4 & " "
        End If
        Ext5 = Get_InI("Database" & DataBaseNumber, "TelefonGeschaeft", "")
        If Ext5 <> "" Then
            Ext5 = Ext5 & " "
        End If
        Ext6 = Get_InI("Database" & DataBaseNumber, "Mobilfunk1", "")
        If Ext6 <> "" Then
            Ext6 = Ext6 & " "
        End If
        Ext7 = Get_InI("Database" & DataBaseNumber, "Mobilfunk2", "")
        If Ext7 <> "" Then
            Ext7 = Ext7 & " "
        End If
        Ext8 = Get_InI("Database" & DataBaseNumber, "Strasse", "")
        If Ext8 <> "" Then
            Ext8 = Ext8 & " "
        End If
        Ext9 = Get_InI("Database" & DataBaseNumber, "PLZ", "")
        If Ext9 <> "" Then
            Ext9 = Ext9 & " "
        End If
        Ext10 = Get_InI("Database" & DataBaseNumber, "Ort", "")
        If Ext10 <> "" Then
            Ext10 = Ext10 & " "
        End If
        Ext11 = Get_InI("Database" & DataBaseNumber, "Email", "")
        If Ext11 <> "" Then
            Ext11 = Ext11 & " "
        End If
        Ext12 = Get_InI("Database" & DataBaseNumber, "Extra1", "")
        If Ext12 <> "" Then
            Ext12 = Ext12 & " "
        End If
        Ext13 = Get_InI("Database" & DataBaseNumber, "Extra2", "")
        If Ext13 <> "" Then
            Ext13 = Ext13 & " "
        End If
    End Sub


End Class
