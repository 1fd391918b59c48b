Imports System.Diagnostics
Imports System.IO

''' <summary>The timed task, destination settings, licence, window and tray, minimized start, logs.</summary>
Public Class WindowTests

    ''' <summary>
    ''' Each window test has three source rows, the sync settings, the extra lines given, and two
    ''' saved sources: SQL as 1 and ODBC as 2.
    ''' </summary>
    Private Shared Function Start(ParamArray ini As String()) As Programm
        Daten.Fill(3)
        Programm.Ini(SyncSettings.Concat(ini).Concat(Source(1, "SQL", 0)).Concat(Source(2, "ODBC", 1)).ToArray())
        Return New Programm()
    End Function

    ''' <summary>
    ''' Visibility, window state and tray-icon visibility in one string, for example
    ''' "False|Minimized|True" when the window is in the tray.
    ''' </summary>
    Private Shared Function Zustand(p As Programm) As String
        Return p.Run(Function() p.Form.Visible & "|" & p.Form.WindowState.ToString() & "|" & p.Form.NotifyIcon1.Visible)
    End Function

    ''' <summary>
    ''' Polls every 100 ms for up to 20 seconds and returns quietly on timeout, so the assertion
    ''' that follows reports the failure.
    ''' </summary>
    Private Shared Sub Warte(bis As Func(Of Boolean))
        Dim Ende = Now.AddSeconds(20)
        While Not bis() And Now < Ende
            Threading.Thread.Sleep(100)
        End While
    End Sub

    <Fact>
    Public Sub Timed_task_counts_down_and_syncs_every_saved_database_when_licensed()
        Using p = Start("StarteTimer=1")
            ' Even with StarteTimer=1, a trial start shows no task button and starts no worker.
            Assert.False(p.Run(Function() p.Form.Button4.Visible Or p.Form.BackgroundWorker1.IsBusy))
            p.Run(Sub()
                      ' Trial is shared state: it is switched off to allow the task and set back
                      ' to True at the end. The button is shown by hand.
                      PelsaRix.mdlMain.Trial = False
                      p.Form.Button4.Visible = True
                  End Sub)
            p.Click(p.Form.Button4)
            ' An interval of 15 minutes counts down from 900 seconds.
            Assert.Equal("Stoppe Task|900 Sekunden", p.Run(Function() p.Form.Button4.Text & "|" & p.Form.Label20.Text))
            Warte(Function() p.Run(Function() p.Form.Label20.Text) <> "900 Sekunden")
            Assert.Matches("^8\d\d Sekunden$", p.Run(Function() p.Form.Label20.Text))
            p.Click(p.Form.Button4)
            Warte(Function() Not p.Run(Function() p.Form.BackgroundWorker1.IsBusy))
            ' Stopping during the countdown syncs nothing.
            Assert.Empty(Rows())
            ' With InterVal 0, the next start of the task syncs at once; six rows means three from
            ' each saved source.
            PelsaRix.mdlMain.Write_INI("Settings", "InterVal", "0")
            p.Click(p.Form.Button4)
            Warte(Function() Rows().Count = 6)
            p.Click(p.Form.Button4)
            Warte(Function() Not p.Run(Function() p.Form.BackgroundWorker1.IsBusy))
            ' After stopping, the button offers Starte Task again and the countdown label is
            ' hidden.
            Assert.Equal("Starte Task|False", p.Run(Function() p.Form.Button4.Text & "|" & p.Form.Label20.Visible))
            Assert.Equal({"1;1", "1;2", "1;3", "2;1", "2;2", "2;3"}, Rows("FromDatabase, IDNumber"))
            PelsaRix.mdlMain.Trial = True
        End Using
    End Sub

    <Fact>
    Public Sub Destination_settings_are_shown_saved_and_used_at_the_next_start()
        ' The Access target fehlt.mdb does not exist, and Fill(0) leaves an empty sync database
        ' ready.
        Programm.Ini("[Settings]", "Typ=0", "Datenbank=" & Path.Combine(Programm.Dir, "fehlt.mdb"))
        Daten.Fill(0)
        Using p As New Programm()
            Assert.False(p.Run(Function() p.Form.SettingsToolStripMenuItem.Visible))
            ' The menu item is hidden, but PerformClick still opens the destination dialog, which
            ' starts on Access.
            p.Run(Sub() p.Form.SettingsToolStripMenuItem.PerformClick())
            Dim d = p.Run(Function() PelsaRix.My.MyProject.Forms.FrmDestinationDatabase)
            Assert.True(p.Run(Function() d.Visible And d.RadioAccess.Checked))
            p.Run(Sub()
                      d.RadioSQL.Checked = True : d.TextServer.Text = "127.0.0.1" : d.TextPort.Text = "3306" : d.TextDatenbank.Text = "pelsarix_sync"
                      d.TextUser.Text = "pelsarix" : d.TextPassword.Text = "pelsarix" : d.CheckDirekt.Checked = True
                  End Sub)
            Assert.Equal("Einstellungen gespeichert", p.Click(d.BtnSave))
        End Using
        Using p As New Programm()
            ' The saved SQL target is read at the next start and offers DalmetroKontakte.
            Assert.Equal({"DalmetroKontakte"}, p.Run(Function() p.Form.ComboZielTables.Items.Cast(Of String).ToArray()))
        End Using
    End Sub

    <Fact>
    Public Sub A_wrong_or_empty_key_is_refused_and_the_machine_code_is_offered()
        ' The first input box gets a made-up key, the second an empty string.
        Using p As New Programm("ABCDE-FGHIJ-KLMNO-PQRST", "")
            ' An input box is recorded as its label text plus its box text in brackets. Both are
            ' empty here, and the refusal follows.
            Assert.StartsWith(" [] | Das ist kein gültiger Produktkey", p.Click(p.Form.SeriennummerEingebenToolStripMenuItem))
            Assert.StartsWith(" [] | Das ist kein gültiger Produktkey", p.Click(p.Form.SeriennummerEingebenToolStripMenuItem))
            Assert.True(PelsaRix.mdlMain.Trial)
            Assert.EndsWith("(Trial)", p.Run(Function() p.Form.Text))
            Assert.Matches("^Diesen Maschinencode bitte mitsenden: \[\w+\]$", p.Click(p.Form.SeriennummerAnfordernToolStripMenuItem))
        End Using
        ' A refused key leaves no Seriennummer entry in system.ini.
        Assert.DoesNotContain("Seriennummer", File.ReadAllText(Path.Combine(Programm.Dir, "system.ini")))
    End Sub

    <Fact>
    Public Sub Window_ends_only_when_nothing_runs_and_keeps_its_position()
        Using p = Start()
            ' While Running is True, the close button and the tray's close item refuse to end the
            ' program.
            p.Run(Sub() p.Form.Running = True)
            Assert.Equal("Programm kann nicht beeendet werden, da ein Task läuft", p.Click(p.Form.BtnClose))
            Assert.Equal("Programm kann nicht beeendet werden, da ein Task läuft", p.Click(p.Form.ToolStripMenuItem5))
            p.Run(Sub() p.Form.Close())
            ' Close() raises its own message box, which only Said records, because Run returns
            ' nothing.
            Assert.Equal("Verarbeitung läuft, Programm kann nicht beendet werden", p.Said.Last())
            Assert.False(p.Run(Function() p.Form.IsDisposed))
            p.Run(Sub() p.Form.Running = False)
            ' This box is answered OK, since no DialogResult is queued, and the window stays open;
            ' the queued Yes on the next ask closes it.
            Assert.Equal("Programm beeenden?", p.Click(p.Form.BtnClose))
            p.Answers.Enqueue(DialogResult.Yes)
            p.Run(Sub() p.Form.Location = New Drawing.Point(123, 45))
            Assert.Equal("Programm beeenden?", p.Click(p.Form.BeendenToolStripMenuItem))
            ' Closing may finish after the click returns, so the test waits for the disposal.
            Warte(Function() p.Run(Function() p.Form.IsDisposed))
            Assert.True(p.Run(Function() p.Form.IsDisposed))
        End Using
        ' The position is written as Left=123 on closing and restored at the next start.
        Assert.Contains("Left=123", File.ReadAllLines(Path.Combine(Programm.Dir, "system.ini")))
        Using p As New Programm()
            Assert.Equal(New Drawing.Point(123, 45), p.Run(Function() p.Form.Location))
        End Using
    End Sub

    ''' <summary>The dark pixels on the screen where the menu bar shows Datei and Datenbanken.</summary>
    Private Shared Function MenuBarInk(p As Programm) As Integer
        ' Copies a 200 by 20 pixel area of the screen from the menu bar's top-left corner.
        Return p.Run(Function()
                         Dim r = p.Form.MenuStrip1.RectangleToScreen(New Drawing.Rectangle(0, 0, 200, 20))
                         Using b As New Drawing.Bitmap(r.Width, r.Height)
                             Using g = Drawing.Graphics.FromImage(b)
                                 g.CopyFromScreen(r.Location, Drawing.Point.Empty, r.Size)
                             End Using
                             ' i walks the pixels row by row: x is i Mod width and y is i \ width.
                             ' Pixels with brightness below 0.3 count as drawn text.
                             Return Enumerable.Range(0, r.Width * r.Height).Count(Function(i) b.GetPixel(i Mod r.Width, i \ r.Width).GetBrightness() < 0.3)
                         End Using
                     End Function)
    End Function

    <Fact>
    Public Sub Pressing_the_title_bar_keeps_the_program_running()
        Using p = Start()
            For Each c As Control In {p.Form.Panel1, p.Form.Label36}
                ' OnMouseDown is protected, so reflection calls it with a left press at (5, 5), as
                ' on the title bar. The window must stay visible afterwards.
                p.Run(Sub() GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
                          Invoke(c, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)}))
            Next
            Assert.True(p.Run(Function() p.Form.Visible))
        End Using
    End Sub

    <Fact>
    Public Sub Minimizing_goes_to_the_tray_and_Oeffnen_or_a_double_click_brings_the_window_back()
        Using p = Start()
            ' Minimizing hides the window and shows the tray icon.
            p.Click(p.Form.BtnMinimized)
            Warte(Function() Zustand(p) = "False|Minimized|True")
            Assert.Equal("False|Minimized|True", Zustand(p))
            ' The tray menu is opened at (900, 900) before its Öffnen item, ToolStripMenuItem3, is
            ' clicked.
            p.Run(Sub() p.Form.ContextMenuStrip1.Show(New Drawing.Point(900, 900)))
            p.Click(p.Form.ToolStripMenuItem3)
            ' Restoring takes effect only after the window's messages run, hence the fixed wait.
            Threading.Thread.Sleep(1000)
            Assert.Equal("True|Normal|True", Zustand(p))
            ' A restored window must also repaint its menu bar, not only become visible.
            Assert.True(MenuBarInk(p) > 0, "the menu bar is blank")
            p.Click(p.Form.BtnMinimized)
            Warte(Function() Zustand(p) = "False|Minimized|True")
            ' A double click on the tray icon, raised by reflection, brings the window back and
            ' hides the icon.
            p.Run(Sub() GetType(NotifyIcon).GetMethod("OnMouseDoubleClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
                      Invoke(p.Form.NotifyIcon1, {New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0)}))
            Threading.Thread.Sleep(1000)
            Assert.Equal("True|Normal|False", Zustand(p))
        End Using
        ' With Minimized=1 but the sync database dropped, the window is expected to show normally.
        Programm.Ini(SyncSettings.Concat({"Minimized=1"}).ToArray())
        Programm.Sql(Programm.MariaDB, "DROP DATABASE pelsarix_sync")
        Using p As New Programm()
            Assert.Equal("True|Normal|False", Zustand(p))
        End Using
    End Sub

    ''' <summary>
    ''' Runs xwininfo and returns its standard output.
    ''' </summary>
    Private Shared Function Xwininfo(args As String) As String
        Using x = Process.Start(New ProcessStartInfo("xwininfo", args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Return x.StandardOutput.ReadToEnd()
        End Using
    End Function

    ''' <summary>The map states of the X windows that bear the main window's title.</summary>
    Private Shared Function Fenster() As List(Of String)
        ' Keeps the tree lines whose quoted window name ends in (Trial). Their first word is the
        ' window id, and each id is asked for its Map State line.
        Return Xwininfo("-root -tree").Split(CChar(vbLf)).Where(Function(l) l.Contains("(Trial)""")).
            Select(Function(l) Xwininfo("-id " & l.Trim().Split(" "c)(0)).Split(CChar(vbLf)).First(Function(m) m.Contains("Map State")).Trim()).ToList()
    End Function

    <Fact>
    Public Sub Started_with_Minimized_the_program_shows_no_window_when_the_sync_database_is_reachable()
        ' Fill(0) leaves the sync database in place, so it is reachable.
        Daten.Fill(0)
        ' The exe's own folder; the test assemblies run from a shadow copy.
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        File.WriteAllLines(Path.Combine(bin, "system.ini"), SyncSettings)
        ' Runs the real exe under mono with /Minimized in its own folder, so it reads the
        ' system.ini written there.
        Using pr = Process.Start(New ProcessStartInfo("mono", "PelsaRix.exe /Minimized") With {.WorkingDirectory = bin, .UseShellExecute = False})
            Warte(Function() Fenster().Count > 0)
            ' Waits three more seconds so that a late show would be caught. The test expects
            ' exactly one window, still unmapped.
            Threading.Thread.Sleep(3000)
            Dim states = Fenster()
            pr.Kill()
            Assert.Equal({"Map State: IsUnMapped"}, states)
        End Using
    End Sub

    <Fact>
    Public Sub Sync_lines_go_to_logging_txt_and_errors_to_error_txt()
        Using p = Start()
            ' Loads the SQL source, then drops its table so that the sync fails. The log still
            ' records Start Sync, and the error names kontakte.
            p.Click(p.Run(Function() p.Form.DatabasesToolStripMenuItem.DropDownItems(2)))
            Programm.Sql(Quelle, "DROP TABLE kontakte")
            p.Click(p.Form.Button3)
        End Using
        Assert.Contains("Start Sync", File.ReadAllText(Path.Combine(Programm.Dir, "logging.txt")))
        Assert.Contains("kontakte", File.ReadAllText(Path.Combine(Programm.Dir, "error.txt")))
    End Sub

End Class
