' Builds the Databases menu from numbered INI sections and saves the window position on closing,
' cancelling the close while processing is running.
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents NotifyIcon2 As System.Windows.Forms.NotifyIcon


    Private Sub LoadDataBases()
        Dim i As Integer
        i = 1
        ToolStripMenuItem1.Visible = False
        ' Reads Database1, Database2, … in order; the first section with an empty Titel ends the
        ' scan, so later sections after a gap are ignored.
        Do While Get_InI("Database" & i, "Titel", "") <> ""
            AddMenu(Get_InI("Database" & i, "Titel", ""))
            i = i + 1
        Loop
        ' With Database1 and Database2 present, i ends at 3, so the item is shown; with none, i
        ' stays 1.
        If i > 1 Then ToolStripMenuItem1.Visible = True
    End Sub
    Private Sub AddMenu_1(MyValue As String)
        Dim mi As ToolStripMenuItem
        mi = New ToolStripMenuItem With {.Text = MyValue}
        DatabasesToolStripMenuItem.DropDownItems.Add(mi)
    End Sub


    Private Sub Form1_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Running Then
            MsgBox("Verarbeitung läuft, Programm kann nicht beendet werden", vbCritical, PKtName)
            e.Cancel = True
        End If
        ' Runs even when the close was cancelled above.
        Write_INI(Me.Name, "Left", CStr(Me.Location.X))
        Write_INI(Me.Name, "Top", CStr(Me.Location.Y))
    End Sub

End Class
