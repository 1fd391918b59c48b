Imports System.Data.OleDb

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

#Region "TextBoxen"
    Private Delegate Sub setLabelTxtInvoker(ByVal text As String, ByVal lbl As Label)


    Private Sub TextBox3_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox3.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Suppressing the key stops the Enter key from reaching the text box. Up and Down only
            ' move focus.
            e.SuppressKeyPress = True
            TextBox6.Focus()
        ElseIf e.KeyCode = Keys.Down Then
            TextBox6.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox4.Focus()
        End If
    End Sub

    Private Sub TextBox4_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox4.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            TextBox3.Focus()
        ElseIf e.KeyCode = Keys.Down Then
            TextBox3.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox5.Focus()
        End If
    End Sub

    Private Sub TextBox5_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox5.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            TextBox4.Focus()
        ElseIf e.KeyCode = Keys.Down Then
            TextBox4.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox2.Focus()
        End If
    End Sub

    Private Sub TextBox5_LostFocus(sender As Object, e As EventArgs) Handles TextBox5.LostFocus
        ' TextBox6 is filled only while it is empty, so a value typed by the user is kept. For
        ' example, "A" and "B" give "A-B".
        If TextBox6.Text = "" Then
            If TextBox5.Text <> "" Then
                TextBox6.Text = TextBox1.Text & "-" & TextBox5.Text
            Else
                TextBox6.Text = TextBox1.Text
            End If
        End If

    End Sub
    Private Sub TextBox6_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox6.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            TextBox1.Focus()
        ElseIf e.KeyCode = Keys.Down Then
            TextBox1.Focus()
        ElseIf e.KeyCode = Keys.Up Then
            TextBox3.Focus()
        End If
    End Sub
#End Region 'TextBoxen

    Private Sub ToolStripStatusLabel5_Click(sender As Object, e As EventArgs) Handles ToolStripStatusLabel5.Click
    End Sub

    Private Sub UpdateDataBase()
        Dim i As Integer = 1
        Dim sqlStmt As String = ""
        Dim sqlStmt2 As String = ""
        Dim cmd As New OleDbCommand
        Dim sZielDB As String = CreateSyncConnectionStrg()

        If TestConnection(sZielDB) Then
            Dim ZielConnection As New OleDbConnection(sZielDB)
            ZielConnection.Open()

            ' The loop stops at the first DatabaseN section without a Titel. Sections must
            ' therefore be numbered without gaps, starting at 1.
            While Get_InI("Database" & i, "Titel", "") <> ""            'solange es eine weitere Datenbank gibt
                Dim DBtyp As Integer = Val(Get_InI("Settings", "Typ", "0"))
                Dim TabName As String = Get_InI("Database" & i, "ZielTabelle", "")
                If TabName <> "" Then
                    If Not DbTableExists(TabName, sZielDB) Then
                        CreateNewDalmetroDataTable(TabName, sZielDB)
                    End If

                    ' Extra1 serves as the marker for both columns. When it is missing, Extra1 and
                    ' Extra2 are added together.
                    If Not DbFieldExists("Extra1", TabName, sZielDB) Then       'Wenn eine Spalte nicht existiert dann prüfen ob alle Spalten vorhanden sind.

                        Select Case DBtyp
                            Case 0
                                ' Doubling "]" keeps a bracket in the table name from closing the
                                ' bracketed identifier early.
                                sqlStmt = "ALTER TABLE [" & TabName.Replace("]", "]]") & "] ADD [Extra1] CHAR(50) NULL;"
                                sqlStmt2 = "ALTER TABLE [" & TabName.Replace("]", "]]") & "] ADD [Extra2] CHAR(50) NULL;"
                            Case 1
                                sqlStmt = "ALTER TABLE [" & TabName.Replace("]", "]]") & "] ADD [Extra1] [varchar] (50) NULL;"
                                sqlStmt2 = "ALTER TABLE [" & TabName.Replace("]", "]]") & "] ADD [Extra2] [varchar] (50) NULL;"
                        End Select
                        cmd.Connection = ZielConnection
                        ExeCuteQuery(sqlStmt, cmd)
                        ExeCuteQuery(sqlStmt2, cmd)

                    End If
                End If
                i += 1      'setzt den zähler hoch.
            End While
            ZielConnection.Close()
        End If
    End Sub

#Region "Notify Icon"
    Private Sub NeuToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles NeuToolStripMenuItem1.Click
        NewItem()
    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        Try
            ' Restores the window as Öffnen does, and hides the tray icon until the next minimize.
            ToolStripMenuItem3_Click(sender, e)
            NotifyIcon1.Visible = False
        Catch ex As Exception
            ' The last frame of the exception trace is this handler's own method. File name and
            ' line are only available when debug symbols are present; otherwise the line is 0.
            Dim oStackTrace As StackTrace = New StackTrace(ex, True)

            'hole die aktuelle Methode, Zeile und Programmdateinamen
            Dim aktuelleMethode = oStackTrace.GetFrame(oStackTrace.FrameCount - 1)
            Dim iZeilennummer As Integer = aktuelleMethode.GetFileLineNumber
            Dim sMethode As String = aktuelleMethode.GetMethod().Name
            Dim sProgrammName As String = aktuelleMethode.GetFileName

            ' Inside the IDE the error is shown in a message box; in normal use it is written only
            ' to the log file.
            If IsExecutedInIDE() Then
                MessageBox.Show("Fehler in " & ExtractFileName(sProgrammName) & vbNewLine & "Methode: " & sMethode & vbNewLine & "Zeile " & iZeilennummer & vbNewLine & "Meldung:" & ex.Message, PKtName, MessageBoxButtons.OK)
            Else
                WriteErrorLogFile(sMethode, ExtractFileName(sProgrammName), iZeilennummer, ex.Message)
            End If
        End Try
    End Sub

    Private Sub ToolStripMenuItem5_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem5.Click
        CloseMyApplication()
    End Sub

    Private Sub ToolStripMenuItem3_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem3.Click
        ' The restore runs only when the form is not already in the Normal state. Minimizing hid
        ' the form (Form1_Resize), so it is shown again. Under Mono the window manager restores the
        ' window only after this call; until then the form still reads as minimized and
        ' Form1_Resize would hide it again, so it is shown once that has happened.
        If Me.WindowState <> FormWindowState.Normal Then
            Me.WindowState = FormWindowState.Normal
            Me.ShowInTaskbar = True
            Dim Bis As Date = Now.AddSeconds(2)
            Do While Me.WindowState = FormWindowState.Minimized And Now < Bis
                Application.DoEvents()
            Loop
            Me.Show()
            ' Mono paints the menu bar while the window is still hidden, and that paint stays
            ' blank, so it is painted again now that the window shows.
            MenuStrip1.Invalidate()
        End If
    End Sub

    Private Sub DatenbankEinstellungenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DatenbankEinstellungenToolStripMenuItem.Click
        FrmDestinationDatabase.Show()
    End Sub


#End Region 'Notify Icon
End Class
