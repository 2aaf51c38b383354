' Constructing an instance subscribes Revit2Robot's dialog handler to Revit's DialogBoxShowing
' event.
Imports Autodesk.Revit.UI.Events
Public Class RevitEventsScope
    Public Sub New()
        AddHandler RevitUtl.TheRevitCommandData.Application.DialogBoxShowing, _
            AddressOf Revit2Robot.RevitDialogBoxEventHandler
    End Sub
End Class
