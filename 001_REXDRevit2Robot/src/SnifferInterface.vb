Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports REX.Foundation.Forms

''' <summary>
''' With IDispatch, late-bound COM callers invoke members by DispId, so these ids must stay
''' unchanged.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface IComToNetObserverWarapper

    <DispId(1)> _
        Function ShouldContinue() As Boolean

    <DispId(2)> _
        Sub Message(ByVal message As String)

    <DispId(3)> _
        Function Confirm(ByVal observerConfirmationDesc As Integer) As Boolean

End Interface


''' <summary>
''' This is a duplex contract: the service can call Message and Confirm on the client through
''' IRobotSnifferCallback.
''' </summary>
<ServiceContract(CallbackContract:=GetType(IRobotSnifferCallback))> _
Public Interface IRobotSniffer

    <OperationContract()> _
    Function RevitIsSniffing() As Boolean

    ''' <summary>
    ''' WCF sends the updated strSMX back to the caller when the operation returns.
    ''' </summary>
    <OperationContract()> _
    Sub RunTransfer(ByRef strSMX As String, ByVal transferSettings As String, ByVal assemblyPath As String)

    <OperationContract()> _
    Sub RunEpilog(ByRef strSMX As String, ByVal transferSettings As String, ByVal assemblyPath As String)

    <OperationContract()> _
    Sub Cancel()

End Interface

Public Interface IRobotSnifferCallback

    <OperationContract()> _
    Sub Message(ByVal mess As String)

    ''' <summary>
    ''' This callback returns a value, so the service waits for the client's answer.
    ''' </summary>
    <OperationContract()> _
    Function Confirm(ByVal observerConfirmationDesc As Integer) As Boolean

End Interface
