''' <summary>
''' Shared state for the geometry walk. Each entry point sets mFunction, traverses, then resets it
''' to FUNC_NONE, and results come back through mRetVal and the module fields. Calls must therefore
''' not overlap.
''' </summary>
Module RevitGeomUtl
Public RevitAPIVersion As Double
Dim mTransformations As List(Of Autodesk.Revit.DB.Transform)
Dim mBaseTransform As Autodesk.Revit.DB.Transform
Dim contour As List(Of Autodesk.Revit.DB.XYZ)
Dim mOptions As Autodesk.Revit.DB.Options
Dim mMoveToOrigin As Boolean = True
Dim mFunction As Integer = 0
''' <summary>
''' Current axis ends; each visited curve overwrites them, so the last curve wins.
''' </summary>
Dim xStart, yStart, zStart, xEnd, yEnd, zEnd As Double
Dim xOrigin, yOrigin, zOrigin As Double
Dim mIsReversed As Boolean
Dim mRetVal As Boolean '  return value
'  hacks
Dim mCurveSet, mOriginSet As Boolean
' local function to calculate physical axis
Const FUNC_NONE = 0
Const FUNC_CALC_PHYSICAL_AXIS = 1
Const FUNC_CHECK_ELEM_GEOMETRY = 2
Const FUNC_GET_TRANSFORM = 3
Const FUNC_EXTEND_AXIS = 4
Const FUNC_CONTOUR_FROM_FACES = 5
Const ABS_EPS = 0.001

Dim xSegs() As Double, ySegs() As Double, zSegs() As Double
Dim xEdge1() As Double, yEdge1() As Double, zEdge1() As Double
Dim xEdge2() As Double, yEdge2() As Double, zEdge2() As Double
Dim xEdgePlan1() As Double, yEdgePlan1() As Double, zEdgePlan1() As Double
Dim xEdgePlan2() As Double, yEdgePlan2() As Double, zEdgePlan2() As Double
Dim dirXEdges() As Integer, dirNonXEdges() As Integer
Dim geom As New clRBCT_Geom
Dim pln1(3) As Double
Dim dmin, dmax As Double
Const FEET2METERS = 0.3048
Const FEET2INCHES As Double = 12
Const INCH2METERS = 0.0254

Sub GeomUtlCheckElementGeometry(GeometryElement As Autodesk.Revit.DB.GeometryElement)
    mRetVal = False
    mFunction = FUNC_CHECK_ELEM_GEOMETRY
    TraverseGeometryElement(GeometryElement)
    mFunction = FUNC_NONE
End Sub

''' <summary>
''' Returns the transform of the first GeometryInstance that has one, or Nothing if none does.
''' </summary>
Function GeomUtlGetTransform(GeometryElement As Autodesk.Revit.DB.GeometryElement) As Autodesk.Revit.DB.Transform
    mRetVal = False
    mFunction = FUNC_GET_TRANSFORM
    TraverseGeometryElement(GeometryElement)
    mFunction = FUNC_NONE
    GeomUtlGetTransform = Nothing
    If mRetVal Then GeomUtlGetTransform = mBaseTransform
End Function

''' <summary>
''' The ends are rebuilt from the start point along the unit axis at dmin and dmax. dmin and dmax
''' can only widen, so the axis never shortens. Example: for an axis from (0,0,0) to (10,0,0) with
''' edge distances from -1 to 12, the ends become (-1,0,0) and (12,0,0).
''' </summary>
Sub GeomUtlExtendAxis(GeometryElement As Autodesk.Revit.DB.GeometryElement, ByRef StartPoint As Autodesk.Revit.DB.XYZ, ByRef EndPoint As Autodesk.Revit.DB.XYZ)
    '   Find two points of geometry intersection with the element axis, using
    '   a plane perpendicular to the given axis; change ends if the axis gets extended

    Dim res(3), vect(3), ov(3), rv(3) As Double

    xStart = StartPoint.X
    yStart = StartPoint.Y
    zStart = StartPoint.Z
    xEnd = EndPoint.X
    yEnd = EndPoint.Y
    zEnd = EndPoint.Z

    geom.InitPoint(res, xStart, yStart, zStart)
    geom.InitPoint(rv, xEnd, yEnd, zEnd)
    geom.InitVect(vect, rv(0) - res(0), rv(1) - res(1), rv(2) - res(2))
    ' A zero-length axis has no direction, so the ends are left unchanged.
    If geom.VectorLength(vect) < ABS_EPS Then Exit Sub

    '   Calculate distances
    pln1 = geom.def_plan_by_vector(res, vect)
    dmin = geom.dist_to_plan(pln1, res)
    dmax = geom.dist_to_plan(pln1, rv)

    '   Initial value
    mRetVal = False

    ' Get intersection points
    mFunction = FUNC_EXTEND_AXIS
    ' Only solids inside a GeometryInstance are measured; see TraverseGeometryElement.
    TraverseGeometryElement(GeometryElement)
    mFunction = FUNC_NONE
    ' No edge point widened the range, so the ends stay as given.
    If Not mRetVal Then Exit Sub

    '   modify points
    geom.InitVect(ov, vect(0), vect(1), vect(2))
    geom.Unit_vector(ov)
    StartPoint = New Autodesk.Revit.DB.XYZ(res(0) + dmin * ov(0), res(1) + dmin * ov(1), res(2) + dmin * ov(2))
    EndPoint = New Autodesk.Revit.DB.XYZ(res(0) + dmax * ov(0), res(1) + dmax * ov(1), res(2) + dmax * ov(2))

