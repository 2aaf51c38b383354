' Exposes a .NET IObserver to COM callers; with ClassInterfaceType.None, COM sees only the
' IComToNetObserverWarapper interface. Text messages are parsed into SMX Message objects and
' passed to the wrapped observer, and ShouldContinue is forwarded as is. Confirm never asks the
' wrapped observer: it answers by itself, with a modal dialog or a stored registry value.
Imports Autodesk.SMX.Core

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
Public Class ComToNetObserverWarapper
    Implements IComToNetObserverWarapper

    Private obs As IObserver

    Public Sub New(ByVal o As IObserver)
        obs = o
    End Sub

    ''' <summary>
    ''' Unlike the sniffer callback, this one has no TemplateIsNotStructural case: that code, like
    ''' any other it does not list, is answered No.
    ''' </summary>
    Public Function Confirm(ByVal confirmation As Integer) As Boolean Implements IComToNetObserverWarapper.Confirm
        Dim strConfMsg As String
        Select Case confirmation
            Case ObserverConfirmationDesc.ModelWasChangedMoreThanThresholdProgress
                strConfMsg = My.Resources.R2R_MsgIncomingModelDiffersSignificantlyFromTheUpdated
            Case ObserverConfirmationDesc.UnknownConfirmationMessage
                ' No dialog for this code: the answer is registry data keyed by the enum member's
                ' name, converted with CBool.
                Return CBool(Autodesk.REX.Framework.REXEnvironment.Current.GetRegistryData(
                                ObserverConfirmationDesc.UnknownConfirmationMessage.ToString()))
            Case Else
                Return False
        End Select
        ' The dialog is owned by the Revit window and defaults to No (Button2), so pressing Enter
        ' declines.
        Return (System.Windows.Forms.MessageBox.Show(RevitUtl.TheRevitI32Window, strConfMsg, My.Resources.R2R_MsgConfirmation, MessageBoxButtons.YesNo, MessageBoxIcon.Question,
        MessageBoxDefaultButton.Button2, Revit2RobotRSAOnly.topMostMessageBox) = DialogResult.Yes)
    End Function

    Public Function ShouldContinue() As Boolean Implements IComToNetObserverWarapper.ShouldContinue
        Return obs.ShouldContinue()
    End Function

    Public Sub Message(ByVal message As String) Implements IComToNetObserverWarapper.Message
        Dim netMsg As Autodesk.SMX.Core.Message = Autodesk.SMX.Core.Message.ParseFromText(message)
        obs.Message(netMsg)
    End Sub

End Class
