' Links Revit beam systems with Robot bar groups through the shared BeamSystemSet, which
' BeamSystemsInit creates and BeamSystemsEnd disposes, so Init must run before either transfer.
' BeamSystems_RM2RS deletes every beam system in the set whose beam list is empty.
' BeamSystems_RS2RM maps each system's beams to Robot bar numbers and makes one numbered bar group
' for each system that yields at least one bar.
Option Compare Text
Imports REX.Geometry
Imports Autodesk
Imports Autodesk.Revit
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.DB
Imports RobotOM
Imports REX.RevitApp

Module BeamSystems
    Public Const RevitDefaultBeamSystemName = "RSTBS"
    Public BeamSystemSet As Autodesk.Revit.DB.ElementSet

    Public Sub BeamSystemsInit()
        BeamSystemSet = RevitUtl.TheRevitApplication.Create.NewElementSet()
    End Sub
    Public Sub BeamSystemsEnd()
        If BeamSystemSet IsNot Nothing Then
            BeamSystemSet.Dispose()
            BeamSystemSet = Nothing
        End If
    End Sub
    Public Sub BeamSystems_RM2RS()
        Call DoBeamSystems_RM2RS()
    End Sub
    Public Sub BeamSystems_RS2RM()
        Call DoBeamSystems_RS2RM()
    End Sub
    Private Sub DoBeamSystems_RM2RS()
        Dim bsBeam As Autodesk.Revit.DB.BeamSystem
        ' On Error Resume Next lets a failing GetBeamIds or Delete fall through to the next
        ' statement, so one bad system does not stop the loop.
        On Error Resume Next
        For Each bsBeam In BeamSystemSet
            Dim beamIds As ICollection(Of ElementId) = bsBeam.GetBeamIds
            If beamIds.Count = 0 Then
                RevitUtl.TheRevitDocument.Delete(bsBeam.Id)
            End If
        Next bsBeam
    End Sub
    Private Sub DoBeamSystems_RS2RM()
        Dim clStringUtl As New clStringUtl
        Dim bsBS As Autodesk.Revit.DB.BeamSystem
        Dim strGroupContent As String = ""
        Dim nGroupID As Integer = 0
        On Error Resume Next
        ' Numbering restarts at 1 on every call, with names built from RevitDefaultBeamSystemName,
        ' after RemoveBeamSystemRMGroups has passed that prefix to RobotUtl_RemoveRMBarGroups.
        Call RemoveBeamSystemRMGroups()
        nGroupID = 0
        For Each bsBS In BeamSystemSet
            Dim bsBeams As ICollection(Of ElementId) = bsBS.GetBeamIds
            strGroupContent = MapRSElems2RSList(bsBeams)
            'Check
            If strGroupContent <> "" Then
                Dim strGroupName As String
                ' Only systems that map to at least one bar take a number, so group numbers stay
                ' consecutive: the third non-empty system gets group 3, named with FormatIndex(3,
                ' 3).
                nGroupID = nGroupID + 1
                strGroupName = RevitDefaultBeamSystemName & clStringUtl.FormatIndex(nGroupID, 3)
                TheRobotStructure.Groups.Create(IRobotObjectType.I_OT_BAR, strGroupName, strGroupContent, nGroupID)
                TheRobotStructure.GroupObjects.GroupGiven(strGroupContent, "", "", True)
            End If 'Check
        Next bsBS
    End Sub
    Private Sub TraverseGroupedObjects()
        Dim groupId As Integer
        Dim strGroup As String = ""
        Dim strObjTyp As String = ""
        Dim strObjNums As String = ""
        groupId = TheRobotStructure.GroupObjects.FindFirst()
        Do Until (groupId <= 0)
            Dim nextGroupId As Integer
            TheRobotStructure.GroupObjects.GetContents(groupId, strGroup, strObjTyp, strObjNums)
            nextGroupId = TheRobotStructure.GroupObjects.FindNext(groupId)
            ' Stops if FindNext does not move forward, so a repeating or backward id cannot loop
            ' forever.
            If nextGroupId <= groupId Then
                Exit Do
            End If
            groupId = nextGroupId
        Loop
    End Sub
    Private Sub RemoveBeamSystemRMGroups()
        RobotUtl_RemoveRMBarGroups(RevitDefaultBeamSystemName, True)
    End Sub
    ''' <summary>
    ''' Builds a space-separated list of Robot bar numbers for the given Revit ids. Ids that are
    ''' missing from RSId2RMId, are mapped to zero or less, or are not found by FindWithId are
    ''' dropped. So bars 12 and 15 give " 12 15", and no bars give an empty string, which the caller
    ''' skips.
    ''' </summary>
    Private Function MapRSElems2RSList(bsBeams As ICollection(Of ElementId)) As String
        Dim strGroupContent As String = ""
        For Each bsBeamId In bsBeams
            If TheMapping.RSId2RMId.ContainsKey(bsBeamId.Value) Then
                Dim nbsBeam As Integer
                Dim nLocBar As Integer
                nbsBeam = TheMapping.RSId2RMId(bsBeamId.Value)
                If nbsBeam > 0 Then
                    nLocBar = m_BarServ.FindWithId(nbsBeam)
                    If nLocBar > 0 Then
                        ' Str puts a sign space before a positive number, so Trim is needed before
                        ' the single separator is added.
                        strGroupContent = strGroupContent & " " & Trim(Str(nLocBar))
                    End If
                End If
            End If
        Next bsBeamId
        Return strGroupContent
    End Function
End Module
