Imports System.Data.Common
Imports System.IO
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program's main window as the program does, through the My.Forms default instance, on
''' one STA window thread with a message loop (one for all tests: Mono's WinForms keeps the first);
''' answers the program's message and input boxes and keeps what they said.
''' </summary>
Public NotInheritable Class Programm
    Implements IDisposable

    Public Shared ReadOnly Dir As String = Application.StartupPath
    Public Const MariaDB As String = "Driver=MariaDB Unicode;Server=127.0.0.1;Port=3306;UID=pelsarix;PWD=pelsarix;"
    Public ReadOnly Said As New List(Of String)
    ''' <summary>DialogResult for the next message box, String for the next input box.</summary>
    Public ReadOnly Answers As New Queue(Of Object)
    Public Form As PelsaRix.FrmMain
    Private Shared ReadOnly Marshal As Control = StartUi()
    Private Shared Current As Programm

    ''' <summary>Writes a fresh system.ini next to the exe and removes the logs.</summary>
    Public Shared Sub Ini(ParamArray lines() As String)
        File.WriteAllLines(Path.Combine(Dir, "system.ini"), lines)
        File.Delete(Path.Combine(Dir, "error.txt"))
        File.Delete(Path.Combine(Dir, "logging.txt"))
    End Sub

    Private Shared Function StartUi() As Control
        Dim c As Control = Nothing
        Dim ready As New ManualResetEvent(False)
        Dim t As New Thread(Sub()
                                SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                                c = New Control()
                                c.CreateControl()
                                Dim tm As New Windows.Forms.Timer With {.Interval = 50}
                                AddHandler tm.Tick, Sub() Current?.Answer()
                                tm.Start()
                                ready.Set()
                                Do
                                    Application.DoEvents()
                                    Thread.Sleep(5)
                                Loop
                            End Sub) With {.IsBackground = True}
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        ready.WaitOne()
        Return c
    End Function

    Public Sub New(ParamArray answers() As Object)
        For Each a In answers : Me.Answers.Enqueue(a) : Next
        Current = Me
        Run(Sub()
                Form = PelsaRix.My.MyProject.Forms.FrmMain
                Form.Show()
            End Sub)
    End Sub

    Public Function Run(Of T)(f As Func(Of T)) As T
        Return CType(Marshal.Invoke(f), T)
    End Function

    Public Sub Run(a As Action)
        Marshal.Invoke(a)
    End Sub

    ''' <summary>Clicks a button or menu item on the window's thread and returns what was said meanwhile.</summary>
    Public Function Click(item As Object) As String
        Dim n = Said.Count
        Run(Sub() item.PerformClick())
        Return String.Join(" | ", Said.Skip(n))
    End Function

    Private Sub Answer()
        For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToArray()
            Dim text = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim box = f.Controls.OfType(Of TextBox).FirstOrDefault()
            If text IsNot Nothing Then
                Said.Add(CStr(text.GetValue(f)))
                f.DialogResult = If(Answers.Count > 0 AndAlso TypeOf Answers.Peek() Is DialogResult, CType(Answers.Dequeue(), DialogResult), DialogResult.OK)
            ElseIf box IsNot Nothing Then
                Said.Add(String.Join(" ", f.Controls.OfType(Of Label).Select(Function(l) l.Text)) & " [" & box.Text & "]")
                If Answers.Count > 0 AndAlso TypeOf Answers.Peek() Is String Then box.Text = CStr(Answers.Dequeue())
                f.DialogResult = DialogResult.OK
            End If
        Next
    End Sub

    ''' <summary>Runs SQL through the machine's ODBC and returns the rows read.</summary>
    Public Shared Function Sql(connection As String, command As String) As List(Of Object())
        Dim rows As New List(Of Object())
        Using con = DbProviderFactories.GetFactory("System.Data.Odbc").CreateConnection()
            con.ConnectionString = connection
            con.Open()
            Using cmd = con.CreateCommand()
                cmd.CommandText = command
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        Dim row(r.FieldCount - 1) As Object
                        r.GetValues(row)
                        rows.Add(row)
                    End While
                End Using
            End Using
        End Using
        Return rows
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Run(Sub()
                For Each f In Application.OpenForms.Cast(Of Form).ToArray()
                    f.Dispose()
                Next
            End Sub)
    End Sub
End Class
