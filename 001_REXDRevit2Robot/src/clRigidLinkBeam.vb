' Extends the rigid-link holder with Robot start and end node numbers; SetElem fills the Revit
' element and both nodes in one call.
Imports Autodesk.Revit.DB
Imports RevitAPI = Autodesk.Revit.DB


Public Class clRigidLinkBeam
   Inherits clRigidLinkElement

   Public RMStartNode As Integer
   Public RMEndNode As Integer
   Public Sub New()
      MyBase.New()
   End Sub

   Public Sub SetElem(RSElement As RevitAPI.Element, RMStartNode As Integer, RMEndNode As Integer)
      Me.RSElement = RSElement
      Me.RMStartNode = RMStartNode
      Me.RMEndNode = RMEndNode
   End Sub
End Class
