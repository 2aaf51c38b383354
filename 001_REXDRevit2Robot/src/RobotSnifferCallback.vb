' WCF callback for the sniffer service: incoming calls run without the UI synchronization context
' and may overlap. Progress text is parsed and handed to robotTransfer, so that property must be
' set before messages arrive. OnStarted and OnFinished only record state in properties (Started,
' Finished, ErrorMessage, StrOutSMX) for the owning code to read. Confirm shows a Yes/No dialog
' owned by mainWindow, or reads a registry value.
Imports REX.Foundation
Imports System.Windows.Forms
Imports REX.Foundation.Forms
Imports Autodesk.SMX.Core

<System.ServiceModel.CallbackBehavior(UseSynchronizationContext:=False, ConcurrencyMode:=System.ServiceModel.ConcurrencyMode.Multiple)>
Friend Class RobotSnifferCallback

    Implements IRobotSnifferCallback

    Public Property mainWindow() As RobotI32Window

    Public Property robotTransfer() As RobotTransfer

    Public Property Finished() As Boolean = False

    Public Property Started() As Boolean = False

    Public Property ErrorMessage() As String

    Public Property StrOutSMX() As String

    Public Sub Message(ByVal mess As String) Implements IRobotSnifferCallback.Message
        robotTransfer.Message(Autodesk.SMX.Core.Message.ParseFromText(mess))
    End Sub

    Public Sub OnStarted() Implements IRobotSnifferCallback.Started
        Started = True
    End Sub

    Public Sub OnFinished(ByVal errMessage As String, ByVal strSMX As String) Implements IRobotSnifferCallback.Finished
        ' Finished is only ever set to True here; nothing in this class resets it.
        Finished = True
        ErrorMessage = errMessage
        ' The SMX text produced by the service is kept for the caller together with any error
        ' text.
        StrOutSMX = strSMX
    End Sub

    Public Function Confirm(ByVal confirmation As Integer) As Boolean Implements IRobotSnifferCallback.Confirm
        Dim strConfMsg As String
        Select Case confirmation
            Case ObserverConfirmationDesc.ModelWasChangedMoreThanThresholdProgress
                strConfMsg = My.Resources.R2R_MsgIncomingModelDiffersSignificantlyFromTheUpdated
            Case ObserverConfirmationDesc.TemplateIsNotStructural
                strConfMsg = My.Resources.R2R_WarnNotStructuralTemplate
            Case ObserverConfirmationDesc.UnknownConfirmationMessage
                ' Answered from registry data keyed by the enum member's name, without a dialog.
                Return CBool(Autodesk.REX.Framework.REXEnvironment.Current.GetRegistryData(
                                ObserverConfirmationDesc.UnknownConfirmationMessage.ToString()))
            Case Else
                ' Any other confirmation code is answered No.
                Return False
        End Select
        ' Defaults to No (Button2), so only an explicit Yes confirms.
        Return (MessageBox.Show(mainWindow, strConfMsg, My.Resources.R2R_MsgConfirmation, MessageBoxButtons.YesNo, MessageBoxIcon.Question,
        MessageBoxDefaultButton.Button2, Revit2RobotRSAOnly.topMostMessageBox) = DialogResult.Yes)
    End Function

End Class
