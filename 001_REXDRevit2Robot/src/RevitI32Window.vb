' Supplies a window handle to own dialogs and message boxes. The constructor takes the parent from
' the shared REX context, accepting either a raw IntPtr or an IWin32Window, and falls back to the
' process main window when there is no context or no parent; any error in between is ignored and
' leaves the handle at zero.
Imports REX.Common

''' <summary>
''' Revit win32 class
''' </summary>
Public Class RevitI32Window
    Implements System.Windows.Forms.IWin32Window

    Private m_Handle As IntPtr = 0

    Public ReadOnly Property Handle() As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            Return m_Handle
        End Get
    End Property

    Public Sub New()
        On Error Resume Next

        If Not m_REXAppContext Is Nothing AndAlso Not m_REXAppContext.Control.Parent Is Nothing Then
            If TypeOf m_REXAppContext.Control.Parent Is IntPtr Then
                m_Handle = CType(CType(m_REXAppContext.Control.Parent, IntPtr), IntPtr)
            ElseIf TypeOf m_REXAppContext.Control.Parent Is System.Windows.Forms.IWin32Window Then
                m_Handle = CType(CType(CType(m_REXAppContext.Control.Parent, System.Windows.Forms.IWin32Window).Handle, IntPtr), IntPtr)
            End If
        Else
            m_Handle = Diagnostics.Process.GetCurrentProcess.MainWindowHandle
        End If
    End Sub
End Class
