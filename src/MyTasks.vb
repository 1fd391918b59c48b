Imports System.Threading

#Region "Thread"
Public Class MyTasks
    Public Shared _thread As Thread
    Public Shared _shutdownEvent As New ManualResetEvent(False)

    ''' <summary>
    ''' The interval is read once per Start, so a changed setting takes effect only after the thread
    ''' is restarted. With an interval of 0 or less, the sync condition holds after every second.
    ''' </summary>
    Public Shared Sub DoWork()
        Dim i As Integer = Val(Get_InI("Settings", "InterVal", "15")) 'Default 15 Minuten 
        Dim Counter As Integer = 0                                    'Sekunden Zähler 
        Dim minute As Integer = 0

        Do
            ' set the Boolean flag to True that you can show in your Form, that this thread is active.
            ThreadIsRunning = True

            ' Sleep for one second.
            System.Threading.Thread.Sleep(TimeSpan.FromSeconds(1.0))
            Try
                Counter += 1
                ' Counter holds seconds and minute holds whole minutes since the last sync. For
                ' example, with i = 15, minute = 0 and Counter = 1, the display shows "14 min 59
                ' sek".
                If Counter >= 60 Then
                    minute += 1
                    Counter = 0
                End If
                ' Counter is 0 only right after a minute rollover, so the full remaining minutes
                ' are shown without seconds.
                If Counter = 0 Then
                    If i - minute <= 0 Then
                        ThreadOutput = 60 - Counter & " sek"
                    Else
                        ThreadOutput = i - minute & " min"
                    End If
                Else
                    If i - minute - 1 <= 0 Then
                        ThreadOutput = 60 - Counter & " sek"
                    Else
                        ThreadOutput = i - minute - 1 & " min" & " " & 60 - Counter & " sek"
                    End If
                End If
                If minute >= i Then
                    ' The sync runs on this worker thread, and the countdown pauses until it
                    ' returns. Both counters are reset afterwards, so the next interval starts
                    ' after the sync ends.
                    FrmMain.SyncMyDataBases(False)
                    Counter = 0
                    minute = 0
                End If
                ' Check if you get a shutdown event. But check only if the event is not recognized (!stop),
                ' else your loop will run until the end of the time (sure, when try for over an hour, it may be an idea to wait one second).
                If _shutdownEvent.WaitOne(0) Then
                    Exit Do
                End If
            Catch ex As System.Threading.SynchronizationLockException
            End Try
            ' loop until you get the shutdown event.
        Loop While Not _shutdownEvent.WaitOne(0)
        ' set the Boolean flag to False that you can show in your Form, that this thread is dead.
        ThreadOutput = i & " min"
        ThreadIsRunning = False
    End Sub

    Public Shared Sub Start()
        ' The event must be reset before the new thread starts. Otherwise a Set left over from a
        ' previous Stop would end the new loop after its first second.
        _shutdownEvent.Reset()                          'Setzt den ManualResetEvent zurück.
        _thread = New Thread(AddressOf DoWork)          'Erstellt ein neuer Thread.
        _thread.Start()
    End Sub

    Public Shared Sub [Stop]()
        _shutdownEvent.Set()                           'Setzt den ManualResetEvent.
        ' Join blocks the caller until DoWork leaves its loop. That can take up to a second, plus
        ' any sync that is already running.
        _thread.Join()
        ThreadIsRunning = False
    End Sub
End Class
#End Region 'Thread
