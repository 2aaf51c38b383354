' Converts Revit curve loops into Robot contour objects and maps Revit element ids to Robot object
' numbers. RM_ImportContours handles each loop in turn through RM_ImportContour. A loop with no
' arcs takes the simple path, which tessellates it into the shared m_PointsArray and calls
' CreateContour. A loop with arcs takes the complex path, which builds a RobotGeoContour of line
' and arc segments. Both paths write the object number, unique id and bounding extents into a
' clRMPanelInfo and number new objects from the shared counter m_ObjNumber unless a user number is
' supplied.
Option Strict Off
Option Explicit On

Imports Autodesk.Revit
Imports Autodesk.Revit.DB
Imports REX.DRevit2Robot.REX.Common
Imports System.Collections.ObjectModel
Imports System.Reflection
Imports System.Windows.Media.Media3D
Imports REX.Geometry.Revit.Extensions
Imports REX.Geometry.Structure
Imports REX.Geometry.Structure.Extensions
Imports RevitUtl = REX.DRevit2Robot.RevitUtl

Partial Module Revit2Robot 'Robot related

    ' Robot related dicts-------

    '================================================
    'Import Functions
    '================================================

    Function MapObjRS2RM(ByVal Element As Integer, ByVal defaultMapping As Integer) As Integer
        ' Any error jumps to L0, so the result stays at defaultMapping, which is assigned first.
        On Error GoTo L0

        MapObjRS2RM = defaultMapping
        If TheMapping.RSId2RMId.ContainsKey(Element) Then
            Dim RMId = TheMapping.RSId2RMId(Element)
            ' Only positive ids count as hits. For example, element 12 mapped to RMId 500 with
            ' FindWithId returning 7 gives 7, while a FindWithId result of 0 keeps the default.
            If RMId > 0 Then
                Dim Idx = m_ObjServ.FindWithId(RMId)
                If Idx > 0 Then
                    MapObjRS2RM = Idx
                End If
            End If
        End If
L0:
    End Function

    Function MapObjOrBarRS2RM(ByVal Element As Integer, ByVal defaultMapping As Integer) As Integer
        MapObjOrBarRS2RM = defaultMapping

        ' Both lookups use 0 as their default so a miss can be told apart. A bar match wins even
        ' if the element also maps to an object, and defaultMapping is returned only when neither
        ' lookup is positive.
        Dim testRMId As Integer = MapBarRS2RM(Element, 0)
        If testRMId > 0 Then
            MapObjOrBarRS2RM = testRMId
        Else
            testRMId = MapObjRS2RM(Element, 0)
            If testRMId > 0 Then
                MapObjOrBarRS2RM = testRMId
            End If
        End If
    End Function

    Public Function GetRMHostUNum(ByVal HostElement As Element) As Integer
        ' On error the function returns 0, because no result has been assigned yet.
        On Error GoTo L0
        ' A floor or wall sent as a panel keeps the panel's number in its user number parameter.
        If TypeOf HostElement Is Floor Or TypeOf HostElement Is Wall Then Return TheRevitParameters.GetElementUserNumber(HostElement)
        Return 0
L0:
    End Function

    Public Sub GetRMHostsIds(ByVal HostElement As Element, ByRef RMHostsIds As List(Of Integer))
        On Error GoTo L0

L0:
    End Sub

    Sub GetRMHostAndEdges(ByVal HostElement As Element, ByRef RMHost As RobotOM.RobotObjObject, ByRef RMHostEdges As RobotOM.IRobotCollection)
        On Error GoTo L0
        Dim RMHostUNum As Integer = GetRMHostUNum(HostElement)
        ' When the user number is not positive, RMHost and RMHostEdges keep whatever the caller
        ' passed in. An error, for example when Get returns Nothing, exits with the outputs as set
        ' so far.
        If RMHostUNum > 0 Then
            RMHost = m_ObjServ.Get(RMHostUNum)
            With RMHost.Main
                RMHostEdges = .Edges
            End With
        End If
