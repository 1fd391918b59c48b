''' <summary>
''' Settings of the sync (destination) database: the [Settings] keys that CreateSyncConnectionStrg
''' reads (Typ 0 = Access file, 1 = SQL-Server; Datenbank, Server, Port, DatabaseUser,
''' DatabasePassword, SQLDatenbankDirekt).
''' </summary>
Public Class FrmDestinationDatabase
    Inherits System.Windows.Forms.Form

    Friend WithEvents RadioAccess As RadioButton
    Friend WithEvents RadioSQL As RadioButton
    Friend WithEvents TextDatenbank As TextBox
    Friend WithEvents BtnBrowse As Button
    Friend WithEvents TextServer As TextBox
    Friend WithEvents TextPort As TextBox
    Friend WithEvents TextUser As TextBox
    Friend WithEvents TextPassword As TextBox
    Friend WithEvents CheckDirekt As CheckBox
    Friend WithEvents BtnSave As Button
    Friend WithEvents BtnCreate As Button
    Friend WithEvents BtnTest As Button
    Friend WithEvents BtnClose As Button
    Friend WithEvents SaveFileDialog1 As SaveFileDialog

    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.RadioAccess = New RadioButton() : Me.RadioSQL = New RadioButton() : Me.TextDatenbank = New TextBox() : Me.BtnBrowse = New Button()
        Me.TextServer = New TextBox() : Me.TextPort = New TextBox() : Me.TextUser = New TextBox() : Me.TextPassword = New TextBox() : Me.CheckDirekt = New CheckBox()
        Me.BtnSave = New Button() : Me.BtnCreate = New Button() : Me.BtnTest = New Button() : Me.BtnClose = New Button() : Me.SaveFileDialog1 = New SaveFileDialog()
        Me.SuspendLayout()
        Dim Place = Sub(c As Control, txt As String, x As Integer, y As Integer, w As Integer, h As Integer)
                        c.Text = txt : c.Location = New Point(x, y) : c.Size = New Size(w, h) : Me.Controls.Add(c)
                    End Sub
        Dim Caption = Sub(txt As String, y As Integer)
                          Me.Controls.Add(New Label() With {.AutoSize = True, .Text = txt, .Location = New Point(12, y + 3)})
                      End Sub
        Caption("Typ", 12)
        Place(Me.RadioAccess, "Access-Datei", 130, 10, 110, 24)
        Place(Me.RadioSQL, "SQL-Server", 250, 10, 110, 24)
        Caption("Datenbank", 42) : Place(Me.TextDatenbank, "", 130, 42, 270, 20) : Place(Me.BtnBrowse, "...", 405, 41, 33, 23)
        Caption("Server", 70) : Place(Me.TextServer, "", 130, 70, 308, 20)
        Caption("Port", 98) : Place(Me.TextPort, "", 130, 98, 80, 20)
        Caption("Benutzer", 126) : Place(Me.TextUser, "", 130, 126, 308, 20)
        Caption("Passwort", 154) : Place(Me.TextPassword, "", 130, 154, 308, 20) : Me.TextPassword.PasswordChar = "*"c
        Place(Me.CheckDirekt, "SQL-Anmeldung mit Benutzer und Passwort", 130, 180, 308, 24)
        Place(Me.BtnSave, "Speichern", 12, 220, 95, 26)
        Place(Me.BtnCreate, "Datenbank erstellen", 112, 220, 125, 26)
        Place(Me.BtnTest, "Verbindung testen", 242, 220, 115, 26)
        Place(Me.BtnClose, "Schließen", 362, 220, 76, 26)
        Me.SaveFileDialog1.Filter = "Access-Datenbank (*.mdb)|*.mdb|Alle Dateien (*.*)|*.*" : Me.SaveFileDialog1.OverwritePrompt = False
        Me.AutoScaleDimensions = New SizeF(6.0!, 13.0!) : Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(450, 258)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog : Me.MaximizeBox = False : Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Name = "FrmDestinationDatabase"
        Me.Text = "Ziel-Datenbank"
        Me.ResumeLayout(False) : Me.PerformLayout()
    End Sub

    Private Sub FrmDestinationDatabase_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The same keys and defaults as CreateSyncConnectionStrg, except that no server is preset.
        RadioSQL.Checked = Val(mdlMain.Get_InI("Settings", "Typ", "0")) = 1
        ' Every Typ other than 1, including a missing or non-numeric value (Val gives 0), selects
        ' Access, so exactly one radio button is checked.
        RadioAccess.Checked = Not RadioSQL.Checked
        ' This needs RadioSQL set first, because the default for Datenbank depends on the type:
        ' "test" for SQL-Server, otherwise mdlMain.DatabaseName.
        TextDatenbank.Text = mdlMain.Get_InI("Settings", "Datenbank", If(RadioSQL.Checked, "test", mdlMain.DatabaseName))
        TextServer.Text = mdlMain.Get_InI("Settings", "Server", "")
        TextPort.Text = mdlMain.Get_InI("Settings", "Port", "1509")
        TextUser.Text = mdlMain.Get_InI("Settings", "DatabaseUser", "sa")
        TextPassword.Text = mdlMain.Get_InI("Settings", "DatabasePassword", "<password>")
        ' Only a stored 1 checks the box; "0" or any other value leaves SQL login off.
        CheckDirekt.Checked = Val(mdlMain.Get_InI("Settings", "SQLDatenbankDirekt", "1")) = 1
        ' Setting Checked raises CheckedChanged only when the value changes, so Typ 0 with Direkt
        ' 1 fires no handler here; the explicit call makes the enabled state match the loaded
        ' values.
        ShowFields()
    End Sub

    ' Only the fields of the chosen type can be edited; user and password only with SQL login.
    Private Sub ShowFields() Handles RadioSQL.CheckedChanged, CheckDirekt.CheckedChanged
        For Each c As Control In {TextServer, TextPort, CheckDirekt, BtnTest}
            c.Enabled = RadioSQL.Checked
        Next
        TextUser.Enabled = RadioSQL.Checked And CheckDirekt.Checked
        TextPassword.Enabled = TextUser.Enabled
        ' Only RadioSQL.CheckedChanged is handled, which is enough because radio buttons in one
        ' container toggle together, so any change of RadioAccess also changes RadioSQL.
        BtnBrowse.Enabled = RadioAccess.Checked
    End Sub

    Private Sub BtnBrowse_Click(sender As Object, e As EventArgs) Handles BtnBrowse.Click
        SaveFileDialog1.FileName = TextDatenbank.Text
        ' A cancelled dialog leaves the existing path in the box.
        If SaveFileDialog1.ShowDialog(Me) = DialogResult.OK Then TextDatenbank.Text = SaveFileDialog1.FileName
    End Sub

    ''' <summary>
    ''' Every field is written whatever the type, so values for the unselected type survive a type
    ''' switch; nothing is validated, and an empty port is stored as empty.
    ''' </summary>
    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        mdlMain.Write_INI("Settings", "Typ", If(RadioSQL.Checked, "1", "0"))
        mdlMain.Write_INI("Settings", "Datenbank", TextDatenbank.Text)
        mdlMain.Write_INI("Settings", "Server", TextServer.Text)
        mdlMain.Write_INI("Settings", "Port", TextPort.Text)
        mdlMain.Write_INI("Settings", "DatabaseUser", TextUser.Text)
        mdlMain.Write_INI("Settings", "DatabasePassword", TextPassword.Text)
        mdlMain.Write_INI("Settings", "SQLDatenbankDirekt", If(CheckDirekt.Checked, "1", "0"))
        MsgBox("Einstellungen gespeichert", , PKtName)
    End Sub

    ''' <summary>
    ''' The database is created from the current box contents, not from the saved settings, so Save
    ''' is a separate step.
    ''' </summary>
    Private Sub BtnCreate_Click(sender As Object, e As EventArgs) Handles BtnCreate.Click
        Dim Erstellt As Boolean
        If RadioSQL.Checked Then
            Erstellt = CBool(mdlDatabase.CreateMSSQLDatabase(TextServer.Text, TextDatenbank.Text, TextPort.Text, TextUser.Text, TextPassword.Text, CheckDirekt.Checked))
        Else
            Erstellt = CBool(mdlDatabase.CreateAccessDatabase(TextDatenbank.Text))
        End If
        ' On failure the functions have already shown the error.
        If Erstellt Then MsgBox("Datenbank erstellt", , PKtName)
    End Sub

    Private Sub BtnTest_Click(sender As Object, e As EventArgs) Handles BtnTest.Click
        ' The test also uses the unsaved box contents; the button is enabled only for SQL-Server.
        If CBool(mdlDatabase.Test_MSSQLServer_Connection(TextServer.Text, TextPort.Text, TextUser.Text, TextPassword.Text, CheckDirekt.Checked)) Then
            MsgBox("Verbindung erfolgreich", , PKtName)
        End If
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        ' Closing does not save, so unsaved edits are lost.
        Me.Close()
    End Sub

End Class
