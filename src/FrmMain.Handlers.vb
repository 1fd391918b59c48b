' Event handlers for the main window: Enter and the arrow keys move focus around two fixed rings
' of text boxes, and two LostFocus handlers fill an empty field from other fields. A menu handler
' checks a product key with SKGL and, if the key passes, stores it and leaves trial mode. The
' shared Running flag blocks that handler, and Running or ThreadIsRunning blocks closing. Database
' handlers take a connection string by the index of CmbConnection, test it and list the fields of
' the table chosen in ComboTabelle, and CmbConnection also brings one of three settings panels to
' the front.
#Region "Imports"
Imports PelsaRix.mdlMain
Imports System.Data.SqlClient

#End Region

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' TextBox6 is filled only while it is empty, so a value already typed there is never
    ''' overwritten. With TextBox1 "AB" and TextBox5 "12" it becomes "AB-12", and with TextBox5
    ''' empty it becomes just "AB".
    ''' </summary>
    Private Sub TextBox5_LostFocus_1(ByVal sender As Object, ByVal e As System.EventArgs)
        If TextBox6.Text = "" Then
            If TextBox5.Text <> "" Then
                TextBox6.Text = (TextBox1.Text & "-") + TextBox5.Text
            Else
                TextBox6.Text = TextBox1.Text
            End If
        End If

    End Sub

    Private Sub TextBox2_GotFocus_1(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Enter and Down both go forward to TextBox5, and Up goes back to TextBox1. The handlers below
    ''' follow the same pattern: forward from TextBox4 to 3 to 6 to 1, with Up reversing each step.
    ''' </summary>
    Private Sub TextBox2_KeyDown_1(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' SuppressKeyPress stops the Enter from reaching this box's KeyPress stage, so the key
            ' only moves focus and is not treated as typed input.
            e.SuppressKeyPress = True
            TextBox5.Focus()
        ElseIf e.KeyCode = Keys.Down Then
            TextBox5.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox1.Focus()
        End If
    End Sub

    Private Sub TextBox4_KeyDown_1(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            TextBox3.Focus()
        ElseIf e.KeyCode = Keys.Down Then
            TextBox3.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox5.Focus()
        End If

    End Sub

    Private Sub TextBox3_KeyDown_1(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            TextBox6.Focus()
        ElseIf e.KeyCode = Keys.Down Then
            TextBox6.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox4.Focus()
        End If
    End Sub

    Private Sub TextBox6_KeyDown_1(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            TextBox1.Focus()
        ElseIf e.KeyCode = Keys.Down Then
            TextBox1.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox3.Focus()
        End If
    End Sub

    ''' <summary>
    ''' The second ring runs 15, 16, 17, 18 and back to 15, and Up steps the opposite way. Adding a
    ''' box to this ring means changing the targets of its neighbours on both sides.
    ''' </summary>
    Private Sub TextBox15_KeyDown_1(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            TextBox16.Focus()
        ElseIf e.KeyCode = Keys.Down Then
            TextBox16.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox18.Focus()
        End If
    End Sub

    Private Sub TextBox16_KeyDown_1(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            TextBox17.Focus()
        ElseIf e.KeyCode = Keys.Down Then
            TextBox17.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox15.Focus()
        End If
    End Sub

    Private Sub TextBox17_KeyDown_1(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            TextBox18.Focus()
        ElseIf e.KeyCode = Keys.Down Then
            TextBox18.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox16.Focus()
        End If
    End Sub

    Private Sub TextBox18_KeyDown_1(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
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
    ''' TextBox15 is copied only while TextBox18 is empty, so leaving TextBox15 again after an edit
    ''' keeps the earlier copy or a typed value.
    ''' </summary>
    Private Sub TextBox15_LostFocus_1(ByVal sender As Object, ByVal e As System.EventArgs)
        If TextBox18.Text = "" Then
            TextBox18.Text = TextBox15.Text
        End If
    End Sub

    Private Sub SeriennummerEingebenToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SeriennummerEingebenToolStripMenuItem.Click
        ' While a task runs, the menu does nothing and shows no message.
        If Running = True Then
            Exit Sub
        End If


        ' When the dialog is cancelled, InputBox returns an empty string, and that string goes
        ' through the same validation as a typed key.
        Dim Input = InputBox("", PKtName)
        ' Nothing is stored or changed unless SKGL accepts the key against mdlMain.secretPhase.
        If New SKGL.Validate() With {.secretPhase = mdlMain.secretPhase, .Key = Input}.IsValid Then
            ' Clearing Trial and disabling both serial menu items stops the key from being
            ' requested or entered again in this session.
            Write_INI(PKtName, "Seriennummer", Input)
            Trial = False
            Me.Text = PKtName
            Label36.Text = PKtName
            MsgBox("Danke für Ihren Kauf", MsgBoxStyle.Information, PKtName)
            ToolStripStatusLabel5.Text = Input
            SeriennummerAnfordernToolStripMenuItem.Enabled = False
            SeriennummerEingebenToolStripMenuItem.Enabled = False
        Else
            MsgBox("Das ist kein gültiger Produktkey", MsgBoxStyle.Information, PKtName)
        End If

    End Sub


    Private Sub Button1_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ConnectNewDataBase()
    End Sub

    Private Sub ComboTabelle_SelectedIndexChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' "Bitte wählen" is the placeholder entry, so choosing it or clearing the box lists
        ' nothing.
        If ComboTabelle.Text = "" Or ComboTabelle.Text = "Bitte wählen" Then
            Exit Sub
        End If
        ' A connection type must be chosen before a table, because its index selects both the
        ' connection string and the listing routine that runs.
        If CmbConnection.Text = "" Then
            MsgBox("Bitte Verbindungsart angeben")
            Exit Sub
        End If
        ' The connection string is looked up by combo index, so the item order (0 SQL, 1 ODBC, 2
        ' Access) must match MyDataBaseConnection and both Select Case blocks.
        Dim MyConnection As String = MyDataBaseConnection(CmbConnection.SelectedIndex)
        Select Case CmbConnection.SelectedIndex
            Case 1     ' ODBC
                If TestConnectionODBC(MyConnection) = True Then
                    List_FelderODBC(MyConnection, ComboTabelle.Text, TextBox9.Text)
                Else
                    MsgBox("Datenbankverbindung nicht erfolgreich")
                End If
            ' SQL Server and Access share the generic test and field listing; only ODBC also
            ' passes the text of TextBox9.
            Case Else

                If TestConnection(MyConnection) = True Then
                    List_Felder(MyConnection, ComboTabelle.Text)
                Else
                    MsgBox("Datenbankverbindung nicht erfolgreich")
                End If
        End Select

    End Sub

    Private Sub CmbConnection_SelectedIndexChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Each connection type has its own settings panel, and the chosen one is brought to the
        ' front. Any other index, such as -1 when the selection is cleared, leaves the current
        ' panel on top.
        Select Case CmbConnection.SelectedIndex

            Case 0     ' SQL
                dbBox1.BringToFront()
            Case 1     ' ODBC
                dbBox2.BringToFront()
            Case 2     ' Access
                dbBox3.BringToFront()
        End Select


    End Sub


    Private Sub DatabasesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DatabasesToolStripMenuItem.Click

    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        CreateTelefonNumber("+420123456789", True, "IVN", True)

    End Sub

    Private Sub GroupBox1_Enter_1(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub StatusStrip1_ItemClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs)

    End Sub

    Private Sub BtnClose_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Either flag blocks closing, so the program cannot end while a task or background thread
        ' is marked running. Otherwise the user must confirm before Application.Exit runs.
        If Running = True Or ThreadIsRunning = True Then
            MsgBox("Programm kann nicht beeendet werden, da ein Task läuft")
        Else
            If MsgBox("Programm beeenden?", MsgBoxStyle.YesNo, PKtName) = MsgBoxResult.Yes Then
                Application.Exit()
            End If
        End If

    End Sub

    Private Sub BtnMinimized_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.WindowState = FormWindowState.Minimized
    End Sub

    Private Sub Panel1_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Panel1.Paint

    End Sub

    Private Sub Panel1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Panel1.MouseDown
        ' This is the same pair of calls as in Label36_MouseDown, so both controls react alike and
        ' a change here belongs there too.
        ReleaseCapture()
        SendMessage(Handle, &H112, &HF012, 0)
    End Sub

    Private Sub Label36_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub Label36_MouseDown_1(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ReleaseCapture()
        SendMessage(Handle, &H112, &HF012, 0)
    End Sub

    Private Sub LblDataBaseNumer_TextChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Val reads the leading number of the label text. So "12abc" gives 12 and enables Button3,
        ' while "", "abc", "0" or "-1" give zero or less and disable it.
        If Val(LblDataBaseNumer.Text) > 0 Then
            Button3.Enabled = True
        Else
            Button3.Enabled = False
        End If
    End Sub

    Private Sub TextBox2_TextChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub TextBox2_KeyPress_1(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' Only the characters 0 to 9 (codes 48 to 57) and Backspace are accepted; every other
        ' character is discarded.
        If (Asc(e.KeyChar) < 48 Or Asc(e.KeyChar) > 57) And e.KeyChar <> ControlChars.Back Then
            e.Handled = True
        End If
    End Sub

    Private Sub Button6_Click_1(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub NeuToolStripMenuItem1_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        NewItem()
    End Sub

End Class
