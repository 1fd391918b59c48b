' Main-form setup and source-database connection: on load the form reads its settings from
' system.ini in the startup folder, checks the stored license key, prepares the sync database,
' restores its window position and decides between a visible window and the tray icon. The user
' then picks a connection type, and ConnectNewDataBase tests it and lists schemas, tables or views
' into ComboTabelle. List_Felder fills the thirteen mapping combos and the ID and sort combos with
' a table's column names, and KeinVerknüpfung reports whether any of them is mapped. ControlValue
' switches all these editing controls together. Form1_Load must set the INI file names before its
' first Get_InI call, because every later setting is read through them.
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Reflection
Imports SKGL
Imports System.Runtime.InteropServices

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds a connection string for the chosen connection type, tests it and fills ComboTabelle
    ''' from it. Index 1 goes through the ODBC test and ODBC listing. Every other index uses
    ''' TestConnection. Listing uses schemas for index 0 and Access tables for index 2. On any
    ''' failure the method leaves the form open for another try, except that Button2 stays disabled.
    ''' </summary>
    Private Sub ConnectNewDataBase()
        Dim MyConnection As String
        Dim Bresult As Boolean

        If CmbConnection.Text = "" Then
            MsgBox("Bitte Verbindungsart angeben")
            Exit Sub
        End If

        ' The connection string comes from the selected index, so the index must already be valid
        ' here. An empty result means the user's input was incomplete, and nothing is tested.
        MyConnection = MyDataBaseConnection(CmbConnection.SelectedIndex)

        If MyConnection = "" Then
            MsgBox("Bitte gültige Daten abgeben")
            Exit Sub
        End If
        ' Button2 is disabled before the test and is enabled again only when both the test and the
        ' listing succeed.
        Button2.Enabled = False
        Select Case CmbConnection.SelectedIndex
            Case 1
                Bresult = mdlDatabase.TestConnectionODBC(MyConnection)
            Case Else
                Bresult = mdlDatabase.TestConnection(MyConnection)
        End Select

        If Bresult = True Then
            Select Case CmbConnection.SelectedIndex
                Case 0
                    Bresult = List_Schemas(ComboTabelle, MyConnection)
                Case 1
                    ' RadioButton1 chooses between listing ODBC tables and ODBC views into the
                    ' same combo.
                    If RadioButton1.Checked Then
                        Bresult = List_TablesODBC(ComboTabelle, MyConnection)
                    Else
                        Bresult = List_ViewsODBC(ComboTabelle, MyConnection)
                    End If
                Case 2
                    Bresult = List_AccessTables(ComboTabelle, MyConnection)
            End Select

            If Bresult = True Then
                Button1.Enabled = False
                ' A driver may return no tables. Setting SelectedIndex to 0 on an empty combo
                ' would throw, so the combo is left without a selection.
                If ComboTabelle.Items.Count > 0 Then
                    ComboTabelle.SelectedIndex = 0
                End If
                Button2.Enabled = True
                ' The connection type is locked once the listing has succeeded, so the listed
                ' names stay tied to the connection that produced them.
                CmbConnection.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enables or disables every mapping combo, the text fields, the table and field combos,
    ''' Button1 and three menu items in one step, according to MyOn. When switching off, Button3
    ''' follows the same rule as LblDataBaseNumer_TextChanged.
    ''' </summary>
    Private Sub ControlValue(MyOn As Boolean)
        ComboBox1.Enabled = MyOn
        ComboBox2.Enabled = MyOn
        ComboBox3.Enabled = MyOn
        ComboBox4.Enabled = MyOn
        ComboBox5.Enabled = MyOn
        ComboBox6.Enabled = MyOn
        ComboBox7.Enabled = MyOn
        ComboBox7.Enabled = MyOn
        ComboBox8.Enabled = MyOn
        ComboBox9.Enabled = MyOn
        ComboBox10.Enabled = MyOn
        ComboBox11.Enabled = MyOn
        ComboBox12.Enabled = MyOn
        ComboBox13.Enabled = MyOn
        TextExt1.Enabled = MyOn
        TextExt2.Enabled = MyOn
        TextExt3.Enabled = MyOn
        TextExt4.Enabled = MyOn
        TextExt5.Enabled = MyOn
        TextExt6.Enabled = MyOn
        TextExt7.Enabled = MyOn
        TextExt8.Enabled = MyOn
        TextExt9.Enabled = MyOn
        TextExt10.Enabled = MyOn
        TextExt11.Enabled = MyOn
        TextExt12.Enabled = MyOn
        TextExt13.Enabled = MyOn
        ComboTabelle.Enabled = MyOn
        ComboIDField.Enabled = MyOn
        ComboSortField.Enabled = MyOn
        ComboZielTables.Enabled = MyOn
        Button1.Enabled = MyOn

        If MyOn = True Then
            Button2.Enabled = False
        Else
            ' Val of an empty or non-numeric label is 0, so Button3 stays off until a database
            ' number such as "2" is shown.
            If Val(LblDataBaseNumer.Text) > 0 Then
                Button3.Enabled = True
            Else
                Button3.Enabled = False
            End If
        End If
        Button2.Enabled = MyOn
        SettingsToolStripMenuItem.Enabled = MyOn
        NeuToolStripMenuItem1.Enabled = MyOn
        DatabasesToolStripMenuItem.Enabled = MyOn
    End Sub

    ''' <summary>
    ''' Handles a click on an entry in the Databases menu. It closes the drop-down and repaints
    ''' first, then resolves the entry's text to a database number and loads that database's
    ''' settings.
    ''' </summary>
    Private Sub DatabasesToolStripMenuItem_DropDownItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles DatabasesToolStripMenuItem.DropDownItemClicked
        Dim Dbnum As Integer

        DatabasesToolStripMenuItem.HideDropDown()
        Refresh()

        System.Windows.Forms.Application.DoEvents() 'Workaround, da die win7-Menüs nicht korrekt mit den flat appereance eingefärbt werden, und dort interne Textfelder stehen bleiben
        System.Windows.Forms.Application.DoEvents() ''Workaround, da die win7-Menüs nicht korrekt mit den flat appereance eingefärbt werden, und dort interne Textfelder stehen bleiben

        ' The clicked item's caption is the lookup key, so menu captions must match the names that
        ' SearchDataBase knows.
        Dbnum = SearchDataBase(e.ClickedItem.Text)
        Load_Settings(Dbnum)
    End Sub

    ''' <summary>
    ''' Runs the whole startup while the window is hidden. In order it sets file paths, checks the
    ''' license, seeds missing INI defaults, restores the position, loads the database list, handles
    ''' command-line options, prepares the sync database, reads the phone-number options and finally
    ''' shows the form or sends it to the tray.
    ''' </summary>
    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Dim ScreenWidth As Integer = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
        Dim ScreenHeight As Integer = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height

        Dim ConnectionStrg As String
        Dim Bresult As Boolean
        Dim SyncerConnectionStrg As String
        Dim ErrorCode As Boolean
        Dim StartPath As String

        ' The form stays hidden during setup. Whether it becomes visible is decided only at the
        ' end of this method.
        Me.Hide()
        NotifyIcon1.Visible = False

        PKtName = "PelsaRix"

        Me.Text = PKtName & " " & GetProgramVersion()
        Label36.Text = Me.Text

        ' The validation phrase is built from the serial of drive C:, so a key validates only
        ' against that drive.
        HDDSerial = GetDriveSerialNumber("c:")
        secretPhase = "NTS-" & HDDSerial

        StartPath = System.Windows.Forms.Application.StartupPath

        ' The user INI, the main INI and the master INI all resolve to the same system.ini next to
        ' the executable.
        IniFileNameUser = AddBackslash(StartPath, "\") & "system.ini"
        IniFileName = AddBackslash(StartPath, "\") & "system.ini"
        MasterIniFileName = AddBackslash(StartPath, "\") & "system.ini"

        LogFileName = AddBackslash(StartPath, "\") & "error.txt"
        SystemLogFileName = AddBackslash(StartPath, "\") & "logging.txt"

        ' pelsarix.mdb is searched in the program folder, Documents\PelsaRix and
        ' CommonProgramFiles\PelsaRix; the first one found is the default sync database.
        DatabaseName = Search_Internal_AccessDB()

        ' The stored key is read from the section named after the program, under "Seriennummer". A
        ' missing key falls back to an empty string and takes the trial branch.
        ConnectionStrg = Get_InI(PKtName, "Seriennummer", "")

        Dim validate As New SKGL.Validate With {
                .secretPhase = secretPhase,
                .Key = ConnectionStrg
            }

        ' Trial set here later hides the settings menu and Button4, and it stops the service from
        ' starting automatically.
        If validate.IsValid Then
            Trial = False
            Me.Text = PKtName
            ToolStripStatusLabel5.Text = ConnectionStrg
            SeriennummerAnfordernToolStripMenuItem.Visible = False
            SeriennummerEingebenToolStripMenuItem.Visible = False
        Else
            Me.Text = Me.Text & " (Trial)"
            Trial = True
            ToolStripStatusLabel5.Text = "Unregistriert"
        End If

        ToolStripProgressBar1.Value = ToolStripProgressBar1.Minimum

        ' On the first run the sync database found above and the target type Access (Typ 0) are
        ' written, so that CreateSyncConnectionStrg finds them.
        If Get_InI("Settings", "Datenbank", "") = "" Then
            Write_INI("Settings", "Datenbank", DatabaseName)
        End If
        If Get_InI("Settings", "Typ", "") = "" Then
            Write_INI("Settings", "Typ", "0")
        End If

        ' Clearing the label raises TextChanged, and Val("") is 0, so Button3 starts disabled.
        LblDataBaseNumer.Text = ""
        Label20.Visible = False
        Label21.Visible = False

        ToolStripStatusLabel1.Text = "Neu"
        ToolStripStatusLabel2.Text = "0"
        ToolStripStatusLabel3.Text = "Update"
        ToolStripStatusLabel4.Text = "0"

        ' The saved position is used only when both Left and Top are below the primary screen's
        ' width and height. Otherwise the form is centred. For example, Left 2000 on a screen 1920
        ' pixels wide leads to a centred form. A value that is missing or not numeric reads as 0.
        If Get_InI(Me.Name, "Left", "") = "" Then
            Me.StartPosition = FormStartPosition.CenterScreen
        Else
            Me.StartPosition = FormStartPosition.Manual
            If Val(Get_InI(Me.Name, "Left", "")) < ScreenWidth And Val(Get_InI(Me.Name, "Top", "")) < ScreenHeight Then
                Me.Location = New Point(CInt(Val(Get_InI(Me.Name, "Left", ""))), CInt(Val(Get_InI(Me.Name, "Top", ""))))
            Else
                Me.StartPosition = FormStartPosition.CenterScreen
            End If
        End If

        ' These captions set the indexes that ConnectNewDataBase relies on: index 0 is SQL-Server
        ' and index 1 is ODBC.
        CmbConnection.Items.Add("SQL-Server")
        CmbConnection.Items.Add("ODBC-Verbindung")

        LoadDataBases()

        ' Command-line options are handled after the database list is loaded and before the
        ' interval, timer and minimize settings are read below.
        CommandLineParameter()

        If Get_InI("Settings", "InterVal", "") = "" Then
            Write_INI("Settings", "InterVal", "15")
        End If

        ' The interval defaults to 15 and is kept at no less than 5, and a corrected value is
        ' written back. For example, "2" or non-numeric text (Val gives 0) both become 5.
        MyInterVal = CInt(Val(Get_InI("Settings", "InterVal", "15")))
        If MyInterVal < 5 Then
            MyInterVal = 5
            Write_INI("Settings", "InterVal", "5")
        End If

        ' ErrorCode records a failed sync connection. At the end it forces the window to be shown
        ' even when a minimized start was requested.
        SyncerConnectionStrg = CreateSyncConnectionStrg()
        Bresult = TestConnection(SyncerConnectionStrg)
        If Bresult = False Then
            ErrorCode = True
        Else
            ' Missing tables are created. UpdateDataBase runs only if Bresult is still True, which
            ' is the successful connection test when both tables exist, or else the result of the
            ' last create call.
            If DbTableExists("DalmetroKontakte", SyncerConnectionStrg) = False Then
                Bresult = CreateDalmetroDataTable(SyncerConnectionStrg)
            End If

            If DbTableExists("LastSync", SyncerConnectionStrg) = False Then
                Bresult = CreateLastSyncTable(SyncerConnectionStrg)
            End If

            If Bresult = True Then
                UpdateDataBase()
            End If
        End If

        CmbConnection.SelectedIndex = 0

        'Zieltabellen einlesen
        If SyncerConnectionStrg <> "" Then
            List_DalmetroTables(ComboZielTables, SyncerConnectionStrg)
        End If

        ' Any stored value other than "1" counts as off and is rewritten as "0", so the INI always
        ' holds a clean 0 or 1.
        If Get_InI("Settings", "FormatTelefonNummmern", "0") = "1" Then
            FormatiereTelefonnummern = True
            Write_INI("Settings", "FormatTelefonNummmern", "1")
        Else
            FormatiereTelefonnummern = False
            Write_INI("Settings", "FormatTelefonNummmern", "0")
        End If

        If Get_InI("Settings", "RemoveOnlyText", "0") = "1" Then
            RemoveOnlyText = True
            Write_INI("Settings", "RemoveOnlyText", "1")
        Else
            RemoveOnlyText = False
            Write_INI("Settings", "RemoveOnlyText", "0")
        End If

        ' A non-empty stored format replaces the current value. Otherwise TelefonnummernFormat
        ' keeps what it already holds. Either way the value in effect is written back.
        If Get_InI("Settings", "TelefonnummernFormat", "I (V) N") <> "" Then
            TelefonnummernFormat = Get_InI("Settings", "TelefonnummernFormat", "I (V) N")
        End If
        Write_INI("Settings", "TelefonnummernFormat", TelefonnummernFormat)

        If Trial = True Then
            SettingsToolStripMenuItem.Visible = False
            Button4.Visible = False
        Else
            SettingsToolStripMenuItem.Visible = True
            Button4.Visible = True
        End If

        ' SVorwahlenExist is only ever set to True here, and only when the check connection exists
        ' and contains the sVorwahlen table.
        MyVorwahlDatabaseConnect = mdlDatabase.Create_Prüf_Connection()
        If MyVorwahlDatabaseConnect <> "" Then
            If DbTableExists("sVorwahlen", MyVorwahlDatabaseConnect) = True Then
                SVorwahlenExist = True
            End If
        End If

        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True) ' Als Testlösung, da er rumzickt

        BtnMinimized.FlatAppearance.MouseOverBackColor = Panel1.BackColor 'Die Buttons müssen mit dem Elternobjekt gleichfarbig sein zum transparent darstellen
        BtnClose.FlatAppearance.MouseOverBackColor = Panel1.BackColor 'Die Buttons müssen mit dem Elternobjekt gleichfarbig sein zum transparent darstellen

        ' The service starts automatically through the start flag or the INI setting
        ' StarteTimer=1, but never in trial mode.
        If (StartTimerOnStart Or Get_InI("Settings", "StarteTimer", "0") = "1") And Trial = False Then
            Starte_Dienst()
        End If

        NotifyIcon1.BalloonTipText = "Tool Tip Text für " & PKtName
        NotifyIcon1.Text = PKtName

        ' Starting minimized puts the program in the tray only when the sync connection worked.
        ' After a connection error the window is shown so the problem is visible.
        If StartMinimized Or Get_InI("Settings", "Minimized", "0") = "1" Then
            If ErrorCode Then
                NotifyIcon1.Visible = False
                Me.Show()
            Else
                ' The taskbar entry is left as it is: the hidden window has none, and under Mono
                ' changing ShowInTaskbar here re-creates the window while it is being shown, which
                ' hangs the start or leaves a second, empty window on the screen.
                NotifyIcon1.Visible = True
                Me.WindowState = FormWindowState.Minimized
                Me.Hide()
            End If
        Else
            NotifyIcon1.Visible = False
            Me.Show()
        End If
    End Sub

    ''' <summary>
    ''' Minimizing hides the window and shows the tray icon instead. Any other state lays the menu
    ''' strip out under Panel1 at full form width, with PictureBox1 directly below it.
    ''' </summary>
    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Try
            If Me.WindowState = FormWindowState.Minimized Then
                Me.Visible = False

                NotifyIcon1.Visible = True
            Else
                MenuStrip1.Width = Me.Width
                MenuStrip1.Top = Panel1.Height
                PictureBox1.Top = MenuStrip1.Top + MenuStrip1.Height
            End If
        Catch ex As Exception
            ' The last frame of the exception's trace is the method that caught it. File and line
            ' are available only with debug information.
            Dim st As StackTrace = New StackTrace(ex, True)
            Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
            Dim line As Integer = sf.GetFileLineNumber()
            Dim Methode As String = sf.GetMethod().Name
            Dim DateiName As String = sf.GetFileName

            ' Errors are shown in a message box when running in the IDE and are otherwise written
            ' to error.txt through WriteErrorLogFile.
            If IsExecutedInIDE() Then
                MessageBox.Show("Fehler in " & ExtractFileName(DateiName) & vbNewLine & "Methode: " & Methode & vbNewLine & "Zeile " & line & vbNewLine & "Meldung:" & ex.Message, PKtName, MessageBoxButtons.OK)
            Else
                WriteErrorLogFile(Methode, ExtractFileName(DateiName), CStr(line), ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads the thirteen mapped column names for section "Database" &amp; DataBaseNumber into Ext1
    ''' to Ext13, in the same order as the text fields. Each non-empty name gets one trailing space:
    ''' for example, Firma = "Kunde" gives Ext1 = "Kunde ". A missing entry stays empty.
    ''' </summary>
    Private Sub GetExtension(DataBaseNumber As Integer)

        Ext1 = Get_InI("Database" & DataBaseNumber, "Firma", "")
        If Ext1 <> "" Then Ext1 = Ext1 & " "

        Ext2 = Get_InI("Database" & DataBaseNumber, "Nachname", "")
        If Ext2 <> "" Then Ext2 = Ext2 & " "

        Ext3 = Get_InI("Database" & DataBaseNumber, "Vorname", "")
        If Ext3 <> "" Then Ext3 = Ext3 & " "

        Ext4 = Get_InI("Database" & DataBaseNumber, "TelefonPrivat", "")
        If Ext4 <> "" Then Ext4 = Ext4 & " "

        Ext5 = Get_InI("Database" & DataBaseNumber, "TelefonGeschaeft", "")
        If Ext5 <> "" Then Ext5 = Ext5 & " "

        Ext6 = Get_InI("Database" & DataBaseNumber, "Mobilfunk1", "")
        If Ext6 <> "" Then Ext6 = Ext6 & " "

        Ext7 = Get_InI("Database" & DataBaseNumber, "Mobilfunk2", "")
        If Ext7 <> "" Then Ext7 = Ext7 & " "

        Ext8 = Get_InI("Database" & DataBaseNumber, "Strasse", "")
        If Ext8 <> "" Then Ext8 = Ext8 & " "

        Ext9 = Get_InI("Database" & DataBaseNumber, "PLZ", "")
        If Ext9 <> "" Then Ext9 = Ext9 & " "

        Ext10 = Get_InI("Database" & DataBaseNumber, "Ort", "")
        If Ext10 <> "" Then Ext10 = Ext10 & " "

        Ext11 = Get_InI("Database" & DataBaseNumber, "Email", "")
        If Ext11 <> "" Then Ext11 = Ext11 & " "

        Ext12 = Get_InI("Database" & DataBaseNumber, "Extra1", "")
        If Ext12 <> "" Then Ext12 = Ext12 & " "

        Ext13 = Get_InI("Database" & DataBaseNumber, "Extra2", "")
        If Ext13 <> "" Then Ext13 = Ext13 & " "
    End Sub

    Private Sub GroupBox1_Enter(sender As Object, e As EventArgs) Handles GroupBox1.Enter

    End Sub

    ''' <summary>
    ''' Returns True when none of the thirteen mapping combos has a column chosen. Index 0 is the
    ''' "Bitte wählen" placeholder added by List_Felder, and -1 means no selection, so only an index
    ''' above 0 counts as a mapping.
    ''' </summary>
    Private Function KeinVerknüpfung() As Boolean

        KeinVerknüpfung = True
        If ComboBox1.SelectedIndex > 0 Then KeinVerknüpfung = False
        If ComboBox2.SelectedIndex > 0 Then KeinVerknüpfung = False
        If ComboBox3.SelectedIndex > 0 Then KeinVerknüpfung = False
        If ComboBox4.SelectedIndex > 0 Then KeinVerknüpfung = False
        If ComboBox5.SelectedIndex > 0 Then KeinVerknüpfung = False
        If ComboBox6.SelectedIndex > 0 Then KeinVerknüpfung = False
        If ComboBox7.SelectedIndex > 0 Then KeinVerknüpfung = False
        If ComboBox8.SelectedIndex > 0 Then KeinVerknüpfung = False
        If ComboBox9.SelectedIndex > 0 Then KeinVerknüpfung = False
        If ComboBox10.SelectedIndex > 0 Then KeinVerknüpfung = False
        If ComboBox11.SelectedIndex > 0 Then KeinVerknüpfung = False
        If ComboBox12.SelectedIndex > 0 Then KeinVerknüpfung = False
        If ComboBox13.SelectedIndex > 0 Then KeinVerknüpfung = False
    End Function

    Private Sub Label36_Click(sender As Object, e As EventArgs) Handles Label36.Click

    End Sub

    ''' <summary>
    ''' Releases the mouse capture and then sends the form's own window a system command while the
    ''' button is still down, so pressing on the caption label drives the window.
    ''' </summary>
    Private Sub Label36_MouseDown(sender As Object, e As MouseEventArgs) Handles Label36.MouseDown
        ReleaseCapture()
        SendMessage(Handle, &H112, &HF012, 0)
    End Sub

    Private Sub LblDataBaseNumer_TextChanged(sender As Object, e As EventArgs) Handles LblDataBaseNumer.TextChanged
        ' Val reads the leading number, so "" or "0" disable Button3 and "3" enables it.
        If Val(LblDataBaseNumer.Text) > 0 Then
            Button3.Enabled = True
        Else
            Button3.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Fills the thirteen mapping combos plus the ID and sort combos with the column names of
    ''' Tabelle, read through OleDb. Every combo first gets the placeholder, so column i appears at
    ''' index i + 1. The function returns True only when the reader completed.
    ''' </summary>
    Private Function List_Felder(ConnectionStrg As String, Tabelle As String) As Boolean

        Dim DBConnection As New System.Data.OleDb.OleDbConnection
        Dim DBCommand As New System.Data.OleDb.OleDbCommand
        Dim DBReader As System.Data.OleDb.OleDbDataReader
        Dim MyOperation As String
        Dim i As Integer

        List_Felder = False
        ' The combos are cleared before the connection is tried. After a failure they therefore
        ' hold only the placeholder, with no selection made.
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

        DBConnection.ConnectionString = ConnectionStrg
        DBCommand.Connection = DBConnection
        ' Only the field names are needed. Top 1 keeps the query from returning more than one row,
        ' and the row itself is never read.
        MyOperation = "SELECT Top 1 * FROM " & Tabelle

        DBCommand.CommandText = MyOperation

        Try
            DBConnection.Open()
            Try
                DBReader = DBCommand.ExecuteReader

                With DBReader
                    For i = 0 To .FieldCount - 1
                        ComboBox1.Items.Add(.GetName(i))
                        ComboBox2.Items.Add(.GetName(i))
                        ComboBox3.Items.Add(.GetName(i))
                        ComboBox4.Items.Add(.GetName(i))
                        ComboBox5.Items.Add(.GetName(i))
                        ComboBox6.Items.Add(.GetName(i))
                        ComboBox7.Items.Add(.GetName(i))
                        ComboBox8.Items.Add(.GetName(i))
                        ComboBox9.Items.Add(.GetName(i))
                        ComboBox10.Items.Add(.GetName(i))
                        ComboBox11.Items.Add(.GetName(i))
                        ComboBox12.Items.Add(.GetName(i))
                        ComboBox13.Items.Add(.GetName(i))
                        ComboIDField.Items.Add(.GetName(i))
                        ComboSortField.Items.Add(.GetName(i))
                    Next
                End With
                DBReader.Close()

                ' Selecting the placeholder in every combo means KeinVerknüpfung returns True
                ' until the user picks at least one column.
                ComboBox1.SelectedIndex = 0
                ComboBox2.SelectedIndex = 0
                ComboBox3.SelectedIndex = 0
                ComboBox4.SelectedIndex = 0
                ComboBox5.SelectedIndex = 0
                ComboBox6.SelectedIndex = 0
                ComboBox7.SelectedIndex = 0
                ComboBox8.SelectedIndex = 0
                ComboBox9.SelectedIndex = 0
                ComboBox10.SelectedIndex = 0
                ComboBox11.SelectedIndex = 0
                ComboBox12.SelectedIndex = 0
                ComboBox13.SelectedIndex = 0
                ComboIDField.SelectedIndex = 0
                ComboSortField.SelectedIndex = 0

                List_Felder = True

            Catch ex As Exception
                Dim st As StackTrace = New StackTrace(ex, True)
                Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
                Dim line As Integer = sf.GetFileLineNumber()
                Dim Methode As String = sf.GetMethod().Name
                Dim DateiName As String = sf.GetFileName

                If IsExecutedInIDE() Then
                    MessageBox.Show("Fehler in " & ExtractFileName(DateiName) & vbNewLine & "Methode: " & Methode & vbNewLine & "Zeile " & line & vbNewLine & "Meldung:" & ex.Message, PKtName, MessageBoxButtons.OK)
                Else
                    WriteErrorLogFile(Methode, ExtractFileName(DateiName), CStr(line), ex.Message)
                End If
            End Try

            DBConnection.Close()
        Catch ex As Exception
            Dim st As StackTrace = New StackTrace(ex, True)
            Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
            Dim line As Integer = sf.GetFileLineNumber()
            Dim Methode As String = sf.GetMethod().Name
            Dim DateiName As String = sf.GetFileName

            If IsExecutedInIDE() Then
                MessageBox.Show("Fehler in " & ExtractFileName(DateiName) & vbNewLine & "Methode: " & Methode & vbNewLine & "Zeile " & line & vbNewLine & "Meldung:" & ex.Message, PKtName, MessageBoxButtons.OK)
            Else
                WriteErrorLogFile(Methode, ExtractFileName(DateiName), CStr(line), ex.Message)
            End If
        End Try

    End Function
End Class
