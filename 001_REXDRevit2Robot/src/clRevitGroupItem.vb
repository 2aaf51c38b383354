' Holds one backed-up Revit group: its id, its type, and its member ids after ungrouping.
Imports Revit = Autodesk.Revit.DB

Public Class clRevitGroupItem
    Public Id As Revit.ElementId
    Public ElementIds As ICollection(Of Revit.ElementId)
    Public GroupType As Revit.GroupType
End Class