End Sub

''' <summary>
''' Fills OutContour with the first face loop whose points all keep the same distance, within
''' ABS_EPS, from the plane through both wall axis ends and a point one unit above the start.
''' </summary>
Sub GeomUtlPanelContourFromFaces(GeometryElement As Autodesk.Revit.DB.GeometryElement,
                                    CurtainWall As Autodesk.Revit.DB.Wall, OutContour As List(Of Autodesk.Revit.DB.XYZ))
    '   Extract contour from faces; the geometry is conisdered horizontal (which means that the contour's Z never changes)
    '----------------------------------------------------------------------------

    contour = OutContour

    ' A wall not located by a curve returns with OutContour untouched.
    If Not TypeOf CurtainWall.Location Is Autodesk.Revit.DB.LocationCurve Then Exit Sub

    '   Calculate curtain wall axis with orientation (so it can be used to set the reflection plane)
    Dim startPoint As New Autodesk.Revit.DB.XYZ(0, 0, 0)
    Dim endPoint As New Autodesk.Revit.DB.XYZ(1, 0, 0)

    Dim locCrv = CType(CurtainWall.Location, Autodesk.Revit.DB.LocationCurve)
    startPoint = locCrv.Curve.GetEndPoint(0)
    endPoint = locCrv.Curve.GetEndPoint(1)

    '   Create and initialize a horizontal plane using the wall axis and a vertical unit vector
    Dim c1(3), c2(3), c3(3) As Double
    geom.InitPoint(c1, startPoint.X, startPoint.Y, startPoint.Z)
    geom.InitPoint(c2, endPoint.X, endPoint.Y, endPoint.Z)
    geom.InitPoint(c3, c1(0), c1(1), c1(2) + 1)
    '   Get the plane definition
    pln1 = geom.def_plan_3points(c1, c2, c3)

    '   Get the external contour
    mRetVal = False
    mFunction = FUNC_CONTOUR_FROM_FACES
    TraverseGeometryElement(GeometryElement)
    mFunction = FUNC_NONE
    ' On failure the list is emptied, so the caller gets either a whole loop or nothing.
    If Not mRetVal Then contour.Clear()
End Sub