L0:
    End Sub

    ''' <summary>
    ''' Returns the 1-based index of the first point in PointsArray that lies within ABS_EPS of
    ''' point, or 0 when none is close enough.
    ''' </summary>
    Private Function GetPointIndex(ByVal point As RobotOM.RobotGeoPoint3D, ByVal PointsArray As RobotOM.RobotPointsArray) As Integer
        Dim i As Integer
        Dim sourcePoint(3) As Double
        Dim targetPoint(3) As Double

        Dim dist As Double

        Dim comparer As clRBCT_Geom = New clRBCT_Geom()
        GetPointIndex = 0
        sourcePoint(0) = point.x
        sourcePoint(1) = point.y
        sourcePoint(2) = point.z

        ' Robot point arrays are indexed from 1, and Exit For keeps the earliest match when
        ' several points lie within tolerance.
        For i = 1 To PointsArray.Count
            PointsArray.Get(i, targetPoint(0), targetPoint(1), targetPoint(2))
            dist = comparer.PointsDistance(sourcePoint, targetPoint)
            If dist < ABS_EPS Then
                GetPointIndex = i
                Exit For
            End If
        Next

    End Function

    ''' <summary>
    ''' Returns the array index of the edge's start point, but only when both the first and last
    ''' path points are found in the array. It returns 0 for a null edge, a path shorter than two
    ''' points, or an endpoint with no match.
    ''' </summary>
    Private Function GetEdgeIndexBasedOnGeometricalComparison(ByVal edge As RobotOM.RobotObjEdge, ByVal PointsArray As RobotOM.RobotPointsArray) As Integer
        GetEdgeIndexBasedOnGeometricalComparison = 0
        If Not edge Is Nothing Then
            Dim path As RobotOM.IRobotCollection = edge.Path
            Dim cnt As Integer = path.Count
            If cnt >= 2 Then
                Dim pointS As RobotOM.RobotGeoPoint3D = CType(path.Get(1), RobotOM.RobotGeoPoint3D)
                Dim pointE As RobotOM.RobotGeoPoint3D = CType(path.Get(cnt), RobotOM.RobotGeoPoint3D)

                Dim idxS As Integer = GetPointIndex(pointS, PointsArray)
                Dim idxE As Integer = GetPointIndex(pointE, PointsArray)
                If idxS > 0 And idxE > 0 Then
                    GetEdgeIndexBasedOnGeometricalComparison = idxS
                End If

            End If
        End If
    End Function

    Function RM_ImportSurfaceLoops(ByVal Element As Element, ByVal PanelObjRuids As IList(Of Integer)) As Boolean
        On Error Resume Next
    End Function

    Function RM_ImportPanelLoops(ByVal Element As Element, ByVal CurveLoops As IList(Of CurveLoop), ByVal PanelObjRuids As List(Of Integer)) As Boolean
        ' Passing the list makes RM_ImportContours treat every loop as a panel.
        Dim bRes As Boolean = RM_ImportContours(Element, CurveLoops, PanelObjRuids)
        Return bRes
    End Function

    Function RM_ImportOpeningLoops(ByVal Element As Element, ByVal CurveLoops As IList(Of Autodesk.Revit.DB.CurveLoop)) As Boolean
        ' Omitting the list makes every loop an opening, whose ids go to TheOpeningRUIDs.
        Dim bRes As Boolean = RM_ImportContours(Element, CurveLoops)
        Return bRes
    End Function

    Function RM_ImportContours(ByVal Element As Element, ByVal CurveLoops As IList(Of CurveLoop), Optional ByVal PanelObjRuids As List(Of Integer) = Nothing) As Boolean
        ' The result becomes True as soon as at least one loop produces a Robot object.
        RM_ImportContours = False
        Dim ruid As Integer
        For Each loop_ As CurveLoop In CurveLoops
            If Not loop_ Is Nothing Then
                Dim RMPanelInfo As New clRMPanelInfo()

                ' Number
                If Not PanelObjRuids Is Nothing Then
                    ' Panels carry the element's user number so the object is created under that
                    ' number. Openings leave Number at 0 and take the next counter value.
                    RMPanelInfo.Number = GetElementUserNumber(Element)
                End If

                ' Import Contour
                If RM_ImportContour(Element, loop_, RMPanelInfo) Then
                    If RM_ImportContours = False Then RM_ImportContours = True
                    If Not PanelObjRuids Is Nothing Then
                        PanelObjRuids.Add(RMPanelInfo.Ruid)
                        ' External contour data is recorded only for panels, after the object's id
                        ' and extents are known.
                        RM_SetExternalContourData(RMPanelInfo, Element)
                    Else
                        TheOpeningRUIDs.Add(RMPanelInfo.Ruid)
                    End If
                End If
            End If
        Next

        If Not PanelObjRuids Is Nothing Then
            ' When the list holds more than one id, for example a floor whose two loops both
            ' import, the ids are stored together as a super element on the Revit element. The
            ' count also includes any ids the caller placed in the list beforehand.
            If PanelObjRuids.Count > 1 Then
                Dim SuperPanelObjRuids As New Collection
                For Each ruid In PanelObjRuids
                    ' Passing Nothing for key, before and after simply appends the id without a
                    ' key.
                    SuperPanelObjRuids.Add(ruid, Nothing, Nothing, Nothing)
                Next
                RevitUtl.StoreRevitSuperElementInfo(SuperPanelObjRuids, Element)
                SuperPanelObjRuids = Nothing
            End If
        End If

    End Function

    Function RM_ImportContour(ByVal Element As Element, ByVal CurveLoop As CurveLoop, ByVal RMPanelInfo As clRMPanelInfo) As Boolean
        RM_ImportContour = False
        RevitUtl.DumpCurves(CurveLoop)

        ' Loops containing arcs go to the complex path so the arcs stay true arcs. All other loops
        ' become polylines of tessellated points.
        If Revit2Any.CurveLoopWithArcs(CurveLoop) Then
            TheLogger.Trace("Contour complex")
            RM_ImportContour = RM_ImportContourComplex(Element, CurveLoop, RMPanelInfo)
            Exit Function
        End If

        TheLogger.Trace("Contour simple")
        RM_ImportContour = RM_ImportContourSimple(Element, CurveLoop, RMPanelInfo)
    End Function

    Function RM_ImportContourSimple(ByVal Element As Element, ByVal CurveLoop As CurveLoop, ByVal RMPanelInfo As clRMPanelInfo) As Boolean
        RM_ImportContourSimple = False

        ' m_PointsArray is shared module state, so it is emptied first to keep the previous
        ' contour's points out of this one.
        m_PointsArray.SetSize(0)
        Dim XYZList As List(Of XYZ)
        Dim pointS As XYZ
        Dim pointE As XYZ
        Dim bFirstPoint As Boolean = True
        Dim xmin As Double, ymin As Double, zmin As Double
        Dim xmax As Double, ymax As Double, zmax As Double
        For Each Curve As DB.Curve In CurveLoop
            XYZList = Nothing ' initialized because Curve.Tessellate() doesn't not return (Nothing) for circular arc
            XYZList = RevitUtlCommon.XYZIList2List(Curve.Tessellate())

            ' A null tessellation aborts the whole contour with False. The partly filled array is
            ' cleared on the next call.
            If XYZList Is Nothing Then
                Exit Function
            End If

            If XYZList.Count >= 2 Then
                Dim iCurrPointsCount = m_PointsArray.Count
                ' The last point of each curve is dropped because it repeats the next curve's
                ' start. For example, a rectangle of four lines with two points each yields four
                ' points.
                Dim iNewPointsCount = iCurrPointsCount + XYZList.Count - 1
                m_PointsArray.SetSize(iNewPointsCount)
                Dim pointRT As XYZ
                ' counter is incremented before each Set, so the new points fill indexes
                ' iCurrPointsCount+1 onward in the 1-based array.
                Dim counter As Integer = iCurrPointsCount
                Dim i As Integer
                For Each pointRT In XYZList.GetRange(0, XYZList.Count - 1) 'last XYZ of Curve equals first XYZ of next Curve
                    'revit to robot
                    Dim pointRS As XYZ = clTransform.Instance.PointRST2RSA(pointRT)
                    counter += 1
                    m_PointsArray.Set(counter, pointRS.X, pointRS.Y, pointRS.Z)
                    ' The first point seeds all six bounds, and extendMinMax widens them for each
                    ' later point.
                    If bFirstPoint Then
                        bFirstPoint = False
                        xmax = pointRS.X
                        xmin = xmax
                        ymax = pointRS.Y
                        ymin = ymax
                        zmax = pointRS.Z
                        zmin = zmax
                    Else
                        Revit2Any.extendMinMax(pointRS.X, xmin, xmax)
                        Revit2Any.extendMinMax(pointRS.Y, ymin, ymax)
                        Revit2Any.extendMinMax(pointRS.Z, zmin, zmax)
                    End If

                Next
            End If
        Next

        ' Fewer than three points cannot enclose an area, so no object is created and the result
        ' stays False.
        If m_PointsArray.Count >= 3 Then
            ' Number
            Dim objNumber As Integer = Revit2Robot.m_ObjNumber + 1
            If RMPanelInfo.Number > 0 Then
                objNumber = RMPanelInfo.Number
            Else
                Revit2Robot.m_ObjNumber += 1
            End If
            m_ObjServ.CreateContour(objNumber, m_PointsArray)

            Dim PanelRM As RobotOM.RobotObjObject
            ' The object is read back by number to get its UniqueId. If the read fails the result
            ' is False, even though CreateContour was called.
            PanelRM = m_ObjServ.Get(objNumber)
            If Not PanelRM Is Nothing Then
                RMPanelInfo.Number = objNumber
                RMPanelInfo.Ruid = PanelRM.UniqueId
                RMPanelInfo.Extents.Min = New Point3D(xmin, ymin, zmin)
                RMPanelInfo.Extents.Max = New Point3D(xmax, ymax, zmax)
                RM_ImportContourSimple = True
            End If
        End If


    End Function

    Function RM_ImportContourComplex(ByVal Element As Element, ByVal CurveLoop As CurveLoop, ByVal RMPanelInfo As clRMPanelInfo) As Boolean
        RM_ImportContourComplex = False

        Dim XYZList As List(Of XYZ)
        Dim pointS As XYZ
        Dim pointE As XYZ
        Dim edgeIdx As Integer = 0
        Dim RMofContour As New RobotOM.RobotGeoContour
        Dim Edge As RobotOM.RobotGeoSegmentLine
        Dim ArcEdge As RobotOM.RobotGeoSegmentArc
        Dim CircularArc As Boolean = False
        Dim bFirstPoint = True
        Dim xmin As Double, ymin As Double, zmin As Double
        Dim xmax As Double, ymax As Double, zmax As Double
        For Each Curve As DB.Curve In CurveLoop
            XYZList = Nothing ' initialized because Curve.Tessellate() doesn't not return (Nothing) for circular arc
            XYZList = RevitUtlCommon.XYZIList2List(Curve.Tessellate())

            If XYZList Is Nothing Then
                Exit Function
            End If

            If XYZList.Count >= 2 Then
                ' The bounds are seeded from the loop's first curve start point, converted to
                ' Robot coordinates, and are widened from then on.
                If bFirstPoint Then
                    bFirstPoint = False
                    pointS = Curve.GetEndPoint(0)
                    Dim pointRS As XYZ = clTransform.Instance.PointRST2RSA(pointS)
                    xmax = pointRS.X
                    xmin = xmax
                    ymax = pointRS.Y
                    ymin = ymax
                    zmax = pointRS.Z
                    zmin = zmax
                End If

                If TypeOf Curve Is Arc Then
                    Dim revitArc As Arc = CType(Curve, Arc)
                    ' An arc tessellated to only two points adds no segment at all.
                    If XYZList.Count() > 2 Then ' For segmentation of arc
                        ' Math.Round uses banker's rounding here, so 5 points give 2.5, rounded to
                        ' 2 (the third point), and 7 points give 3.5, rounded to 4.
                        Dim iMid As Integer = Math.Round(XYZList.Count() / 2)
                        Dim pointM As XYZ = Curve.GetEndPoint(0)
                        edgeIdx = 0
                        ' Every tessellated arc point widens the extents, so the box covers the
                        ' arc's bulge and not just its ends.
                        For Each pointP In XYZList
                            If edgeIdx = iMid Then
                                pointM = pointP
                            End If
                            Dim pointRS As XYZ = clTransform.Instance.PointRST2RSA(pointP)
                            Revit2Any.extendMinMax(pointRS.X, xmin, xmax)
                            Revit2Any.extendMinMax(pointRS.Y, ymin, ymax)
                            Revit2Any.extendMinMax(pointRS.Z, zmin, zmax)
                            edgeIdx += 1
                        Next

                        pointS = Curve.GetEndPoint(0)
                        Dim pointRS1 As XYZ = clTransform.Instance.PointRST2RSA(pointS)
                        Dim pointRM As XYZ = clTransform.Instance.PointRST2RSA(pointM)
                        ' The arc segment gets the curve start as P1 and the point near the middle
                        ' as P2. Its end point is not set here.
                        ArcEdge = New RobotOM.RobotGeoSegmentArc
                        ArcEdge.P1.Set(pointRS1.X, pointRS1.Y, pointRS1.Z)
                        ArcEdge.P2.Set(pointRM.X, pointRM.Y, pointRM.Z)
                        SetAnalyticalArc(ArcEdge, True)
                        RMofContour.Add(ArcEdge)
                        ' Recording an arc lowers the segment count needed to accept the contour.
                        CircularArc = True
                    End If
                Else
                    If XYZList.Count >= 2 Then
                        ' Each tessellated point except the last becomes a line segment, and only
                        ' its P1 is set.
                        For Each PointRT As XYZ In XYZList.GetRange(0, XYZList.Count - 1) 'last XYZ of Curve equals first XYZ of next Curve
                            'revit to robot
                            Dim pointRS As XYZ = clTransform.Instance.PointRST2RSA(PointRT)
                            Edge = New RobotOM.RobotGeoSegmentLine
                            Edge.P1.Set(pointRS.X, pointRS.Y, pointRS.Z)
                            Revit2Any.extendMinMax(pointRS.X, xmin, xmax)
                            Revit2Any.extendMinMax(pointRS.Y, ymin, ymax)
                            Revit2Any.extendMinMax(pointRS.Z, zmin, zmax)
                            RMofContour.Add(Edge)
                        Next

                    End If
                End If
            End If
        Next

        ' And binds tighter than Or, so the test reads (two or more segments with an arc) or three
        ' or more segments. Two line segments alone are rejected.
        If RMofContour.Segments.Count >= 2 And CircularArc Or (RMofContour.Segments.Count >= 3) Then
            ' Number
            Dim objNumber = Revit2Robot.m_ObjNumber + 1
            If RMPanelInfo.Number > 0 Then
                objNumber = RMPanelInfo.Number
            Else
                Revit2Robot.m_ObjNumber += 1
            End If

            ' Create object
            Dim PanelRM As RobotOM.RobotObjObject
            PanelRM = m_ObjServ.Create(objNumber)
            ' The contour is initialized before being assigned as the object's geometry. Meshing
            ' is switched off before the object itself is initialized.
            RMofContour.Initialize()
            PanelRM.Main.Geometry = RMofContour
            PanelRM.Main.Attribs.Meshed = 0
            PanelRM.Initialize()
            If Not PanelRM Is Nothing Then
                ' The object's number, unique id and accumulated extents are handed back through
                ' RMPanelInfo for the caller to record.
                RMPanelInfo.Number = objNumber
                RMPanelInfo.Ruid = PanelRM.UniqueId
                RMPanelInfo.Extents.Min = New Point3D(xmin, ymin, zmin)
                RMPanelInfo.Extents.Max = New Point3D(xmax, ymax, zmax)
                RM_ImportContourComplex = True
            End If
        End If
    End Function

    Sub RM_ImportPanelWithHoles(ByVal Element As Element, ByVal curves As CurveArray, ByRef MainObjRuid As Integer, ByVal OpeningOnly As Boolean)
        RevitUtl.DumpCurves(curves)

        TheLogger.Trace("Panel - Reconstruct Arcs")

        ' Arcs are rebuilt before the arc test so that recovered arcs send the panel down the
        ' complex path. MainObjRuid is passed by reference to the chosen importer.
        RevitUtl.ReconstructArcs(curves)

        If Revit2Any.CurvesWithArcs(curves) Then
            TheLogger.Trace("Panel complex")
            RM_ImportPanelWithHolesComplex(Element, curves, MainObjRuid, OpeningOnly)
        Else
            TheLogger.Trace("Panel simple")
            RM_ImportPanelWithHolesSimple(Element, curves, MainObjRuid, OpeningOnly)
        End If

        Dim MainObjNumber As Integer = m_ObjServ.FindWithId(MainObjRuid)
        Dim MainRMObj As RobotOM.RobotObjObject = m_ObjServ.Get(MainObjNumber)

    End Sub

End Module
