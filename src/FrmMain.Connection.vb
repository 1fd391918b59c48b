' Lets the main form load its settings and licence state, find the local database, and open the
' sync target, then connect to a user-chosen source and map its columns. The form load reads the
' INI file, checks the stored key against a phrase built from the C: drive serial, and seeds
' missing settings. It then builds the sync connection string with CreateSyncConnectionStrg,
' creating the sync tables if they are missing. For a source, ConnectDatabase-style flow runs:
' MyDataBaseConnection builds the string, ConnectNewDataBase_1 tests it and lists tables, and
' List_Felder_1 or List_FelderODBC fill the thirteen mapping combos that KeinVerknüpfung_1 later
' inspects.
Imports System.Reflection
Imports SKGL
Imports PelsaRix.EncodeDecode
Imports System.Net.Mail
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.threading
Imports Microsoft.Win32

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs the startup sequence in a fixed order: paths and the licence first, then INI defaults,
    ''' window position, the sync database, the timer task, the prefix database, and finally whether
    ''' to show the form or hide it in the tray. Later steps read INI keys written by earlier ones,
    ''' so the order matters.
    ''' </summary>
    Private Sub Form1_Load_1(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim MyErg As String
        Dim MyBoolean As Boolean
        Dim MyConnection As String
        Dim ErrorOccurred As Boolean
        Dim ScreenWidth As Integer
        ScreenWidth = Screen.PrimaryScreen.Bounds.Width
        Dim ScreenHeight As Integer
        ScreenHeight = Screen.PrimaryScreen.Bounds.Height
        Me.Hide()
        NotifyIcon2.Visible = False

        PKtName = "PelsaRix"
        Me.Text = PKtName

        ' The secret phrase combines a fixed prefix with the C: drive serial, so a key stored in
        ' the INI validates only against that drive's serial.
        HDDSerial = GetDriveSerialNumber("c:")
        secretPhase = "NTS-" + HDDSerial

        Dim Verzeichniss As String = Application.StartupPath

        ' All three INI names resolve to the same system.ini in the startup folder, so user,
        ' normal and master settings share one file.
        IniFileNameUser = AddBackslash(Verzeichniss, "\") + "system.ini"
        IniFileName = AddBackslash(Verzeichniss, "\") + "system.ini"
        MasterIniFileName = AddBackslash(Verzeichniss, "\") + "system.ini"
        LogFileName = AddBackslash(Verzeichniss, "\") + "error.txt"

        DatabaseName = ""
        Dim PossiblePath(2) As String

        'Datenbankpfad:

        PossiblePath(0) = AddBackslash(Application.StartupPath, "\") + "pelsarix.mdb"

        PossiblePath(1) = AddBackslash(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), PKtName), "\") + "pelsarix.mdb"

        PossiblePath(2) = AddBackslash(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles), PKtName), "\") + "pelsarix.mdb"

        ' The first existing candidate wins, in this order: startup folder, the Personal folder
        ' subfolder, then the CommonProgramFiles subfolder. If none exists, DatabaseName stays
        ' empty.
        For I = 0 To 2
            If File.Exists(PossiblePath(I)) Then
                DatabaseName = PossiblePath(I)
                Exit For
            End If
        Next

        ' The key is read from the section named after the product name set above, under
        ' "Seriennummer", and checked by the Validate class with the drive-based phrase.
        MyErg = Get_InI(PKtName, "Seriennummer", "")
        Dim v As New Validate
        v.secretPhase = secretPhase
        v.Key = MyErg

        If v.IsValid Then
            Trial = False
            Me.Text = PKtName
            ToolStripStatusLabel5.Text = MyErg
            ' A valid key disables both the menu item for requesting a serial and the one for
            ' entering a serial.
            SeriennummerAnfordernToolStripMenuItem.Enabled = False
            SeriennummerEingebenToolStripMenuItem.Enabled = False
        Else
            Me.Text = Me.Text + " (Trial)"
            Trial = True
            ToolStripStatusLabel5.Text = "Unregistriert"
        End If

        ToolStripProgressBar1.Value = ToolStripProgressBar1.Minimum
        Label36.Text = Me.Text
        LblDataBaseNumer.Text = ""
        ' Button4 is the start/stop button for the background task (its text becomes "Stoppe Task"
        ' when the task runs), and it is hidden in trial mode.
        If Trial Then
            Button4.Visible = False
        Else
            Button4.Visible = True
        End If

        Dim MyErg1 As String
        MyErg1 = Get_InI("Settings", "Datenbank", "")
        ' Seeds the sync settings only when they are empty, so CreateSyncConnectionStrg later
        ' finds type 0 (Access) and the database found above. Existing values are never
        ' overwritten here.
        If MyErg1 = "" Then
            Write_INI("Settings", "Datenbank", DatabaseName)
        End If

        MyErg1 = Get_InI("Settings", "Typ", "")
        If MyErg1 = "" Then
            Write_INI("Settings", "Typ", "0")
        End If

        ToolStripStatusLabel1.Text = "Neu"
        ToolStripStatusLabel2.Text = "0"
        ToolStripStatusLabel3.Text = "Update"
        ToolStripStatusLabel4.Text = "0"

        ' A saved position is used only if both Left and Top lie inside the primary screen. For
        ' example, Left 2000 on a 1920-pixel-wide screen falls back to centring.
        MyErg = Get_InI(Me.Name, "Left", "")
        If MyErg = "" Then
            Me.StartPosition = FormStartPosition.CenterScreen
        Else
            Me.StartPosition = FormStartPosition.Manual
            If Val(Get_InI(Me.Name, "Left", "")) < ScreenWidth And Val(Get_InI(Me.Name, "Top", "")) < ScreenHeight Then
                Me.Location = New Point(Val(Get_InI(Me.Name, "Left", "")), Val(Get_InI(Me.Name, "Top", "")))
            Else
                Me.StartPosition = FormStartPosition.CenterScreen
            End If
        End If

        ' The item order sets the index that MyDataBaseConnection and ConnectNewDataBase_1 switch
        ' on: 0 is SQL Server, 1 is ODBC.
        CmbConnection.Items.Add("SQL-Server")
        CmbConnection.Items.Add("ODBC-Verbindung")
        LoadDataBases()
        CommandLineParameter()

        'Zeit lesen nach welchem Zeitintervall abgefragt werden soll        
        MyErg = Get_InI("Settings", "InterVal", "")
        If MyErg = "" Then
            Write_INI("Settings", "InterVal", "15")
        End If
        ' Val turns a non-numeric value into 0, which the minimum check then raises. For example,
        ' "3" or "abc" both become 5, and 5 is written back to the file.
        MyInterVal = Val(Get_InI("Settings", "InterVal", "15"))
        ' Mindestabfrage
        If MyInterVal < 5 Then
            MyInterVal = 5
            Write_INI("Settings", "InterVal", "5")
        End If

        Application.DoEvents()

        'Synchoinisationsdatenbank                
        MyConnection = CreateSyncConnectionStrg()

        ' A failed test sets ErrorOccurred, which later forces the form to show even when
        ' minimised start is requested.
        MyBoolean = TestConnection(MyConnection)

        If MyBoolean = False Then
            ErrorOccurred = True
        Else
            ' Missing sync tables are created on the spot. MyBoolean then holds the result of the
            ' last create call that ran, or the connection test if no table was missing, and
            ' UpdateDataBase runs only when that value is True.
            If Not DbTableExists("DalmetroKontakte", MyConnection) Then
                MyBoolean = CreateDalmetroDataTable(MyConnection)
            End If
            If Not DbTableExists("LastSync", MyConnection) Then
                MyBoolean = CreateLastSyncTable(MyConnection)
            End If
            If MyBoolean Then UpdateDataBase()
        End If

        CmbConnection.SelectedIndex = 0
        Application.DoEvents()

        ' Any stored value other than "1" is treated as off and rewritten as "0", so the file
        ' always ends up holding "0" or "1".
        MyErg = Get_InI("Settings", "FormatTelefonNummmern", "0")
        If MyErg = "1" Then
            FormatiereTelefonnummern = True
            Write_INI("Settings", "FormatTelefonNummmern", "1")
        Else
            FormatiereTelefonnummern = False
            Write_INI("Settings", "FormatTelefonNummmern", "0")
        End If

        MyErg = Get_InI("Settings", "RemoveOnlyText", "0")
        If MyErg = "1" Then
            RemoveOnlyText = True
            Write_INI("Settings", "RemoveOnlyText", "1")
        Else
            RemoveOnlyText = False
            Write_INI("Settings", "RemoveOnlyText", "0")
        End If

        ' If the stored format is empty, the field keeps its current value. Either way, that value
        ' is written back to the file.
        MyErg = Get_InI("Settings", "TelefonnummernFormat", "I (V) N")
        If MyErg <> "" Then TelefonnummernFormat = Get_InI("Settings", "TelefonnummernFormat", "I (V) N") 'Telefonnummernformat

        Write_INI("Settings", "TelefonnummernFormat", TelefonnummernFormat)

        ' The task starts if either the StartTimerOnStart flag or the INI key asks for it, and the
        ' button text is set to match.
        If StartTimerOnStart Or Get_InI("Settings", "StarteTimer", "0") = "1" Then
            Button4.Text = "Stoppe Task"
            Application.DoEvents()
            MyTasks.Start()
        End If

        'Vorwahlenkdatenbank:        
        MyVorwahlDatabaseConnect = Create_Prüf_Connection()
        If MyVorwahlDatabaseConnect <> "" Then
            If DbTableExists("sVorwahlen", MyVorwahlDatabaseConnect) Then
                SVorwahlenExist = True
            End If
        End If

        'Zieltabellen einlesen
        If MyConnection <> "" Then
            List_DalmetroTables(ComboZielTables, MyConnection)
        End If

        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.BtnMinimized.FlatAppearance.MouseOverBackColor = Me.Panel1.BackColor
        Me.BtnClose.FlatAppearance.MouseOverBackColor = Me.Panel1.BackColor

        ' Going to the tray requires that the sync connection did not fail. After an error the
        ' form is shown, so the problem stays visible.
        If StartMinimized Or Get_InI("Settings", "Minimized", "0") = "1" Then
            If ErrorOccurred Then
                Me.Show()
            Else
                Me.WindowState = FormWindowState.Minimized
                Me.ShowInTaskbar = False
                NotifyIcon2.Visible = True
                Me.Hide()
            End If
        Else
            Me.Show()
        End If

    End Sub


#Region "SyncConnection"

    ''' <summary>
    ''' Builds the sync target connection string from the INI file and, as a side effect, stores the
    ''' server, database, port, user and password in the shared Sync fields. Type 0 returns an
    ''' Access string only if the file exists, and type 1 returns an SQL Server string. Any other
    ''' type, including 3, returns an empty string, which callers treat as no connection.
    ''' </summary>
    Public Function CreateSyncConnectionStrg() As String

        Dim Verbindung As String = ""
        Select Case Val(Get_InI("Settings", "Typ", "0"))
            Case 0 'Access Datenbank als Ziel
                SyncDatabase = Get_InI("Settings", "Datenbank", DatabaseName)
                ' Without this check, a missing Access file would still yield a connection string.
                ' Returning empty instead lets the form load skip listing the target tables.
                If File_Exist(SyncDatabase) Then
                    Verbindung = CreateConnenctionAccess(SyncDatabase, "")
                End If

            Case 1 'SQL-Server als Ziel
                SyncServer = Get_InI("Settings", "Server", "192.168.80.10")
                SyncDatabase = Get_InI("Settings", "Datenbank", "test")
                SyncDatabasePort = Get_InI("Settings", "Port", "1509")
                SyncDatabaseUser = Get_InI("Settings", "DatabaseUser", "sa")
                SyncDatabasePasswort = Get_InI("Settings", "DatabasePassword", "<password>")
                Dim Direkt As Boolean
                ' Only a stored value of exactly 1 sets the Direkt flag passed to
                ' CreateConnenctionSQL. Any other number clears it.
                If Val(Get_InI("Settings", "SQLDatenbankDirekt", "1")) = 1 Then
                    Direkt = True
                Else
                    Direkt = False
                End If
                Verbindung = CreateConnenctionSQL(SyncServer, SyncDatabase, SyncDatabasePort, SyncDatabaseUser, SyncDatabasePasswort, Direkt)
            Case 3 'Online Server als Ziel

        End Select
        Return Verbindung

    End Function


#End Region


    ''' <summary>
    ''' Validates the chosen connection type, builds and tests the string, then lists the source
    ''' tables into ComboTabelle. On success it locks the type combo and swaps the enabled state of
    ''' Button1 and Button2. NewItem reverses that state.
    ''' </summary>
    Private Sub ConnectNewDataBase_1()

        Dim MyConnection As String
        Dim MyErg As Boolean

        If CmbConnection.Text = "" Then 'Verbindungsart wählen
            MsgBox("Bitte Verbindungsart angeben")
            Exit Sub
        End If

        MyConnection = MyDataBaseConnection(CmbConnection.SelectedIndex)
        If MyConnection = "" Then 'Gültige Daten?
            MsgBox("Bitte gültige Daten abgeben")
            Exit Sub
        End If
        ' Button2 stays disabled unless both the test and the table listing succeed.
        Button2.Enabled = False
        Select Case CmbConnection.SelectedIndex
            Case 1
                ' Index 1 is tested through the ODBC helper, and every other index through
                ' TestConnection.
                MyErg = TestConnectionODBC(MyConnection)
            Case Else
                MyErg = TestConnection(MyConnection)
        End Select

        If MyErg Then ' Connect herstellen
            Select Case CmbConnection.SelectedIndex
                Case 0 'SQL_Connection
                    MyErg = List_Schemas(ComboTabelle, MyConnection)
                Case 1 'ODBC Connection
                    ' For ODBC, RadioButton1 chooses between listing tables and listing views.
                    If RadioButton1.Checked Then
                        MyErg = List_TablesODBC(ComboTabelle, MyConnection)
                    Else
                        MyErg = List_ViewsODBC(ComboTabelle, MyConnection)
                    End If
                Case 2 'ACCESS Connection
                    MyErg = List_AccessTables(ComboTabelle, MyConnection)
            End Select
            If MyErg Then
                Button1.Enabled = False
                If ComboTabelle.Items.Count > 0 Then ComboTabelle.SelectedIndex = 0
                Button2.Enabled = True
                CmbConnection.Enabled = False
            End If
        End If

    End Sub


    ''' <summary>
    ''' Maps a connection-type index to a connection string built from the form's text boxes, and
    ''' returns an empty string for an index without a case. Compared with the call in
    ''' CreateSyncConnectionStrg, the SQL arguments are server, database, port, user and password,
    ''' in that order.
    ''' </summary>
    Private Function MyDataBaseConnection(ByVal MyValue As Integer) As String

        Dim Direkt As Boolean
        Dim MyConn As String = ""

        'Authentifizierung mit
        If CheckBox1.Checked Then
            Direkt = False
        Else
            Direkt = True
        End If
        Select Case MyValue
            Case 0 'SQL_Connection                    
                MyConn = CreateConnenctionSQL(TextBox1.Text, TextBox5.Text, TextBox2.Text, TextBox4.Text, TextBox3.Text, Direkt)
            Case 1 'ODBC-Connection
                MyConn = CreateConnenctionODBC(TextBox15.Text, TextBox16.Text, TextBox17.Text)
            Case 2 'ACCESS Connection
                MyConn = CreateConnenctionAccess(Label22.Text, TextBox7.Text)
        End Select

        Return MyConn

    End Function

    ''' <summary>
    ''' Returns the form to its pre-connect state. It clears every mapping and table combo,
    ''' re-enables the connection type, and sets Button1 on and Button2 off, the inverse of a
    ''' successful ConnectNewDataBase_1.
    ''' </summary>
    Private Sub NewItem()

        ComboBox1.Items.Clear()
        ComboBox2.Items.Clear()
        ComboBox3.Items.Clear()
        ComboBox4.Items.Clear()
        ComboBox5.Items.Clear()
        ComboBox6.Items.Clear()
        ComboBox7.Items.Clear()
        ComboBox8.Items.Clear()
        ComboBox9.Items.Clear()
        ComboBox10.Items.Clear()
        ComboBox11.Items.Clear()
        ComboBox12.Items.Clear()
        ComboBox13.Items.Clear()
        ComboSortField.Items.Clear()
        ComboIDField.Items.Clear()
        ComboSortField.Items.Clear()


        ComboTabelle.Items.Clear()
        TextBox14.Text = ""
        CmbConnection.Enabled = True
        LblDataBaseNumer.Text = ""

        'neuanlauf
        Button1.Enabled = True
        Button2.Enabled = False


    End Sub

    ''' <summary>
    ''' Fills the thirteen mapping combos plus the ID and sort combos with the column names of an
    ''' OLE DB table. It returns True only if the reader completes. Each combo gets the "Bitte
    ''' wählen" placeholder at index 0, so column n lands at index n+1. For example, columns ID and
    ''' Name give "Bitte wählen", "ID", "Name", and choosing Name means index 2.
    ''' </summary>
    Private Function List_Felder_1(ByVal ConnectionStrg As String, ByVal Tabelle As String) As Boolean

        Dim myOleDbConnection As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand

        Dim sRet As String
        List_Felder_1 = False

        ComboBox1.Items.Clear()
        ComboBox2.Items.Clear()
        ComboBox3.Items.Clear()
        ComboBox4.Items.Clear()
        ComboBox5.Items.Clear()
        ComboBox6.Items.Clear()
        ComboBox7.Items.Clear()
        ComboBox8.Items.Clear()
        ComboBox9.Items.Clear()
        ComboBox10.Items.Clear()
        ComboBox11.Items.Clear()
        ComboBox12.Items.Clear()
        ComboBox13.Items.Clear()
        ComboIDField.Items.Clear()
        ComboSortField.Items.Clear()

        'Defaulteinträge!
        ComboBox1.Items.Add("Bitte wählen")
        ComboBox2.Items.Add("Bitte wählen")
        ComboBox3.Items.Add("Bitte wählen")
        ComboBox4.Items.Add("Bitte wählen")
        ComboBox5.Items.Add("Bitte wählen")
        ComboBox6.Items.Add("Bitte wählen")
        ComboBox7.Items.Add("Bitte wählen")
        ComboBox8.Items.Add("Bitte wählen")
        ComboBox9.Items.Add("Bitte wählen")
        ComboBox10.Items.Add("Bitte wählen")
        ComboBox11.Items.Add("Bitte wählen")
        ComboBox12.Items.Add("Bitte wählen")
        ComboBox13.Items.Add("Bitte wählen")
        ComboIDField.Items.Add("Bitte wählen")
        ComboSortField.Items.Add("Bitte wählen")

        myOleDbConnection.ConnectionString = ConnectionStrg

        myOleDbCommand.Connection = myOleDbConnection
        ' Only column names are needed, so one row is enough. GetName still returns the names when
        ' the table is empty.
        Dim strSQL As String = "SELECT Top 1 * FROM " & Tabelle

        myOleDbCommand.CommandText = strSQL

        Try
            myOleDbConnection.Open()
            Try
                Dim myOleDbDataReader As OleDbDataReader = myOleDbCommand.ExecuteReader()
                For I As Integer = 0 To myOleDbDataReader.FieldCount - 1
                    sRet = (myOleDbDataReader.GetName(I))
                    ComboBox1.Items.Add(sRet)
                    ComboBox2.Items.Add(sRet)
                    ComboBox3.Items.Add(sRet)
                    ComboBox4.Items.Add(sRet)
                    ComboBox5.Items.Add(sRet)
                    ComboBox6.Items.Add(sRet)
                    ComboBox7.Items.Add(sRet)
                    ComboBox8.Items.Add(sRet)
                    ComboBox9.Items.Add(sRet)
                    ComboBox10.Items.Add(sRet)
                    ComboBox11.Items.Add(sRet)
                    ComboBox12.Items.Add(sRet)
                    ComboBox13.Items.Add(sRet)
                    ComboIDField.Items.Add(sRet)
                    ComboSortField.Items.Add(sRet)
                Next
                myOleDbDataReader.Close()
                ' Only the thirteen mapping combos are reset to the placeholder here. The ID and
                ' sort combos keep no selection.
                Me.ComboBox1.SelectedIndex = 0
                Me.ComboBox2.SelectedIndex = 0
                Me.ComboBox3.SelectedIndex = 0
                Me.ComboBox4.SelectedIndex = 0
                Me.ComboBox5.SelectedIndex = 0
                Me.ComboBox6.SelectedIndex = 0
                Me.ComboBox7.SelectedIndex = 0
                Me.ComboBox8.SelectedIndex = 0
                Me.ComboBox9.SelectedIndex = 0
                Me.ComboBox10.SelectedIndex = 0
                Me.ComboBox11.SelectedIndex = 0
                Me.ComboBox12.SelectedIndex = 0
                Me.ComboBox13.SelectedIndex = 0

                List_Felder_1 = True
            Catch ex As Exception
                ' The last frame of the exception's trace is used for the method, file and line
                ' reported. In the IDE this is shown in a message box. Otherwise it goes to the
                ' error log, and the function returns False.
                Dim myErr As StackTrace = New StackTrace(ex, True)
                Dim LineNumber As Integer = myErr.GetFrame(myErr.FrameCount - 1).GetFileLineNumber()
                Dim ErrMethode As String = myErr.GetFrame(myErr.FrameCount - 1).GetMethod().Name()
                Dim FileName As String = myErr.GetFrame(myErr.FrameCount - 1).GetFileName()

                If IsExecutedInIDE() Then
                    MessageBox.Show("Fehler in " & ExtractFileName(FileName) & vbCrLf & "Methode: " & ErrMethode & vbCrLf & "Zeile " & LineNumber & vbCrLf & "Meldung:" & ex.Message, PKtName, MessageBoxButtons.OK)
                Else
                    WriteErrorLogFile(ErrMethode, ExtractFileName(FileName), LineNumber, ex.Message)
                End If
            End Try
            ' Reached after the inner handler as well, so the connection is closed whether or not
            ' reading the columns failed.
            myOleDbConnection.Close()
        Catch ex As Exception
            ' Catches failures from Open, such as a bad connection string or an unreachable
            ' source, and reports them the same way as the inner handler.
            Dim myErr As StackTrace = New StackTrace(ex, True)
            Dim LineNumber As Integer = myErr.GetFrame(myErr.FrameCount - 1).GetFileLineNumber()
            Dim ErrMethode As String = myErr.GetFrame(myErr.FrameCount - 1).GetMethod().Name()
            Dim FileName As String = myErr.GetFrame(myErr.FrameCount - 1).GetFileName()

            If IsExecutedInIDE() Then
                MessageBox.Show("Fehler in " & ExtractFileName(FileName) & vbCrLf & "Methode: " & ErrMethode & vbCrLf & "Zeile " & LineNumber & vbCrLf & "Meldung:" & ex.Message, PKtName, MessageBoxButtons.OK)
            Else
                WriteErrorLogFile(ErrMethode, ExtractFileName(FileName), LineNumber, ex.Message)
            End If
        End Try


    End Function

    ''' <summary>
    ''' Does the same column listing as List_Felder_1 but over ODBC, and can qualify the table with
    ''' an owner name. It fills the same combos with the same placeholder-first layout and returns
    ''' True only when the reader completes.
    ''' </summary>
    Private Function List_FelderODBC(ByVal ConnectionStrg As String, ByVal Tabelle As String, ByVal TUserName As String) As Boolean

        Dim myOleDbConnection As New OdbcConnection
        Dim myOleDbCommand As New OdbcCommand

        Dim sRet As String
        Dim MySelect As String
        List_FelderODBC = False

        ComboBox1.Items.Clear()
        ComboBox2.Items.Clear()
        ComboBox3.Items.Clear()
        ComboBox4.Items.Clear()
        ComboBox5.Items.Clear()
        ComboBox6.Items.Clear()
        ComboBox7.Items.Clear()
        ComboBox8.Items.Clear()
        ComboBox9.Items.Clear()
        ComboBox10.Items.Clear()
        ComboBox11.Items.Clear()
        ComboBox12.Items.Clear()
        ComboBox13.Items.Clear()
        ComboIDField.Items.Clear()
        ComboSortField.Items.Clear()

        'Defaulteinträge!
        ComboBox1.Items.Add("Bitte wählen")
        ComboBox2.Items.Add("Bitte wählen")
        ComboBox3.Items.Add("Bitte wählen")
        ComboBox4.Items.Add("Bitte wählen")
        ComboBox5.Items.Add("Bitte wählen")
        ComboBox6.Items.Add("Bitte wählen")
        ComboBox7.Items.Add("Bitte wählen")
        ComboBox8.Items.Add("Bitte wählen")
        ComboBox9.Items.Add("Bitte wählen")
        ComboBox10.Items.Add("Bitte wählen")
        ComboBox11.Items.Add("Bitte wählen")
        ComboBox12.Items.Add("Bitte wählen")
        ComboBox13.Items.Add("Bitte wählen")
        ComboIDField.Items.Add("Bitte wählen")
        ComboSortField.Items.Add("Bitte wählen")

        myOleDbConnection.ConnectionString = ConnectionStrg
        myOleDbCommand.Connection = myOleDbConnection

        ' A table owner qualifies the table, as the sync reads it.
        If TUserName <> "" Then
            ' For example, owner "dbo" and table "Kunden" give "SELECT * FROM dbo.Kunden". Column
            ' names are read from the reader's schema, not from any rows.
            MySelect = "SELECT * FROM " & TUserName & "." & Tabelle
        Else
            MySelect = "SELECT * FROM " & Tabelle
        End If

        myOleDbCommand.CommandText = MySelect

        Try
            myOleDbConnection.Open()
            Try
                Dim myOleDbDataReader As OdbcDataReader = myOleDbCommand.ExecuteReader()
                For I As Integer = 0 To myOleDbDataReader.FieldCount - 1
                    sRet = (myOleDbDataReader.GetName(I))
                    ComboBox1.Items.Add(sRet)
                    ComboBox2.Items.Add(sRet)
                    ComboBox3.Items.Add(sRet)
                    ComboBox4.Items.Add(sRet)
                    ComboBox5.Items.Add(sRet)
                    ComboBox6.Items.Add(sRet)
                    ComboBox7.Items.Add(sRet)
                    ComboBox8.Items.Add(sRet)
                    ComboBox9.Items.Add(sRet)
                    ComboBox10.Items.Add(sRet)
                    ComboBox11.Items.Add(sRet)
                    ComboBox12.Items.Add(sRet)
                    ComboBox13.Items.Add(sRet)
                    ComboIDField.Items.Add(sRet)
                    ComboSortField.Items.Add(sRet)
                Next
                myOleDbDataReader.Close()
                Me.ComboBox1.SelectedIndex = 0
                Me.ComboBox2.SelectedIndex = 0
                Me.ComboBox3.SelectedIndex = 0
                Me.ComboBox4.SelectedIndex = 0
                Me.ComboBox5.SelectedIndex = 0
                Me.ComboBox6.SelectedIndex = 0
                Me.ComboBox7.SelectedIndex = 0
                Me.ComboBox8.SelectedIndex = 0
                Me.ComboBox9.SelectedIndex = 0
                Me.ComboBox10.SelectedIndex = 0
                Me.ComboBox11.SelectedIndex = 0
                Me.ComboBox12.SelectedIndex = 0
                Me.ComboBox13.SelectedIndex = 0
                List_FelderODBC = True
            Catch ex As Exception
                Dim myErr As StackTrace = New StackTrace(ex, True)
                Dim LineNumber As Integer = myErr.GetFrame(myErr.FrameCount - 1).GetFileLineNumber()
                Dim ErrMethode As String = myErr.GetFrame(myErr.FrameCount - 1).GetMethod().Name()
                Dim FileName As String = myErr.GetFrame(myErr.FrameCount - 1).GetFileName()

                If IsExecutedInIDE() Then
                    MessageBox.Show("Fehler in " & ExtractFileName(FileName) & vbCrLf & "Methode: " & ErrMethode & vbCrLf & "Zeile " & LineNumber & vbCrLf & "Meldung:" & ex.Message, PKtName, MessageBoxButtons.OK)
                Else
                    WriteErrorLogFile(ErrMethode, ExtractFileName(FileName), LineNumber, ex.Message)
                End If
            End Try

            ' Closes the connection after the inner block, whether it succeeded or was handled.
            myOleDbConnection.Close()
        Catch ex As Exception
            Dim myErr As StackTrace = New StackTrace(ex, True)
            Dim LineNumber As Integer = myErr.GetFrame(myErr.FrameCount - 1).GetFileLineNumber()
            Dim ErrMethode As String = myErr.GetFrame(myErr.FrameCount - 1).GetMethod().Name()
            Dim FileName As String = myErr.GetFrame(myErr.FrameCount - 1).GetFileName()

            If IsExecutedInIDE() Then
                MessageBox.Show("Fehler in " & ExtractFileName(FileName) & vbCrLf & "Methode: " & ErrMethode & vbCrLf & "Zeile " & LineNumber & vbCrLf & "Meldung:" & ex.Message, PKtName, MessageBoxButtons.OK)
            Else
                WriteErrorLogFile(ErrMethode, ExtractFileName(FileName), LineNumber, ex.Message)
            End If
        End Try

    End Function


    ''' <summary>
    ''' Returns True when none of the thirteen mapping combos has a real column chosen, meaning each
    ''' sits on the placeholder (index 0) or has no selection (-1). The ID and sort combos are not
    ''' checked. For example, if only ComboBox7 is at index 3, the result is False.
    ''' </summary>
    Private Function KeinVerknüpfung_1() As Boolean

        Dim Leer As Boolean = True
        If ComboBox1.SelectedIndex > 0 Then Leer = False
        If ComboBox2.SelectedIndex > 0 Then Leer = False
        If ComboBox3.SelectedIndex > 0 Then Leer = False
        If ComboBox4.SelectedIndex > 0 Then Leer = False
        If ComboBox5.SelectedIndex > 0 Then Leer = False
        If ComboBox6.SelectedIndex > 0 Then Leer = False
        If ComboBox7.SelectedIndex > 0 Then Leer = False
        If ComboBox8.SelectedIndex > 0 Then Leer = False
        If ComboBox9.SelectedIndex > 0 Then Leer = False
        If ComboBox10.SelectedIndex > 0 Then Leer = False
        If ComboBox11.SelectedIndex > 0 Then Leer = False
        If ComboBox12.SelectedIndex > 0 Then Leer = False
        If ComboBox13.SelectedIndex > 0 Then Leer = False

        KeinVerknüpfung_1 = Leer

    End Function

End Class