''' <summary>
''' The end moves to the projected point only when that point is farther from the start. Example:
''' with start (0,0,0) and end (5,0,0), a projection at (8,0,0) becomes the end, while one at
''' (3,0,0) is ignored.
''' </summary>
Sub ExtendAxis(ByRef xStart As Double, ByRef yStart As Double, ByRef zStart As Double,
               ByRef xEnd As Double, ByRef yEnd As Double, ByRef zEnd As Double,
               xEndProj As Double, yEndProj As Double, zEndProj As Double
)
    '   Find two points of geometry intersection with the element axis
    Dim geom As New clRBCT_Geom
    Dim res(3), rv(3), rvProj(3) As Double
    Dim p1, p2 As Double

    geom.InitPoint(res, xStart, yStart, zStart)
    geom.InitPoint(rv, xEnd, yEnd, zEnd)
    geom.InitPoint(rvProj, xEndProj, yEndProj, zEndProj)

    p1 = geom.PointsDistance(res, rv)
    p2 = geom.PointsDistance(res, rvProj)

    '   change end?
    If p1 >= p2 Then Exit Sub
    xEnd = xEndProj
    yEnd = yEndProj
    zEnd = zEndProj
End Sub

''' <summary>
''' Picks the nearest of start, end and midpoint to the instance origin. The whole axis is shifted
''' by that offset only if it is shorter than 0.2 times the axis length. Example: for an axis 10
''' long, an offset of 1.5 is applied (less than 2), but an offset of 3 is not.
''' </summary>
Private Sub MoveAxisToOrigin()
    '   Requirements: mRetVal is true - structural axis found
    '   Seek the transformation vector for the structural axis with nearest origin
    Dim geom As New clRBCT_Geom
    Dim nearestVector(3) As Double
    Dim res1(3), res2(3), res3(3) As Double

    geom.InitVect(res1, xOrigin - xStart, yOrigin - yStart, zOrigin - zStart)
    geom.InitVect(res2, xOrigin - xEnd, yOrigin - yEnd, zOrigin - zEnd)
    geom.InitVect(res3, xOrigin - (xStart + xEnd) / 2, yOrigin - (yStart + yEnd) / 2, zOrigin - (zStart + zEnd) / 2)

    mIsReversed = False

    Dim resl1 = geom.VectorLength(res1)
    Dim resl2 = geom.VectorLength(res2)

    '   Check ends vs startpoint
    If resl1 < resl2 Then
        nearestVector = res1
    Else
        nearestVector = res2
        mIsReversed = True
    End If
    Dim resl3 = geom.VectorLength(res3)
    Dim resl = geom.VectorLength(nearestVector)
    '   Check middle vs ends
    If resl3 < resl Then
        nearestVector = res3
        mIsReversed = False
    End If

    '   Check relationship between original axis and nearestVector
    Dim lenBaseAxis() As Double
    ReDim lenBaseAxis(3)
    geom.InitVect(lenBaseAxis, xEnd - xStart, yEnd - yStart, zEnd - zStart)
    Dim minByLen = geom.VectorLength(nearestVector)
    Dim maxNachylenie As Double = 0.2
    Dim blen = geom.VectorLength(lenBaseAxis)
    If minByLen < maxNachylenie * blen Then
        '   Translation
        xStart += nearestVector(0)
        yStart += nearestVector(1)
        zStart += nearestVector(2)
        xEnd += nearestVector(0)
        yEnd += nearestVector(1)
        zEnd += nearestVector(2)
    End If

End Sub

