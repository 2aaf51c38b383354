' Converts Revit curtain walls into Robot elements and keeps one clCurtainWall record per wall in
' the module collection m, keyed by the wall's element id text. Mullions become bars and panels
' become contour objects. Their ends and corners are snapped to the nearest point in the record's
' grid point list, so neighbouring pieces meet on identical coordinates. CurtainWallsInit must run
' first, because the Add, Get, Retrieve and query routines use m without creating it. After
' export, DoCurtainWalls_RS2RM groups each wall's Robot items, rekeys its record by Robot unique
' id and serializes all records into a project parameter, which RetrieveCurtainWalls later parses
' back into m.
Option Compare Text
Option Explicit On

Imports Autodesk.Revit
Imports RobotOM


Partial Module CurtainWalls

    ''' <summary>
    ''' Name prefixes for the per-wall Robot groups of mullion bars and panel objects. Group names
    ''' append the group index formatted by FormatIndex with width 3, and RemoveCurtainWallRMGroups
    ''' deletes groups by these same prefixes.
    ''' </summary>
    Public Const RevitDefaultCurtainWallMullionName As String = "RSTCWM"
    Public Const RevitDefaultCurtainWallPanelName As String = "RSTCWP"

    ''' <summary>
    ''' Wall records keyed by DB.Wall Id.Value as a string. The collection is Nothing until
    ''' CurtainWallsInit runs and again after CurtainWallsEnd.
    ''' </summary>
    Public m As Collection

    Public Sub CurtainWallsInit()
        m = New Collection
    End Sub
    ''' <summary>
    ''' The Nothing check lets this run when Init never ran or when End has already been called.
    ''' </summary>
    Public Sub CurtainWallsEnd()
        If (Not m Is Nothing) Then
            m.Clear()
            m = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The wall's Tolerance ends as the smallest of 0.2 × each mullion length and 0.08 × the mean
    ''' length. For mullions 3 and 5 long: the first sets 0.6, the second's 1.0 is larger and is
    ''' ignored, and the mean 4 gives 0.32, so Tolerance = 0.32.
    ''' </summary>
    Private Const LENGTH2TOLERANCE_SHORTEST As Double = 0.2
    Private Const LENGTH2TOLERANCE_AVERAGE As Double = 0.08

    ''' <summary>
    ''' Each mullion is turned into a bar with a section and a material. Because of On Error Resume
    ''' Next, a failing statement is skipped and the loop carries on. On return, the ByRef node
    ''' numbers hold the last mullion's end nodes. nStructuralElements rises once per wall, not once
    ''' per mullion.
    ''' </summary>
    Public Sub AddCurtainWallMullions(ByVal CurtainWall As DB.Wall, ByRef nStructuralElements As Integer, ByRef m_NodNumberStart As Integer, ByRef m_NodNumberEnd As Integer, cache As RobotStructureCache, ByVal GeometryOptions As DB.Options, ByVal MaterConcrete As String, ByVal MaterSteel As String, ByVal MaterTimber As String)
        Dim MullionBarNumber As Integer
        On Error Resume Next

        ' A wall without a curtain grid adds no bars and is neither counted nor recorded.
        If (CurtainWall.CurtainGrid Is Nothing) Then
            Exit Sub
        End If

        Dim CurtainWallFigure As New clCurtainWall(CurtainWall)

        Dim GridPnts As List(Of DB.XYZ) = XYZIList2List(CurtainWallFigure.GridPnts)
        If (GridPnts Is Nothing) Then GridPnts = New List(Of DB.XYZ)
        GetAllGridPoints(CurtainWall, GridPnts)

        Dim sp As New clRBCT_Geom

        ' Used when the wall has no location curve, so the reference direction then defaults to +X
        ' from the origin.
        Dim wp1 As DB.XYZ = New DB.XYZ(0, 0, 0)
        Dim wp2 As DB.XYZ = New DB.XYZ(1, 0, 0)

        If TypeOf CurtainWall.Location Is DB.LocationCurve Then
            Dim loc = CType(CurtainWall.Location, DB.LocationCurve)

            wp1 = loc.Curve.GetEndPoint(0)
            wp2 = loc.Curve.GetEndPoint(1)
        End If

        Dim p1x(3) As Double
        Dim p2x(3) As Double
        sp.InitPoint(p1x, wp1.X, wp1.Y, wp1.Z)
        sp.InitPoint(p2x, wp2.X, wp2.Y, wp2.Z)

        Dim n1x(3) As Double
        ' n1x runs from the wall's start point to its end point. The plane built from it and p1x
        ' supplies the distances that orient non-vertical mullions.
        sp.InitVect(n1x, p2x(0) - p1x(0), p2x(1) - p1x(1), p2x(2) - p1x(2))

        Dim pplanx(3) As Double
        pplanx = sp.def_plan_by_vector(p1x, n1x)

        Dim nMullions As Integer = 0
        Dim mullionLMean As Double = 0

        Dim coll As ICollection(Of DB.ElementId) = CurtainWall.CurtainGrid.GetMullionIds()
        For Each ElmId As DB.ElementId In coll
            Dim Elm As DB.Element = TheRevitDocument.GetElement(ElmId)
            If (TypeOf Elm Is DB.Mullion) Then
                Dim Mullion As DB.Mullion = CType(Elm, DB.Mullion)
                Dim Profile As String = GetMullionProfileName(Mullion)

                Dim MullionType As DB.FamilyInstance
                MullionType = Mullion

                If (Not MullionType Is Nothing) Then

                    Dim P1 As DB.XYZ = Mullion.LocationCurve.GetEndPoint(0)
                    Dim P10 As DB.XYZ = Mullion.LocationCurve.GetEndPoint(1)

                    ' Snapping happens in Revit coordinates, before the transform, so mullions
                    ' that meet at a grid intersection get exactly the same end coordinates. With
                    ' an empty grid list the points stay as they are.
                    P1 = ClosestPoint(GridPnts, P1)
                    P10 = ClosestPoint(GridPnts, P10)

                    P1 = clTransform.Instance.PointRST2RSA(P1)
                    P10 = clTransform.Instance.PointRST2RSA(P10)

                    ' The lengths used for the tolerance are measured after the transform, in
                    ' Robot coordinates.
                    Dim vec = P1 - P10
                    Dim L As Double = vec.GetLength * LENGTH2TOLERANCE_SHORTEST
                    ' Zero-length mullions change neither the tolerance nor the mean.
                    If (L > 0) Then
                        If (CurtainWallFigure.Tolerance = 0 Or CurtainWallFigure.Tolerance > L) Then
                            CurtainWallFigure.Tolerance = L
                        End If
                        nMullions += 1
                        mullionLMean += vec.GetLength()
                    End If

                    Dim x1 As Double = P1.X
                    Dim y1 As Double = P1.Y
                    Dim z1 As Double = P1.Z
                    Dim x10 As Double = P10.X
                    Dim y10 As Double = P10.Y
                    Dim z10 As Double = P10.Z

                    Dim isMullionIn_Xplan As Boolean = True
                    Dim isMullionIn_YPlan As Boolean = False
                    Dim isMullionIn_ZPlan As Boolean = False
                    Dim invertMullion As Boolean = False

                    ' Vertical mullions are oriented bottom to top. Any other mullion starts at
                    ' the end with the smaller dist_to_plan value to the wall reference plane.
                    If (Gamma.IsVerticalBar(x1, x10, y1, y10, z1, z10)) Then
                        isMullionIn_Xplan = False
                        isMullionIn_YPlan = True

                        If (z1 > z10) Then invertMullion = True
                    Else
                        sp.InitPoint(p1x, x1, y1, z1)
                        sp.InitPoint(p2x, x10, y10, z10)

                        Dim distanceToXPlanP1 As Double = sp.dist_to_plan(pplanx, p1x)
                        Dim distanceToXPlanP10 As Double = sp.dist_to_plan(pplanx, p2x)
                        If (distanceToXPlanP1 > distanceToXPlanP10) Then invertMullion = True
                    End If

                    If (invertMullion) Then

                        ' The scalar copies are swapped because they supply the coordinates for
                        ' the bar's start and end nodes.
                        sp.Swap(x1, x10)
                        sp.Swap(y1, y10)
                        sp.Swap(z1, z10)

                        sp.Swap(P1.X, P10.X)
                        sp.Swap(P1.Y, P10.Y)
                        sp.Swap(P1.Z, P10.Z)
                    End If

                    ' The material name defaults to steel and is replaced for concrete or wood
                    ' material types.
                    Dim MaterType As Integer = GetRevitMaterialType(MullionType)
                    Dim MaterName As String = MaterSteel

                    If (IsRevitMaterialConcrete(MaterType)) Then
                        MaterName = MaterConcrete
                    ElseIf (MaterType = RevitMaterialWood) Then
                        MaterName = MaterTimber
                    End If

                    If (isMullionIn_Xplan = True Or isMullionIn_YPlan = True Or isMullionIn_ZPlan = True) Then
                        ' The mullion becomes a bar between its snapped ends, its profile the section.
                        m_NodNumberStart = cache.EnsureNodeExist(x1, y1, z1)
                        m_NodNumberEnd = cache.EnsureNodeExist(x10, y10, z10)
                        ' m_ObjNumber is shared with the panel objects created in
                        ' AddCurtainWallPanels, so bar numbers and object numbers come from the
                        ' same counter.
                        m_ObjNumber += 1
                        MullionBarNumber = m_ObjNumber
                        Sections.SectionsAdd(MullionBarNumber, Mullion.Id, New SectionsCommon.SecRSFullDesc(Profile, ""), MaterType, MaterName, True)
                        cache.AddBar(MullionBarNumber, m_NodNumberStart, m_NodNumberEnd, "", "", 0)
                        ' The record maps the bar number to this mullion; DoCurtainWalls_RS2RM
                        ' later rekeys it by the bar's unique id.
                        CurtainWallFigure.AddMullion(Mullion, MullionBarNumber)
                    End If
                End If
            End If
        Next
        ' The mean counts only mullions with positive length, so nMullions > 0 also guards the
        ' division.
        If (nMullions > 0) Then
            mullionLMean /= nMullions
            Dim L As Double = mullionLMean * LENGTH2TOLERANCE_AVERAGE
            If (L > 0) Then
                If (CurtainWallFigure.Tolerance = 0 Or CurtainWallFigure.Tolerance > L) Then
                    CurtainWallFigure.Tolerance = L
                End If
            End If
        End If

        nStructuralElements += 1
        ' If a record already exists under this key, Collection.Add raises an error that On Error
        ' Resume Next swallows, and the earlier record stays in m.
        m.Add(CurtainWallFigure, CurtainWall.Id.Value.ToString)

    End Sub
    ''' <summary>
    ''' Each panel's geometry at Fine detail is reduced to a contour. The contour is snapped to the
    ''' grid points and created as a Robot contour object with the next m_ObjNumber. GetCurtainWall
    ''' supplies the wall record and creates one if no mullions were added before.
    ''' </summary>
    Public Sub AddCurtainWallPanels(ByVal CurtainWall As DB.Wall)
        On Error Resume Next
        Dim CurtainWallFigure As clCurtainWall
        CurtainWallFigure = GetCurtainWall(CurtainWall)
        If (Not CurtainWallFigure Is Nothing) Then

            Dim GridPnts As List(Of DB.XYZ) = XYZIList2List(CurtainWallFigure.GridPnts)
            If (GridPnts Is Nothing) Then GridPnts = New List(Of DB.XYZ)
            GetAllGridPoints(CurtainWall, GridPnts)
            Dim coll As ICollection(Of DB.ElementId) = CurtainWall.CurtainGrid.GetPanelIds()
            Dim PanelContour As New List(Of DB.XYZ)
            Dim PanelContourGridIPnts As New List(Of DB.XYZ)
            Dim GeomOptions As DB.Options = TheRevitApplication.Create.NewGeometryOptions()
            GeomOptions.DetailLevel = DB.ViewDetailLevel.Fine
            For Each ElmId As DB.ElementId In coll
                Dim Elm As DB.Element = TheRevitDocument.GetElement(ElmId)
                If (TypeOf Elm Is DB.Panel) Then
                    Dim Panel As DB.Panel = CType(Elm, DB.Panel)

                    Dim GeomElm As DB.GeometryElement = Nothing
                    GeomElm = Elm.Geometry(GeomOptions)

                    If (Not GeomElm Is Nothing) Then
                        GeomUtlPanelContourFromFaces(GeomElm, CurtainWall, PanelContour)
                        ' At least three points are needed to form a planar contour; smaller
                        ' results are skipped and no number is consumed.
                        If (PanelContour.Count > 2) Then

                            CorrectContour2GridPnts(PanelContour, GridPnts, PanelContourGridIPnts)

                            m_ObjNumber += 1
                            ' m_PointsArray is filled 1-based, which is why nn is incremented
                            ' before each Set.
                            m_PointsArray.SetSize(PanelContourGridIPnts.Count)

                            Dim nn As Integer = 0
                            For Each Pnt As DB.XYZ In PanelContourGridIPnts
                                nn += 1
                                Dim GlobalPnt As DB.XYZ = clTransform.Instance.PointRST2RSA(Pnt)
                                m_PointsArray.Set(nn, GlobalPnt.X, GlobalPnt.Y, GlobalPnt.Z)
                            Next
                            m_ObjServ.CreateContour(m_ObjNumber, m_PointsArray)
                            Dim ObjObj As RobotObjObject
                            ObjObj = m_ObjServ.Get(m_ObjNumber)
                            If (Not ObjObj Is Nothing) Then

                                ' -1 is the COM value for True.
                                ObjObj.Main.Attribs.Meshed = -1

                                ' The calculation model is assigned only from Robot COM version
                                ' 22.8 on. A panel named "Glazed" gets the label "RevitPanel
                                ' Glazed", while a blank name leaves just "RevitPanel".
                                If (RobotCOMVersion.RM_COMVersion() >= 22.8) Then
                                    Dim label As String = "RevitPanel"
                                    If (Not Trim(Panel.Name) = "") Then label += " " + Panel.Name
                                    AssignCurtainWallCalcModel(ObjObj, label)
                                End If

                                ' The attribute changes are committed to the Robot object.
                                ObjObj.Update()

                                CurtainWallFigure.AddPanel(Panel, m_ObjNumber)

                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Returns the existing record for the wall, or creates and registers an empty one, so the
    ''' result is never Nothing while m exists. With m Nothing the Contains call throws, since there
    ''' is no error handler here.
    ''' </summary>
    Public Function GetCurtainWall(ByVal Wall As DB.Wall) As clCurtainWall
        Dim curtainWallEntry As clCurtainWall
        If (m.Contains(Wall.Id.Value.ToString)) Then
            curtainWallEntry = CType(m(Wall.Id.Value.ToString), clCurtainWall)
        Else
            curtainWallEntry = New clCurtainWall(Wall)
            m.Add(curtainWallEntry, Wall.Id.Value.ToString)
        End If
        GetCurtainWall = curtainWallEntry
    End Function
    Public Sub GetAllGridPoints(ByVal CurtainWall As DB.Wall, ByVal GridPnts As List(Of DB.XYZ))
        On Error Resume Next

        Dim CntPnts As Integer = GridPnts.Count

    End Sub



    ''' <summary>
    ''' Collects the tessellated points of every U and V grid line segment. All full grid-line
    ''' curves are then gathered and passed once with BoundingCurves, so their end and intersection
    ''' points join GridPnts. Passing Nothing on the per-line calls keeps the intersections from
    ''' being computed twice.
    ''' </summary>
    Public Sub GetUVGridPoints(ByVal CurtainGrid As DB.CurtainGrid, ByVal GridPnts As List(Of DB.XYZ), Optional ByVal BoundingCurves As DB.CurveArray = Nothing)
        On Error Resume Next
        Dim Elm As DB.Element
        Dim ElmId As DB.ElementId
        Dim CurtainGridLine As DB.CurtainGridLine
        Dim AllCurves As DB.CurveArray
        AllCurves = TheRevitApplication.Create.NewCurveArray()
        Dim coll As ICollection(Of DB.ElementId)
        coll = CurtainGrid.GetUGridLineIds
        For Each ElmId In coll
            Elm = TheRevitDocument.GetElement(ElmId)
            If (TypeOf Elm Is DB.CurtainGridLine) Then
                CurtainGridLine = CType(Elm, DB.CurtainGridLine)
                GetGridPoints(CurtainGridLine.AllSegmentCurves, GridPnts, Nothing)
                AllCurves.Append(CurtainGridLine.FullCurve)
            End If
        Next
        coll = CurtainGrid.GetVGridLineIds
        For Each ElmId In coll
            Elm = TheRevitDocument.GetElement(ElmId)
            If (TypeOf Elm Is DB.CurtainGridLine) Then
                CurtainGridLine = CType(Elm, DB.CurtainGridLine)
                GetGridPoints(CurtainGridLine.AllSegmentCurves, GridPnts, Nothing)
                AllCurves.Append(CurtainGridLine.FullCurve)
            End If
        Next
        GetGridPoints(AllCurves, GridPnts, BoundingCurves)
    End Sub

    ''' <summary>
    ''' Gathers the corner and edge points of every cell loop. Planarized loops are the default;
    ''' pass False to use the raw cell loops.
    ''' </summary>
    Public Sub GetGridPoints(ByVal CurtainGrid As DB.CurtainGrid, ByVal GridPnts As List(Of DB.XYZ), Optional ByVal planarized As Boolean = True)
        On Error Resume Next
        Dim CurtainCell As DB.CurtainCell
        For Each CurtainCell In CurtainGrid.GetCurtainCells
            Dim CurveLoops As DB.CurveArrArray
            If (planarized = True) Then
                CurveLoops = CurtainCell.PlanarizedCurveLoops
            Else
                CurveLoops = CurtainCell.CurveLoops
            End If
            If (Not CurveLoops Is Nothing) Then
                GetGridPoints(CurveLoops, GridPnts)
            End If
        Next CurtainCell
    End Sub
    Public Sub GetGridPoints(ByVal CurveLoops As DB.CurveArrArray, ByVal GridPnts As List(Of DB.XYZ))
        On Error Resume Next

        Dim Curves As DB.CurveArray
        For Each Curves In CurveLoops
            GetGridPoints(Curves, GridPnts, Nothing)
        Next
    End Sub
    ''' <summary>
    ''' Adds each curve's tessellation points, and when BoundingCurves is given also the overlap
    ''' points of each curve with each bounding curve. Every point goes through ExistingPoint, so
    ''' GridPnts stays free of near-duplicates.
    ''' </summary>
    Public Sub GetGridPoints(ByVal Curves As DB.CurveArray, ByVal GridPnts As List(Of DB.XYZ), Optional ByVal BoundingCurves As DB.CurveArray = Nothing)
        On Error Resume Next

        If (Not Curves Is Nothing) Then
            Dim Crv, CrvBound As DB.Curve
            For Each Crv In Curves
                If (Not Crv Is Nothing) Then
                    Dim Pnts As List(Of DB.XYZ) = XYZIList2List(Crv.Tessellate())
                    For Each Pnt As DB.XYZ In Pnts
                        If (ExistingPoint(GridPnts, Pnt) = False) Then
                            GridPnts.Add(Pnt)
                        End If
                    Next
                End If
                If (Not BoundingCurves Is Nothing) Then
                    Dim IResultArray As DB.IntersectionResultArray
                    IResultArray = TheRevitApplication.Create.NewIntersectionResultArray()
                    For Each CrvBound In BoundingCurves
                        Dim CIResult As DB.CurveIntersectResult
                        ' Detailed results carry the overlap points. A curve that does not touch a
                        ' bounding curve yields no overlaps and adds nothing.
                        CIResult = Crv.Intersect(CrvBound, DB.CurveIntersectResultOption.Detailed)
                        For Each CIRs As DB.CurveOverlapPoint In CIResult.GetOverlaps
                            Dim Pnt As DB.XYZ = CIRs.Point
                            If (ExistingPoint(GridPnts, Pnt) = False) Then
                                GridPnts.Add(Pnt)
                            End If
                        Next
                    Next
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' This is a linear scan with a fixed 1e-6 distance, so building a list of n points costs on
    ''' the order of n² comparisons.
    ''' </summary>
    Private Function ExistingPoint(ByVal Pnts As List(Of DB.XYZ), ByVal Pnt As DB.XYZ) As Boolean
        ExistingPoint = False
        For Each APnt As DB.XYZ In Pnts
            If ((APnt - Pnt).GetLength() < 0.000001) Then
                ExistingPoint = True
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' LMIn = -1 marks that nothing has been measured yet, so the first point is always taken.
    ''' Because the test is strict, a tie keeps the earlier point. For the points (0,0,0) and
    ''' (1,0,0), the input (0.4,0,0) returns (0,0,0). An empty list returns the input unchanged.
    ''' </summary>
    Private Function ClosestPoint(ByVal Pnts As List(Of DB.XYZ), ByVal Pnt As DB.XYZ) As DB.XYZ
        ClosestPoint = Pnt
        Dim L As Double
        Dim LMIn As Double = -1
        For Each APnt As DB.XYZ In Pnts
            L = (APnt - Pnt).GetLength
            If (LMIn < 0 Or LMIn > L) Then
                LMIn = L
                ClosestPoint = APnt
            End If
        Next
    End Function
    ''' <summary>
    ''' The output is cleared and refilled with each vertex snapped to its nearest grid point, in
    ''' the same order. Two vertices that snap to the same grid point both remain, as equal
    ''' consecutive points.
    ''' </summary>
    Private Sub CorrectContour2GridPnts(ByVal Contour As List(Of DB.XYZ), ByVal GridPnts As List(Of DB.XYZ), ByVal CorrectedContour As List(Of DB.XYZ))
        CorrectedContour.Clear()

        For Each P As DB.XYZ In Contour

            P = ClosestPoint(GridPnts, P)

            CorrectedContour.Add(P)
        Next
    End Sub

    Public Sub CurtainWalls_RM2RS()
        DoCurtainWalls_RM2RS()
    End Sub
    Public Sub CurtainWalls_RS2RM()
        DoCurtainWalls_RS2RM()
    End Sub
    Private Sub DoCurtainWalls_RM2RS()
        On Error Resume Next
    End Sub
    ''' <summary>
    ''' Old curtain-wall groups are removed first so repeated runs do not pile up groups. GroupIndex
    ''' counts only walls that have bars or panels. Item numbers are joined as a space-separated
    ''' list such as "12 13 ", and each record is then rekeyed from Robot numbers to Robot unique
    ''' ids.
    ''' </summary>
    Private Sub DoCurtainWalls_RS2RM()
        On Error Resume Next

        RemoveCurtainWallRMGroups()
        Dim GroupIndex As Integer = 0
        Dim SU As New clStringUtl
        For Each CWall As clCurtainWall In m
            If (Not CWall Is Nothing) Then

                Dim RI_Mull As New Dictionary(Of Integer, Integer)
                Dim RI_Pan As New Dictionary(Of Integer, Integer)

                If (CWall.RMMullions.Count > 0 Or CWall.RMPanels.Count > 0) Then

                    Dim SMull As String = ""
                    Dim SPan As String = ""

                    For Each RMNum As KeyValuePair(Of Integer, Integer) In CWall.RMMullions
                        SMull += CStr(RMNum.Key) + " "

                        Dim BarRM As RobotBar
                        BarRM = CType(m_BarServ.Get(RMNum.Key), RobotBar)
                        Dim RI As Integer = BarRM.UniqueId()
                        ' Dictionary.Add throws on a repeated unique id; the error is swallowed
                        ' and that entry is not added.
                        RI_Mull.Add(RI, RMNum.Value)

                        ' Each unique id is also added to TheCurtainWallRUIDs, so mullions and
                        ' panels are collected in one list alongside the per-wall dictionaries.
                        TheCurtainWallRUIDs.Add(BarRM.UniqueId)
                    Next
                    For Each RMNum As KeyValuePair(Of Integer, Integer) In CWall.RMPanels
                        SPan += CStr(RMNum.Key) + " "

                        Dim ObjObj As RobotObjObject
                        ObjObj = CType(m_ObjServ.Get(RMNum.Key), RobotObjObject)
                        Dim RI As Integer = ObjObj.UniqueId()
                        RI_Pan.Add(RI, RMNum.Value)

                        TheCurtainWallRUIDs.Add(ObjObj.UniqueId)
                    Next

                    If (Not SMull = "" Or Not SPan = "") Then

                        GroupIndex += 1

                        If (SMull <> "") Then
                            Dim RObjType As RobotOM.IRobotObjectType
                            RObjType = RobotOM.IRobotObjectType.I_OT_BAR

                            CType(TheRobotStructure.Groups,
                    RobotOM.RobotGroupServer).Create(
                    RObjType,
                    RevitDefaultCurtainWallMullionName + SU.FormatIndex(GroupIndex, 3),
                    SMull, GroupIndex)
                        End If

                        If (SPan <> "") Then
                            Dim RObjType As RobotOM.IRobotObjectType
                            RObjType = RobotOM.IRobotObjectType.I_OT_OBJECT

                            CType(TheRobotStructure.Groups,
                    RobotOM.RobotGroupServer).Create(
                    RObjType,
                    RevitDefaultCurtainWallPanelName + SU.FormatIndex(GroupIndex, 3),
                    SPan, GroupIndex)
                        End If

                        ' The combined bar and object number list of this wall is passed to
                        ' GroupGiven.
                        Dim oGrObjSrv As RobotOM.RobotGroupObjectServer = TheRobotStructure.GroupObjects
                        oGrObjSrv.GroupGiven(
                         SMull + SPan, "", "", True)
                    End If
                End If
                ' The dictionaries are replaced even for walls with no items, so every record
                ' leaves this loop keyed by unique id, or empty.
                CWall.RMMullions = RI_Mull
                CWall.RMPanels = RI_Pan
            End If
        Next

        ' The records are saved only after rekeying, so the stored archive holds unique ids rather
        ' than item numbers.
        StoreCurtainWalls()
    End Sub
    ''' <summary>
    ''' The archive text is stored in the Robot project parameter "Revit Curtain Walls" and read
    ''' back by RetrieveCurtainWalls.
    ''' </summary>
    Public Sub StoreCurtainWalls()
        Dim archive As String = ""
        StoreCurtainWalls(archive)
        TheRobotParameters.SetProjectParameter("Revit Curtain Walls", archive)
    End Sub

    Private Const version As Integer = 1
    ''' <summary>
    ''' The archive starts with the version and a space, for example "1 ", followed by each record's
    ''' Store output. Trim removes the leading space that Str adds to positive numbers. An empty m
    ''' leaves the archive unchanged.
    ''' </summary>
    Public Sub StoreCurtainWalls(ByRef archive As String)
        On Error Resume Next

        If (m.Count > 0) Then
            archive += Trim(Str(version))
            archive += " "

            For Each Wall As clCurtainWall In m
                If (Not Wall Is Nothing) Then
                    Wall.Store(archive)
                End If
            Next
        End If
    End Sub
    Public Sub RetrieveCurtainWalls()
        Dim L As String = ""
        L = TheRobotParameters.GetProjectParameter("Revit Curtain Walls")
        RetrieveCurtainWalls(L)
    End Sub
    Public Function RetrieveCurtainWalls(ByRef archive As String) As Boolean
        ' m is cleared before the error handler is set, so calling this with m Nothing throws.
        m.Clear()
        On Error Resume Next

        Dim ArchiveVersion As Integer = 1
        Dim nInStr As Integer

        ' The first token is the version. For "1 ...", InStr gives 2, the version is "1" and
        ' parsing starts at position 3. With no space, the version stays 1 and parsing starts at
        ' position 1.
        nInStr = InStr(archive, " ")
        If (nInStr > 0) Then
            Dim pVersion As String = Left(archive, nInStr - 1)
            nInStr += 1
            ArchiveVersion = CInt(Val(pVersion))
        End If

        If (nInStr <= 0) Then
            nInStr = 1
        End If

        Dim curtainWallEntry As clCurtainWall

        ' Records are parsed one after another until Retrieve returns False. Each is keyed by its
        ' host wall's id, and a record whose host wall cannot be used is dropped by the error
        ' handler.
        Do
            curtainWallEntry = New clCurtainWall(Nothing)
            If (curtainWallEntry.Retrieve(archive, nInStr, ArchiveVersion)) Then
                m.Add(curtainWallEntry, curtainWallEntry.RSTHostWall.Id.Value.ToString)
            Else
                Exit Do
            End If
        Loop

    End Function

    ''' <summary>
    ''' Checks the mullion bars first and then the panels. The lookups match the dictionary keys,
    ''' which are Robot unique ids once DoCurtainWalls_RS2RM or RetrieveCurtainWalls has filled the
    ''' records.
    ''' </summary>
    Public Function IsCurtainWallRobotObject(ByVal UniqueId As Integer) As Boolean
        Dim bCurtainWallBar As Boolean = IsCurtainWallRobotBar(UniqueId)
        IsCurtainWallRobotObject = bCurtainWallBar
        If (IsCurtainWallRobotObject = False) Then
            Dim bCurtainWallPanel As Boolean = IsCurtainWallRobotPanel(UniqueId)
            IsCurtainWallRobotObject = bCurtainWallPanel
        End If
    End Function
    Public Function IsCurtainWallRobotBar(ByVal UniqueId As Integer) As Boolean
        IsCurtainWallRobotBar = False
        For Each Wall As clCurtainWall In m
            If (Wall.RMMullions.ContainsKey(UniqueId)) Then
                IsCurtainWallRobotBar = True
                Exit For
            End If
        Next
    End Function
    Public Function IsCurtainWallRobotPanel(ByVal UniqueId As Integer) As Boolean
        IsCurtainWallRobotPanel = False
        For Each Wall As clCurtainWall In m
            If (Wall.RMPanels.ContainsKey(UniqueId)) Then
                IsCurtainWallRobotPanel = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Removes the groups named with either prefix through RobotUtl_RemoveRMBarGroups.
    ''' </summary>
    Private Sub RemoveCurtainWallRMGroups()
        RobotUtl_RemoveRMBarGroups(RevitDefaultCurtainWallMullionName, True)
        RobotUtl_RemoveRMBarGroups(RevitDefaultCurtainWallPanelName, True)
    End Sub
End Module
