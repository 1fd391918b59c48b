' Stand-in for System.Management (WMI, a Windows service) under Mono: the one value the program
' reads, the VolumeSerialNumber of a Win32_LogicalDisk. Every drive letter stands for the root
' file system here; its serial is the file system ID that statfs reports, as `stat -f -c %i /`
' prints it.
Namespace Global.System.Management
    Public Class ManagementObject
        Implements IDisposable

        ' struct statfs of 64-bit Linux, 120 bytes; f_fsid is its 15th and 16th int.
        Private Declare Function statfs Lib "libc" (path As String, <Runtime.InteropServices.Out> buf As Integer()) As Integer

        Public Sub New(path As String)
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Dim buf(29) As Integer
                If statfs("/", buf) <> 0 Then Throw New IO.IOException("statfs /")
                Return buf(14).ToString("x8") & buf(15).ToString("x8")
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
