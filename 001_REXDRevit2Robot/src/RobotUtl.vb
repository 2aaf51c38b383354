' Collects Robot-side helpers for the export. They remove bar groups together with their matching
' group objects, correct structure geometry, resolve install paths, match Robot nodes to Revit
' support points, and run model generation or calculation. Several accumulator classes gather bar
' or object numbers in memory and later push structural types or labels to Robot in one call per
' value, so callers add every entry first and call the Set method last. A check class tests
' whether a Robot application can be created. A debug module reads per-user flags from the
' registry.
Option Compare Text
Option Strict Off
Option Explicit On

Imports REX.Foundation
Imports REX.Geometry
Imports REX.Geometry.Structure
Imports REX.DRevit2Robot.GeometryUtl
Imports REX.RVT.Utilities

Imports RVB = REX.RVB.Utilities
Imports RvtI = Autodesk.Revit.Creation
Imports RvtApp = Autodesk.Revit.DB

Module RobotUtl
    ''' <summary>
    ''' Deletes every bar group whose name starts with NamePrefix, ignoring case; an empty prefix
    ''' deletes all bar groups. Errors are skipped line by line, so one failing group does not stop
    ''' the loop.
    ''' </summary>
    Public Sub RobotUtl_RemoveRMBarGroups(Optional ByVal NamePrefix As String = "", Optional ByVal ExplodeCorrespondingGroupObjects As Boolean = False)

        On Error Resume Next

        Dim i As Integer, GroupSelText As String = "", Sel As RobotOM.RobotSelection
        Dim GroupSelDict As New Dictionary(Of Integer, RobotOM.RobotSelection)
        Dim GroupSelDictFilled As Boolean = False
        Dim GroupObjNum As Integer = 0, NFound As Integer = 0
        Dim NGroupObjects As Integer = 0

        Sel = Revit2RobotRSAOnly.TheRobotStructure.Selections.Create(RobotOM.IRobotObjectType.I_OT_BAR)

        NGroupObjects = Revit2RobotRSAOnly.TheRobotStructure.Groups.GetCount(RobotOM.IRobotObjectType.I_OT_BAR)

        ' IMPORTANT: Groups are deleted from the last to the first
        ' Otherwise on certain versions other groups are deleted in the same indexed position.

        For i = NGroupObjects To 1 Step -1

            Dim Grp As RobotOM.RobotGroup = Revit2RobotRSAOnly.TheRobotStructure.Groups.Get(RobotOM.IRobotObjectType.I_OT_BAR, i)
            Dim ShouldDelete As Boolean = False

            If NamePrefix <> "" Then
                If InStr(Grp.Name, NamePrefix, CompareMethod.Text) = 1 Then
                    ShouldDelete = True
                End If
            Else
                ShouldDelete = True
            End If

            If ShouldDelete Then

                GroupSelText = Grp.SelList
                Sel.FromText(GroupSelText)

                ' The map from group object number to selection is built once, on the first
                ' deletion, and reused for every later group in the same call.
                If GroupSelDictFilled = False Then
                    GroupSelDictFilled = True
                    ' Find all sel text
                    GroupObjNum = Revit2RobotRSAOnly.TheRobotStructure.GroupObjects.FindFirst()
                    Dim tmpGroupObjNum As Integer
                    Dim Skey As String = ""
                    Dim Scondition As String = ""
                    Dim SSelection As String = ""
                    While GroupObjNum > 0
                        Revit2RobotRSAOnly.TheRobotStructure.GroupObjects.GetContents(GroupObjNum, Skey, Scondition, SSelection)
                        If Trim$(SSelection) <> "" Then
                            Dim sg As RobotOM.RobotSelection = Revit2RobotRSAOnly.TheRobotStructure.Selections.Create(RobotOM.IRobotObjectType.I_OT_BAR)
                            sg.FromText(SSelection)
                            If sg.Count > 0 Then
                                GroupSelDict.Add(GroupObjNum, sg)
                            End If
                        End If
                        tmpGroupObjNum = Revit2RobotRSAOnly.TheRobotStructure.GroupObjects.FindNext(GroupObjNum)
                        ' FindNext is trusted only while it returns a larger number. A repeat or
                        ' wrap-around ends the scan instead of looping forever.
                        If tmpGroupObjNum <= GroupObjNum Then
                            Exit While
                        Else
                            GroupObjNum = tmpGroupObjNum
                        End If
                    End While
                End If
                ' A group object holding exactly the same bars as the group is exploded only when
                ' ExplodeCorrespondingGroupObjects is True. 0 means none matched; the group is deleted anyway.
                GroupObjNum = FindCorrespondingGroupObject(Sel, GroupSelDict)
                If GroupObjNum > 0 And ExplodeCorrespondingGroupObjects Then
                    Revit2RobotRSAOnly.TheRobotStructure.GroupObjects.Explode(GroupObjNum)
                End If
                Revit2RobotRSAOnly.TheRobotStructure.Groups.Delete(RobotOM.IRobotObjectType.I_OT_BAR, i)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the key of the last matching entry in the dictionary's enumeration order, or 0 when
    ''' no stored selection matches Sel.
    ''' </summary>
    Private Function FindCorrespondingGroupObject(ByVal Sel As RobotOM.RobotSelection, ByVal SelDict As Dictionary(Of Integer, RobotOM.RobotSelection)) As Integer
        Dim elem As KeyValuePair(Of Integer, RobotOM.RobotSelection)
        FindCorrespondingGroupObject = 0
        For Each elem In SelDict
            If SelectionsEqual(Sel, elem.Value) Then
                FindCorrespondingGroupObject = Val(elem.Key)
            End If
        Next
    End Function

    Private Function SelectionsEqual(ByVal Sel1 As RobotOM.RobotSelection, ByVal Sel2 As RobotOM.RobotSelection) As Boolean
        SelectionsEqual = False
        ' With equal counts, every item of Sel1 being found in Sel2 means the two selections hold
        ' the same bars, assuming neither lists a bar twice.
        If Sel1.Count = Sel2.Count Then
            Dim i As Integer, itemIndex As Integer
            For i = 1 To Sel1.Count
                itemIndex = Sel1.Get(i)
                If Not Sel2.Contains(itemIndex) Then
                    Exit Function
                End If
            Next
            SelectionsEqual = True
        End If
    End Function

    Public Sub RobotUtl_SubStructureCorrection(ByVal sRobotBars As String, Optional ByVal tolerance As Double = 0.0)

        Dim geoAnalyser As RobotOM.RobotStructureGeoAnalyser
        ' Val reads the leading number of the version text, so "16.0" gives 16 and the correction
        ' runs. On version 15 or lower the call does nothing.
        If Val(Revit2RobotRSAOnly.TheRobotApplication.ProgramVersion) > 15 Then
            geoAnalyser = Revit2RobotRSAOnly.TheRobotApplication.CmpntFactory.Create(RobotOM.IRobotComponentType.I_CT_STRUCT_GEOMETRY_ANALYSER)
            geoAnalyser.CanExtendBars = True
            geoAnalyser.CanUseRigidLinks = False
            ' A tolerance of 0 or less leaves the analyser's own precision unchanged.
            If tolerance > 0 Then
                geoAnalyser.Precision = tolerance
            End If
            geoAnalyser.Correct(sRobotBars)
        End If
    End Sub

    Public Function RobotUtl_GetPath(ByVal NPathTypeDummy As syspathsLib.SYSNPathTypeDummy, ByVal NPath As syspathsLib.SYSNPaths) As String

        RobotUtl_GetPath = ""

        ' Initialises the path services for the current Robot version before querying. If that
        ' yields no SysN class, the result stays an empty string.
        CommonSectionsDB.InitSysN(syspathsLib.SYSNProductEnum.FOUNDATION, "RSA", RobotSectionsDB.GetProgramVersion())

        If CommonSectionsDB.TheSysNClass Is Nothing Then
            Exit Function
        End If

        On Error Resume Next

        Dim path As String = ""
        CommonSectionsDB.TheREPClass.Repert(CInt(NPathTypeDummy), CInt(NPath), "1", path)
        If Len(path) > 1 Then

            ' The last character of the returned path is dropped. For example, "abc\" becomes
            ' "abc". A result of one character or less is returned as an empty string.
            path = Left(path, Len(path) - 1)


            RobotUtl_GetPath = path

            Exit Function

        End If

    End Function

    ''' <summary>
    ''' The arrays are indexed from 0 to nRobotNodeSupport2Process − 1. vAdjacentRobotNodes is a
    ''' reference, so the caller receives the space-separated node numbers written into it.
    ''' </summary>
    Public Sub FindAdjacentNodes(ByVal nRobotNodeSupport2Process As Integer, ByVal vRobotNodeSupport2Process() As Long, ByVal vRobotNodeSupportRadius() As Double, ByVal vRevitSupportX() As Double, ByVal vRevitSupportY() As Double, ByVal vRevitSupportZ() As Double, ByVal vAdjacentRobotNodes() As String)

        Dim j As Integer, i As Integer, dist As Double

        Dim Geom As New clRBCT_Geom
        Dim vPointA(3) As Double
        Dim vPointB(3) As Double

        For j = 0 To nRobotNodeSupport2Process - 1
            vAdjacentRobotNodes(j) = ""
        Next

        With Revit2Robot.m_NodServ

            Dim Nodes As RobotOM.IRobotCollection
            Nodes = .GetAll()
            Dim nNodes As Integer = Nodes.Count
            For i = 1 To nNodes
                Dim Nod As RobotOM.RobotNode = Nodes.Get(i)

                vPointA(0) = Nod.X
                vPointA(1) = Nod.Y
                vPointA(2) = Nod.Z

                For j = 0 To nRobotNodeSupport2Process - 1

                    vPointB(0) = vRevitSupportX(j)
                    vPointB(1) = vRevitSupportY(j)
                    vPointB(2) = vRevitSupportZ(j)

                    dist = Geom.PointsDistance(vPointA, vPointB)

                    ' A node matches a support when the 3D distance is within the radius and the
                    ' node lies below the support's Z plus radius/100. For example, with radius
                    ' 0.5 and support Z 3.0, the node's Z must be under 3.005.
                    If ((vPointB(2) + vRobotNodeSupportRadius(j) / 100) > vPointA(2)) And (dist <= vRobotNodeSupportRadius(j)) Then
                        ' It should be a vertical column, so above the node
                        vAdjacentRobotNodes(j) += " " + Format(Nod.Number, "")
                        ' Each node is assigned only to the first support it matches, so supports
                        ' later in the arrays never receive it.
                        Exit For
                    End If

                Next j

            Next

        End With

    End Sub

    Public Function RobotUtl_ProjectCalculate() As Boolean

        ' The result is True unless the calculation engine throws, so a caller can only tell that
        ' an exception occurred, not why.
        RobotUtl_ProjectCalculate = True
        Try
            Revit2RobotRSAOnly.TheRobotApplication.Project.CalcEngine.Calculate()
        Catch ex As Exception
            RobotUtl_ProjectCalculate = False
        End Try

    End Function

    Public Function RobotUtl_ModelGeneration() As Boolean

        RobotUtl_ModelGeneration = True
        Try
            Revit2RobotRSAOnly.TheRobotApplication.Project.CalcEngine.GenerateModel()
        Catch ex As Exception
            RobotUtl_ModelGeneration = False
        End Try

    End Function


End Module

''' <summary>
''' Collects bar numbers as space-separated text so that each structural type is applied in a single
''' service call rather than once per bar.
''' </summary>
Friend Class clRMStructuralTypeAcc

    Public sStructuralColumns As String
    Public sStructuralBeams As String

    ' These functions do not use the nice Robot function SetColumn, SetBeam
    ' as they should not check every time whether Revit has enough rights
    '  This class collects then batch operation

    Sub New()
        sStructuralColumns = ""
        sStructuralBeams = ""
    End Sub

    Public Sub AddColumn(ByVal num As Integer)
        AddAny(num, sStructuralColumns)
    End Sub

    Public Sub AddBeam(ByVal num As Integer)
        AddAny(num, sStructuralBeams)
    End Sub

    ''' <summary>
    ''' Beams are applied before columns, and an empty list skips its call.
    ''' </summary>
    Public Sub SetRegisteredStructuralTypes()

        If sStructuralBeams <> "" Then
            Revit2Robot.m_BarServ.SetStructuralType(sStructuralBeams, RobotOM.IRobotObjectStructuralType.I_ST_BEAM)
        End If

        If sStructuralColumns <> "" Then
            Revit2Robot.m_BarServ.SetStructuralType(sStructuralColumns, RobotOM.IRobotObjectStructuralType.I_ST_COLUMN)
        End If

    End Sub

    Private Sub AddAny(ByVal num As Integer, ByRef s As String)

        ' Str gives a positive number a leading space, and Trim$ removes it. For example,
        ' AddBeam(5) followed by AddBeam(12) yields "5 12 ".
        s += Trim$(Str(num))
        s += " "

    End Sub
