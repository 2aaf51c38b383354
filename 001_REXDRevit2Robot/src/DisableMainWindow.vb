''' <summary>
''' get Revit2Robot window as IWin32window
''' </summary>
''' <remarks></remarks>
Public Class RobotI32Window : Implements System.Windows.Forms.IWin32Window
    Private m_Handle As IntPtr = CType(0, IntPtr)
    Public ReadOnly Property Handle() As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            Return m_Handle

        End Get
    End Property

    Public Sub New()
        ' If the handle cannot be read, Handle stays zero.
        On Error Resume Next
        m_Handle = System.Diagnostics.Process.GetCurrentProcess.MainWindowHandle()

    End Sub

    ''' <summary>
    ''' The process main window as the owner of message boxes; Nothing when the process has none
    ''' (zero handle), so that they are shown without an owner.
    ''' </summary>
    Public Shared Function MainWindowOrNothing() As RobotI32Window
        Dim window As New RobotI32Window()
        Return If(window.Handle = IntPtr.Zero, Nothing, window)
    End Function

End Class


''' <summary>
''' Disables the process main window while alive; wrap in Using so Dispose re-enables it even after
''' an exception.
''' </summary>
Public Class DisableMainWnd : Implements IDisposable

    Private disposedValue As Boolean        ' To detect redundant calls
    Dim hwnd As IntPtr
    Public Sub New()

        hwnd = System.Diagnostics.Process.GetCurrentProcess.MainWindowHandle

        External.EnableWindow(CType(hwnd, Int32), 0)
    End Sub

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Only the first Dispose re-enables the window; later calls do nothing.
        If Not Me.disposedValue Then
            External.EnableWindow(CType(hwnd, Int32), 1)
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
