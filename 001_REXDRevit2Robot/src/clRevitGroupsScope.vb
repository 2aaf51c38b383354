' Records Revit groups that hold walls, floors or family instances, ungroups them, and later
' rebuilds groups from the freed members. Backup must run for each group before Ungroup. Ungroup
' stores the member ids that each ungroup returns, and Restore creates one new group from each
' stored set. vGroup and nGroup hold this state between calls. Restore uses only the ids, not the
' saved group type.
Imports System.Collections.Generic
Imports REX.Common.Revit
Imports Revit = Autodesk.Revit.DB

Public Class clRevitGroupsScope

    ''' <summary>
    ''' Returns True at the first member that is a wall, a floor or a family instance. An empty
    ''' group gives False.
    ''' </summary>
    Public Function IsGroupWithStructuralElements(ByVal group As Revit.Group) As Boolean
        Dim vElementId As Revit.ElementId
        Dim el As Revit.Element

        IsGroupWithStructuralElements = False

        ' Определяем категорию элемента !!!
        For Each vElementId In group.GetMemberIds()

            el = RevitUtl.TheRevitDocument.GetElement(vElementId)

            If el IsNot Nothing AndAlso (TypeOf (el) Is Revit.Wall Or TypeOf (el) Is Revit.Floor Or TypeOf (el) Is Revit.FamilyInstance) Then
                IsGroupWithStructuralElements = True
                Exit For
            End If
        Next vElementId
    End Function

    Public Sub Backup(ByVal group As Revit.Group)
        '
        ' 1) Save the data about group
        '
        If (Me.IsGroupWithStructuralElements(group) = False) Then
            Exit Sub
        End If

        nGroup += 1

        ' The array is always one slot larger than nGroup. After the first backup, nGroup=1 and
        ' vGroup has two slots.
        ReDim Preserve vGroup(nGroup)
        vGroup(nGroup - 1) = New clRevitGroupItem()

        If vGroup(nGroup - 1) IsNot Nothing Then
            vGroup(nGroup - 1).Id = group.Id
            vGroup(nGroup - 1).GroupType = group.GroupType
            ' ElementIds stays Nothing until Ungroup runs, so Restore skips any group that was
            ' never ungrouped.
            vGroup(nGroup - 1).ElementIds = Nothing
        End If
    End Sub

    Public Sub Ungroup()
        Dim i As Integer
        Dim group As Revit.Group

        For i = 0 To Me.nGroup - 1

            Progress.SetProgressStage(My.Resources.R2R_ProgUngroup & " " & Str(i + 1) & "/" & Str(nGroup), -1, True)

            group = RevitUtl.TheRevitDocument.GetElement(vGroup(i).Id)
            ' A group that can no longer be found in the document is left with no member ids.
            If group Is Nothing = False Then
                vGroup(i).ElementIds = group.UngroupMembers
            End If
        Next i
    End Sub

    Public Sub Restore()
        Dim i As Integer

        Progress.ProgressSteps = nGroup

        For i = 0 To Me.nGroup - 1

            Progress.SetProgressStage(My.Resources.R2R_ProgRegroup & " " & Str(i + 1) & "/" & Str(nGroup), -1, True)

            If vGroup(i) IsNot Nothing AndAlso vGroup(i).ElementIds IsNot Nothing AndAlso vGroup(i).ElementIds.Count > 0 Then
                CreateGroup(vGroup(i).ElementIds)
            End If
        Next i

        Progress.ProgressSteps = 0
    End Sub

    Public Function CreateGroup(ByVal RevitElementIds As ICollection(Of Revit.ElementId)) As Revit.Group

        ' Under Resume Next, a failed NewGroup leaves the result as Nothing instead of raising an
        ' error.
        On Error Resume Next

        Dim group As Revit.Group = Nothing

        group = RevitUtl.TheRevitDocument.Create.NewGroup(RevitElementIds)

        CreateGroup = group
    End Function

    ' Члены класса 
    Private vGroup() As clRevitGroupItem
    Private nGroup As Integer

    ' Конструктор
    Public Sub New()
        '
        MyBase.New()

        nGroup = 0

        ' Starts with one empty slot, matching the one-spare-slot layout kept by Backup.
        ReDim vGroup(nGroup)

    End Sub
End Class
