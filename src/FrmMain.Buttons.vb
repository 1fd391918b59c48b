' Runs the main window of a database sync tool, coordinating a background timer loop with manual
' one-off syncs. The BackgroundWorker loop calls RunProcess repeatedly, counts iterations and,
' each time the count reaches InterVal*60, calls SyncMyDataBases. ProgressChanged turns that count
' into a remaining-seconds label. Button2 validates the input panel chosen by CmbConnection (index
' 0, 1 or 2) and writes a numbered "Database<n>" INI section with connection, table and field
' mapping. Button3 runs a sync for the section number shown in LblDataBaseNumer. ThreadIsRunning
' is shared by Starte_Dienst, the worker handlers and CloseMyApplication, which refuses to exit
' while it or Running is set.
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

#Region "Declarations"
    ''' <summary>
    ''' Set to False when Button3 starts a manual sync and to True when Button3 is clicked while its
    ''' caption reads "Stop Sync"; this file only writes it.
    ''' </summary>
    Private CancelRunning As Boolean = False
#End Region

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.ControlBox = False
        ' With ControlBox off, the title bar has no system buttons, so closing and minimizing go
        ' through BtnClose and BtnMinimized.
        Me.DoubleBuffered = True
        ' Limits a maximized window to the primary screen's working area, so the taskbar stays
        ' visible.
        Me.MaximizedBounds = Screen.PrimaryScreen.WorkingArea
    End Sub

    ''' <summary>
    ''' Read when the window handle is created; OR-ing CS_DROPSHADOW into the class style adds a
    ''' drop shadow while keeping the base styles.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ClassStyle = cp.ClassStyle Or CS_DROPSHADOW
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' Appends one entry with the given text to the Databases menu; no click handler is attached
    ''' here, and an existing entry with the same text is not checked for.
    ''' </summary>
    Private Sub AddMenu(ByVal MyValue As String)
        'Verbindungs Menü mit Werte füllen

        Dim DatabaseMenuItem = New System.Windows.Forms.ToolStripMenuItem() With {
                   .Text = MyValue
               }
        Me.DatabasesToolStripMenuItem.DropDownItems.Add(DatabaseMenuItem)
    End Sub

    ''' <summary>
    ''' Runs on the worker thread and loops until cancellation. dm is read once per start, so a
    ''' changed InterVal applies only after the task is restarted. Example: InterVal 15 gives a
    ''' threshold of 900, and after the 900th RunProcess the counter resets and
    ''' SyncMyDataBases(False) runs. A non-numeric value gives Val 0, so the threshold is 0 and the
    ''' sync runs after every iteration.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork

        'Get InI InterVal
        Dim dm As Integer = CInt(Val(mdlMain.Get_InI("Settings", "InterVal", "15")))
        Dim ProgressCount As Integer = 0
        Do
            ' Checked only at the top of each pass; CancelAsync just raises this flag, so a
            ' RunProcess or sync already under way finishes first.
            If Me.BackgroundWorker1.CancellationPending Then
                ThreadIsRunning = False
                e.Cancel = True
                Exit Do
            Else
                ' Every exception is written to the error log and the loop goes on, so
                ' RunWorkerCompleted sees an error only if the INI read before the loop throws.
                Try

                    'Programm zum abarbeiten der einzellnen Datenbanken
                    RunProcess()

                    'TelefonDatensync
                    ProgressCount += 1

                    ' The raw iteration count is passed as the percentage, and ProgressChanged
                    ' uses it as elapsed units rather than as a 0–100 value.
                    BackgroundWorker1.ReportProgress(ProgressCount)

                    If ProgressCount >= dm * 60 Then
                        ProgressCount = 0
                        ' Reporting the full threshold makes the handler compute 0 remaining and
                        ' hide the countdown while the sync runs.
                        BackgroundWorker1.ReportProgress(dm * 60)

                        'Sync, ohne geöfneten Form
                        SyncMyDataBases(False)
                    End If

                Catch ex As Exception
                    WriteErrorLogFile("BackgroundWorker1_DoWork", "", "", ex.Message)
                End Try
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Runs on the UI thread and rereads InterVal on every call. Remaining = InterVal*60 minus the
    ''' reported count: with 15 and a count of 30 the label shows "870 Sekunden", and a report of
    ''' 900 gives 0 and hides both labels. When ThreadIsRunning is False, reports still queued after
    ''' a stop only hide the labels.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged

        'Progress Sekunden
        If ThreadIsRunning Then

            Dim dm As Integer = CInt(Val(mdlMain.Get_InI("Settings", "InterVal", "15"))) * 60

            dm = dm - e.ProgressPercentage

            If dm > 0 Then

                Label20.Text = dm.ToString & " Sekunden"

                Label20.Visible = True
                Label21.Visible = True
            Else
                Label20.Visible = False
                Label21.Visible = False
            End If

        Else
            Label20.Visible = False
            Label21.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Each outcome clears ThreadIsRunning, which is what lets CloseMyApplication exit again; the
    ''' branches differ only in the console text.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        If (e.Cancelled = True) Then

            'Programm wurde abgebrochen (Stopped)

            ThreadIsRunning = False
            Console.WriteLine("Abbruch")

        ElseIf (e.Error IsNot Nothing) Then
            ' Programm wurde mit Fehler beendet.
            ThreadIsRunning = False
            Console.WriteLine(e.Error.Message)
        Else

            ThreadIsRunning = False
            Console.WriteLine("Ende")

        End If
    End Sub

    Private Sub BeendenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BeendenToolStripMenuItem.Click
        'Programm beenden
        CloseMyApplication()
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        'Programm beenden
        CloseMyApplication()
    End Sub

    Private Sub BtnMinimized_Click(sender As Object, e As EventArgs) Handles BtnMinimized.Click
        'Programm auf Taskleiste minimieren
        Me.WindowState = FormWindowState.Minimized
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        'Neue Datenbankverbindung einrichten
        ConnectNewDataBase()
    End Sub

    ''' <summary>
    ''' Checks run in this order: table, then links, then the title of the active panel, then title
    ''' uniqueness, and each failure returns before anything is written. A selected index of 0
    ''' counts as no table, matching the "Bitte wählen" placeholder handled in
    ''' ComboTabelle_SelectedIndexChanged.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        'Suche alle Datenbanken Initialisierungsdatei
        'Save to Initial.ini

        'Check Titel
        Dim dataTitel As String = ""

        'Prüfung der Eingaben

        'Tabelle auswählen
        If ComboTabelle.SelectedIndex <= 0 Then
            'Keine Tabelle gewählt
            MsgBox("Bitte eine Tabelle auswählen")
            Exit Sub
        End If

        'Verknüpfung angegeben
        If KeinVerknüpfung() Then
            'Mindestens eine Verknüpfung muss gewählt werden
            MsgBox("Es wurden keine Datenverknüpfen ausgewählt")
            Exit Sub
        End If

        'ServerTyp
        Select Case CmbConnection.SelectedIndex
            ' Each connection type has its own title box (TextBox6, TextBox18, TextBox8); the same
            ' index-to-box mapping is reused below for focus and for the Titel key.
            Case 0
                If TextBox6.Text = "" Then
                    'Bitte Titel angeben
                    MsgBox("Bitte einen Titel angeben")
                    TextBox6.Focus()
                    Exit Sub
                End If

                ' Titel Prüfen
                dataTitel = TextBox6.Text
            Case 1
                If TextBox18.Text = "" Then
                    'Bitte Titel angeben
                    MsgBox("Bitte einen Titel angeben")
                    TextBox18.Focus()
                    Exit Sub
                End If
                ' Titel Prüfen
                dataTitel = TextBox18.Text
            Case 2
                If TextBox8.Text = "" Then
                    'Bitte Titel angeben
                    MsgBox("Bitte einen Titel angeben")
                    TextBox8.Focus()
                    Exit Sub
                End If
                ' Titel Prüfen
                dataTitel = TextBox8.Text
        End Select

        Dim iniZNummer As Integer
        Dim isNewDatabase As Boolean

        ' A number already in the label means an existing section is being edited, and the
        ' uniqueness check is skipped. Otherwise a new number is taken and written to the label,
        ' so a second save edits the same section and Button3 can sync it.
        If Val(LblDataBaseNumer.Text) > 0 Then
            iniZNummer = CType(Val(LblDataBaseNumer.Text), Integer)
        Else
            ' Only for new entries: a title already in use aborts the save and focuses the title
            ' box of the current type.
            If Find_DataTitel(dataTitel) Then
                'Ist nicht erlaubt, wenn die Datenbank geändert werden soll
                'Datenbankverbindung ist bereits vorhanden
                MsgBox("Fehler! Der Titel wird bereits verwendet")

                'Fehler Rückmeldung
                'Bei unterschiedlicher Tabelle, muss ein neuer Titel eingegeben werden
                Select Case CmbConnection.SelectedIndex
                    Case 0
                        TextBox6.Focus()
                    Case 1
                        TextBox18.Focus()
                    Case 2
                        TextBox8.Focus()
                End Select
                Exit Sub
            Else
                'Neue Daten erstellen
                iniZNummer = mdlMain.Get_NextDataBaseNumber()
                LblDataBaseNumer.Text = iniZNummer
                isNewDatabase = True
            End If
        End If

        'Verbindungsart
        Select Case CmbConnection.SelectedIndex
            Case 0
                ' SelectedIndex is stored as text; Button3 reads ServerType back through Val,
                ' where 1 selects the ODBC path.
                mdlMain.Write_INI("Database" & iniZNummer, "ServerType", CmbConnection.SelectedIndex)
                mdlMain.Write_INI("Database" & iniZNummer, "Server", TextBox1.Text)
                mdlMain.Write_INI("Database" & iniZNummer, "Datenbank", TextBox5.Text)
                mdlMain.Write_INI("Database" & iniZNummer, "Port", TextBox2.Text)
                mdlMain.Write_INI("Database" & iniZNummer, "Benutzername", TextBox4.Text)
                mdlMain.Write_INI("Database" & iniZNummer, "Passwort", TextBox3.Text)
                ' Checked writes Direkt "0" and unchecked writes "1".
                If CheckBox1.Checked = True Then
                    mdlMain.Write_INI("Database" & iniZNummer, "Direkt", "0")
                Else
                    mdlMain.Write_INI("Database" & iniZNummer, "Direkt", "1")
                End If
                mdlMain.Write_INI("Database" & iniZNummer, "Titel", TextBox6.Text)

                mdlMain.Write_INI("Database" & iniZNummer, "Tabelle", ComboTabelle.SelectedIndex)
                mdlMain.Write_INI("Database" & iniZNummer, "TabellenName", ComboTabelle.Text)
                ' Type 0 always stores DeleteBevor as "0"; only types 1 and 2 take it from a
                ' checkbox.
                mdlMain.Write_INI("Database" & iniZNummer, "DeleteBevor", "0")
            Case 1
                mdlMain.Write_INI("Database" & iniZNummer, "ServerType", CmbConnection.SelectedIndex)
                mdlMain.Write_INI("Database" & iniZNummer, "Datenbank", TextBox15.Text)
                mdlMain.Write_INI("Database" & iniZNummer, "Benutzername", TextBox16.Text)
                mdlMain.Write_INI("Database" & iniZNummer, "Passwort", TextBox17.Text)
                mdlMain.Write_INI("Database" & iniZNummer, "Titel", TextBox18.Text)

                mdlMain.Write_INI("Database" & iniZNummer, "Tabelle", ComboTabelle.SelectedIndex)
                mdlMain.Write_INI("Database" & iniZNummer, "TabellenName", ComboTabelle.Text)

                'Table  Benutzername
                mdlMain.Write_INI("Database" & iniZNummer, "TabellenUsername", TextBox9.Text)
                'DeleteBevor
                If CheckBox2.Checked = True Then
                    mdlMain.Write_INI("Database" & iniZNummer, "DeleteBevor", "1")
                Else
                    mdlMain.Write_INI("Database" & iniZNummer, "DeleteBevor", "0")
                End If

                'Table Art
                If RadioButton1.Checked = True Then
                    mdlMain.Write_INI("Database" & iniZNummer, "Art", "0")
                Else
                    mdlMain.Write_INI("Database" & iniZNummer, "Art", "1")
                End If
            Case 2
                mdlMain.Write_INI("Database" & iniZNummer, "ServerType", CmbConnection.SelectedIndex)
                mdlMain.Write_INI("Database" & iniZNummer, "Datenbank", Label22.Text)
                mdlMain.Write_INI("Database" & iniZNummer, "Passwort", TextBox7.Text)
                mdlMain.Write_INI("Database" & iniZNummer, "Titel", TextBox8.Text)

                mdlMain.Write_INI("Database" & iniZNummer, "Tabelle", ComboTabelle.SelectedIndex)
                mdlMain.Write_INI("Database" & iniZNummer, "TabellenName", ComboTabelle.Text)

                If CheckBox3.Checked = True Then
                    mdlMain.Write_INI("Database" & iniZNummer, "DeleteBevor", "1")
                Else
                    mdlMain.Write_INI("Database" & iniZNummer, "DeleteBevor", "0")
                End If
        End Select

        ' If the chosen target table is missing from the sync database, it is created, added to
        ' the combo and selected. That way the ZielTabelle key below stores the name returned by
        ' CreateNewDalmetroDataTable.
        Dim mySyncDB As String = CreateSyncConnectionStrg()

        'Zieltabelle
        Dim DataTabel As String
        If mdlDatabase.DbTableExists(ComboZielTables.Text, mySyncDB) = False Then
            'Create
            DataTabel = mdlDatabase.CreateNewDalmetroDataTable(ComboZielTables.Text, mySyncDB)
            ComboZielTables.Items.Add(DataTabel)
            SelectZielTabelle(ComboZielTables, DataTabel)
        End If
        mdlMain.Write_INI("Database" & iniZNummer, "ZielTabelle", ComboZielTables.Text)
        ' The target table gets Extra1 and Extra2 now, not only at the next start.
        UpdateDataBase()

        'Felderzuweisung
        mdlMain.Write_INI("Database" & iniZNummer, "Feld1", ComboBox1.SelectedIndex)
        mdlMain.Write_INI("Database" & iniZNummer, "Feld2", ComboBox2.SelectedIndex)
        mdlMain.Write_INI("Database" & iniZNummer, "Feld3", ComboBox3.SelectedIndex)
        mdlMain.Write_INI("Database" & iniZNummer, "Feld4", ComboBox4.SelectedIndex)
        mdlMain.Write_INI("Database" & iniZNummer, "Feld5", ComboBox5.SelectedIndex)
        mdlMain.Write_INI("Database" & iniZNummer, "Feld6", ComboBox6.SelectedIndex)
        mdlMain.Write_INI("Database" & iniZNummer, "Feld7", ComboBox7.SelectedIndex)
        mdlMain.Write_INI("Database" & iniZNummer, "Feld8", ComboBox8.SelectedIndex)
        mdlMain.Write_INI("Database" & iniZNummer, "Feld9", ComboBox9.SelectedIndex)
        mdlMain.Write_INI("Database" & iniZNummer, "Feld10", ComboBox10.SelectedIndex)

        mdlMain.Write_INI("Database" & iniZNummer, "Feld11", ComboBox11.SelectedIndex)
        mdlMain.Write_INI("Database" & iniZNummer, "Feld12", ComboBox12.SelectedIndex)
        mdlMain.Write_INI("Database" & iniZNummer, "Feld13", ComboBox13.SelectedIndex)

        'Rückgabefeld IDFeld
        mdlMain.Write_INI("Database" & iniZNummer, "IDFeld", ComboIDField.SelectedIndex)
        mdlMain.Write_INI("Database" & iniZNummer, "IDFeldName", ComboIDField.Text)

        mdlMain.Write_INI("Database" & iniZNummer, "SortierFeld", ComboSortField.SelectedIndex)
        mdlMain.Write_INI("Database" & iniZNummer, "SortierFeldName", ComboSortField.Text)

        mdlMain.Write_INI("Database" & iniZNummer, "Firma", TextExt1.Text)
        mdlMain.Write_INI("Database" & iniZNummer, "Nachname", TextExt2.Text)
        mdlMain.Write_INI("Database" & iniZNummer, "Vorname", TextExt3.Text)
        mdlMain.Write_INI("Database" & iniZNummer, "TelefonPrivat", TextExt4.Text)
        mdlMain.Write_INI("Database" & iniZNummer, "TelefonGeschaeft", TextExt5.Text)
        mdlMain.Write_INI("Database" & iniZNummer, "Mobilfunk1", TextExt6.Text)
        mdlMain.Write_INI("Database" & iniZNummer, "Mobilfunk2", TextExt7.Text)
        mdlMain.Write_INI("Database" & iniZNummer, "Strasse", TextExt8.Text)
        mdlMain.Write_INI("Database" & iniZNummer, "PLZ", TextExt9.Text)
        mdlMain.Write_INI("Database" & iniZNummer, "Ort", TextExt10.Text)
        mdlMain.Write_INI("Database" & iniZNummer, "Email", TextExt11.Text)
        mdlMain.Write_INI("Database" & iniZNummer, "Extra1", TextExt12.Text)
        mdlMain.Write_INI("Database" & iniZNummer, "Extra2", TextExt13.Text)

        ' For a new entry the four phone keys end up as the fixed prefixes P:, G:, M1: and M2:,
        ' replacing what TextExt4 to TextExt7 wrote above. Edits of an existing entry keep the
        ' typed values. The menu text is read back from the Titel key just written.
        If isNewDatabase Then
            'Add Menu
            AddMenu(mdlMain.Get_InI("Database" & iniZNummer, "Titel", ""))

            mdlMain.Write_INI("Database" & iniZNummer, "TelefonPrivat", "P:")
            mdlMain.Write_INI("Database" & iniZNummer, "TelefonGeschaeft", "G:")
            mdlMain.Write_INI("Database" & iniZNummer, "Mobilfunk1", "M1:")
            mdlMain.Write_INI("Database" & iniZNummer, "Mobilfunk2", "M2:")

            MsgBox("neue Einstellungen gespeichert")
        Else
            MsgBox("Einstellungen geändert")
        End If

    End Sub

    ''' <summary>
    ''' Does nothing until a section number is loaded in LblDataBaseNumer. The caption doubles as
    ''' the state, so the captions here must stay identical to the strings compared.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        'Start Sync
        Dim MyDatenbankNumber As Integer

        If Val(LblDataBaseNumer.Text) > 0 Then
            'Wenn Daten geöffnet sind
            MyDatenbankNumber = CType(Val(LblDataBaseNumer.Text), Integer)

            If Button3.Text = "Start Sync" Then

                'LogFile schreiben
                WriteLogFile("Start Sync")

                CancelRunning = False
                'Enable False
                ControlValue(False)
                Button3.Text = "Stop Sync"

                Dim NumberSelect As Integer
                NumberSelect = CType(Val(mdlMain.Get_InI("Database" & MyDatenbankNumber, "ServerType", "")), Integer)

                ' ServerType 1 uses the ODBC routine; every other value, including a missing key
                ' (Val of "" is 0), goes to SyncronisiereDataBase.
                Select Case NumberSelect
                    Case 1
                        ' The sync runs on the UI thread, and ControlValue(False) keeps the inputs
                        ' disabled until it returns.
                        SyncronisiereDataBaseODBC(MyDatenbankNumber, True)
                    Case Else
                        SyncronisiereDataBase(MyDatenbankNumber, True)
                End Select

                'Enabled True 
                ControlValue(True)
                Button3.Text = "Start Sync"
            Else
                'Cancel
                CancelRunning = True
                Button3.Text = "Start Sync"

            End If

        End If
    End Sub

    ''' <summary>
    ''' Toggles the background task on Button4's caption. Starting is skipped while the worker is
    ''' still busy, for example when a previous cancel has not finished yet; the caption then stays
    ''' "Starte Task". ThreadIsRunning is set before RunWorkerAsync so the first progress reports
    ''' already show the countdown.
    ''' </summary>
    Private Sub Starte_Dienst()
        If Button4.Text = "Starte Task" Then
            If Me.BackgroundWorker1.IsBusy <> True Then
                ThreadIsRunning = True
                Dim dm = CInt(Val(mdlMain.Get_InI("Settings", "InterVal", "15"))) * 60
                Label20.Text = dm.ToString & " Sekunden"

                Label20.Visible = True
                Label21.Visible = True
                Button4.Text = "Stoppe Task"
                BackgroundWorker1.RunWorkerAsync()
            End If
        Else
            If BackgroundWorker1.WorkerSupportsCancellation = True Then
                ' Cancel the asynchronous operation.
                ThreadIsRunning = False
                Button4.Text = "Starte Task"
                BackgroundWorker1.CancelAsync()
                Label20.Visible = False
                Label21.Visible = False
            End If
        End If
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        'Start  Sync Thread
        Starte_Dienst()
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        OpenFileDialog1.Filter = "gültige Dateien (*.mdb)|*.mdb"
        OpenFileDialog1.FilterIndex = 1
        ' Clearing FileName makes a cancelled dialog return an empty name, which leads to the
        ' error message below.
        OpenFileDialog1.FileName = ""

        OpenFileDialog1.ShowDialog()
        Dim datei = OpenFileDialog1.FileName

        If Len(datei) > 0 Then

            ' The extension is compared in upper case against ".MDB", dot included, because a name
            ' typed into the dialog can bypass the filter.
            Dim ExstValue = UCase(mdlMain.Get_FileExstension(datei))
            If ExstValue = ".MDB" Then
                Label22.Text = datei
            Else
                MsgBox("Falscher Dateityp", vbInformation, mdlMain.PKtName)
            End If
        Else
            MsgBox("Es ist ein Fehler aufgetreten", vbInformation, mdlMain.PKtName)
        End If
    End Sub

    ''' <summary>
    ''' Refuses to exit while a manual sync (Running) or the background task is active. On
    ''' confirmation it saves the window position under a section named after the form.
    ''' </summary>
    Private Sub CloseMyApplication()
        If Running = True Or ThreadIsRunning = True Then
            MsgBox("Programm kann nicht beeendet werden, da ein Task läuft")
            Exit Sub
        End If
        If MsgBox("Programm beeenden?", MsgBoxStyle.YesNo, mdlMain.PKtName) = MsgBoxResult.Yes Then

            'Save Top and left
            mdlMain.Write_INI(Me.Name, "Left", Me.Location.X)
            mdlMain.Write_INI(Me.Name, "Top", Me.Location.Y)

            ' The tray icon goes first: under Mono a visible one, left to the finalizer, can keep
            ' the process from ending.
            NotifyIcon1.Visible = False
            Application.Exit()
        End If
    End Sub

    ''' <summary>
    ''' All three panels stay on the form; the selected one is brought in front of the others, and
    ''' any other index changes nothing.
    ''' </summary>
    Private Sub CmbConnection_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbConnection.SelectedIndexChanged
        'Verbindungsart geändert
        Select Case CmbConnection.SelectedIndex
            Case 0
                dbBox1.BringToFront()
            Case 1
                dbBox2.BringToFront()
            Case 2
                dbBox3.BringToFront()
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Ignores the empty text and the placeholder. Otherwise it builds a connection string for the
    ''' current type, tests it and lists the table's fields. The ODBC path also passes TextBox9, the
    ''' value saved as TabellenUsername.
    ''' </summary>
    Private Sub ComboTabelle_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboTabelle.SelectedIndexChanged
        If ComboTabelle.Text = "" Or ComboTabelle.Text = "Bitte wählen" Then
            'nothing todo
        Else
            Dim MyConnection As String
            If CmbConnection.Text = "" Then
                MsgBox("Bitte Verbindungsart angeben")
            Else
                'MySQLConnexion auslesen

                MyConnection = MyDataBaseConnection(CmbConnection.SelectedIndex)

                Select Case CmbConnection.SelectedIndex
                    Case 1
                        If TestConnectionODBC(MyConnection) = True Then
                            'Connection Ok
                            List_FelderODBC(MyConnection, ComboTabelle.Text, TextBox9.Text)
                        Else
                            MsgBox("Datenbankverbindung nicht erfolgreich")
                        End If
                    Case Else
                        If TestConnection(MyConnection) = True Then
                            'Connection Ok
                            List_Felder(MyConnection, ComboTabelle.Text)
                        Else
                            MsgBox("Datenbankverbindung nicht erfolgreich")
                        End If
                End Select

            End If

        End If
    End Sub


End Class
