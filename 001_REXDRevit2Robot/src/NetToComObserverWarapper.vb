' Presents a late-bound object as an IObserver, the reverse of ComToNetObserverWarapper. Messages
' are serialized to text before crossing to the object's IComToNetObserverWarapper interface.
' Questions are forwarded the same way.
Imports REX.Foundation.Diagnostics
Imports Autodesk.SMX.Core

Public Class NetToComObserverWarapper
    Implements IObserver


    Private obs As Object

    Public Sub New(ByVal o As Object)
        obs = o
    End Sub

    Public Sub Message(ByVal msg As Autodesk.SMX.Core.Message) Implements IObserver.Message
        ' Any exception from serializing or forwarding is caught and dropped, so message delivery
        ' cannot interrupt the caller.
        Try
            Dim txtMsg As String = Autodesk.SMX.Core.Message.SerializeToText(msg)
            CType(obs, IComToNetObserverWarapper).Message(txtMsg)
        Catch ee As Exception
        End Try
    End Sub

    Public Function ShouldContinue() As Boolean Implements IObserver.ShouldContinue
        ' Defaults to True, so with no observer object the work carries on.
        Dim result As Boolean = True
        Dim icom As IComToNetObserverWarapper = CType(obs, IComToNetObserverWarapper)
        If Not icom Is Nothing Then
            result = icom.ShouldContinue()
        End If
        Return result
    End Function

    Public Function Confirm(ByVal observerConfirmationDesc As ObserverConfirmationDesc) As Boolean Implements IObserver.Confirm
        ' Defaults to True: with no observer object every confirmation is accepted.
        Dim result As Boolean = True
        Dim icom As IComToNetObserverWarapper = CType(obs, IComToNetObserverWarapper)
        If Not icom Is Nothing Then
            result = icom.Confirm(observerConfirmationDesc)
        End If
        Return result
    End Function

End Class