''' <summary>
''' Only confirms the axis already taken from a curve; lengths up to ABS_EPS are rejected.
''' </summary>
Private Sub SetAxisFromCurve()
    '   Set axis from curve
    Dim axis(3), elementAxisLength As Double
    Dim geom As New clRBCT_Geom
    geom.InitVect(axis, xEnd - xStart, yEnd - yStart, zEnd - zStart)
    elementAxisLength = geom.VectorLength(axis)
    If elementAxisLength > ABS_EPS Then
        mRetVal = True
    End If
End Sub

Private Sub PushTransformation(transform As Autodesk.Revit.DB.Transform)
    If mTransformations Is Nothing Then mTransformations = New List(Of Autodesk.Revit.DB.Transform)
    '   Add the transformations vector to the existing list of transformations
    mTransformations.Add(transform)
End Sub
Private Sub PopTransformation()
    '   Remove the last transformation added
    If mTransformations Is Nothing Then Exit Sub
    ' The list must return to Nothing, not stay empty. Nothing marks top level for the tests in
    ' TraverseGeometryElement and the edge routines.
    If mTransformations.Count = 1 Then
        mTransformations = Nothing
        Exit Sub
    End If
    mTransformations.RemoveAt(mTransformations.Count - 1)
End Sub

Private Sub TraverseGeometryElement(elementGeom As Autodesk.Revit.DB.GeometryElement)
    If elementGeom IsNot Nothing Then
        ' Flags are reset only at the outermost call, so nested symbol geometry keeps the curve
        ' and origin seen above it.
        If mTransformations Is Nothing Then
            '   Initialize stack
            mCurveSet = False
            mOriginSet = False
        End If

        '   Iterate
        Dim curEnum = elementGeom.GetEnumerator
        Dim geomObj As Autodesk.Revit.DB.GeometryObject

        curEnum.Reset()
        While curEnum.MoveNext
            geomObj = curEnum.Current
            If TypeOf geomObj Is Autodesk.Revit.DB.Curve Then
                TraverseGeometryCurve(CType(geomObj, Autodesk.Revit.DB.Curve))
            ElseIf TypeOf geomObj Is Autodesk.Revit.DB.GeometryInstance Then
                TraverseGeometryInstance(CType(geomObj, Autodesk.Revit.DB.GeometryInstance))
            ElseIf TypeOf geomObj Is Autodesk.Revit.DB.Mesh Then
                TraverseGeometryMesh(CType(geomObj, Autodesk.Revit.DB.Mesh))
            ElseIf TypeOf geomObj Is Autodesk.Revit.DB.Solid Then
                ' Solids are processed only inside an instance.
                If mTransformations IsNot Nothing Then
                    If mTransformations.Count > 0 Then TraverseGeometrySolid(CType(geomObj, Autodesk.Revit.DB.Solid))
                End If
            End If
            ' Only these two functions stop at the first success; the others keep walking.
            If mFunction = FUNC_CALC_PHYSICAL_AXIS Or mFunction = FUNC_GET_TRANSFORM Then
                If mRetVal Then Exit While
            End If

        End While

        ' The curve axis is taken only at top level and only if no earlier success. The origin
        ' shift also needs an instance origin.
        If mFunction = FUNC_CALC_PHYSICAL_AXIS Then
            If mTransformations Is Nothing Then
                '   Use curve only at standard iteration (not symbolic geometry)
                If Not mRetVal Then
                    If mCurveSet Then
                        SetAxisFromCurve()
                        If mRetVal And mMoveToOrigin Then
                            If mOriginSet Then MoveAxisToOrigin()
                        End If
                    End If
                End If
            End If
        End If
    End If
End Sub

Private Sub TraverseGeometryCurve(geomCurve As Autodesk.Revit.DB.Curve)
    '   Get the elementary axis
    xStart = geomCurve.GetEndPoint(0).X
    yStart = geomCurve.GetEndPoint(0).Y
    zStart = geomCurve.GetEndPoint(0).Z
    xEnd = geomCurve.GetEndPoint(1).X
    yEnd = geomCurve.GetEndPoint(1).Y
    zEnd = geomCurve.GetEndPoint(1).Z

    '   Test
    mCurveSet = True
End Sub

Private Sub TraverseGeometryInstance(geomInstance As Autodesk.Revit.DB.GeometryInstance)
    ' In transform mode the first instance with a transform ends the search without descending
    ' into it.
    If mFunction = FUNC_GET_TRANSFORM Then
        '   If the transform is not yet defined - just use it (see notes)
        If Not mRetVal Then
            mBaseTransform = geomInstance.Transform
            If mBaseTransform IsNot Nothing Then
                mRetVal = True
                Exit Sub
            End If
        End If
    End If

    '   Add geometry transformation
    PushTransformation(geomInstance.Transform)

    '   Do we have the origin point?
    Dim origin = geomInstance.Transform
    ' This origin stays in place after the pop and is the one used by MoveAxisToOrigin.
    xOrigin = origin.Origin.X
    yOrigin = origin.Origin.Y
    zOrigin = origin.Origin.Z

    mOriginSet = True

    '   Process possible symbol elements
    Dim elementGeom = geomInstance.SymbolGeometry
    If elementGeom IsNot Nothing Then TraverseGeometryElement(elementGeom)

    '   Remove geometry transformation
    PopTransformation()

End Sub

''' <summary>
''' Meshes contribute nothing to any function.
''' </summary>
Private Sub TraverseGeometryMesh(geomMesh As Autodesk.Revit.DB.Mesh)
End Sub

Private Sub TraverseGeometrySolid(geomSolid As Autodesk.Revit.DB.Solid)
    Dim iRetVal As Boolean = True
    '  perform calculations to see wheter an item of geometry lays in the horizontal plane
    '  we should traverse all the faces of a solid
    On Error GoTo Cleaninstance
    iRetVal = False
    Cleaninstance:

    ' Stops at the first face that yields a contour.
    If (mFunction = FUNC_CONTOUR_FROM_FACES) Then
        '   Cycle through faces and extract contour
        Dim faceEnum = geomSolid.Faces.GetEnumerator
        While faceEnum.MoveNext
            Dim face As Autodesk.Revit.DB.Face = CType(faceEnum.Current, Autodesk.Revit.DB.Face)
            TraverseGeometryFace(face)
            If mRetVal Then Exit While
        End While
    End If

    '   Cycle through edges and extract distances
    If mFunction = FUNC_EXTEND_AXIS Then
        Dim edgeEnum = geomSolid.Edges.GetEnumerator
        While edgeEnum.MoveNext()
            Dim edge As Autodesk.Revit.DB.Edge = CType(edgeEnum.Current, Autodesk.Revit.DB.Edge)
            TraverseGeometryEdge(edge)
        End While
    End If

