' Decides which Revit elements pass a selection filter. With no selection every element passes;
' otherwise only elements whose ids are in the selection pass. Setting the selection also adds the
' member ids of any selected groups.
Imports Autodesk.Revit.DB

Public Class clFilter
  Public NoFilter As Boolean
  Private mvarSelection As ICollection(Of ElementId)
  Public Sub New(Optional HasFilter As Boolean = False)
    NoFilter = Not HasFilter
    mvarSelection = Nothing
  End Sub
  Public Property Selection() As ICollection(Of ElementId)
    Get
      Selection = mvarSelection
    End Get
    Set(ByVal value As ICollection(Of ElementId))
      mvarSelection = value
      If mvarSelection Is Nothing Then
        NoFilter = True
      Else
        NoFilter = False
        Dim el As Element
        Dim elid As ElementId
        Dim csubElIds As ICollection(Of ElementId) = New List(Of ElementId)
        Dim subelid As ElementId
        ' Member ids are collected in a separate list first because adding to mvarSelection during
        ' this loop could break the enumeration. Only one level of grouping is expanded, and the
        ' ids are added to the caller's own collection.
        For Each elid In mvarSelection
          el = RevitUtl.TheRevitDocument.GetElement(elid)
          If TypeOf el Is Group Then
            Dim subelids As IList(Of ElementId) = CType(el, Group).GetMemberIds()
            If subelids IsNot Nothing Then
              For Each subelid In subelids
                csubElIds.Add(subelid)
              Next
            End If
          End If
        Next
        If csubElIds IsNot Nothing Then
          For Each subelid In csubElIds
            mvarSelection.Add(subelid)
          Next
        End If
      End If
    End Set
 End Property

  Public Function exist(ByVal element As Element) As Boolean
    exist = NoFilter
    If Not exist Then
      If Selection IsNot Nothing Then
        If Selection.Contains(element.Id) Then exist = True
      End If
    End If
  End Function
End Class