End Class

''' <summary>
''' Groups object numbers by label value so that each value is applied once to all of its objects.
''' </summary>
Friend Class clRMSetObjLabelAcc
    Private labelType As RobotOM.IRobotLabelType
    Private labels As New Dictionary(Of String, List(Of Integer))   ' key is a label value, value is list of elements having this value
    Private objects As New Dictionary(Of Integer, String)           ' key is element, value is a label value
    Public Sub New(ByVal labelType_ As RobotOM.IRobotLabelType)
        labelType = labelType_
    End Sub
    Public Sub AddObj(ByVal num As Integer, ByVal value As String)
        If Not labels.ContainsKey(value) Then
            labels.Add(value, New List(Of Integer))
        End If
        labels(value).Add(num)
        ' objects.Add throws if the same number is added twice, so each object may be registered
        ' only once.
        objects.Add(num, value)
    End Sub
    Public Function ContainsObj(ByVal num As Integer) As Boolean
        Return objects.ContainsKey(num)
    End Function
    Public Sub SetRegisteredLabels()
        For Each labelValue As String In labels.Keys
            Dim sElemList As String = ""
            For Each idx As Integer In labels(labelValue)
                ' Numbers of 0 or less stay registered but are left out of the selection text. A
                ' value with no positive numbers is skipped entirely.
                If idx > 0 Then
                    sElemList += idx.ToString + " "
                End If
            Next
            If sElemList <> "" Then
                Dim selElems As RobotOM.RobotSelection = Revit2RobotRSAOnly.TheRobotStructure.Selections.Create(RobotOM.IRobotObjectType.I_OT_OBJECT)
                selElems.Clear()
                selElems.FromText(sElemList)
                ' Here we rely on that Beam.SetStructuralType removes ALL "User" labels
                Revit2Robot.m_ObjServ.SetLabel(selElems, labelType, labelValue)
            End If
        Next
    End Sub
End Class

''' <summary>
''' Holds one label name per bar; a later Add for the same bar replaces the earlier name.
''' </summary>
Friend Class clRMSetLabelAcc

    Public labelType As RobotOM.IRobotLabelType
    Public dElemLabel As New Dictionary(Of Integer, String)

    Public Sub Add(ByVal num As Integer, ByVal labelName As String)

        If (dElemLabel.ContainsKey(num)) Then
            dElemLabel(num) = labelName
        Else
            dElemLabel.Add(num, labelName)
        End If

    End Sub

    Public Sub SetRegisteredLabels()

        Dim e As KeyValuePair(Of Integer, String), ei As KeyValuePair(Of Integer, String)
        Dim processedElems As New Dictionary(Of Integer, Integer) ' Element to Label
        For Each e In dElemLabel
            ' Each pass gathers every bar that shares the current value and marks those bars as
            ' processed. For example, {3:"A", 7:"B", 9:"A"} produces "3 9 " for A and then "7 "
            ' for B.
            If Not processedElems.ContainsKey(e.Key) Then
                Dim sElemList As String = ""
                ' Find all elements with the same value of label
                For Each ei In dElemLabel
                    If ei.Value = e.Value Then
                        sElemList += Trim$(Str(ei.Key))
                        sElemList += " "
                        processedElems.Add(ei.Key, ei.Key)
                    End If
                Next
                If sElemList <> "" Then
                    ' Label values that Robot does not report as available are skipped, so their
                    ' bars keep their current labels.
                    If Revit2Robot.m_LabServ.IsAvailable(labelType, e.Value) Then
                        Dim sel As RobotOM.RobotSelection = Revit2RobotRSAOnly.TheRobotStructure.Selections.Create(RobotOM.IRobotObjectType.I_OT_BAR)
                        sel.Clear()
                        sel.FromText(sElemList)
                        ' Here we rely on that Beam.SetStructuralType removes ALL "User" labels
                        Revit2Robot.m_BarServ.SetLabel(sel, labelType, e.Value)
                    End If
                End If
            End If
        Next

    End Sub

    Private Sub AddAny(ByVal num As Integer, ByRef s As String)

        s += Trim$(Str(num))

    End Sub

    Public Sub New(ByVal labelType1 As RobotOM.IRobotLabelType)
        labelType = labelType1
    End Sub