End Sub

Private Sub TraverseGeometryFace(Face As Autodesk.Revit.DB.Face)
    Dim edgeArr As Autodesk.Revit.DB.EdgeArray

    '   Check edges loops
    For Each edgeArr In Face.EdgeLoops
        If mFunction = FUNC_CONTOUR_FROM_FACES Then
            ContourFromFace(edgeArr)
            If mRetVal Then Exit Sub
        Else
            '   Cycle throu edges
            For Each edge As Autodesk.Revit.DB.Edge In edgeArr
                TraverseGeometryEdge(edge)
            Next
        End If
    Next
End Sub


''' <summary>
''' Points are mapped by the outermost instance transform only, not combined with nested ones.
''' </summary>
Private Sub TraverseGeometryEdge(Edge As Autodesk.Revit.DB.Edge)
    Dim epnts As List(Of Autodesk.Revit.DB.XYZ) = RevitUtlCommon.XYZIList2List(Edge.Tessellate)
    Dim pnt As Autodesk.Revit.DB.XYZ
    Dim ov(3), res As Double

    '    Cycle through points
    For Each ilistpnt1 As Autodesk.Revit.DB.XYZ In epnts
        pnt = ilistpnt1
        If mTransformations IsNot Nothing Then
            '   We need to apply the transformation, if exists
            Dim transform = mTransformations.Item(0) 'Note: we take the first one, for the needs of curtain panels
            pnt = transform.OfPoint(pnt)
        End If

        geom.InitPoint(ov, pnt.X, pnt.Y, pnt.Z)
        res = geom.dist_to_plan(pln1, ov)

        '   Seek the min and max distance to the plane (this will be the axis if wall is rectangular)
        If dmin > res Then
            dmin = res
            mRetVal = True
        End If
        If dmax < res Then
            dmax = res
            mRetVal = True
        End If
    Next
End Sub

''' <summary>
''' The first point sets the reference distance, and every later point must stay within ABS_EPS of
''' it. Any deviation clears the contour without success. The last point of each edge is skipped
''' because the next edge starts there. Example: edges [A,B], [B,C], [C,A] give A, B, C.
''' </summary>
Private Sub ContourFromFace(EdgeArray As Autodesk.Revit.DB.EdgeArray)
    ' -----------------------------------------------------------------------
    Dim initialized As Boolean = True
    Const coplanarEPS As Double = 0
    '    On coplanarity condition, some edges may repeat in contour array
    '   Cycle throu edges
    Dim edgepnts As List(Of Autodesk.Revit.DB.XYZ)

    ' Set once from the first point and never updated, so each point is compared with the first,
    ' not with its neighbour.
    Dim lastz As Double = coplanarEPS
    contour.Clear()

    '    Cycle throu edges
    For Each edge As Autodesk.Revit.DB.Edge In EdgeArray
        edgepnts = RevitUtlCommon.XYZIList2List(edge.Tessellate)
        '   Check points
        Dim xyz(3), res As Double
        Dim lastPoint As Boolean
        Dim pntCount, pntIndex As Integer
        lastPoint = False
        pntCount = edgepnts.Count
        pntIndex = 0
        For Each ilistpnt1 As Autodesk.Revit.DB.XYZ In edgepnts
            pntIndex += 1
            If pntIndex >= pntCount Then lastPoint = True
            Dim pnt As Autodesk.Revit.DB.XYZ = ilistpnt1
            If mTransformations IsNot Nothing Then
                '   Apply transformations
                Dim transform = mTransformations.Item(0)    'Note: we take the first one, for the needs of curtain panels
                pnt = transform.OfPoint(pnt)
            End If
            geom.InitPoint(xyz, pnt.X, pnt.Y, pnt.Z)
            '   Calculate distance
            res = geom.dist_to_plan(pln1, xyz)
            ' if the contour is not initialized yet, then set initial Z-value
            If initialized Then
                lastz = res
                initialized = False
                contour.Add(pnt)
            Else
                '   Test on coplanarity
                If Math.Abs(res - lastz) > ABS_EPS Then
                    contour.Clear()
                    Exit Sub
                Else
                    '   Cleanup repeated points
                    If Not lastPoint Then contour.Add(pnt)
                End If
            End If
        Next
    Next

    ' An empty loop does not count as success.
    If contour.Count <> 0 Then mRetVal = True

End Sub


End Module
