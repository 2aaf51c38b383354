' Wraps a COM instance held in one protected field and reaches its members by name through
' reflection. Each derived class's constructor picks a CLSID by process bitness, activates it
' through CreateCOMObject and stores the result. SetCOMObject can attach an existing object
' instead. InvokeGet, InvokePut and the short Invoke overloads all funnel into the three-argument
' Invoke, which returns Nothing when no object is held.
Imports System.Reflection
Imports System.Runtime.InteropServices


Namespace Global.REX.Common.Engine.Proxy
Public Class COMObject
    Protected COMObj As Object

    Public Function CreateCOMObject(ClsId As String) As Object
        ' A failed activation, such as an unregistered class, is caught and yields Nothing, so
        ' callers must test the result. A string that is not a GUID still throws from New Guid,
        ' before the Try.
        Dim assContType As Type = Type.GetTypeFromCLSID(New Guid(ClsId), False)
        Dim ass As Object
        Try
            ass = Activator.CreateInstance(assContType)
        Catch
            ass = Nothing
        End Try

        Return ass
    End Function

    Public Sub SetCOMObject(ByRef Obj As Object)
        COMObj = Obj
    End Sub

    Public Function InvokeGet(ByVal PropertyName As String) As Object
        Return Invoke(PropertyName, BindingFlags.GetProperty)
    End Function

    Public Sub InvokePut(ByVal PropertyName As String, ByVal Value As Object)
        ' SetProperty takes the new value as the last argument, so a one-element array carries it.
        Dim args(0) As Object
        args(0) = Value
        Invoke(PropertyName, BindingFlags.SetProperty, args)
    End Sub

    Public Function Invoke(ByVal MethodName As String) As Object
        Return Invoke(MethodName, BindingFlags.InvokeMethod)
    End Function

    Public Function Invoke(ByVal MethodName As String, ByVal ParamArray args() As Object) As Object
        Return Invoke(MethodName, BindingFlags.InvokeMethod, args)
    End Function

    Public Function Invoke(ByVal Name As String, ByVal bFlags As BindingFlags, ByVal ParamArray args() As Object) As Object
        If COMObj Is Nothing Then Return Nothing
        ' The binder is Nothing, so the default binder is used, and the member is looked up on the
        ' runtime type of the stored object.
        Return COMObj.GetType().InvokeMember(Name, bFlags, Nothing, COMObj, args)
    End Function

    Public Function InvokeRef(ByVal Name As String, ByVal bFlags As BindingFlags, ByRef mods() As ParameterModifier, ByRef args() As Object) As Object
        If COMObj Is Nothing Then Return Nothing
        ' The mods entries mark which COM parameters are passed by reference, so values written
        ' back by the call land in args.
        Return COMObj.GetType().InvokeMember(Name, bFlags, Nothing, COMObj, args, mods, Nothing, Nothing)
    End Function

    Public ReadOnly Property ag() As Object
        Get
            Return COMObj
        End Get
    End Property

    Public Sub Release()
        Marshal.ReleaseComObject(COMObj)
    End Sub

End Class

Public Class SysN2
    Inherits COMObject

    Public Sub New()
        ' An IntPtr size of 8 means a 64-bit process, and each bitness activates its own CLSID.
        If IntPtr.Size = 8 Then
            COMObj = CreateCOMObject("6632E8EB-CCBA-4569-814C-78856577222C")
        Else
            COMObj = CreateCOMObject("B150E9D0-0510-4BC4-AA99-BB7B805BC858")
        End If
    End Sub

    ''' <summary>
    ''' The stored object is returned as-is and converted implicitly to the interface type.
    ''' </summary>
    Public ReadOnly Property ObjectInterface() As syspathsLib.ISysn
        Get
            Return COMObj
        End Get
    End Property

    Public ReadOnly Property REP() As syspathsLib.IREP
        Get
            ' REP is read by name through InvokeGet, and the result is converted to the interface.
            Return InvokeGet("REP")
        End Get
    End Property
End Class

Public Class SysN4
    Inherits COMObject

    Public Sub New()
        ' The bitness test works the same way as in SysN2, but with its own pair of CLSIDs.
        If IntPtr.Size = 8 Then
            COMObj = CreateCOMObject("10634831-C495-4d64-82F6-B60E0A938109")
        Else
            COMObj = CreateCOMObject("ADDA5EE4-147C-42A0-8ED4-05907334B1BB")
        End If
    End Sub

    Public ReadOnly Property ObjectInterface() As syspathsLib.ISysn
        Get
            Return COMObj
        End Get
    End Property

    Public ReadOnly Property REP() As syspathsLib.IREP
        Get
            Return InvokeGet("REP")
        End Get
    End Property
End Class
End Namespace