End Class

''' <summary>
''' Plain record for a panel: its number, a second identifier and its extents, all starting at zero
''' or empty.
''' </summary>
Friend Class clRMPanelInfo
    Public Number As Integer
    Public Ruid As Integer
    Public Extents As clExtents

    Public Sub New()
        Number = 0
        Ruid = 0
        Extents = New clExtents
    End Sub

End Class

Friend Class clRSACheck

    ''' <summary>
    ''' Any exception raised while creating the Robot application is turned into False instead of
    ''' being passed to the caller.
    ''' </summary>
    Public Shared Function IsRobotAccessible() As Boolean
        IsRobotAccessible = True
        Try
            IsRobotAccessible = TryAccessRobotApplication()
        Catch e As Exception
            IsRobotAccessible = False
        End Try

    End Function

    Private Shared Function TryAccessRobotApplication() As Boolean

        TryAccessRobotApplication = False
        Dim theApp As RobotOM.RobotApplication
        ' Creating a new application instance is the test itself; if construction fails, it throws
        ' and IsRobotAccessible catches it.
        theApp = New RobotOM.RobotApplicationClass()
        If Not (theApp Is Nothing) Then TryAccessRobotApplication = True

    End Function

End Class

Module Debug

    Public Const DebugMode_OverrideRSTLoadsData As String = "OverrideRSTLoadsData"

    Public DEBUG_RevitElement As RvtApp.Element = Nothing

    ''' <summary>
    ''' Examines the last stored element and then clears it, so each stored element is handled at
    ''' most once.
    ''' </summary>
    Public Sub DEBUG_ExamineLastElement()

        If DEBUG_RevitElement IsNot Nothing Then
            DEBUG_ExamineElement(DEBUG_RevitElement)
            DEBUG_ExamineParameters(DEBUG_RevitElement)
        End If

        DEBUG_RevitElement = Nothing

    End Sub

    Public Sub DEBUG_ExamineElement(ByRef Element As RvtApp.Element)

    End Sub

    Public Sub DEBUG_ExamineParameters(ByRef Element As RvtApp.Element)

    End Sub

    Public Sub DEBUG_ExamineWall(ByRef HostWall As RvtApp.Wall)


    End Sub

    Public Sub DEBUG_TestTexts()

    End Sub

    Public Function IsDebugMode(ByVal DebugModeName As String) As Boolean

        ' The current user's registry value is read with "0" as the default. A missing key yields
        ' Nothing, so only the text "1" turns a mode on.
        Dim s As String = CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\SOFTWARE\Autodesk\Extensions\Revit2RobotDebugModes", DebugModeName, "0"))
        IsDebugMode = False
        If Not (s Is Nothing) Then
            If s = "1" Then
                IsDebugMode = True
            End If
        End If

    End Function

    Public Sub InitDebugModes()
        InitDebugMode(DebugMode_OverrideRSTLoadsData)
    End Sub

    Public Sub InitDebugMode(ByVal DebugModeName As String)

    End Sub

End Module
