' Transfers structural grids between Revit and Robot in both directions, keeping its working sets
' in module-level state. For Robot to Revit, each Robot cartesian axis grid is expanded into
' straight Revit grid lines at storey 0's elevation, optionally creating Revit levels from its Z
' axes, and every new grid is checked for overlap and given a unique name. For Revit to Robot,
' grids gathered by FindRevitGridElements are grouped by the storey range their extents cover in
' the gathered views, and each named group becomes one Robot cartesian grid. GridsInit must run
' before the Find and Add calls, and GridsEnd clears the collected state afterwards.
Option Compare Text
Option Strict Off
Option Explicit On

Imports REX.DRevit2Robot.RevitUtl
Imports Autodesk.Revit.DB
Imports System.IO
Imports System
Imports RobotOM

Module Grids

    ' Revit grids
    Public GridElementsSet As ElementSet
    ''' <summary>
    ''' Views sampled for grid heights, filled by Grids_AddRevitView; GridElementsSet above holds
    ''' each single-segment Revit grid collected, including the segments of multi-segment grids.
    ''' </summary>
    Public ViewElementsSet As ElementSet
    Dim item1 As KeyValuePair(Of Double, String)

    ''' <summary>
    ''' Set by Grids_AddRevitGrid and read by Grids_DefineRevitGrid: while False, a new Revit grid
    ''' whose name clashes is renamed with trailing apostrophes instead of being deleted.
    ''' </summary>
    Private m_RevitGridsDefined As Boolean = False
    ''' <summary>
    ''' Cached Robot answer; m_RobotGridsDefinedSet records that it has been computed, and neither
    ''' GridsInit nor GridsEnd resets either flag.
    ''' </summary>
    Private m_RobotGridsDefined As Boolean = False
    Private m_RobotGridsDefinedSet As Boolean = False

    ''' <summary>
    ''' Names given to Revit grids created during this run; a name found here switches
    ''' Grids_DefineRevitGrid into its retry-with-apostrophe mode. Keys are compared
    ''' case-sensitively, unlike the = tests in this module under Option Compare Text.
    ''' </summary>
    Private m_AddedNamesDict As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Filled by Grids_GroupRevitGrids: level key (storey names, or a between/below/above elevation
    ''' text) mapped to the pair (lower storey index, upper storey index) and the set of grids
    ''' sharing that key.
    ''' </summary>
    Private m_GridGroups As Dictionary(Of String, KeyValuePair(Of KeyValuePair(Of Integer, Integer), ElementSet)) _
        = New Dictionary(Of String, KeyValuePair(Of KeyValuePair(Of Integer, Integer), ElementSet))

    Private Const ABS_EPS = 0.000001
    ''' <summary>
    ''' Tolerance, in Revit internal units, for deciding that a grid runs parallel to X or Y in
    ''' GetGlobalXYAxis4Level.
    ''' </summary>
    Private Const ABS_FAT_EPS = 0.0001
    ''' <summary>
    ''' Prefixes of level keys for grids whose extent doesn't map to a storey range;
    ''' NegotiateAxesName searches for them to withhold a Robot grid name.
    ''' </summary>
    Private Const S_BETWEEN = "between"
    Private Const S_BELOW = "below"
    Private Const S_ABOVE = "above"

    ''' <summary>
    ''' Only the Revit flag is reset here; the two element sets are replaced by fresh empty ones, so
    ''' any earlier contents are dropped.
    ''' </summary>
    Public Sub GridsInit()
        m_RevitGridsDefined = False
        GridElementsSet = RevitUtl.TheRevitApplication.Create.NewElementSet()
        ViewElementsSet = RevitUtl.TheRevitApplication.Create.NewElementSet()
    End Sub


    ''' <summary>
    ''' Clears the names used for new grids, the grid groups and both element sets so the next
    ''' transfer starts empty; GridsInit must have run first, or the Clear calls on the sets fail on
    ''' Nothing.
    ''' </summary>
    Public Sub GridsEnd()
        m_RevitGridsDefined = False
        m_AddedNamesDict.Clear()
        m_GridGroups.Clear()
        GridElementsSet.Clear()
        ViewElementsSet.Clear()
    End Sub

    ''' <summary>
    ''' Doubles as getter and setter: 0 clears the flag, 1 sets it, and -1 or any other value just
    ''' returns the current state.
    ''' </summary>
    Public Function RevitGridsDefined(Optional ByVal IsSet As Integer = -1) As Boolean
        If IsSet = 0 Then
            m_RevitGridsDefined = False
        ElseIf IsSet = 1 Then
            m_RevitGridsDefined = True
        End If
        RevitGridsDefined = m_RevitGridsDefined
    End Function

    ''' <summary>
    ''' The first call that finds an axis manager fixes the answer (True when it holds at least one
    ''' axis grid); later calls return the cached value even if Robot grids are added since. If the
    ''' manager is Nothing, nothing is cached and the stored value (initially False) is returned.
    ''' </summary>
    Public Function RobotGridsDefined() As Boolean
        If m_RobotGridsDefinedSet = False Then
            Dim robotAxisMngr As RobotOM.RobotStructuralAxisGridMngr = TheRobotApplication.Project.AxisMngr
            If Not robotAxisMngr Is Nothing Then
                If Not (robotAxisMngr.Count = 0) Then
                    m_RobotGridsDefined = True
                Else
                    m_RobotGridsDefined = False
                End If
                m_RobotGridsDefinedSet = True
            End If
        End If
        RobotGridsDefined = m_RobotGridsDefined
    End Function

    Public Sub Grids_RM2RS(ByVal CreationDocument As Autodesk.Revit.Creation.Document)
        ' The transfer runs only when the reported Robot COM version exceeds 21.8; otherwise the
        ' call does nothing.
        If RobotCOMVersion.RM_COMVersion() > 21.8 Then
            DoGrids_RM2RS(CreationDocument)
        End If
    End Sub

    Public Sub Grids_RS2RM()
        ' Same version gate as Grids_RM2RS, for the Revit to Robot direction.
        If RobotCOMVersion.RM_COMVersion() > 21.8 Then
            DoGrids_RS2RM()
        End If
    End Sub

    Public Sub Grids_AddRevitGrid(ByVal grid As Grid)
        ' Marking Revit grids as present changes how Grids_DefineRevitGrid resolves name clashes
        ' later.
        GridElementsSet.Insert(grid)
        RevitGridsDefined(1)
    End Sub

    Public Sub Grids_AddRevitMultiSegmentGrid(ByVal MultiSegmentGrid As MultiSegmentGrid, ByRef nGrid2Process As Integer)
        ' Errors are suppressed, so a failure reading the segment ids leaves Elements as Nothing,
        ' and a failed element lookup leaves grid as Nothing and moves on to the next id.
        On Error Resume Next
        Dim Elements As ICollection(Of ElementId) = Nothing
        Elements = MultiSegmentGrid.GetGridIds
        If Not Elements Is Nothing Then
            Dim gridId As Autodesk.Revit.DB.ElementId
            Dim grid As Grid
            For Each gridId In Elements
                grid = Nothing
                grid = RevitUtl.TheRevitDocument.GetElement(gridId)
                If Not grid Is Nothing Then
                    Grids_AddRevitGrid(grid)
                    ' The counter is passed ByRef so FindRevitGridElements can total segment grids
                    ' together with plain grids.
                    nGrid2Process = nGrid2Process + 1
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only elevation, 3D, engineering plan and floor plan views are kept; Grids_GroupRevitGrids
    ''' later reads grid heights from these.
    ''' </summary>
    Public Sub Grids_AddRevitView(ByVal view As View)
        Dim viewType As ViewType
        Dim direction As XYZ = view.ViewDirection
        viewType = view.ViewType

        If viewType = ViewType.Elevation Then
            ViewElementsSet.Insert(view)

        ElseIf viewType = ViewType.ThreeD Then
            ViewElementsSet.Insert(view)

        ElseIf viewType = ViewType.EngineeringPlan Then
            ViewElementsSet.Insert(view)

        ElseIf viewType = ViewType.FloorPlan Then
            ViewElementsSet.Insert(view)

        End If
    End Sub

    ''' <summary>
    ''' A multi-segment grid is not stored itself; its member segment grids are added individually.
    ''' </summary>
    Public Sub FindRevitGridElements()
        Dim filter = New List(Of Type) From {
            GetType(Grid),
            GetType(MultiSegmentGrid)
        }
        Dim elementSet As IList(Of Autodesk.Revit.DB.Element) = RevitUtl.GetAllElements(TheRevitDocument, filter)
        Dim nGrid2Process As Integer = 0
        For Each [Structure] As Autodesk.Revit.DB.Element In elementSet

            If TypeOf [Structure] Is Autodesk.Revit.DB.Grid Then
                Grids_AddRevitGrid(DirectCast([Structure], Autodesk.Revit.DB.Grid))
                nGrid2Process = nGrid2Process + 1
            ElseIf TypeOf [Structure] Is Autodesk.Revit.DB.MultiSegmentGrid Then
                Grids_AddRevitMultiSegmentGrid(DirectCast([Structure], Autodesk.Revit.DB.MultiSegmentGrid), nGrid2Process)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Collects every View element, and Grids_AddRevitView applies the view-type filter before
    ''' anything reaches ViewElementsSet.
    ''' </summary>
    Public Sub FindRevitViewElements()
        Dim filter = New List(Of Type) From {GetType(View)}
        Dim elementSet As IList(Of Autodesk.Revit.DB.Element) = RevitUtl.GetAllElements(TheRevitDocument, filter)

        For Each [Structure] As Autodesk.Revit.DB.Element In elementSet

            If TypeOf [Structure] Is Autodesk.Revit.DB.View Then
                Grids_AddRevitView(DirectCast([Structure], Autodesk.Revit.DB.View))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing instead of throwing when Revit can't give the grid's extent in that view,
    ''' letting callers simply skip the view.
    ''' </summary>
    Public Function SafeGetGridBoundingBoxInView(grid As Grid, view As View) As BoundingBoxXYZ
        Dim bb As BoundingBoxXYZ = Nothing
        Try
            bb = grid.get_BoundingBox(view)
        Catch ex As Exception
            bb = Nothing
        End Try
        Return bb
    End Function


    ''' <summary>
    ''' For each straight grid, finds its vertical extent from its bounding boxes in the collected
    ''' views, maps that extent to a storey range and files the grid under a level key in
    ''' m_GridGroups. Curved grids, and grids whose extent can't be read in any view, are never
    ''' grouped and so never reach Robot.
    ''' </summary>
    Public Sub Grids_GroupRevitGrids()
        Dim IEnum As IEnumerator
        Dim grid As Grid
        Dim view As View
        Dim bMin As Double
        Dim bMax As Double
        Dim val As Double
        IEnum = GridElementsSet.GetEnumerator()
        IEnum.Reset()
        While IEnum.MoveNext()
            grid = DirectCast(IEnum.Current, Autodesk.Revit.DB.Grid)
            Dim bMinFound As Boolean = False
            Dim bMaxFound As Boolean = False
            Dim axisOK As Boolean = False
            ' Index 2 selects the Z component in MinEnabled and MaxEnabled.
            Dim iAxis As Integer = 2
            Dim templateView As Boolean = False

            If Not grid.Curve Is Nothing Then
                If TypeOf grid.Curve Is Line Then
                    Dim IEnumView As IEnumerator
                    IEnumView = ViewElementsSet.GetEnumerator()
                    IEnumView.Reset()
                    ' -- Try to find a non template and non view specific view
                    While IEnumView.MoveNext()
                        view = DirectCast(IEnumView.Current, Autodesk.Revit.DB.View)
                        ' Only non-template views whose view direction lies along the X or Y axis
                        ' (a component above 0.9999 in size) are sampled; area plans and drafting
                        ' views are skipped.
                        If view.ViewType <> ViewType.AreaPlan And view.ViewType <> ViewType.DraftingView Then
                            templateView = False
                            If view.IsTemplate = True Then templateView = True
                            If Not templateView Then
                                If Math.Abs(view.ViewDirection.X) > 0.9999 Or Math.Abs(view.ViewDirection.Y) > 0.9999 Then
                                    Dim gridBB = SafeGetGridBoundingBoxInView(grid, view)
                                    If Not gridBB Is Nothing Then
                                        axisOK = True
                                        ' Low end: Min.Z when the box's Z minimum is enabled, else
                                        ' Max.Z; bMin keeps the lowest value over all sampled
                                        ' views. Example: boxes spanning Z 0..30 and -2..25 give
                                        ' bMin = -2.
                                        If gridBB.MinEnabled(iAxis) Then
                                            val = gridBB.Min.Z
                                        ElseIf gridBB.MaxEnabled(iAxis) Then
                                            val = gridBB.Max.Z
                                        Else
                                            axisOK = False
                                        End If
                                        If axisOK Then
                                            If Not bMinFound Then
                                                bMin = val
                                                bMinFound = True
                                            Else
                                                If bMin > val Then
                                                    bMin = val
                                                End If
                                            End If
                                        End If
                                        ' High end mirrors the low end: Max.Z is preferred, and
                                        ' bMax keeps the highest value, giving 30 for the two
                                        ' boxes above.
                                        axisOK = True
                                        If gridBB.MaxEnabled(iAxis) Then
                                            val = gridBB.Max.Z
                                        ElseIf gridBB.MinEnabled(iAxis) Then
                                            val = gridBB.Min.Z
                                        Else
                                            axisOK = False
                                        End If
                                        If axisOK Then
                                            If Not bMaxFound Then
                                                bMax = val
                                                bMaxFound = True
                                            Else
                                                If bMax < val Then
                                                    bMax = val
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End While

                    ' Fallback only when no view in the first pass gave a height.
                    ' Grids_AddRevitView inserts no section views, so from the set it fills only
                    ' 3D views qualify here, and the template test applies only to plan views.
                    If Not bMinFound And Not bMaxFound Then
                        IEnumView.Reset()
                        ' -- Tries a section or an elevation 3D View
                        '    The direction may be non significant
                        '    The view can be specific
                        While IEnumView.MoveNext()
                            view = DirectCast(IEnumView.Current, Autodesk.Revit.DB.View)
                            If view.ViewType = ViewType.Section Or view.ViewType = ViewType.ThreeD Then
                                templateView = False
                                If TypeOf view Is ViewPlan Then
                                    If view.IsTemplate = True Then templateView = True
                                End If
                                If Not templateView Then
                                    Dim gridBB = SafeGetGridBoundingBoxInView(grid, view)
                                    If Not gridBB Is Nothing Then
                                        axisOK = True
                                        If gridBB.MinEnabled(iAxis) Then
                                            val = gridBB.Min.Z
                                        ElseIf gridBB.MaxEnabled(iAxis) Then
                                            val = gridBB.Max.Z
                                        Else
                                            axisOK = False
                                        End If
                                        If axisOK Then
                                            If Not bMinFound Then
                                                bMin = val
                                                bMinFound = True
                                            Else
                                                If bMin > val Then
                                                    bMin = val
                                                End If
                                            End If
                                        End If
                                        axisOK = True
                                        If gridBB.MaxEnabled(iAxis) Then
                                            val = gridBB.Max.Z
                                        ElseIf gridBB.MinEnabled(iAxis) Then
                                            val = gridBB.Min.Z
                                        Else
                                            axisOK = False
                                        End If
                                        If axisOK Then
                                            If Not bMaxFound Then
                                                bMax = val
                                                bMaxFound = True
                                            Else
                                                If bMax < val Then
                                                    bMax = val
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End While
                    End If
                End If
            End If

            If bMinFound And bMaxFound Then
                ' Bounds are converted to metres before the storey lookup; a negative index from
                ' either lookup means no storey fits on that side.
                Dim iStoreyMin As Integer = StoreysGetHigherStructureStorey(bMin * meters_per_feet)
                Dim iStoreyMax As Integer = StoreysGetLowerStructureStorey(bMax * meters_per_feet)

                Dim isLowerBound As Boolean = True
                Dim isUpperBound As Boolean = True

                If iStoreyMin < 0 Then
                    isLowerBound = False
                End If
                If iStoreyMax < 0 Then
                    isUpperBound = False
                End If

                ' Crossed indices mean no whole storey lies inside the extent, so both bounds are
                ' dropped and the grid falls in a between group.
                If iStoreyMin > iStoreyMax Then
                    isLowerBound = False
                    isUpperBound = False
                End If

                ' Key examples: storeys 0 and 2 named L1 and L3 give L1..L3, and a single storey
                ' gives just its name; a missing upper storey gives below followed by the metric
                ' elevations, e.g. below 0..12.5, and a missing lower one gives above. Trim
                ' removes the sign space Str puts before positive numbers.
                Dim levelKey As String = ""
                If Not isUpperBound And Not isLowerBound Then
                    levelKey = S_BETWEEN + " " + Trim(Str(bMin * meters_per_feet)) + ".." + Trim(Str(bMax * meters_per_feet))
                ElseIf Not isUpperBound Then
                    levelKey = S_BELOW + " " + Trim(Str(bMin * meters_per_feet)) + ".." + Trim(Str(bMax * meters_per_feet))
                ElseIf Not isLowerBound Then
                    levelKey = S_ABOVE + " " + Trim(Str(bMin * meters_per_feet)) + ".." + Trim(Str(bMax * meters_per_feet))
                Else
                    levelKey += StoreysGetName(iStoreyMin)
                    If Not iStoreyMin = iStoreyMax Then
                        levelKey += ".."
                        levelKey += StoreysGetName(iStoreyMax)
                    End If
                End If
                If Not levelKey = "" Then
                    ' The storey index pair is recorded only when the key is first seen; later
                    ' grids with the same key share that entry. For text keys the stored indices
                    ' may be negative.
                    If m_GridGroups.ContainsKey(levelKey) = False Then
                        Dim levelKeyIdx As KeyValuePair(Of Integer, Integer) = New KeyValuePair(Of Integer, Integer)(iStoreyMin, iStoreyMax)
                        Dim levelKeyIdxGridSet As ElementSet = RevitUtl.TheRevitApplication.Create.NewElementSet()
                        Dim levelKeyIdxGridSetKV As KeyValuePair(Of KeyValuePair(Of Integer, Integer), ElementSet) _
                            = New KeyValuePair(Of KeyValuePair(Of Integer, Integer), ElementSet)(levelKeyIdx, levelKeyIdxGridSet)
                        m_GridGroups.Add(levelKey, levelKeyIdxGridSetKV)
                    End If
                    If m_GridGroups.ContainsKey(levelKey) Then
                        Dim gridSet As ElementSet = m_GridGroups(levelKey).Value
                        If Not gridSet Is Nothing Then
                            gridSet.Insert(grid)
                        End If
                    End If
                End If
            End If
        End While
    End Sub

    ''' <summary>
    ''' Rotates the point about the origin in the XY plane by angle radians, via its polar angle:
    ''' (1, 0) rotated by pi/2 becomes about (0, 1). A point within 1e-20 of the origin is left
    ''' unchanged.
    ''' </summary>
    Private Sub _Rot(ByRef px As Double, ByRef py As Double, angle As Double)
        Dim geom As New clRBCT_Geom
        Dim V4D(3) As Double
        geom.InitVect(V4D, px, py, 0)
        Dim r = geom.VectorLength(V4D)
        If r > 0.00000000000000000001 Then
            Dim ang = Math.Atan2(py / r, px / r)
            ang += angle
            px = r * Math.Cos(ang)
            py = r * Math.Sin(ang)
        End If
    End Sub

    ''' <summary>
    ''' Checks a new grid, in Revit coordinates, against the grids collected from Revit before the
    ''' transfer; grids created here are not added to GridElementsSet. For a new line of constant X,
    ''' an existing straight grid overlaps when its start point has that X and the same Z; constant
    ''' Y works likewise. Example: new line (5,0,0)-(5,10,0) and an existing grid starting at
    ''' (5,-3,0) overlap. Lines with neither X nor Y constant never overlap.
    ''' </summary>
    Private Function Grids_NewGridOverlap(p1X As Double, p1Y As Double, p1Z As Double, p2X As Double, p2Y As Double, p2Z As Double) As Boolean
        Dim bOverlaps As Boolean = False
        Dim EPS = 0.00000001
        Dim grid As Grid
        For Each grid In GridElementsSet
            If Not grid.IsCurved Then
                Dim p1 = grid.Curve.GetEndPoint(0)
                Dim p2 = grid.Curve.GetEndPoint(1)
                If Math.Abs(p1X - p2X) < EPS Then
                    If (Math.Abs(p1X - p1.X) < EPS Or Math.Abs(p2X - p1.X) < EPS) And Math.Abs(p1Z - p1.Z) < EPS Then
                        bOverlaps = True
                    End If
                Else
                    If Math.Abs(p1Y - p2Y) < EPS Then
                        If (Math.Abs(p1Y - p1.Y) < EPS Or Math.Abs(p2Y - p1.Y) < EPS) And Math.Abs(p1Z - p1.Z) < EPS Then
                            bOverlaps = True
                        End If
                    End If
                End If
            End If
        Next
        Return bOverlaps

    End Function

    ''' <summary>
    ''' Creates one Revit grid from Robot coordinates: optional rotation about Z around the origin,
    ''' then the offset pRel, then conversion to Revit space by clTransform. The grid is dropped if
    ''' it overlaps a collected Revit grid; otherwise the Robot name is applied, counted in
    ''' TheRevitStatistics and recorded in m_AddedNamesDict.
    ''' </summary>
    Public Sub Grids_DefineRevitGrid(ByVal CreationDocument As Autodesk.Revit.Creation.Document, ByVal name As String,
                                     ByVal p1x As Double, ByVal p1y As Double, ByVal p1z As Double,
                                     ByVal p2x As Double, ByVal p2y As Double, ByVal p2z As Double,
                                     ByVal pRelx As Double, ByVal pRely As Double, ByVal pRelz As Double,
                                     Optional IsRotZ As Boolean = False, Optional angle As Double = 0)

        Dim grid As Grid

        If IsRotZ Then
            _Rot(p1x, p1y, angle)
            _Rot(p2x, p2y, angle)
        End If

        p1x = p1x + pRelx
        p1y = p1y + pRely
        p1z = p1z + pRelz
        p2x = p2x + pRelx
        p2y = p2y + pRely
        p2z = p2z + pRelz

        Dim p1 As XYZ = clTransform.Instance().PointRSA2RST(p1x, p1y, p1z)
        Dim p2 As XYZ = clTransform.Instance().PointRSA2RST(p2x, p2y, p2z)
        ' A Nothing result means no grid was made, and the overlap and naming steps are skipped.
        Dim newGrid As Grid = SafeCreateNewGrid(RevitUtl.TheRevitDocument.Create, p1.X, p1.Y, p1.Z, p2.X, p2.Y, p2.Z)
        ' From here errors are suppressed, so a rejected name assignment leaves the grid's
        ' previous name and is detected by reading Name back.
        On Error Resume Next

        If Not newGrid Is Nothing Then
            If Grids_NewGridOverlap(p1.X, p1.Y, p1.Z, p2.X, p2.Y, p2.Z) Then
                RevitUtl.DeleteRevitElement(newGrid.Id)
                Exit Sub
            End If

            ' Renaming with apostrophes is used when the Revit model had no grids or the name was
            ' already given to a grid in this run; otherwise a clash means a Revit grid already
            ' owns the name and the new grid is deleted.
            Dim bDoTry As Boolean = Not (RevitGridsDefined())

            If Not (bDoTry) Then
                If m_AddedNamesDict.ContainsKey(name) Then
                    bDoTry = True
                End If
            End If

            If bDoTry Then
                Dim iTry As Integer
                ' Up to 10 attempts: A, then A', then A'' and so on. If all fail, the grid keeps
                ' the name Revit gave it and is not counted.
                For iTry = 1 To 10
                    newGrid.Name = name
                    ' Under Option Compare Text this comparison ignores case.
                    If Not (newGrid.Name = name) Then
                        name = name + "'"
                    Else
                        TheRevitStatistics.nGrids += 1
                        m_AddedNamesDict.Add(name, name)
                        Exit For
                    End If
                Next
            Else
                newGrid.Name = name
                If Not (newGrid.Name = name) Then
                    RevitUtl.DeleteRevitElement(newGrid.Id)
                Else
                    TheRevitStatistics.nGrids += 1
                    m_AddedNamesDict.Add(name, name)
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Each Robot cartesian axis grid becomes Revit grids; other axis grid types are ignored.
    ''' Storeys already defined in Robot stop Z axes from being turned into Revit levels. Robot
    ''' collections are indexed from 1.
    ''' </summary>
    Private Sub DoGrids_RM2RS(ByVal CreationDocument As Autodesk.Revit.Creation.Document)
        Dim AxisMngr = TheRobotApplication.Project.AxisMngr
        Dim StoreyMngr = TheRobotStructure.Storeys

        If Not AxisMngr Is Nothing Then
            Dim RMAxisMngr As IRobotStructuralAxisGridMngr = AxisMngr
            Dim RMStoreysMngr As IRobotStoreyMngr = StoreyMngr
            Dim StoreysDefined = False
            If Not RMStoreysMngr Is Nothing Then
                If RMStoreysMngr.Count > 0 Then StoreysDefined = True
            End If
            Dim i As Integer
            For i = 1 To RMAxisMngr.Count
                Dim Axis = RMAxisMngr.Get(i)
                If Not (Axis Is Nothing) Then
                    If Axis.Type = RobotOM.IRobotStructuralAxisGridType.I_SAGT_CARTESIAN Then
                        Dim axeCart As RobotOM.RobotStructuralAxisGridCartesian = Axis
                        RM2RSCartesianGrid(CreationDocument, axeCart, StoreysDefined)
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Sets the flag only above version 21.8; any error from the assignment is ignored.
    ''' </summary>
    Private Sub SetAxesIncludeStoreysInZ(axes As RobotOM.RobotStructuralAxisGridCartesian, value As Boolean)
        On Error Resume Next
        If RM_COMVersion() > 21.8 Then
            axes.IncludeStoreysInZ = value  ' this should always be here, BUT it turns out that this method does not exist for older RS versions (sigh),
            ' and we want _nothing_ to fail for these older versions
        End If
    End Sub


    ''' <summary>
    ''' Builds one Robot cartesian grid for a group: X and Y from the group's axis-aligned grids, Z
    ''' from the storeys in its index range. Groups with no such grids, or with an empty negotiated
    ''' name, produce nothing. An existing Robot grid of the same name is deleted first, so a
    ''' repeated transfer replaces it instead of duplicating it.
    ''' </summary>
    Private Sub Grids_DefineRobotGrid(ByVal RMAxisMngr As RobotOM.RobotStructuralAxisGridMngr, ByVal levelRange As String)
        If m_GridGroups.ContainsKey(levelRange) Then
            Dim xValues As New Dictionary(Of Double, String)
            Dim yValues As New Dictionary(Of Double, String)
            Dim zValues As New Dictionary(Of Double, String)
            Dim minLevelIndex = m_GridGroups(levelRange).Key.Key
            Dim maxLevelIndex = m_GridGroups(levelRange).Key.Value
            Dim gridSet = m_GridGroups(levelRange).Value
            GetGlobalXYAxis4Level(gridSet, xValues, yValues)
            ' Or: a group with only X lines or only Y lines still yields a grid.
            If xValues.Count <> 0 Or yValues.Count <> 0 Then
                Dim axeName As String = ""
                axeName = NegotiateAxesName(RMAxisMngr, levelRange, gridSet, minLevelIndex, maxLevelIndex)
                If Not (Trim(axeName) = "") Then
                    Dim idxExist = RMAxisMngr.FindByName(axeName)
                    ' FindByName gives 0 when no grid has the name.
                    If Not idxExist = 0 Then
                        RMAxisMngr.Delete(idxExist)
                    End If
                    ' Creation goes ahead only if the delete really removed the old grid.
                    If RMAxisMngr.FindByName(axeName) = 0 Then
                        Dim bInteractive = False
                        Try
                            ' Robot is switched to interactive (-1) only when it was at 0, and
                            ' bInteractive records that so it can be put back after the views are
                            ' redrawn.
                            If TheRobotApplication.Interactive = 0 Then
                                TheRobotApplication.Interactive = -1
                                bInteractive = True
                            End If
                        Catch ex As Exception
                        End Try
                        Dim cartesianGrid As RobotStructuralAxisGridCartesian = RMAxisMngr.Create(IRobotStructuralAxisGridType.I_SAGT_CARTESIAN, axeName)
                        SetAxesIncludeStoreysInZ(cartesianGrid, True)   ' this should always be here, BUT it turns out that this method does not exist for older RS versions (sigh),
                        ' and we want _nothing_ to fail for these older versions

                        FillAxisValues(cartesianGrid.X, xValues)
                        FillAxisValues(cartesianGrid.Y, yValues)
                        ' Z takes the structural, non-building storeys between the group's bounds,
                        ' so the grid spans only its own storeys.
                        PrepareAxisValues4Storeys(zValues, levelRange, minLevelIndex, maxLevelIndex, gridSet)
                        FillAxisValues(cartesianGrid.Z, zValues)

                        cartesianGrid.Save()
                        Try
                            ' Each view is activated and redrawn so the new grid shows;
                            ' NewViewAsTab is turned off meanwhile and restored afterwards, and a
                            ' failure in one view is skipped.
                            Dim bNewAsTab = TheRobotApplication.Project.ViewMngr.NewViewAsTab
                            TheRobotApplication.Project.ViewMngr.NewViewAsTab = False
                            Dim TotalViewsCount As Integer = TheRobotApplication.Project.ViewMngr.ViewCount
                            Dim iView As Integer
                            For iView = 1 To TotalViewsCount
                                Try
                                    TheRobotApplication.Project.ViewMngr.GetView(iView).Window.Activate()
                                    TheRobotApplication.Project.ViewMngr.GetView(iView).Redraw(1)
                                Catch ex As Exception
                                End Try
                            Next
                            TheRobotApplication.Project.ViewMngr.NewViewAsTab = bNewAsTab
                            If bInteractive Then
                                TheRobotApplication.Interactive = 0
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Groups the collected Revit grids, then creates one Robot grid per level key;
    ''' Grids_GroupRevitGrids adds to m_GridGroups without clearing it, so groups from an earlier
    ''' call stay unless GridsEnd ran.
    ''' </summary>
    Private Sub DoGrids_RS2RM()
        Dim AxisMngr = TheRobotApplication.Project.AxisMngr
        If Not AxisMngr Is Nothing Then
            Dim RMAxisMngr As IRobotStructuralAxisGridMngr = AxisMngr
            Grids_GroupRevitGrids()
            Dim score As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)
            For Each levelRange As String In m_GridGroups.Keys
                Grids_DefineRobotGrid(RMAxisMngr, levelRange)
            Next
            score.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Returns True unless the Z sequence has more than one axis, so a single Z level counts as no
    ''' Z. Errors are suppressed and leave the True default.
    ''' </summary>
    Private Function IsCartesianGridWithoutZDefined(AxisGridCart As RobotStructuralAxisGridCartesian) As Boolean
        Dim bIsCartesianGridWithoutZDefined = True
        On Error Resume Next
        Dim AxisSequence As RobotOM.RobotStructuralAxisSequenceList = Nothing
        AxisSequence = AxisGridCart.Z
        If Not AxisSequence Is Nothing Then
            If AxisSequence.AxisCount > 1 Then
                bIsCartesianGridWithoutZDefined = False
            End If
        End If
        Return bIsCartesianGridWithoutZDefined
    End Function


    Private Sub RM2RSCartesianGrid(ByVal CreationDocument As Autodesk.Revit.Creation.Document,
                                    ByVal AxisGridCart As RobotStructuralAxisGridCartesian,
                                    ByVal StoreysDefined As Boolean)
        ' Only a rotation about Z is carried into Revit; any other rotation axis is treated as X,
        ' and its angle is then not applied.
        Dim rotAngle As Double = AxisGridCart.RotationAngle
        Dim rotAxis As IRobotGeoCoordinateAxis = AxisGridCart.RotationAxis
        Dim relOrigin As New RobotGeoPoint3D
        ' The relative origin stays at zero, so Grids_DefineRevitGrid adds no offset.
        relOrigin.Set(0, 0, 0)
        If Not (rotAxis = IRobotGeoCoordinateAxis.I_GCA_Z) Then
            rotAxis = IRobotGeoCoordinateAxis.I_GCA_X
        End If
        Dim IsRotZ = False
        If rotAxis = IRobotGeoCoordinateAxis.I_GCA_Z Then
            IsRotZ = True
        End If

        Dim StructureName As String = AxisGridCart.Name
        Dim val As Double
        Dim i As Integer
        ' Z axes become Revit levels only when the grid has at least two of them and Robot has no
        ' storeys; each elevation is converted from Robot to Revit in metres first.
        If Not IsCartesianGridWithoutZDefined(AxisGridCart) Then
            If Not (AxisGridCart.Z Is Nothing) Then
                Dim name As String
                Dim bAux As Boolean
                For i = 1 To AxisGridCart.Z.AxisCount
                    ' GetAxis returns the name and position through its ByRef arguments.
                    AxisGridCart.Z.GetAxis(i, name, val, bAux)
                    val = clTransform.Instance().OffsetElevationRSA2RSTmeters(val)
                    If Not StoreysDefined Then
                        StoreysAddToRevitLevels(name, val, RevitUtl.TheRevitDocument.Create)
                    End If
                Next
            End If
        End If

        If Not (AxisGridCart.X Is Nothing) And Not (AxisGridCart.Y Is Nothing) Then
            Dim totStoreys As Integer = StoreysCount()
            ' Only storey index 0 is used, so each Robot grid yields one set of Revit grids at
            ' that storey's elevation, converted back to Robot coordinates because
            ' Grids_DefineRevitGrid converts points itself. X-direction grids are made first, then
            ' Y.
            For i = 0 To 0
                val = clTransform.Instance().OffsetElevationRST2RSAmeters(StoreysGetLevel(i))
                RM2RSAxes4LevelAndDir(CreationDocument, AxisGridCart, val, 0, relOrigin, IsRotZ, rotAngle)
                RM2RSAxes4LevelAndDir(CreationDocument, AxisGridCart, val, 1, relOrigin, IsRotZ, rotAngle)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Draws one family of grid lines: dirY 0 takes the X axes as lines of constant X spanning from
    ''' the first to the last Y axis position, dirY 1 the reverse. Example: X axes A=0, B=6 and Y
    ''' axes 0, 5, 10 give A from (0,0) to (0,10) and B from (6,0) to (6,10); Y lines then run from
    ''' X 0 to 6. With fewer than two orthogonal axes nothing is drawn.
    ''' </summary>
    Private Sub RM2RSAxes4LevelAndDir(ByVal CreationDocument As Autodesk.Revit.Creation.Document,
                                      ByVal AxisGridCart As RobotStructuralAxisGridCartesian,
                                      ByVal ZLevel As Double,
                                      ByVal dirY As Integer,
                                      ByRef RelPnt As RobotGeoPoint3D,
                                        ByVal IsRotZ As Boolean,
                                        ByVal angle As Double)
        Dim axis As RobotOM.RobotStructuralAxisSequenceList = Nothing
        Dim ortAxis As RobotOM.RobotStructuralAxisSequenceList = Nothing
        Dim i As Integer
        If dirY = 0 Then
            axis = AxisGridCart.X
            ortAxis = AxisGridCart.Y
        Else
            axis = AxisGridCart.Y
            ortAxis = AxisGridCart.X
        End If
        If Not (axis Is Nothing) And Not (ortAxis Is Nothing) Then
            If ortAxis.AxisCount > 1 Then
                Dim startPos As Double
                Dim endPos As Double
                Dim pos As Double
                Dim name As String
                Dim bAux As Boolean
                ortAxis.GetAxis(1, name, startPos, bAux)
                ortAxis.GetAxis(ortAxis.AxisCount, name, endPos, bAux)
                For i = 1 To axis.AxisCount
                    axis.GetAxis(i, name, pos, bAux)
                    If dirY = 0 Then
                        Grids_DefineRevitGrid(CreationDocument, name, pos, startPos, ZLevel, pos, endPos, ZLevel, RelPnt.X, RelPnt.Y, RelPnt.Z, IsRotZ, angle)
                    Else
                        Grids_DefineRevitGrid(CreationDocument, name, startPos, pos, ZLevel, endPos, pos, ZLevel, RelPnt.X, RelPnt.Y, RelPnt.Z, IsRotZ, angle)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sorts a group's straight grids by orientation in Revit space: a grid with constant X (within
    ''' ABS_FAT_EPS) and a real Y extent adds its Robot-space X under its name, and one with
    ''' constant Y adds its Robot-space Y. Oblique and zero-length grids are ignored, and at a
    ''' repeated position the first grid's name is kept.
    ''' </summary>
    Private Sub GetGlobalXYAxis4Level(ByVal grids As ElementSet,
                                      ByVal xValues As Dictionary(Of Double, String),
                                      ByVal yValues As Dictionary(Of Double, String))
        xValues.Clear()
        yValues.Clear()
        Dim element As Autodesk.Revit.DB.Element
        For Each element In grids
            If Not (element Is Nothing) AndAlso TypeOf element Is Autodesk.Revit.DB.Grid Then
                Dim grid As Autodesk.Revit.DB.Grid = element
                If Not grid.IsCurved Then
                    Dim aCurve As Curve = grid.Curve
                    If Not (aCurve Is Nothing) Then
                        Dim p1 = aCurve.GetEndPoint(0)
                        Dim p2 = aCurve.GetEndPoint(1)
                        Dim CartesianRSAPoint = clTransform.Instance().PointRST2RSA(p1)
                        If Math.Abs(p1.X - p2.X) < ABS_FAT_EPS Then
                            If Not (Math.Abs(p1.Y - p2.Y) < ABS_FAT_EPS) Then
                                If Not (xValues.ContainsKey(CartesianRSAPoint.X)) Then
                                    xValues.Add(CartesianRSAPoint.X, grid.Name)
                                End If
                            End If
                        ElseIf Math.Abs(p1.Y - p2.Y) < ABS_FAT_EPS Then
                            If Not yValues.ContainsKey(CartesianRSAPoint.Y) Then
                                yValues.Add(CartesianRSAPoint.Y, grid.Name)
                            End If
                        End If
                    End If
                End If
            End If
        Next element
    End Sub

    ''' <summary>
    ''' True when every entry of Values1 appears in Values2 with the same key and name, the name
    ''' compared without case under Option Compare Text. Extra entries in Values2 are not checked,
    ''' and an empty Values1 gives True.
    ''' </summary>
    Private Function IdenticalAxis(ByVal Values1 As Dictionary(Of Double, String),
                                   ByVal Values2 As Dictionary(Of Double, String)) As Boolean
        Dim ret As Boolean = True
        Dim item1 As KeyValuePair(Of Double, String)
        For Each item1 In Values1
            ret = False
            If Values2.ContainsKey(item1.Key) Then
                Dim v2 = Values2(item1.Key)
                If item1.Value = v2 Then
                    ret = True
                End If
            End If
            If Not ret Then Exit For
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Text keys (between, below, above) get an empty name, which makes Grids_DefineRobotGrid skip
    ''' the group. A range covering storey 0 through the last storey is named Revit; any narrower
    ''' range appends its key, e.g. Revit - L2..L3 for indices 1..2 of four storeys.
    ''' </summary>
    Private Function NegotiateAxesName(ByVal RMAxisMngr As RobotOM.RobotStructuralAxisGridMngr,
                                       ByVal levelRange As String,
                                       ByVal grids As ElementSet,
                                       ByVal minLevelIndex As Integer,
                                       ByVal maxLevelIndex As Integer) As String
        On Error Resume Next
        Dim axeName As String = ""

        If levelRange.Contains(S_BETWEEN) Or levelRange.Contains(S_BELOW) Or levelRange.Contains(S_ABOVE) Then
            axeName = "" ' no names when storey spans
        Else
            axeName = "Revit"
            If minLevelIndex > 0 Or maxLevelIndex < StoreysCount() - 1 Then
                axeName = axeName + " - " + levelRange
            End If
        End If
        Return axeName
    End Function

    ''' <summary>
    ''' Rebuilds the sequence from the values sorted ascending: the first becomes StartPosition and
    ''' each further one is added as a single step of its gap from the previous one. Example: {0: A,
    ''' 6: B, 13.5: C} gives start 0, steps 6 and 7.5, labels A, B, C. One value gets a zero step
    ''' and its label; no values leave the sequence cleared.
    ''' </summary>
    Private Sub FillAxisValues(ByVal axis As RobotOM.RobotStructuralAxisSequenceList,
                               ByVal Values As Dictionary(Of Double, String))
        Dim name As String
        Dim first As Boolean = True
        Dim seqFilled As Boolean = False
        Dim prev As Double = 0
        Dim sortedValues As New SortedList(Values)
        Dim val As Double
        Dim k As Integer
        axis.Clear()
        For Each val In sortedValues.Keys
            If first Then
                axis.StartPosition = val
                first = False
            Else
                axis.AddSequence(val - prev, 1)
                seqFilled = True
            End If
            prev = val
        Next
        If seqFilled Then
            k = 0
            For Each val In sortedValues.Keys
                ' Labels follow the same sorted order, so label k+1 goes to the k-th smallest
                ' position.
                name = sortedValues(val)
                axis.SetAxisLabel(k + 1, name)
                k = k + 1
            Next
        Else
            If Not first Then
                ' With a single value, val still holds that only key after the loop.
                name = sortedValues(val)
                axis.AddSequence(0, 0)
                axis.SetAxisLabel(1, name)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Collects elevations for the Z sequence: each storey from minLevelIndex to maxLevelIndex that
    ''' is structural and not flagged as building, converted to Robot coordinates in metres; a
    ''' repeated elevation keeps the first name.
    ''' </summary>
    Private Sub PrepareAxisValues4Storeys(ByVal Values As Dictionary(Of Double, String),
                                          ByVal levelRange As String,
                                          ByVal minLevelIndex As Integer,
                                          ByVal maxLevelIndex As Integer,
                                          ByVal grids As ElementSet)
        Dim i As Integer
        For i = minLevelIndex To maxLevelIndex
            If Not (StoreysGetIsBuilding(i)) And StoreysGetIsStructural(i) Then
                Dim ZLevel = clTransform.Instance().OffsetElevationRST2RSAmeters(StoreysGetLevel(i))
                Dim NameLevel As String = StoreysGetName(i)
                If Not Values.ContainsKey(ZLevel) Then
                    Values.Add(ZLevel, NameLevel)
                End If
            End If
        Next
    End Sub


End Module
