' Shows the wait cursor on a form while an instance lives, as in a Using block: New turns it on,
' Dispose off. A shared counter makes nested instances keep the cursor until the last one is
' disposed.
#Region "Hourglass-Cursor erstellen"

Public Class Cls_Hourglass
    Implements IDisposable

    Private ReadOnly _formInstance As Form
    ''' <summary>
    ''' Counts live instances across all forms.
    ''' </summary>
    Private Shared _instanceCounter As Integer

    Public Sub New(ByVal pFormInstance As Form)
        _formInstance = pFormInstance
        _instanceCounter += 1
        Enabled = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _instanceCounter -= 1
        Enabled = False
    End Sub

    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer,
                                             ByVal wp As IntPtr, ByVal lp As IntPtr) As IntPtr

    End Function

    Public Property Enabled As Boolean
        Get
            Return _formInstance.UseWaitCursor
        End Get
        Set(value As Boolean)

            If _formInstance IsNot Nothing AndAlso Enabled <> value Then
                ' While the application-wide wait cursor is on, switching off is ignored.
                If Not Application.UseWaitCursor OrElse value Then
                    ' Example: two nested instances raise the counter to 2; the inner Dispose
                    ' leaves 1 and keeps the cursor, the outer leaves 0 and clears it.
                    If value OrElse _instanceCounter <= 0 Then
                        _formInstance.UseWaitCursor = value
                        ' From another thread the message is posted to the form's own thread.
                        If _formInstance.InvokeRequired Then
                            _formInstance.BeginInvoke(New Action(
                                Sub()
                                    If _formInstance.Handle <> IntPtr.Zero Then
                                        ' Forces a mouse move and the new cursor shape will appear immediatly
                                        SendMessage(_formInstance.Handle, 32, _formInstance.Handle, New IntPtr(1))
                                    End If
                                End Sub))
                        Else
                            If _formInstance.Handle <> IntPtr.Zero Then
                                ' Forces a mouse move and the new cursor shape will appear immediatly
                                SendMessage(_formInstance.Handle, 32, _formInstance.Handle, New IntPtr(1))
                            End If
                        End If
                    End If
                End If
            End If
        End Set
    End Property


End Class

#End Region
