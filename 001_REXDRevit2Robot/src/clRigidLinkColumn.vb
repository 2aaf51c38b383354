' Extends the rigid-link holder with the top node's Robot user number and its X, Y, Z coordinates;
' SetElem sets the element and all four values together.
Imports RevitAPI = Autodesk.Revit.DB

Public Class clRigidLinkColumn
   Inherits clRigidLinkElement

   Public TopRMUserNumber As Integer
   Public TopX As Double
   Public TopY As Double
   Public TopZ As Double
   Public Sub New()
      MyBase.New()
   End Sub

   Public Sub SetElem(RSElement As RevitAPI.Element, TopRMUserNumber As Integer, TopX As Double, TopY As Double, TopZ As Double)
      Me.RSElement = RSElement
      Me.TopRMUserNumber = TopRMUserNumber
      Me.TopX = TopX
      Me.TopY = TopY
      Me.TopZ = TopZ
   End Sub
End Class
