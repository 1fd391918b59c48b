' Holds the form's disposal logic, its context-menu items, two user32 imports, a drop-shadow
' class-style flag and public minute, second and running-state fields.
Imports System.Data.SqlClient

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Managed components are released only on an explicit Dispose, not from the finalizer,
            ' and components stays Nothing when the designer created none.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Sitting in Finally, the base Dispose runs even if disposing the components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Friend WithEvents BeendenToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents ToolStripMenuItem3 As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem4 As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem5 As ToolStripMenuItem
    Friend WithEvents DatenbankEinstellungenToolStripMenuItem As ToolStripMenuItem

    ''' <summary>
    ''' Declared as a Sub, so the return value is dropped, and both message parameters pass 32-bit
    ''' integers.
    ''' </summary>
    Public Declare Sub SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal iParam As Integer)

    Private Declare Sub ReleaseCapture Lib "user32.dll" ()

    ''' <summary>
    ''' Window-class style bit for a drop shadow.
    ''' </summary>
    Private Const CS_DROPSHADOW As Integer = &H20000

    Public Minuten As Integer
    Public Sekunden As Integer
    Public Running As Boolean
    Public TimerStartet As Boolean

End Class
