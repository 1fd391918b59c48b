Imports System.Threading

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sets a label's text from any thread; from the worker thread the change is handed to the
    ''' label's own thread.
    ''' </summary>
    Private Sub SetLabelTxt(ByVal text As String, ByVal lbl As Label)
        If lbl.InvokeRequired Then
            lbl.BeginInvoke(New setLabelTxtInvoker(AddressOf SetLabelTxt), text, lbl)
        Else
            lbl.Text = text
        End If
    End Sub

    ''' <summary>
    ''' Advances the progress bar by one step, starting again at its minimum after the maximum, and
    ''' lets the window handle its messages, so that Stop can be clicked during a sync.
    ''' </summary>
    Private Sub ProgressBarValue()
        If ToolStripProgressBar1.Value >= ToolStripProgressBar1.Maximum Then
            ToolStripProgressBar1.Value = ToolStripProgressBar1.Minimum
        Else
            ToolStripProgressBar1.Value += 1
        End If
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' One pass of the worker loop: BackgroundWorker1_DoWork counts each pass as one second.
    ''' </summary>
    Private Sub RunProcess()
        Thread.Sleep(1000)
    End Sub

    Private Sub SeriennummerAnfordernToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SeriennummerAnfordernToolStripMenuItem.Click
        ' A key is tied to the drive serial: the user sends this machine code with the request.
        InputBox("Diesen Maschinencode bitte mitsenden:", PKtName, HDDSerial)
    End Sub

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click
        MsgBox(PKtName & " " & GetProgramVersion(), MsgBoxStyle.Information, PKtName)
    End Sub

End Class
