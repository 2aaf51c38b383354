''' <summary>
''' Win32 calls on windows of the host process.
''' </summary>
Public Class External
    Private Declare Function NativeEnableWindow Lib "user32" Alias "EnableWindow" (ByVal hWnd As IntPtr, ByVal bEnable As Int32) As Int32

    ''' <summary>
    ''' Enables (non-zero) or disables (0) mouse and keyboard input to the window. Where user32
    ''' does not exist the window is left as it is.
    ''' </summary>
    Public Shared Sub EnableWindow(ByVal hWnd As Int32, ByVal bEnable As Int32)
        Try
            NativeEnableWindow(New IntPtr(hWnd), bEnable)
        Catch ex As DllNotFoundException
        Catch ex As EntryPointNotFoundException
        End Try
    End Sub
End Class
