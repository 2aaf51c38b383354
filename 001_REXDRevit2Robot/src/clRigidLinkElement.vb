' Holds the Revit element behind a rigid link; Reset clears it to Nothing.
Imports Autodesk.Revit.DB


Public Class clRigidLinkElement

   Public RSElement As Element = Nothing

   Public Sub New()
      MyBase.New()
   End Sub

   Public Sub Reset()
      RSElement = Nothing
  End Sub

End Class
