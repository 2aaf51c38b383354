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
    ''' Returns when the transfer has finished; the resulting model comes back through the callback's Finished.
    ''' </summary>
    <OperationContract()> _
    Sub RunTransfer(ByVal strSMX As String, ByVal transferSettings As String, ByVal assemblyPath As String)

    <OperationContract()> _
    Sub RunEpilog(ByVal strSMX As String, ByVal transferSettings As String, ByVal assemblyPath As String)

    <OperationContract()> _
    Sub Cancel()

End Interface

Public Interface IRobotSnifferCallback

    <OperationContract(IsOneWay:=True)> _
    Sub Message(ByVal mess As String)

    <OperationContract(IsOneWay:=True)> _
    Sub Started()

    <OperationContract(IsOneWay:=True)> _
    Sub Finished(ByVal errorMessage As String, ByVal strSMX As String)

    ''' <summary>
    ''' This callback returns a value, so the service waits for the client's answer.
    ''' </summary>
    <OperationContract()> _
    Function Confirm(ByVal observerConfirmationDesc As Integer) As Boolean

End Interface

''' <summary>
''' Where the connector add-in serves IRobotSniffer: the address in the environment variable SMX_CONNECTOR_ADDRESS,
''' else a fixed port on this machine.
''' </summary>
Public Module RobotSnifferEndpoint

    Public Const AddressVariable As String = "SMX_CONNECTOR_ADDRESS"

    Public ReadOnly Property Address As String
        Get
            Dim value As String = Environment.GetEnvironmentVariable(AddressVariable)
            Return If(String.IsNullOrEmpty(value), "net.tcp://localhost:8731/Revit2RobotConnector", value)
        End Get
    End Property

End Module
