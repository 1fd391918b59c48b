' Copies contact rows from a table reached over ODBC into a local target table reached over OLE
' DB, and moves focus between some of the form's text boxes on Enter and the arrow keys.
' SyncronisiereDataBaseODBC reads its settings from the INI section "Database" plus the database
' number and creates the target table if it is missing. It then tests both connections and reads
' the source row by row, mapping up to thirteen configured columns onto fixed target columns. Each
' row either becomes an insert or updates the target row whose IDNumber and FromDatabase match. An
' optional second pass deletes target rows whose ID no longer occurs in the source. The shared
' Running flag brackets the whole run, and the Display argument decides whether status controls
' are written directly or through SetLabelTxt, and whether CancelRunning or ThreadIsRunning ends
' the loop.
Imports System.Data.Odbc
Imports System.Xml.Serialization
Imports System.Drawing.Text
Imports System.Data.Sql
Imports System.Data.OleDb
Imports System.Drawing.Imaging
Imports System.Data.SqlClient
Imports System.Management

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only when both connection tests pass and the read, the writes and the optional
    ''' delete pass finish without an exception outside the inner handlers. A row that fails to
    ''' read, or whose ExeCuteQuery call returns False, does not change the result. DataBaseNumber
    ''' selects the INI section and goes into FromDatabase of every inserted row, so several sources
    ''' can share one target table without their IDs clashing.
    ''' </summary>
    Private Function SyncronisiereDataBaseODBC(ByVal DataBaseNumber As Integer, ByVal Display As Boolean) As Boolean
        ' Running is set before any work and set again just before the read starts.
        Running = True
        Dim RtrnValue As Boolean
        ' The insert and update counters feed ToolStripStatusLabel2, ToolStripStatusLabel4 and the
        ' Trial limit. The read counter only decides whether a row error also writes the extra
        ' "Stacktrace" line.
        Dim NummerUpdatedCounter As Long = 0
        Dim NummerInsertedCounter As Long = 0
        Dim NummerReadCounter As Long = 0

        Dim cmd As New System.Data.Odbc.OdbcCommand

        Dim oleCommand As New OleDbCommand
        ' FeldWerte holds the current row's values in the order their "?" placeholders were added,
        ' because OLE DB binds parameters by position, not by name.
        Dim FeldWerte As New List(Of String)
        Dim RtrnCheck As Boolean
        Dim odbcDR As OdbcDataReader
        Dim SyncConnectionStrg As String
        ' For each row, FieldStrg1 collects target column names and ValueStrg1 the matching
        ' placeholders plus the literal ID and database number. SQLStrg2 collects the "column = ?"
        ' list for an update, and SQLStrg holds the existence check.
        Dim Odbc_Connection_String As String, InsertSQL As String, SQLStrg As String, SQLStrg2 As String, ValueStrg1 As String, FieldStrg1 As String, TmpStrg1 As String
        Dim ClearTable As Boolean = False
        Dim VIDNumber As Integer
        Dim DbPasswort As String = Get_InI("Database" & DataBaseNumber, "Passwort", "")
        Dim DbBenutzername As String = Get_InI("Database" & DataBaseNumber, "Benutzername", "")
        Dim DbDatenbank As String = Get_InI("Database" & DataBaseNumber, "Datenbank", "")
        Dim TabellenName As String = Get_InI("Database" & DataBaseNumber, "TabellenName", "")
        Dim FeldNummer1 As Integer
        ' INI field numbers are 1-based, and subtracting 1 gives the reader's 0-based column
        ' index. "3" gives 2, the third source column. "0", a missing key or non-numeric text
        ' gives Val 0 and so -1, which turns the target column off. Feld1 to Feld13 feed Firma,
        ' Name, Vorname, the four phone columns, Strasse, PLZ, Ort, Email, Extra1 and Extra2, in
        ' that order.
        FeldNummer1 = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld1", "0")) - 1)
        Dim FeldNummer2 As Integer
        FeldNummer2 = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld2", "0")) - 1)
        Dim FeldNummer3 As Integer
        FeldNummer3 = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld3", "0")) - 1)
        Dim FeldNummer4 As Integer
        FeldNummer4 = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld4", "0")) - 1)
        Dim FeldNummer5 As Integer
        FeldNummer5 = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld5", "0")) - 1)
        Dim FeldNummer6 As Integer
        FeldNummer6 = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld6", "0")) - 1)
        Dim FeldNummer7 As Integer
        FeldNummer7 = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld7", "0")) - 1)
        Dim FeldNummer8 As Integer
        FeldNummer8 = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld8", "0")) - 1)
        Dim FeldNummer9 As Integer
        FeldNummer9 = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld9", "0")) - 1)
        Dim FeldNummer10 As Integer
        FeldNummer10 = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld10", "0")) - 1)
        Dim FeldNummer11 As Integer
        FeldNummer11 = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld11", "0")) - 1)
        Dim FeldNummer12 As Integer
        FeldNummer12 = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld12", "0")) - 1)
        Dim FeldNummer13 As Integer
        FeldNummer13 = CInt(Val(Get_InI("Database" & DataBaseNumber, "Feld13", "0")) - 1)
        Dim KontaktName As String
        ' The target table name defaults to DalmetroKontakte when ZielTabelle is not set.
        KontaktName = Get_InI("Database" & DataBaseNumber, "ZielTabelle", "DalmetroKontakte")
        WriteLogFile("ZielTabelle: " & KontaktName)
        ' The target table is created before the connection tests, so it exists even when the
        ' source cannot be reached.
        SyncConnectionStrg = CreateSyncConnectionStrg()
        If DbTableExists(KontaktName, SyncConnectionStrg) = False Then
            CreateNewDalmetroDataTable(KontaktName, SyncConnectionStrg)
        End If
        Dim TableOwner As String
        ' When TabellenUsername is set, every query on the source names the table as owner.table.
        TableOwner = Get_InI("Database" & DataBaseNumber, "TabellenUsername", "")

        ' ClearTable removes this database's target rows before the read, so every row goes down
        ' the insert branch.
        If Get_InI("Database" & DataBaseNumber, "DeleteBevor", "0") = "1" Then
            ClearTable = True
        End If
        ' Without an ID column, rows cannot be matched to existing ones. This database's rows are
        ' removed, every row is inserted again and the delete pass below is skipped.
        If Val(Get_InI("Database" & DataBaseNumber, "IDFeld", "0")) <= 0 Then 'keine ID Map ist vorhanden 
            ClearTable = True
            VIDNumber = -1
        Else
            ' IDFeld is 1-based like the field numbers, so "5" gives VIDNumber 4. The value -1 is
            ' tested again before the ID is read and before the delete pass.
            VIDNumber = CInt(Val(Get_InI("Database" & DataBaseNumber, "IDFeld", "0")) - 1)
        End If

        If ClearTable Then
            WriteLogFile("ClearTable: true")
        Else
            WriteLogFile("ClearTable: false")
        End If

        Dim UseSort As Boolean = False
        Dim SortFieldName As String = ""
        ' SortierFeldName is used only when it is non-empty and not the text "Bitte wählen", which
        ' counts as no choice.
        If Get_InI("Database" & DataBaseNumber, "SortierFeldName", "") <> "" And Get_InI("Database" & DataBaseNumber, "SortierFeldName", "") <> "Bitte wählen" Then
            UseSort = True
            SortFieldName = Get_InI("Database" & DataBaseNumber, "SortierFeldName", "")
        End If

        ' GetExtension runs with this database number before the loop, and the loop prefixes Ext1
        ' to Ext13 to the matching values.
        GetExtension(DataBaseNumber)
        ' With Display, the status controls are written directly and Button3 shows Stop. Otherwise
        ' the counters are reset through SetLabelTxt, and the progress bar and button are left as
        ' they are.
        If Display Then
            ToolStripProgressBar1.Value = ToolStripProgressBar1.Minimum
            ToolStripStatusLabel2.Text = CStr(0)
            ToolStripStatusLabel4.Text = CStr(0)
            Button3.Text = "Stop"
        Else
            SetLabelTxt(CStr(0), ToolStripStatusLabel2)
            SetLabelTxt(CStr(0), ToolStripStatusLabel4)
        End If

        Odbc_Connection_String = CreateConnenctionODBC(DbDatenbank, DbBenutzername, DbPasswort)
        RtrnValue = False
        Dim SourceConnectionIsOk As Boolean
        SourceConnectionIsOk = TestConnectionODBC(Odbc_Connection_String)
        ' Both the ODBC source and the OLE DB target must pass their test. Otherwise nothing is
        ' read or written and the function returns False.
        Dim ConnectionIsOK As Boolean = TestConnection(SyncConnectionStrg)
        If SourceConnectionIsOk And ConnectionIsOK Then
            Dim My_Connection As System.Data.Odbc.OdbcConnection
            Dim SyncConnection As OleDbConnection
            My_Connection = New System.Data.Odbc.OdbcConnection(Odbc_Connection_String)

            SyncConnection = New OleDbConnection(SyncConnectionStrg)
            cmd.Connection = My_Connection
            If UseSort Then
                If TableOwner <> "" Then
                    ' With an owner, the sort column is qualified by the table name and sorted
                    ' ascending, e.g. SELECT * FROM O.T ORDER BY T.F ASC. Without one, the bare
                    ' column name is used with the default order.
                    cmd.CommandText = "SELECT * FROM " & TableOwner & "." & TabellenName & " ORDER BY " & TabellenName & "." & SortFieldName & " ASC"
                Else
                    cmd.CommandText = "SELECT * FROM " & TabellenName & " ORDER BY " & SortFieldName
                End If

            Else
                If TableOwner <> "" Then
                    cmd.CommandText = "SELECT * FROM " & TableOwner & "." & TabellenName
                Else
                    cmd.CommandText = "SELECT * FROM " & TabellenName
                End If
            End If
            WriteLogFile(TableOwner)
            WriteLogFile(TabellenName)
            WriteLogFile("Select-SQL: " & cmd.CommandText)
            Running = True
            ' An empty ODBC string skips all reading and writing and leaves RtrnValue False.
            If Odbc_Connection_String <> "" Then
                Try

                    ' Both connections stay open for the whole run, and the outer Catch closes
                    ' both, whichever step failed.
                    SyncConnection.Open()   'DALMETRO_Sync Datenbank
                    My_Connection.Open()    'ODBC Datenbank

                    ' The count query is the same with or without sorting, and totalrows is only
                    ' written to the log.
                    Dim CountSQL As String = ""
                    If UseSort Then
                        If TableOwner <> "" Then
                            CountSQL = "SELECT COUNT(*) FROM " & TableOwner & "." & TabellenName
                        Else
                            CountSQL = "SELECT COUNT(*) FROM " & TabellenName
                        End If
                    Else
                        If TableOwner <> "" Then
                            CountSQL = "SELECT COUNT(*) FROM " & TableOwner & "." & TabellenName
                        Else
                            CountSQL = "SELECT COUNT(*) FROM " & TabellenName
                        End If
                    End If
                    Dim command As New OdbcCommand(CountSQL, My_Connection)
                    Dim totalrows As Integer = Convert.ToInt32(command.ExecuteScalar())
                    WriteLogFile("Datensätze gefunden: " & totalrows)

                    If ClearTable Then ' Alle Einträge die aus dieser Datenbank stammen löschen
                        ' CmdDelete is created with empty text and only carries the database
                        ' number as its positional parameter. The DELETE text is passed to
                        ' ExeCuteQuery beside it.
                        Dim CmdDelete As New OleDbCommand("", SyncConnection)
                        CmdDelete.Parameters.AddWithValue("?", DataBaseNumber)
                        ' When the delete fails, the rows are matched by ID as without ClearTable.
                        ClearTable = ExeCuteQuery("Delete From [" & KontaktName & "] where ([FromDatabase] IN (?));", CmdDelete)
                    End If

                    ' When SortierFeldName is set, rows arrive in that order. Since each row is
                    ' matched by ID, the order only affects which rows a Trial or cancelled run
                    ' reaches.
                    odbcDR = cmd.ExecuteReader()

                    If odbcDR.HasRows Then
                        While (odbcDR.Read())
                            NummerReadCounter = NummerReadCounter + 1
                            If Display Then
                                ' With Display, Button2 gets the focus on each row.
                                Button2.Select()
                            End If
                            SQLStrg = ""
                            SQLStrg2 = ""
                            ValueStrg1 = ""
                            FieldStrg1 = ""
                            TmpStrg1 = ""
                            ' FeldWerte is emptied for each row while oleCommand is reused, so the
                            ' command's parameters are rebuilt from FeldWerte before every write.
                            FeldWerte.Clear()

                            Try

                                ' Each mapped column follows one pattern: when enabled and
                                ' non-empty, it adds one placeholder, one value, one target column
                                ' and one SET item, so the four lists stay in step. The value is
                                ' the Ext prefix plus the column text, passed to LeftStrg with
                                ' length 50. Empty columns add nothing, so an update leaves that
                                ' target column unchanged.
                                If FeldNummer1 >= 0 Then
                                    ' A NULL source value arrives as DBNull, whose ToString is an
                                    ' empty string, so it is skipped like an empty text.
                                    If odbcDR.Item(FeldNummer1).ToString <> "" Then
                                        TmpStrg1 = LeftStrg(Ext1 & odbcDR.Item(FeldNummer1).ToString, 50)
                                        ValueStrg1 = If(ValueStrg1 = "", "?", ValueStrg1 & ",?")
                                        FeldWerte.Add(TmpStrg1)
                                        FieldStrg1 = AppendText(FieldStrg1, "Firma", ",", False)
                                        SQLStrg2 = AppendText(SQLStrg2, "Firma = ?", ", ", False)
                                    End If
                                End If
                                If FeldNummer2 >= 0 Then
                                    If odbcDR.Item(FeldNummer2).ToString <> "" Then
                                        TmpStrg1 = LeftStrg(Ext2 & odbcDR.Item(FeldNummer2).ToString, 50)
                                        ValueStrg1 = If(ValueStrg1 = "", "?", ValueStrg1 & ",?")
                                        FeldWerte.Add(TmpStrg1)
                                        FieldStrg1 = AppendText(FieldStrg1, "Name", ",", False)
                                        SQLStrg2 = AppendText(SQLStrg2, "Name = ?", ", ", False)
                                    End If
                                End If
                                If FeldNummer3 >= 0 Then
                                    If odbcDR.Item(FeldNummer3).ToString <> "" Then
                                        TmpStrg1 = LeftStrg(Ext3 & odbcDR.Item(FeldNummer3).ToString, 50)
                                        ValueStrg1 = If(ValueStrg1 = "", "?", ValueStrg1 & ",?")
                                        FeldWerte.Add(TmpStrg1)
                                        FieldStrg1 = AppendText(FieldStrg1, "Vorname", ",", False)
                                        SQLStrg2 = AppendText(SQLStrg2, "Vorname = ?", ", ", False)
                                    End If
                                End If
                                If FeldNummer4 >= 0 Then
                                    If odbcDR.Item(FeldNummer4).ToString <> "" Then
                                        ' The four phone columns go through Get_Telefonnumber with
                                        ' SVorwahlenExist and TelefonnummernFormat before the
                                        ' prefix and the length of 50 are applied. The emptiness
                                        ' test uses the raw column text.
                                        TmpStrg1 = LeftStrg(Ext4 & Get_Telefonnumber(odbcDR.Item(FeldNummer4).ToString, SVorwahlenExist, TelefonnummernFormat, False), 50)
                                        ValueStrg1 = If(ValueStrg1 = "", "?", ValueStrg1 & ",?")
                                        FeldWerte.Add(TmpStrg1)
                                        FieldStrg1 = AppendText(FieldStrg1, "Telefon_Privat", ",", False)
                                        SQLStrg2 = AppendText(SQLStrg2, "Telefon_Privat = ?", ", ", False)
                                    End If
                                End If
                                If FeldNummer5 >= 0 Then
                                    If odbcDR.Item(FeldNummer5).ToString <> "" Then
                                        TmpStrg1 = LeftStrg(Ext5 & Get_Telefonnumber(odbcDR.Item(FeldNummer5).ToString, SVorwahlenExist, TelefonnummernFormat, False), 50)
                                        ValueStrg1 = If(ValueStrg1 = "", "?", ValueStrg1 & ",?")
                                        FeldWerte.Add(TmpStrg1)
                                        FieldStrg1 = AppendText(FieldStrg1, "Telefon_Geschaeft", ",", False)
                                        SQLStrg2 = AppendText(SQLStrg2, "Telefon_Geschaeft = ?", ", ", False)
                                    End If
                                End If

                                If FeldNummer6 >= 0 Then
                                    If odbcDR.Item(FeldNummer6).ToString <> "" Then
                                        TmpStrg1 = LeftStrg(Ext6 & Get_Telefonnumber(odbcDR.Item(FeldNummer6).ToString, SVorwahlenExist, TelefonnummernFormat, False), 50)
                                        ValueStrg1 = If(ValueStrg1 = "", "?", ValueStrg1 & ",?")
                                        FeldWerte.Add(TmpStrg1)

                                        FieldStrg1 = AppendText(FieldStrg1, "Mobiltelefon1", ",", False)
                                        SQLStrg2 = AppendText(SQLStrg2, "Mobiltelefon1 = ?", ", ", False)
                                    End If
                                End If
                                If FeldNummer7 >= 0 Then
                                    If odbcDR.Item(FeldNummer7).ToString <> "" Then
                                        TmpStrg1 = LeftStrg(Ext7 & Get_Telefonnumber(odbcDR.Item(FeldNummer7).ToString, SVorwahlenExist, TelefonnummernFormat, False), 50)
                                        ValueStrg1 = If(ValueStrg1 = "", "?", ValueStrg1 & ",?")
                                        FeldWerte.Add(TmpStrg1)
                                        FieldStrg1 = AppendText(FieldStrg1, "Mobiltelefon2", ",", False)
                                        SQLStrg2 = AppendText(SQLStrg2, "Mobiltelefon2 = ?", ", ", False)
                                    End If
                                End If
                                If FeldNummer8 >= 0 Then
                                    If odbcDR.Item(FeldNummer8).ToString <> "" Then
                                        TmpStrg1 = LeftStrg(Ext8 & odbcDR.Item(FeldNummer8).ToString, 50)
                                        ValueStrg1 = If(ValueStrg1 = "", "?", ValueStrg1 & ",?")
                                        FeldWerte.Add(TmpStrg1)
                                        FieldStrg1 = AppendText(FieldStrg1, "Strasse", ",", False)
                                        SQLStrg2 = AppendText(SQLStrg2, "Strasse = ?", ", ", False)
                                    End If
                                End If
                                If FeldNummer9 >= 0 Then
                                    If odbcDR.Item(FeldNummer9).ToString <> "" Then
                                        TmpStrg1 = LeftStrg(Ext9 & odbcDR.Item(FeldNummer9).ToString, 50)
                                        ValueStrg1 = If(ValueStrg1 = "", "?", ValueStrg1 & ",?")
                                        FeldWerte.Add(TmpStrg1)
                                        FieldStrg1 = AppendText(FieldStrg1, "PLZ", ",", False)
                                        SQLStrg2 = AppendText(SQLStrg2, "PLZ = ?", ", ", False)
                                    End If
                                End If
                                If FeldNummer10 >= 0 Then
                                    If odbcDR.Item(FeldNummer10).ToString <> "" Then
                                        TmpStrg1 = LeftStrg(Ext10 & odbcDR.Item(FeldNummer10).ToString, 50)
                                        ValueStrg1 = If(ValueStrg1 = "", "?", ValueStrg1 & ",?")
                                        FeldWerte.Add(TmpStrg1)
                                        FieldStrg1 = AppendText(FieldStrg1, "Ort", ",", False)
                                        SQLStrg2 = AppendText(SQLStrg2, "Ort = ?", ", ", False)
                                    End If
                                End If

                                If FeldNummer11 >= 0 Then
                                    ' The e-mail column is tested with ValidateEmail instead of an
                                    ' emptiness test. What is stored is the raw column text, not
                                    ' ValidateEmail's result.
                                    If ValidateEmail(odbcDR.Item(FeldNummer11).ToString) <> "" Then
                                        TmpStrg1 = LeftStrg(Ext11 & odbcDR.Item(FeldNummer11).ToString, 50)
                                        ValueStrg1 = If(ValueStrg1 = "", "?", ValueStrg1 & ",?")
                                        FeldWerte.Add(TmpStrg1)
                                        FieldStrg1 = AppendText(FieldStrg1, "Email", ",", False)
                                        SQLStrg2 = AppendText(SQLStrg2, "EMail = ?", ", ", False)
                                    End If
                                End If

                                If FeldNummer12 >= 0 Then
                                    If odbcDR.Item(FeldNummer12).ToString <> "" Then
                                        TmpStrg1 = LeftStrg(Ext12 & odbcDR.Item(FeldNummer12).ToString, 50)
                                        ValueStrg1 = If(ValueStrg1 = "", "?", ValueStrg1 & ",?")
                                        FeldWerte.Add(TmpStrg1)
                                        FieldStrg1 = AppendText(FieldStrg1, "Extra1", ",", False)
                                        SQLStrg2 = AppendText(SQLStrg2, "Extra1 = ?", ", ", False)
                                    End If
                                End If
                                If FeldNummer13 >= 0 Then
                                    If odbcDR.Item(FeldNummer13).ToString <> "" Then
                                        TmpStrg1 = LeftStrg(Ext13 & odbcDR.Item(FeldNummer13).ToString, 50)
                                        ValueStrg1 = If(ValueStrg1 = "", "?", ValueStrg1 & ",?")
                                        FeldWerte.Add(TmpStrg1)
                                        FieldStrg1 = AppendText(FieldStrg1, "Extra2", ",", False)
                                        SQLStrg2 = AppendText(SQLStrg2, "Extra2 = ?", ", ", False)
                                    End If
                                End If

                                ' The ID is added last, and only when its text is numeric. An
                                ' empty or non-numeric ID leaves SQLStrg empty, so the row takes
                                ' the insert branch without an IDNumber even when ClearTable is
                                ' False.
                                If VIDNumber >= 0 Then
                                    If odbcDR.Item(VIDNumber).ToString <> "" Then
                                        If IsNumeric(odbcDR.Item(VIDNumber).ToString) Then
                                            ' The ID enters ValueStrg1 as literal text, not as a
                                            ' placeholder, so the "?" count still equals
                                            ' FeldWerte.Count. Example: Name and PLZ mapped, ID 17
                                            ' and database 2 give columns
                                            ' Name,PLZ,IDNumber,FromDatabase, values ?,?,17,2 and
                                            ' two parameters.
                                            ValueStrg1 = AppendText(ValueStrg1, odbcDR.Item(VIDNumber).ToString, ",", False)
                                            FieldStrg1 = AppendText(FieldStrg1, "IDNumber", ",", False)

                                            ' The check matches IDNumber and FromDatabase
                                            ' together, so the same ID from two source databases
                                            ' gives two separate target rows.
                                            SQLStrg = "Select * from [" & KontaktName & "] where ([IDNumber] IN (" & odbcDR.Item(VIDNumber).ToString & ") AND [FromDatabase] IN (" & DataBaseNumber & "))"
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                ' Only a failure on the first row adds the "Stacktrace" line;
                                ' later failures write just the error entry.
                                If NummerReadCounter < 2 Then   'Fehler
                                    WriteLogFile("Stacktrace")
                                End If
                                ' The exception's trace runs from the throw point to this Catch,
                                ' so its last frame belongs to this method. The True argument
                                ' requests file name and line number for that frame.
                                Dim trace = New StackTrace(ex, True)
                                Dim frame = trace.GetFrame(trace.FrameCount - 1)
                                Dim lineNumber = frame.GetFileLineNumber()
                                Dim methodName As String = frame.GetMethod().Name
                                Dim fileName = frame.GetFileName()
                                ' A message box appears only with Display and only inside the IDE.
                                ' In every other case the error goes to the error log, so a
                                ' failing row does not stop the loop with a dialog.
                                If Display Then
                                    If IsExecutedInIDE() Then
                                        MessageBox.Show("Fehler in " & ExtractFileName(fileName) & vbCrLf &
                            "Methode: " & methodName & vbCrLf &
                            "Zeile " & lineNumber & vbCrLf &
                            "Meldung:" & ex.Message, PKtName, MessageBoxButtons.OK)
                                    Else
                                        WriteErrorLogFile(methodName, ExtractFileName(fileName), CStr(lineNumber), ex.Message)
                                    End If
                                Else
                                    WriteErrorLogFile(methodName, ExtractFileName(fileName), CStr(lineNumber), ex.Message)
                                End If
                                ' The row could not be read whole, and its ID comes last, so it is
                                ' not written.
                                SQLStrg2 = ""
                            End Try

                            ' A row that failed above is skipped, and so is a row whose only
                            ' non-empty value is the ID, because the ID adds to ValueStrg1 but not
                            ' to SQLStrg2.
                            If ValueStrg1 <> "" And SQLStrg2 <> "" Then
                                ' The database number is appended after the ID as literal text, so
                                ' it needs no parameter either.
                                ValueStrg1 = AppendText(ValueStrg1, CStr(DataBaseNumber), ",", False)
                                FieldStrg1 = AppendText(FieldStrg1, "FromDatabase", ",", False)
                                ' Clearing and re-adding the parameters in FeldWerte order keeps
                                ' them aligned with the placeholders of either the INSERT values
                                ' or the UPDATE SET list, which hold the same columns in the same
                                ' order.
                                oleCommand.Parameters.Clear()
                                For Each FeldWert As String In FeldWerte
                                    oleCommand.Parameters.AddWithValue("?", FeldWert)
                                Next
                                ' A row is inserted without a check when the target rows were
                                ' cleared, or when it has no usable ID to match on.
                                If ClearTable = True Or SQLStrg = "" Then
                                    ' With the earlier example and target T, this gives INSERT
                                    ' INTO [T] (Name,PLZ,IDNumber,FromDatabase) VALUES (?,?,17,2);
                                    InsertSQL = "INSERT INTO [" & KontaktName & "] (" & FieldStrg1 & ") VALUES (" & ValueStrg1 & ");"
                                    WriteLogFile("Insert-SQL: " & InsertSQL)
                                    oleCommand.Connection = SyncConnection

                                    ' Only a successful ExeCuteQuery is counted, so the label
                                    ' shows rows written, not rows read.
                                    If ExeCuteQuery(InsertSQL, oleCommand) Then
                                        NummerInsertedCounter = NummerInsertedCounter + 1
                                        If Display Then
                                            ToolStripStatusLabel2.Text = CStr(NummerInsertedCounter)
                                        Else
                                            SetLabelTxt(CStr(NummerInsertedCounter), ToolStripStatusLabel2)
                                        End If
                                    End If
                                Else
                                    If SQLStrg <> "" Then
                                        WriteLogFile("Prüf-SQL:" & SQLStrg)
                                    End If
                                    ' DbRowExist runs the check on the target connection. True
                                    ' sends the row to the UPDATE below, and False sends it to an
                                    ' INSERT that includes IDNumber and FromDatabase.
                                    RtrnCheck = DbRowExist(SQLStrg, SyncConnection)
                                    If RtrnCheck = False Then   'Ex. noch nicht
                                        InsertSQL = "INSERT INTO [" & KontaktName & "] (" & FieldStrg1 & ") VALUES (" & ValueStrg1 & ");"
                                        WriteLogFile("Insert-SQL: " & InsertSQL)
                                        oleCommand.Connection = SyncConnection

                                        If ExeCuteQuery(InsertSQL, oleCommand) Then
                                            NummerInsertedCounter = NummerInsertedCounter + 1
                                            If Display Then
                                                ToolStripStatusLabel2.Text = CStr(NummerInsertedCounter)
                                            Else
                                                SetLabelTxt(CStr(NummerInsertedCounter), ToolStripStatusLabel2)
                                            End If
                                        End If
                                    Else            'Update
                                        ' The WHERE repeats the ID and database number as
                                        ' literals, so SQLStrg2 holds the only placeholders and
                                        ' the parameter count equals FeldWerte.Count. Reading
                                        ' odbcDR.Item(VIDNumber) again is possible because SQLStrg
                                        ' is non-empty only when that column held a numeric ID.
                                        ' IDNumber and FromDatabase themselves are never changed
                                        ' by an update.
                                        InsertSQL = "UPDATE [" & KontaktName & "] SET " & SQLStrg2 & " WHERE ([IDNumber] IN (" & odbcDR.Item(VIDNumber).ToString & ") AND [FromDatabase] IN (" & DataBaseNumber & "));"
                                        WriteLogFile("Update-SQL: " & InsertSQL)
                                        oleCommand.Connection = SyncConnection

                                        If ExeCuteQuery(InsertSQL, oleCommand) Then
                                            NummerUpdatedCounter = NummerUpdatedCounter + 1
                                            If Display Then
                                                ToolStripStatusLabel4.Text = CStr(NummerUpdatedCounter)
                                            Else
                                                SetLabelTxt(CStr(NummerUpdatedCounter), ToolStripStatusLabel4)
                                            End If
                                        End If

                                    End If
                                End If
                            End If
                            ' The loop ends as soon as either counter reaches 100. The reader is
                            ' still closed afterwards, and the delete pass still runs.
                            If Trial Then
                                If NummerInsertedCounter >= 100 Or NummerUpdatedCounter >= 100 Then
                                    Exit While
                                End If
                            End If
                            ' Cancellation is checked after the row is written. A cancelled run
                            ' keeps every row written so far, still goes through the delete pass
                            ' and returns True.
                            If Display Then
                                ProgressBarValue()
                                If CancelRunning = True Then Exit While
                            Else

                                If ThreadIsRunning = False Then Exit While
                            End If
                        End While
                    End If
                    ' The reader is closed before the delete pass sends new commands on
                    ' My_Connection.
                    odbcDR.Close()

                    Dim IDNrFldName As String
                    ' IDFeldName is the source column used to look an ID up again. It has to name
                    ' the same column that IDFeld numbers, because the IDNumber values checked
                    ' against it were read from that column.
                    IDNrFldName = Get_InI("Database" & DataBaseNumber, "IDFeldName", "")
                    Dim UseDelete As String
                    UseDelete = Get_InI("Database" & DataBaseNumber, "UseDelete", "0")
                    ' The pass runs only with an ID column, a column name and UseDelete set to
                    ' "1". It also runs after DeleteBevor cleared the table, when every remaining
                    ' row of this database has just been read from the source.
                    If VIDNumber >= 0 And IDNrFldName <> "" And UseDelete = "1" Then
                        WriteLogFile("Lösche nicht mehr Existierende Datensätze")
                        ' Any exception ends the delete pass with an entry in the error log, and
                        ' RtrnValue still becomes True.
                        Try

                            Dim cmdReadSAP As New System.Data.OleDb.OleDbCommand
                            Dim ReadCmdSAPrdr As OleDbDataReader
                            cmdReadSAP.Connection = SyncConnection
                            ' Only the local rows that came from this database are checked
                            ' against this source.
                            cmdReadSAP.CommandText = "SELECT * FROM " & KontaktName & " WHERE FromDatabase = ?"
                            cmdReadSAP.Parameters.AddWithValue("?", DataBaseNumber)
                            WriteLogFile("MSSQL-SQL: " & cmdReadSAP.CommandText)
                            ' This reader on SyncConnection stays open while the DELETE commands
                            ' below run on the same connection.
                            ReadCmdSAPrdr = cmdReadSAP.ExecuteReader()
                            If ReadCmdSAPrdr.HasRows Then
                                While (ReadCmdSAPrdr.Read())
                                    Dim IDNumber As String
                                    IDNumber = ReadCmdSAPrdr("IDNumber").ToString
                                    ' A local row whose IDNumber is not numeric, such as one
                                    ' inserted without an ID, is never removed by this pass.
                                    If IsNumeric(IDNumber) Then
                                        Dim SQLStrg3 As String
                                        If TableOwner <> "" Then
                                            ' One source query runs per local row, with IDFeldName
                                            ' as the column and the ID as literal text, e.g.
                                            ' SELECT * FROM T WHERE Nr = 17.
                                            SQLStrg3 = "SELECT * FROM " & TableOwner & "." & TabellenName & " WHERE " & IDNrFldName & " = " & IDNumber
                                        Else
                                            SQLStrg3 = "SELECT * FROM " & TabellenName & " WHERE " & IDNrFldName & " = " & IDNumber
                                        End If

                                        WriteLogFile("Suche-SQL: " & SQLStrg3)
                                        Using command3 As New OdbcCommand(SQLStrg3, My_Connection)
                                            Using OdbcReader3 As OdbcDataReader = command3.ExecuteReader()
                                                ' A missing source row removes the ID of this
                                                ' database from KontaktName, and the ID from the
                                                ' table named KontaktName & "_Sync"; where that
                                                ' table is missing, the error is logged and the
                                                ' pass goes on.
                                                If Not (OdbcReader3.HasRows) Then 'Kontakt ist nicht mehr vorhanden, deshalb kann es gelöscht werden
                                                    Dim DeleteSQL As String
                                                    ' ExecuteNonQuery is called directly here, so a
                                                    ' failure on this DELETE ends the whole pass through
                                                    ' the Catch below. The _Sync delete goes through
                                                    ' ExeCuteQuery instead.
                                                    DeleteSQL = "DELETE FROM " & KontaktName & " WHERE IDNumber = " & IDNumber & " AND FromDatabase = ?"
                                                    WriteLogFile("Delete-SQL: " & DeleteSQL)
                                                    Using deleteCommand As OleDbCommand = New OleDbCommand(DeleteSQL, SyncConnection)
                                                        deleteCommand.Parameters.AddWithValue("?", DataBaseNumber)
                                                        deleteCommand.ExecuteNonQuery()
                                                    End Using

                                                    Dim DeleteSQL2 As String
                                                    DeleteSQL2 = "DELETE FROM " & KontaktName & "_Sync WHERE IDNumber = " & IDNumber
                                                    WriteLogFile("Delete-SQL: " & DeleteSQL2)
                                                    Using deleteCommand2 As OleDbCommand = New OleDbCommand(DeleteSQL2, SyncConnection)
                                                        ExeCuteQuery(DeleteSQL2, deleteCommand2)
                                                    End Using
                                                    WriteLogFile("ID: " & IDNumber & " gelöscht")
                                                End If
                                            End Using
                                        End Using
                                    End If
                                End While

                            End If
                        Catch ex As Exception
                            ' This error entry carries only the method name, with no file or line.
                            WriteErrorLogFile("SyncronisiereDataBaseODBC", "", "", ex.Message)
                        End Try

                    End If
                    ' On success, both connections are closed here before RtrnValue becomes True.
                    My_Connection.Close()
                    SyncConnection.Close()

                    ' True is reached even when rows failed, when no row was read or when the
                    ' delete pass logged an error. A failing open, count or SELECT leaves it
                    ' False.
                    RtrnValue = True
                Catch ex As Exception
                    ' Closing an ADO.NET connection that never opened does not throw, so both
                    ' connections are closed whatever step failed.
                    My_Connection.Close()
                    SyncConnection.Close()
                    Dim trace = New StackTrace(ex, True)
                    Dim frame = trace.GetFrame(trace.FrameCount - 1)
                    Dim lineNumber = frame.GetFileLineNumber()
                    Dim methodName As String = frame.GetMethod().Name
                    Dim fileName = frame.GetFileName()
                    If Display Then
                        If IsExecutedInIDE() Then
                            MessageBox.Show("Fehler in " & ExtractFileName(fileName) & vbCrLf &
                        "Methode: " & methodName & vbCrLf &
                        "Zeile " & lineNumber & vbCrLf &
                        "Meldung:" & ex.Message, PKtName, MessageBoxButtons.OK)
                        Else
                            WriteErrorLogFile(methodName, ExtractFileName(fileName), CStr(lineNumber), ex.Message)
                        End If
                    Else
                        WriteErrorLogFile(methodName, ExtractFileName(fileName), CStr(lineNumber), ex.Message)
                    End If
                End Try
            End If

        End If
        ' Only a Display run resets the progress bar, and Button3 keeps the Stop caption set at
        ' the start.
        If Display Then
            ToolStripProgressBar1.Value = ToolStripProgressBar1.Minimum
        End If
        ' Running is cleared on every return path, including failed connection tests and caught
        ' exceptions.
        Running = False
        Return RtrnValue
    End Function

    ''' <summary>
    ''' TextBox15 to TextBox18 form a ring: Enter and Down move to the next box, Up to the previous
    ''' one, and the last box wraps to the first. Enter sets SuppressKeyPress so the key does not
    ''' reach the box, while Down and Up are passed on.
    ''' </summary>
    Private Sub TextBox15_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox15.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            TextBox16.Focus()
        ElseIf e.KeyCode = Keys.Down Then
            TextBox16.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox18.Focus()
        End If
    End Sub

    ''' <summary>
    ''' TextBox15's text is copied into TextBox18 only while TextBox18 is empty, so text already in
    ''' TextBox18 is never overwritten.
    ''' </summary>
    Private Sub TextBox15_LostFocus(sender As Object, e As EventArgs) Handles TextBox15.LostFocus
        If TextBox18.Text = "" Then
            TextBox18.Text = TextBox15.Text
        End If
    End Sub

    ''' <summary>
    ''' Enter and Down move on to TextBox17, and Up goes back to TextBox15.
    ''' </summary>
    Private Sub TextBox16_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox16.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            TextBox17.Focus()
        ElseIf e.KeyCode = Keys.Down Then
            TextBox17.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox15.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Enter and Down move on to TextBox18, and Up goes back to TextBox16.
    ''' </summary>
    Private Sub TextBox17_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox17.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            TextBox18.Focus()
        ElseIf e.KeyCode = Keys.Down Then
            TextBox18.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox16.Focus()
        End If
    End Sub

    ''' <summary>
    ''' The ring closes here: Enter and Down wrap to TextBox15, and Up goes back to TextBox17.
    ''' </summary>
    Private Sub TextBox18_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox18.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            TextBox15.Focus()
        ElseIf e.KeyCode = Keys.Down Then
            TextBox15.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox17.Focus()
        End If
    End Sub

    ''' <summary>
    ''' TextBox1 leads to TextBox2 on Enter and Down, and Up jumps to TextBox6.
    ''' </summary>
    Private Sub TextBox1_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            TextBox2.Focus()
        ElseIf e.KeyCode = Keys.Down Then
            TextBox2.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox6.Focus()
        End If
    End Sub


    Private Sub TextBox2_GotFocus(sender As Object, e As EventArgs) Handles TextBox2.GotFocus

    End Sub

    ''' <summary>
    ''' From TextBox2, Enter and Down go to TextBox5, and Up goes back to TextBox1.
    ''' </summary>
    Private Sub TextBox2_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox2.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            TextBox5.Focus()
        ElseIf e.KeyCode = Keys.Down Then
            TextBox5.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox1.Focus()
        End If
    End Sub

    Private Sub TextBox2_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBox2.KeyPress
        ' Characters outside '0' to '9', except Backspace, are marked handled and never reach the box.
        If (Asc(e.KeyChar) < 48 Or Asc(e.KeyChar) > 57) And e.KeyChar <> ControlChars.Back Then e.Handled = True
    End Sub

    Private Sub TextBox2_TextChanged(sender As Object, e As EventArgs) Handles TextBox2.TextChanged

    End Sub

End Class
