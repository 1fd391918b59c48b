' Copies contact rows from one configured source database into a shared target table, with every
' setting read from the INI section named "Database" plus the database number. It builds the
' source connection from the server type and makes sure the target table exists. It may first
' clear this database's earlier rows. It then reads each source row and maps up to thirteen
' columns onto fixed target columns, inserting the row or updating it when its numeric ID already
' exists for this database. Progress goes straight to status labels in GUI runs and through
' SetLabelTxt in background runs, while the shared Running flag marks the sync as busy.
Imports System.Data.OleDb
Imports System.Reflection
Imports PelsaRix.mdlDatabase
Imports PelsaRix.mdlMain

Partial Public Class FrmMain
    Inherits Form

    '/////////////////////////////////////////////////////////////////////////////////////
    '
    ' Methode: 			SyncronisiereDataBase
    '
    ' Beschreibung:		 Syncronisiert den Datensatz einer Datenbank
    '
    ' Übergabeparameter: DatabaseNumber  ,integer, Enthält die DatabaseNummer
    '                    Display         ,boolean, True wenn die Syncronisierung per Hand in der GUI ausgelöst wird False wenn im Hintergrund
    ' Rückgabeparameter: boolean: True wenn erfolgreich, False wenn Fehler beim Kopieren aufgetreten ist
    '
    '
    Private Function SyncronisiereDataBase(ByVal DataBaseNumber As Integer, ByVal Display As Boolean) As Boolean

        ' Running is cleared again at the end of the method, so it stays set for the whole sync,
        ' including the row loop.
        Running = True           ' Blockiert das einstellen des Timers

        Dim CountInsertDatensatz As Long = 0
        Dim CountUpdateDatensatz As Long = 0
        Dim Tabellenname As String
        Dim CmdQuery As New OleDbCommand
        Dim CmdInsert As New OleDbCommand
        Dim TabelleVorhanden As Boolean
        Dim ReaderQuery As OleDbDataReader
        Dim Connectionstring As String = ""
        Dim Connectionstrdest As String
        Dim ValueToInsert As String
        Dim InsertField As String
        Dim UpdateField As String
        Dim UpdateString As String
        Dim DirektFeld As Boolean
        Dim Feld1 As Integer
        Dim Feld2 As Integer
        Dim Feld3 As Integer
        Dim Feld4 As Integer
        Dim Feld5 As Integer
        Dim Feld6 As Integer
        Dim Feld7 As Integer
        Dim Feld8 As Integer
        Dim Feld9 As Integer
        Dim Feld10 As Integer
        Dim Feld11 As Integer
        Dim Feld12 As Integer
        Dim Feld13 As Integer
        Dim Deleted As Boolean = False
        Dim IDFeldNumber As Integer
        Dim IsSortierFeldNameAvailable As Boolean = False
        Dim SortierFeldNameString As String = ""

        Dim Server As String = Get_InI("Database" & DataBaseNumber, "Server", "")
        Dim Port As String = Get_InI("Database" & DataBaseNumber, "Port", "")
        Dim Password As String = Get_InI("Database" & DataBaseNumber, "Passwort", "")
        Dim Username As String = Get_InI("Database" & DataBaseNumber, "Benutzername", "")
        Dim Database As String = Get_InI("Database" & DataBaseNumber, "Datenbank", "")

        ' ServerType picks the connection builder in the Select Case below. Val of an empty string
        ' is 0, so a missing key takes the case 0 builder.
        Dim MyServerType As Integer = Val(Get_InI("Database" & DataBaseNumber, "ServerType", ""))
        Dim Tabelle As String = Get_InI("Database" & DataBaseNumber, "TabellenName", "")

        ' Direkt defaults to "1", so an absent key means DirektFeld is True. The value is only
        ' passed to the case 0 connection builder.
        If Val(Get_InI("Database" & DataBaseNumber, "Direkt", "1")) = 1 Then
            DirektFeld = True
        Else
            DirektFeld = False
        End If
        ' The INI stores 1-based column positions, and subtracting 1 gives the 0-based reader
        ' index. The default "0" becomes -1, which the row loop treats as an unmapped field.
        ' Example: Feld2=3 gives Feld2 = 2, which is the third column returned by SELECT *.
        Feld1 = Val(Get_InI("Database" & DataBaseNumber, "Feld1", "0")) - 1
        Feld2 = Val(Get_InI("Database" & DataBaseNumber, "Feld2", "0")) - 1
        Feld3 = Val(Get_InI("Database" & DataBaseNumber, "Feld3", "0")) - 1
        Feld4 = Val(Get_InI("Database" & DataBaseNumber, "Feld4", "0")) - 1
        Feld5 = Val(Get_InI("Database" & DataBaseNumber, "Feld5", "0")) - 1
        Feld6 = Val(Get_InI("Database" & DataBaseNumber, "Feld6", "0")) - 1
        Feld7 = Val(Get_InI("Database" & DataBaseNumber, "Feld7", "0")) - 1
        Feld8 = Val(Get_InI("Database" & DataBaseNumber, "Feld8", "0")) - 1
        Feld9 = Val(Get_InI("Database" & DataBaseNumber, "Feld9", "0")) - 1
        Feld10 = Val(Get_InI("Database" & DataBaseNumber, "Feld10", "0")) - 1
        Feld11 = Val(Get_InI("Database" & DataBaseNumber, "Feld11", "0")) - 1
        Feld12 = Val(Get_InI("Database" & DataBaseNumber, "Feld12", "0")) - 1
        Feld13 = Val(Get_InI("Database" & DataBaseNumber, "Feld13", "0")) - 1
        ' If ZielTabelle is not configured, the target table name falls back to DalmetroKontakte.
        Tabellenname = Get_InI("Database" & DataBaseNumber, "ZielTabelle", "DalmetroKontakte")

        ' The table name and the target connection string are logged, and OhnePasswort is applied
        ' to the connection string before it is written.
        WriteLogFile(Tabellenname)
        ' The target connection string does not depend on DataBaseNumber, so every configured
        ' source database writes into the same target database.
        Connectionstrdest = CreateSyncConnectionStrg()
        WriteLogFile(OhnePasswort(Connectionstrdest))
        'check Tabelle mit Spalte 1.Datensatz existiert
        TabelleVorhanden = DbTableExists(Tabellenname, Connectionstrdest)

        ' A missing target table is created here, before any connection test or row read, so the
        ' later INSERT and UPDATE statements have a table to work on.
        If Not (TabelleVorhanden) Then
            CreateNewDalmetroDataTable(Tabellenname, Connectionstrdest)
        End If

        ' DeleteBevor=1 asks for all of this database's target rows to be removed before copying,
        ' so every source row is then inserted fresh.
        If Val(Get_InI("Database" & DataBaseNumber, "DeleteBevor", "0")) = 1 Then
            Deleted = True
        End If
        ' Without an ID column there is no way to find an existing target row, so Deleted is
        ' forced on: this database's target rows are removed and every source row is inserted
        ' again. IDFeldNumber -1 keeps the ID block in the row loop from running.
        If Val(Get_InI("Database" & DataBaseNumber, "IDFeld", "0")) <= 0 Then
            Deleted = True ' Immer löschen wenn kein IDFeld ausgewählt wurde.
            IDFeldNumber = -1
        Else
            ' The ID column uses the same 1-based to 0-based shift as Feld1 to Feld13. IDFeld=1
            ' gives index 0.
            IDFeldNumber = Val(Get_InI("Database" & DataBaseNumber, "IDFeld", "0")) - 1
        End If


        ' The sort column is used only when it is set and is not the placeholder "Bitte wählen".
        ' It is appended unchanged after ORDER BY, so it must be a valid column expression for the
        ' source database.
        If Get_InI("Database" & DataBaseNumber, "SortierFeldName", "") <> "" And Not Get_InI("Database" & DataBaseNumber, "SortierFeldName", "") = "Bitte wählen" Then
            IsSortierFeldNameAvailable = True
            SortierFeldNameString = Get_InI("Database" & DataBaseNumber, "SortierFeldName", "")
        End If


        ' GetExtension runs with the database number before the row loop, and that loop puts Ext1
        ' to Ext13 in front of the matching field values.
        GetExtension(DataBaseNumber)

        ' In a GUI run the controls are set directly and Button3 becomes the Stop button. A
        ' background run sets the two counters through SetLabelTxt.
        If Display = True Then
            ToolStripProgressBar1.Value = ToolStripProgressBar1.Minimum
            ToolStripStatusLabel2.Text = 0
            ToolStripStatusLabel4.Text = 0
            Button3.Text = "Stop"
        Else
            SetLabelTxt(0, ToolStripStatusLabel2)
            SetLabelTxt(0, ToolStripStatusLabel4)
        End If

        ' Any ServerType other than 0 to 3 leaves Connectionstring empty, and the check before the
        ' Try then skips the whole sync.
        Select Case MyServerType
            Case 0
                Connectionstring = CreateConnenctionSQL(Server, Database, Port, Username, Password, DirektFeld)
            Case 1
                Connectionstring = CreateConnenctionOracle(Server, Database, Username, Password)
            Case 2
                Connectionstring = CreateConnenctionAccess(Database, Password)
            Case 3
                Connectionstring = CreateConnenctionODBC(Database, Username, Password)
        End Select

        ' The result stays False unless the Try block below runs to its end.
        SyncronisiereDataBase = False

        'Quelleverbindung testen

        Dim QuelleExist As Boolean
        Dim ZielExist As Boolean
        ' Both connections are tested before anything is opened. If either test fails or the
        ' target name is empty, no row is read, but the progress bar reset and the clearing of
        ' Running at the end still run.
        QuelleExist = TestConnection(Connectionstring)
        ZielExist = TestConnection(Connectionstrdest)

        If QuelleExist And ZielExist And Not Tabellenname = "" Then
            Dim connection = New OleDbConnection(Connectionstring)
            Dim connection2 = New OleDbConnection(Connectionstrdest)
            'Join connection With command
            CmdQuery.Connection = connection
            If IsSortierFeldNameAvailable Then
                ' The source table name and sort column are joined into the SQL text as they are.
                ' SELECT * makes the configured column positions refer to the source table's own
                ' column order.
                CmdQuery.CommandText = "SELECT * FROM " + Tabelle + " ORDER BY " + SortierFeldNameString
            Else
                CmdQuery.CommandText = "SELECT * FROM " + Tabelle
            End If

            Running = True

            If Connectionstring <> "" Then
                Try
                    'Verbindung zur Datenbank öffnen

                    connection2.Open()
                    ' The target connection opens before the source connection, and the optional
                    ' delete below runs on the target. If either open fails, the outer Catch
                    ' closes both connections and the result stays False.
                    connection.Open()

                    WriteLogFile(OhnePasswort(Connectionstring))
                    WriteLogFile(OhnePasswort(Connectionstrdest))

                    If Deleted Then ' Alle Einträge die aus dieser Datenbank stammen löschen
                        ' OLE DB matches ? placeholders by position, so the single parameter
                        ' supplies the database number. Only rows whose FromDatabase equals this
                        ' number are removed, and other databases' rows stay.
                        Dim CmdDelete As New OleDbCommand("", connection2)
                        CmdDelete.Parameters.AddWithValue("?", DataBaseNumber)
                        ' When the delete fails, the rows are matched by ID as without Deleted.
                        Deleted = ExeCuteQuery("Delete From [" & Tabellenname & "] where ([FromDatabase] IN (?));", CmdDelete)
                    End If

                    'Daten per Reader um gesamte Tabelle auslesen
                    ReaderQuery = CmdQuery.ExecuteReader

                    ' Überprüfen ob Datensätze enthalten sind
                    If ReaderQuery.HasRows Then

                        ' Each pass builds one target row from the current source row. The reader
                        ' stays open on the source connection while inserts and updates run on the
                        ' target connection.
                        While ReaderQuery.Read

                            If Display Then
                                Button2.Select()
                            End If

                            ' All four builders are reset for each row, so no value or column from
                            ' the previous row can carry over.
                            UpdateString = ""
                            UpdateField = ""
                            ValueToInsert = ""
                            InsertField = ""
                            Try
                                ' Every mapped field follows the same pattern: it is skipped when
                                ' unmapped or empty, gets its Ext prefix, goes through LeftStrg
                                ' with 50 and SQLExpr, and is wrapped in single quotes. The same
                                ' text goes into the value list and the SET list, and the column
                                ' name is appended in the same step, so columns and values stay in
                                ' the same order. Example: with only Feld1 and Feld3 mapped,
                                ' InsertField lists Firma then Vorname, and ValueToInsert lists
                                ' their values in that order.
                                If Feld1 >= 0 Then
                                    If Not ReaderQuery.Item(Feld1).ToString() = "" Then
                                        Dim ExtText As String = "'" & SQLExpr(LeftStrg(Ext1 + ReaderQuery.Item(Feld1).ToString(), 50)) & "'"
                                        ValueToInsert = AppendText(ValueToInsert, ExtText, ",", False)
                                        InsertField = AppendText(InsertField, "Firma", ",", False)
                                        UpdateField = AppendText(UpdateField, "Firma = " + ExtText, ", ", False)
                                    End If
                                End If

                                If Feld2 >= 0 Then
                                    If Not ReaderQuery.Item(Feld2).ToString() = "" Then
                                        Dim ExtText As String = "'" & SQLExpr(LeftStrg(Ext2 + ReaderQuery.Item(Feld2).ToString(), 50)) & "'"
                                        ValueToInsert = AppendText(ValueToInsert, ExtText, ",", False)
                                        InsertField = AppendText(InsertField, "Name", ",", False)
                                        UpdateField = AppendText(UpdateField, "Name = " + ExtText, ", ", False)

                                    End If
                                End If

                                If Feld3 >= 0 Then
                                    If Not ReaderQuery.Item(Feld3).ToString() = "" Then
                                        Dim ExtText As String = "'" & SQLExpr(LeftStrg(Ext3 + ReaderQuery.Item(Feld3).ToString(), 50)) & "'"
                                        ValueToInsert = AppendText(ValueToInsert, ExtText, ",", False)
                                        InsertField = AppendText(InsertField, "Vorname", ",", False)
                                        UpdateField = AppendText(UpdateField, "Vorname = " + ExtText, ", ", False)
                                    End If
                                End If

                                If Feld4 >= 0 Then
                                    If Not ReaderQuery.Item(Feld4).ToString() = "" Then
                                        ' The phone fields Feld4 to Feld7 are first passed through
                                        ' Get_Telefonnumber with SVorwahlenExist and
                                        ' TelefonnummernFormat. The Ext prefix is added to that
                                        ' result, and then the same limit and quoting apply.
                                        Dim ExtText As String = "'" & SQLExpr(LeftStrg(Ext4 + Get_Telefonnumber(ReaderQuery.Item(Feld4).ToString(), SVorwahlenExist, TelefonnummernFormat, False), 50)) & "'"
                                        ValueToInsert = AppendText(ValueToInsert, ExtText, ",", False)
                                        InsertField = AppendText(InsertField, "Telefon_Privat", ",", False)
                                        UpdateField = AppendText(UpdateField, "Telefon_Privat = " + ExtText, ", ", False)
                                    End If
                                End If

                                If Feld5 >= 0 Then
                                    If Not ReaderQuery.Item(Feld5).ToString() = "" Then
                                        Dim ExtText As String = "'" & SQLExpr(LeftStrg(Ext5 + Get_Telefonnumber(ReaderQuery.Item(Feld5).ToString(), SVorwahlenExist, TelefonnummernFormat, False), 50)) & "'"
                                        ValueToInsert = AppendText(ValueToInsert, ExtText, ",", False)
                                        InsertField = AppendText(InsertField, "Telefon_Geschaeft", ",", False)
                                        UpdateField = AppendText(UpdateField, "Telefon_Geschaeft = " + ExtText, ", ", False)
                                    End If
                                End If

                                If Feld6 >= 0 Then
                                    If Not ReaderQuery.Item(Feld6).ToString() = "" Then
                                        Dim ExtText As String
                                        ExtText = "'" & SQLExpr(LeftStrg(Ext6 + Get_Telefonnumber(ReaderQuery.Item(Feld6).ToString(), SVorwahlenExist, TelefonnummernFormat, False), 50)) & "'"
                                        ValueToInsert = AppendText(ValueToInsert, ExtText, ",", False)
                                        InsertField = AppendText(InsertField, "Mobiltelefon1", ",", False)
                                        UpdateField = AppendText(UpdateField, "Mobiltelefon1 = " + ExtText, ", ", False)
                                    End If
                                End If

                                If Feld7 >= 0 Then
                                    If Not ReaderQuery.Item(Feld7).ToString() = "" Then
                                        Dim ExtText As String = "'" & SQLExpr(LeftStrg(Ext7 + Get_Telefonnumber(ReaderQuery.Item(Feld7).ToString(), SVorwahlenExist, TelefonnummernFormat, False), 50)) & "'"
                                        ValueToInsert = AppendText(ValueToInsert, ExtText, ",", False)
                                        InsertField = AppendText(InsertField, "Mobiltelefon2", ",", False)
                                        UpdateField = AppendText(UpdateField, "Mobiltelefon2 =" + ExtText, ", ", False)
                                    End If
                                End If

                                If Feld8 >= 0 Then
                                    If Not ReaderQuery.Item(Feld8).ToString() = "" Then
                                        Dim ExtText As String = "'" & SQLExpr(LeftStrg(Ext8 + ReaderQuery.Item(Feld8).ToString(), 50)) & "'"
                                        ValueToInsert = AppendText(ValueToInsert, ExtText, ",", False)
                                        InsertField = AppendText(InsertField, "Strasse", ",", False)
                                        UpdateField = AppendText(UpdateField, "Strasse = " + ExtText, ", ", False)
                                    End If
                                End If

                                If Feld9 >= 0 Then
                                    If Not ReaderQuery.Item(Feld9).ToString() = "" Then
                                        Dim ExtText As String = "'" & SQLExpr(LeftStrg(Ext9 + ReaderQuery.Item(Feld9).ToString(), 50)) & "'"
                                        ValueToInsert = AppendText(ValueToInsert, ExtText, ",", False)
                                        InsertField = AppendText(InsertField, "PLZ", ",", False)
                                        UpdateField = AppendText(UpdateField, "PLZ = " + ExtText, ", ", False)
                                    End If
                                End If

                                If Feld10 >= 0 Then
                                    If Not ReaderQuery.Item(Feld10).ToString() = "" Then
                                        Dim ExtText As String = "'" & SQLExpr(LeftStrg(Ext10 + ReaderQuery.Item(Feld10).ToString(), 50)) & "'"
                                        ValueToInsert = AppendText(ValueToInsert, ExtText, ",", False)
                                        InsertField = AppendText(InsertField, "Ort", ",", False)
                                        UpdateField = AppendText(UpdateField, "Ort = " + ExtText, ", ", False)
                                    End If
                                End If

                                If Feld11 >= 0 Then
                                    ' For the email field, the gate tests whether ValidateEmail
                                    ' returns a non-empty result. The value written is the raw
                                    ' column text with Ext11 in front, not what ValidateEmail
                                    ' returned.
                                    If Not ValidateEmail(ReaderQuery.Item(Feld11).ToString()) = "" Then
                                        Dim ExtText As String = "'" & SQLExpr(LeftStrg(Ext11 + ReaderQuery.Item(Feld11).ToString(), 50)) & "'"
                                        ValueToInsert = AppendText(ValueToInsert, ExtText, ",", False)
                                        InsertField = AppendText(InsertField, "Email", ",", False)
                                        UpdateField = AppendText(UpdateField, "EMail = " + ExtText, ", ", False)
                                    End If
                                End If

                                If Feld12 >= 0 Then
                                    If Not ReaderQuery.Item(Feld12).ToString() = "" Then
                                        Dim ExtText As String = "'" & SQLExpr(LeftStrg(Ext12 + ReaderQuery.Item(Feld12).ToString(), 50)) & "'"
                                        ValueToInsert = AppendText(ValueToInsert, ExtText, ",", False)
                                        InsertField = AppendText(InsertField, "Extra1", ",", False)
                                        UpdateField = AppendText(UpdateField, "Extra1 = " + ExtText, ", ", False)
                                    End If
                                End If

                                If Feld13 >= 0 Then
                                    If Not ReaderQuery.Item(Feld13).ToString() = "" Then
                                        Dim ExtText As String = "'" & SQLExpr(LeftStrg(Ext13 + ReaderQuery.Item(Feld13).ToString(), 50)) & "'"
                                        ValueToInsert = AppendText(ValueToInsert, ExtText, ",", False)
                                        InsertField = AppendText(InsertField, "Extra2", ",", False)
                                        UpdateField = AppendText(UpdateField, "Extra2 = " + ExtText, ", ", False)
                                    End If
                                End If

                                ' The ID is added last and written without quotes, because it has
                                ' passed IsNumeric. UpdateString looks up the target row by both
                                ' IDNumber and FromDatabase, so equal IDs coming from different
                                ' source databases do not match each other.
                                If IDFeldNumber >= 0 Then
                                    If Not ReaderQuery.Item(IDFeldNumber).ToString() = "" Then
                                        ' A non-numeric or empty ID leaves
                                        ' UpdateString empty, and that sends the
                                        ' row to the insert branch below even when Deleted is off.
                                        If IsNumeric(ReaderQuery.Item(IDFeldNumber).ToString()) Then
                                            ValueToInsert = AppendText(ValueToInsert, ReaderQuery.Item(IDFeldNumber).ToString(), ",", False)
                                            InsertField = AppendText(InsertField, "IDNumber", ",", False)
                                            UpdateString = "Select * from [" + Tabellenname + "] where ([IDNumber] IN (" + ReaderQuery.Item(IDFeldNumber).ToString() + ") AND [FromDatabase] IN (" + DataBaseNumber.ToString() + "))"

                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                ' When building one row fails, the error is logged and the loop
                                ' goes on with the next row. The row is not written: its ID comes
                                ' last, so it was not read.
                                UpdateField = ""
                                ' A StackTrace built from an exception lists frames from the throw
                                ' point out to the catching method. The last frame is therefore
                                ' this method, and the reported file and line point into it. The
                                ' True argument asks for file and line data, which is only present
                                ' when debug symbols are available; otherwise the line is 0.
                                Dim st As New StackTrace(ex, True)
                                ' Get the top stack frame
                                Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
                                ' Get the line number from the stack frame
                                Dim line As Integer = sf.GetFileLineNumber()
                                Dim method As String = sf.GetMethod.Name
                                Dim filename = sf.GetFileName

                                ' A GUI run inside the IDE shows the error in a message box. Every
                                ' other run writes it to the error log and keeps going with the
                                ' next row.
                                If Display Then
                                    If IsExecutedInIDE() Then
                                        MessageBox.Show("Fehler in " + ExtractFileName(filename) + vbCrLf + "Methode: " + method + vbCrLf + "Zeile " & line & vbCrLf + "Meldung:" + ex.Message, PKtName, MessageBoxButtons.OK)
                                    Else
                                        WriteErrorLogFile(method, ExtractFileName(filename), line, ex.Message)
                                    End If
                                Else ' so im Hintergrund loggen in error.log
                                    WriteErrorLogFile(method, ExtractFileName(filename), line, ex.Message)
                                End If
                            End Try

                            ' A row is only written when at least one mapped field had a value. A
                            ' row that has only an ID leaves UpdateField empty
                            ' and is skipped, because an UPDATE would have no SET list.
                            If (Not ValueToInsert = "") And (Not UpdateField = "") Then

                                ' FromDatabase is appended last to both lists, which tags the row
                                ' with its source database. The delete before the loop and the
                                ' UPDATE's WHERE clause both rely on this tag.
                                ValueToInsert = AppendText(ValueToInsert, CStr(DataBaseNumber), ",", False)
                                InsertField = AppendText(InsertField, "FromDatabase", ",", False)
                                ' The row is inserted without a lookup when this database's rows
                                ' were just deleted, because no match can remain, or when the row
                                ' had no usable numeric ID, because no lookup is possible.
                                If Deleted = True Or UpdateString = "" Then
                                    Dim insertText As String = "INSERT INTO [" + Tabellenname + "] " + "(" + InsertField + ")" + " VALUES " + "(" + ValueToInsert + ")" + ";"
                                    CmdInsert.Connection = connection2
                                    ' A counter is incremented only when ExeCuteQuery reports
                                    ' success. A failed statement is not counted and does not stop
                                    ' the loop.
                                    If ExeCuteQuery(insertText, CmdInsert) Then
                                        CountInsertDatensatz = CountInsertDatensatz + 1
                                        If Display Then
                                            ToolStripStatusLabel2.Text = CountInsertDatensatz
                                        Else
                                            SetLabelTxt(CountInsertDatensatz, ToolStripStatusLabel2)
                                        End If
                                    End If
                                Else
                                    ' DbRowExist runs the lookup from UpdateString on the target
                                    ' connection. If no row is found, the row is inserted with its
                                    ' ID and FromDatabase, so the next sync finds it and updates
                                    ' it.
                                    If DbRowExist(UpdateString, connection2) = False Then
                                        Dim insertText As String = "INSERT INTO [" + Tabellenname + "] " + "(" + InsertField + ")" + " VALUES " + "(" + ValueToInsert + ")" + ";"
                                        CmdInsert.Connection = connection2
                                        If ExeCuteQuery(insertText, CmdInsert) Then
                                            CountInsertDatensatz = CountInsertDatensatz + 1
                                            If Display Then
                                                ToolStripStatusLabel2.Text = CountInsertDatensatz
                                            Else
                                                SetLabelTxt(CountInsertDatensatz, ToolStripStatusLabel2)
                                            End If
                                        End If
                                    Else
                                        ' The UPDATE reads the ID from the reader again and uses
                                        ' the SET list built above. IDNumber and FromDatabase are
                                        ' not part of the SET list, so the row's key does not
                                        ' change. A mapped field that is empty in this source row
                                        ' is left out, so the target keeps its old value for that
                                        ' column.
                                        Dim insertText As String = "UPDATE [" + Tabellenname + "] SET " + UpdateField + " WHERE ([IDNumber] IN (" + ReaderQuery.Item(IDFeldNumber).ToString() + ") AND [FromDatabase] IN (" + DataBaseNumber.ToString() + "));"
                                        CmdInsert.Connection = connection2
                                        If ExeCuteQuery(insertText, CmdInsert) Then
                                            CountUpdateDatensatz = CountUpdateDatensatz + 1
                                            If Display Then
                                                ToolStripStatusLabel4.Text = CountUpdateDatensatz
                                            Else
                                                SetLabelTxt(CountUpdateDatensatz, ToolStripStatusLabel4)
                                            End If
                                            ' Datensatz exestiert
                                        End If
                                    End If
                                End If

                            End If

                            ' In trial mode the loop ends as soon as either counter reaches 100.
                            ' For example, 100 inserts and 0 updates is enough to stop. Rows
                            ' already written stay in the target.
                            If Trial = True Then
                                If CountInsertDatensatz >= 100 Or CountUpdateDatensatz >= 100 Then
                                    Exit While ' Aus der Schleife raus
                                End If
                            End If

                            '  ProgressBar auf Aktuellen Stand setzen
                            If Display = True Then
                                ' In GUI runs the progress bar advances and CancelRunning is
                                ' checked after each row. Background runs stop when
                                ' ThreadIsRunning becomes False. In both cases the reader and
                                ' connections are still closed below, and the method returns True.
                                ProgressBarValue()
                                If CancelRunning Then
                                    Exit While
                                End If
                            Else
                                If ThreadIsRunning = False Then
                                    Exit While
                                End If
                            End If

                        End While
                    End If

                    'Reader schließen
                    ReaderQuery.Close()
                    'Verbindung auch schließen....

                    connection.Close()
                    connection2.Close()
                    ' The result is True only here: the rows were read to the end or the loop was
                    ' left early, with no exception from opening, the delete or reading. Single
                    ' statements that failed inside ExeCuteQuery do not change this result.
                    SyncronisiereDataBase = True
                Catch ex As Exception
                    ' Both connections are closed before the error is reported, and the result
                    ' stays False.
                    connection.Close()
                    connection2.Close()
                    Dim st As New StackTrace(ex, True)
                    ' Get the top stack frame
                    Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
                    ' Get the line number from the stack frame
                    Dim line As Integer = sf.GetFileLineNumber()
                    Dim method As String = sf.GetMethod.Name
                    Dim filename = sf.GetFileName

                    If Display Then
                        If IsExecutedInIDE() Then
                            MessageBox.Show("Fehler in " + ExtractFileName(filename) + vbCrLf + "Methode: " + method + vbCrLf + "Zeile " & line & vbCrLf + "Meldung:" + ex.Message, PKtName, MessageBoxButtons.OK)
                        Else
                            WriteErrorLogFile(method, ExtractFileName(filename), line, ex.Message)
                        End If
                    Else ' so im Hintergrund loggen in error.log
                        WriteErrorLogFile(method, ExtractFileName(filename), line, ex.Message)
                    End If
                End Try
            End If
        End If
        ' The progress bar is reset only in GUI runs. Running is cleared on every path that
        ' reaches this point, which lets the timer be set again.
        If Display Then
            ToolStripProgressBar1.Value = ToolStripProgressBar1.Minimum
        End If
        Running = False ' Syncronisierungsschleife ist verlassen
    End Function

End Class
