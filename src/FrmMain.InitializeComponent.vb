Partial Class FrmMain

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Panel1 = New Panel() : Me.Label36 = New Label() : Me.BtnMinimized = New Button() : Me.BtnClose = New Button()
        Me.MenuStrip1 = New MenuStrip() : Me.DateiToolStripMenuItem = New ToolStripMenuItem() : Me.SeriennummerAnfordernToolStripMenuItem = New ToolStripMenuItem()
        Me.SeriennummerEingebenToolStripMenuItem = New ToolStripMenuItem() : Me.ToolStripMenuItem2 = New ToolStripSeparator() : Me.BeendenToolStripMenuItem = New ToolStripMenuItem()
        Me.SettingsToolStripMenuItem = New ToolStripMenuItem() : Me.DatabasesToolStripMenuItem = New ToolStripMenuItem() : Me.NeuToolStripMenuItem1 = New ToolStripMenuItem() : Me.ToolStripMenuItem1 = New ToolStripSeparator()
        Me.ContextMenuStrip1 = New ContextMenuStrip(Me.components) : Me.ToolStripMenuItem3 = New ToolStripMenuItem() : Me.DatenbankEinstellungenToolStripMenuItem = New ToolStripMenuItem()
        Me.ToolStripMenuItem4 = New ToolStripMenuItem() : Me.ToolStripMenuItem5 = New ToolStripMenuItem()
        Me.NotifyIcon1 = New NotifyIcon(Me.components) : Me.NotifyIcon2 = New NotifyIcon(Me.components)
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker() : Me.OpenFileDialog1 = New OpenFileDialog() : Me.PictureBox1 = New PictureBox()
        Me.GroupBox2 = New GroupBox() : Me.Label11 = New Label() : Me.CmbConnection = New ComboBox() : Me.Button1 = New Button() : Me.Label16 = New Label() : Me.ComboTabelle = New ComboBox() : Me.TextBox14 = New TextBox()
        Me.dbBox1 = New GroupBox() : Me.Label12 = New Label() : Me.TextBox1 = New TextBox() : Me.Label13 = New Label() : Me.TextBox2 = New TextBox() : Me.Label17 = New Label() : Me.TextBox5 = New TextBox()
        Me.Label14 = New Label() : Me.TextBox4 = New TextBox() : Me.Label15 = New Label() : Me.TextBox3 = New TextBox() : Me.CheckBox1 = New CheckBox() : Me.Label18 = New Label() : Me.TextBox6 = New TextBox()
        Me.dbBox2 = New GroupBox() : Me.Label30 = New Label() : Me.TextBox15 = New TextBox() : Me.Label31 = New Label() : Me.TextBox16 = New TextBox() : Me.Label32 = New Label() : Me.TextBox17 = New TextBox()
        Me.Label33 = New Label() : Me.TextBox18 = New TextBox() : Me.Label27 = New Label() : Me.TextBox9 = New TextBox() : Me.RadioButton1 = New RadioButton() : Me.RadioButton2 = New RadioButton() : Me.CheckBox2 = New CheckBox()
        Me.dbBox3 = New GroupBox() : Me.Label22 = New Label() : Me.Button5 = New Button() : Me.Label23 = New Label() : Me.TextBox7 = New TextBox() : Me.Label24 = New Label() : Me.TextBox8 = New TextBox() : Me.CheckBox3 = New CheckBox()
        Me.GroupBox1 = New GroupBox() : Me.Label19 = New Label() : Me.ComboIDField = New ComboBox() : Me.Label34 = New Label() : Me.ComboSortField = New ComboBox()
        Me.Label1 = New Label() : Me.Label2 = New Label() : Me.Label3 = New Label() : Me.Label4 = New Label() : Me.Label5 = New Label() : Me.Label6 = New Label() : Me.Label7 = New Label()
        Me.Label8 = New Label() : Me.Label9 = New Label() : Me.Label10 = New Label() : Me.Label25 = New Label() : Me.Label28 = New Label() : Me.Label29 = New Label()
        Me.ComboBox1 = New ComboBox() : Me.ComboBox2 = New ComboBox() : Me.ComboBox3 = New ComboBox() : Me.ComboBox4 = New ComboBox() : Me.ComboBox5 = New ComboBox() : Me.ComboBox6 = New ComboBox() : Me.ComboBox7 = New ComboBox()
        Me.ComboBox8 = New ComboBox() : Me.ComboBox9 = New ComboBox() : Me.ComboBox10 = New ComboBox() : Me.ComboBox11 = New ComboBox() : Me.ComboBox12 = New ComboBox() : Me.ComboBox13 = New ComboBox()
        Me.TextExt1 = New TextBox() : Me.TextExt2 = New TextBox() : Me.TextExt3 = New TextBox() : Me.TextExt4 = New TextBox() : Me.TextExt5 = New TextBox() : Me.TextExt6 = New TextBox() : Me.TextExt7 = New TextBox()
        Me.TextExt8 = New TextBox() : Me.TextExt9 = New TextBox() : Me.TextExt10 = New TextBox() : Me.TextExt11 = New TextBox() : Me.TextExt12 = New TextBox() : Me.TextExt13 = New TextBox()
        Me.GroupBox3 = New GroupBox() : Me.Label26 = New Label() : Me.ComboZielTables = New ComboBox()
        Me.Button2 = New Button() : Me.Button3 = New Button() : Me.Button4 = New Button() : Me.Label20 = New Label() : Me.Label21 = New Label() : Me.Label35 = New Label() : Me.LblDataBaseNumer = New Label()
        Me.Panel2 = New Panel() : Me.ToolStripStatusLabel1 = New Label() : Me.ToolStripStatusLabel2 = New Label() : Me.ToolStripStatusLabel3 = New Label() : Me.ToolStripStatusLabel4 = New Label()
        Me.ToolStripStatusLabel5 = New Label() : Me.ToolStripProgressBar1 = New ProgressBar()
        Me.Panel1.SuspendLayout() : Me.MenuStrip1.SuspendLayout() : Me.ContextMenuStrip1.SuspendLayout() : Me.GroupBox2.SuspendLayout() : Me.dbBox1.SuspendLayout() : Me.dbBox2.SuspendLayout()
        Me.dbBox3.SuspendLayout() : Me.GroupBox1.SuspendLayout() : Me.GroupBox3.SuspendLayout() : Me.Panel2.SuspendLayout() : CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()

        ' Places a caption label at the left of a row and its input control at x, y with width w.
        Dim Row = Sub(p As Control, lbl As Label, cap As String, c As Control, x As Integer, y As Integer, w As Integer)
                      lbl.AutoSize = True : lbl.Text = cap : lbl.Location = New Point(10, y + 3)
                      c.Location = New Point(x, y) : c.Width = w
                      p.Controls.Add(lbl) : p.Controls.Add(c)
                  End Sub
        ' Places a button, check box or radio button.
        Dim Place = Sub(p As Control, c As Control, txt As String, x As Integer, y As Integer, w As Integer, h As Integer)
                        c.Text = txt : c.Location = New Point(x, y) : c.Size = New Size(w, h) : p.Controls.Add(c)
                    End Sub

        'Panel1: Titelleiste des rahmenlosen Fensters
        Me.Panel1.BackColor = Color.SteelBlue : Me.Panel1.Dock = DockStyle.Top : Me.Panel1.Size = New Size(900, 30)
        Me.Label36.AutoSize = True : Me.Label36.Font = New Font("Microsoft Sans Serif", 9.75!, FontStyle.Bold) : Me.Label36.ForeColor = Color.White
        Me.Label36.Location = New Point(8, 7) : Me.Label36.Text = "PelsaRix" : Me.Panel1.Controls.Add(Me.Label36)
        For Each b As Button In {Me.BtnMinimized, Me.BtnClose}
            b.FlatStyle = FlatStyle.Flat : b.FlatAppearance.BorderSize = 0 : b.ForeColor = Color.White : b.Font = New Font("Microsoft Sans Serif", 9.75!, FontStyle.Bold)
            b.Anchor = AnchorStyles.Top Or AnchorStyles.Right : b.TabStop = False
        Next
        Place(Me.Panel1, Me.BtnMinimized, "_", 834, 0, 32, 30)
        Place(Me.Panel1, Me.BtnClose, "X", 866, 0, 32, 30)

        'MenuStrip1 (Form1_Resize setzt Top und Width)
        Me.SeriennummerAnfordernToolStripMenuItem.Text = "Seriennummer anfordern"
        Me.SeriennummerEingebenToolStripMenuItem.Text = "Seriennummer eingeben"
        Me.BeendenToolStripMenuItem.Text = "Beenden"
        Me.DateiToolStripMenuItem.Text = "Datei"
        Me.DateiToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {Me.SeriennummerAnfordernToolStripMenuItem, Me.SeriennummerEingebenToolStripMenuItem, Me.ToolStripMenuItem2, Me.BeendenToolStripMenuItem})
        Me.SettingsToolStripMenuItem.Text = "Einstellungen"
        Me.NeuToolStripMenuItem1.Text = "Neu"
        Me.DatabasesToolStripMenuItem.Text = "Datenbanken"
        Me.DatabasesToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {Me.NeuToolStripMenuItem1, Me.ToolStripMenuItem1})
        Me.MenuStrip1.AutoSize = False : Me.MenuStrip1.Dock = DockStyle.None : Me.MenuStrip1.Location = New Point(0, 30) : Me.MenuStrip1.Size = New Size(900, 24)
        Me.MenuStrip1.Items.AddRange(New ToolStripItem() {Me.DateiToolStripMenuItem, Me.SettingsToolStripMenuItem, Me.DatabasesToolStripMenuItem})

        'ContextMenuStrip1 und NotifyIcon1 (Tray)
        Me.ToolStripMenuItem3.Text = "Öffnen"
        Me.DatenbankEinstellungenToolStripMenuItem.Text = "Datenbank-Einstellungen"
        Me.ToolStripMenuItem4.Visible = False
        Me.ToolStripMenuItem5.Text = "Beenden"
        Me.ContextMenuStrip1.Items.AddRange(New ToolStripItem() {Me.ToolStripMenuItem3, Me.DatenbankEinstellungenToolStripMenuItem, Me.ToolStripMenuItem4, Me.ToolStripMenuItem5})
        Me.NotifyIcon1.ContextMenuStrip = Me.ContextMenuStrip1 : Me.NotifyIcon1.Icon = SystemIcons.Application : Me.NotifyIcon1.Text = "PelsaRix"
        Me.NotifyIcon2.Icon = SystemIcons.Application : Me.NotifyIcon2.Text = "PelsaRix" : Me.NotifyIcon2.Visible = False

        Me.BackgroundWorker1.WorkerReportsProgress = True : Me.BackgroundWorker1.WorkerSupportsCancellation = True

        'PictureBox1: Platzhalter (Bild fehlt)
        Me.PictureBox1.Location = New Point(0, 54) : Me.PictureBox1.Size = New Size(900, 12) : Me.PictureBox1.TabStop = False

        'GroupBox2: Quelle
        Place(Me, Me.GroupBox2, "Quelle", 10, 72, 430, 420)
        Row(Me.GroupBox2, Me.Label11, "Verbindungsart", Me.CmbConnection, 110, 22, 208)
        Place(Me.GroupBox2, Me.Button1, "Verbinden", 326, 21, 92, 23)
        Row(Me.GroupBox2, Me.Label16, "Tabelle", Me.ComboTabelle, 110, 51, 308)
        Me.TextBox14.Visible = False : Place(Me.GroupBox2, Me.TextBox14, "", 110, 390, 100, 20)
        For Each b As GroupBox In {Me.dbBox1, Me.dbBox2, Me.dbBox3}
            Place(Me.GroupBox2, b, "", 10, 82, 410, 325)
        Next
        Me.dbBox1.Text = "SQL-Server" : Me.dbBox2.Text = "ODBC" : Me.dbBox3.Text = "Access"

        'dbBox1: SQL-Server
        Row(Me.dbBox1, Me.Label12, "Server", Me.TextBox1, 130, 25, 265)
        Row(Me.dbBox1, Me.Label13, "Port", Me.TextBox2, 130, 53, 80)
        Row(Me.dbBox1, Me.Label17, "Datenbank", Me.TextBox5, 130, 81, 265)
        Row(Me.dbBox1, Me.Label14, "Benutzer", Me.TextBox4, 130, 109, 265)
        Row(Me.dbBox1, Me.Label15, "Passwort", Me.TextBox3, 130, 137, 265) : Me.TextBox3.PasswordChar = "*"c
        Place(Me.dbBox1, Me.CheckBox1, "Windows-Authentifizierung", 130, 164, 265, 24)
        Row(Me.dbBox1, Me.Label18, "Titel", Me.TextBox6, 130, 193, 265)

        'dbBox2: ODBC
        Row(Me.dbBox2, Me.Label30, "DSN", Me.TextBox15, 130, 25, 265)
        Row(Me.dbBox2, Me.Label31, "Benutzer", Me.TextBox16, 130, 53, 265)
        Row(Me.dbBox2, Me.Label32, "Passwort", Me.TextBox17, 130, 81, 265) : Me.TextBox17.PasswordChar = "*"c
        Row(Me.dbBox2, Me.Label33, "Titel", Me.TextBox18, 130, 109, 265)
        Row(Me.dbBox2, Me.Label27, "Tabellenbesitzer", Me.TextBox9, 130, 137, 265)
        Place(Me.dbBox2, Me.RadioButton1, "Tabellen", 130, 164, 100, 24) : Me.RadioButton1.Checked = True
        Place(Me.dbBox2, Me.RadioButton2, "Views", 240, 164, 100, 24)
        Place(Me.dbBox2, Me.CheckBox2, "Vorher löschen", 130, 192, 200, 24)

        'dbBox3: Access
        Me.Label22.AutoSize = False : Me.Label22.BorderStyle = BorderStyle.Fixed3D : Me.Label22.TextAlign = ContentAlignment.MiddleLeft
        Place(Me.dbBox3, Me.Label22, "", 10, 25, 347, 22)
        Place(Me.dbBox3, Me.Button5, "...", 362, 24, 33, 24)
        Row(Me.dbBox3, Me.Label23, "Passwort", Me.TextBox7, 130, 56, 265) : Me.TextBox7.PasswordChar = "*"c
        Row(Me.dbBox3, Me.Label24, "Titel", Me.TextBox8, 130, 84, 265)
        Place(Me.dbBox3, Me.CheckBox3, "Vorher löschen", 130, 111, 200, 24)

        'GroupBox3: Ziel
        Place(Me, Me.GroupBox3, "Ziel", 10, 498, 430, 52)
        Row(Me.GroupBox3, Me.Label26, "Zieltabelle", Me.ComboZielTables, 110, 19, 308) : Me.ComboZielTables.DropDownStyle = ComboBoxStyle.DropDown

        'GroupBox1: Feldzuordnung (Quellfeld und Präfix je Zielfeld)
        Place(Me, Me.GroupBox1, "Feldzuordnung", 450, 72, 440, 478)
        Dim caps() As String = {"Firma", "Nachname", "Vorname", "Telefon privat", "Telefon geschäftlich", "Mobil 1", "Mobil 2", "Straße", "PLZ", "Ort", "E-Mail", "Extra 1", "Extra 2"}
        Dim lbls() As Label = {Me.Label1, Me.Label2, Me.Label3, Me.Label4, Me.Label5, Me.Label6, Me.Label7, Me.Label8, Me.Label9, Me.Label10, Me.Label25, Me.Label28, Me.Label29}
        Dim cbs() As ComboBox = {Me.ComboBox1, Me.ComboBox2, Me.ComboBox3, Me.ComboBox4, Me.ComboBox5, Me.ComboBox6, Me.ComboBox7, Me.ComboBox8, Me.ComboBox9, Me.ComboBox10, Me.ComboBox11, Me.ComboBox12, Me.ComboBox13}
        Dim exts() As TextBox = {Me.TextExt1, Me.TextExt2, Me.TextExt3, Me.TextExt4, Me.TextExt5, Me.TextExt6, Me.TextExt7, Me.TextExt8, Me.TextExt9, Me.TextExt10, Me.TextExt11, Me.TextExt12, Me.TextExt13}
        For i As Integer = 0 To 12
            Row(Me.GroupBox1, lbls(i), caps(i), cbs(i), 140, 25 + 28 * i, 200)
            exts(i).Location = New Point(350, 25 + 28 * i) : exts(i).Width = 78 : Me.GroupBox1.Controls.Add(exts(i))
        Next
        Row(Me.GroupBox1, Me.Label19, "ID-Feld", Me.ComboIDField, 140, 25 + 28 * 13 + 8, 200)
        Row(Me.GroupBox1, Me.Label34, "Sortierfeld", Me.ComboSortField, 140, 25 + 28 * 14 + 8, 200)
        For Each c As ComboBox In cbs.Concat({Me.CmbConnection, Me.ComboTabelle, Me.ComboIDField, Me.ComboSortField})
            c.DropDownStyle = ComboBoxStyle.DropDownList
        Next

        'Schaltflächen und Countdown
        Place(Me, Me.Button2, "Speichern", 10, 560, 100, 26) : Me.Button2.Enabled = False
        Place(Me, Me.Button3, "Start Sync", 120, 560, 100, 26) : Me.Button3.Enabled = False
        Place(Me, Me.Button4, "Starte Task", 230, 560, 100, 26)
        For Each l As Label In {Me.Label20, Me.Label21, Me.Label35, Me.LblDataBaseNumer}
            l.AutoSize = True : Me.Controls.Add(l)
        Next
        Me.Label20.Location = New Point(345, 566) : Me.Label20.Text = "900 Sekunden"
        Me.Label21.Location = New Point(440, 566) : Me.Label21.Text = "bis zum nächsten Sync"
        Me.Label35.Location = New Point(600, 566) : Me.Label35.Text = ""
        Me.LblDataBaseNumer.Location = New Point(860, 566) : Me.LblDataBaseNumer.Text = ""

        'Panel2: Statuszeile
        Me.Panel2.BorderStyle = BorderStyle.FixedSingle : Me.Panel2.Dock = DockStyle.Bottom : Me.Panel2.Size = New Size(900, 26)
        For Each l As Label In {Me.ToolStripStatusLabel1, Me.ToolStripStatusLabel2, Me.ToolStripStatusLabel3, Me.ToolStripStatusLabel4, Me.ToolStripStatusLabel5}
            l.AutoSize = True : Me.Panel2.Controls.Add(l)
        Next
        Me.ToolStripStatusLabel1.Location = New Point(8, 5) : Me.ToolStripStatusLabel1.Text = "Neu"
        Me.ToolStripStatusLabel2.Location = New Point(45, 5) : Me.ToolStripStatusLabel2.Text = "0"
        Me.ToolStripStatusLabel3.Location = New Point(100, 5) : Me.ToolStripStatusLabel3.Text = "Update"
        Me.ToolStripStatusLabel4.Location = New Point(150, 5) : Me.ToolStripStatusLabel4.Text = "0"
        Me.ToolStripProgressBar1.Minimum = 0 : Me.ToolStripProgressBar1.Maximum = 100
        Place(Me.Panel2, Me.ToolStripProgressBar1, "", 205, 3, 300, 18)
        Me.ToolStripStatusLabel5.Location = New Point(520, 5) : Me.ToolStripStatusLabel5.Text = "Unregistriert"

        'FrmMain
        Me.AutoScaleDimensions = New SizeF(6.0!, 13.0!) : Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(900, 625)
        Me.Controls.Add(Me.PictureBox1) : Me.Controls.Add(Me.Panel2) : Me.Controls.Add(Me.MenuStrip1) : Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = FormBorderStyle.None
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "FrmMain"
        Me.Text = "PelsaRix"
        Me.Panel1.ResumeLayout(False) : Me.Panel1.PerformLayout() : Me.MenuStrip1.ResumeLayout(False) : Me.MenuStrip1.PerformLayout() : Me.ContextMenuStrip1.ResumeLayout(False)
        Me.dbBox1.ResumeLayout(False) : Me.dbBox1.PerformLayout() : Me.dbBox2.ResumeLayout(False) : Me.dbBox2.PerformLayout() : Me.dbBox3.ResumeLayout(False) : Me.dbBox3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False) : Me.GroupBox2.PerformLayout() : Me.GroupBox1.ResumeLayout(False) : Me.GroupBox1.PerformLayout() : Me.GroupBox3.ResumeLayout(False) : Me.GroupBox3.PerformLayout()
        Me.Panel2.ResumeLayout(False) : Me.Panel2.PerformLayout() : CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False) : Me.PerformLayout()
    End Sub

End Class
