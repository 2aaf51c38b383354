' Converts a Revit element's boundary curves into Robot contour objects, treating one closed loop
' as the panel outline and the other loops as openings. Each curve is tessellated and transformed
' from RST to RSA coordinates. Its points are appended to growing coordinate arrays until the
' chain returns to its start, which closes a loop. Closed loops with more than two points become
' contours through m_ObjServ, numbered from the shared m_ObjNumber counter. The current outline is
' the exception: it waits in m_PointsArrayExt until a loop with greater extents displaces it or
' the curves run out. Afterwards the outline is created under the element's user number, panel
' data is written through RM_SetExternalContourData, and the unique ids of the remaining contours
' go to TheOpeningRUIDs.
Imports Autodesk.Revit.DB

Imports REX.DRevit2Robot.clTransform
Imports REX.DRevit2Robot.Revit2Any

Imports RobotOM


Imports REX.DRevit2Robot.RevitUtlCommon

Partial Module Revit2Robot



    ''' <summary>
    ''' Expects the curves to be chained end to end, each curve starting where the previous one
    ''' ended. MainObjRuid is passed into RM_SetExternalContourData and receives the Ruid it leaves
    ''' in PanelInfo. With OpeningOnly set, every loop becomes an opening and no panel data is
    ''' written.
    ''' </summary>
    Public Sub RM_ImportPanelWithHolesSimple(Element As Element, curves As CurveArray, ByRef MainObjRuid As Integer, Optional ByVal OpeningOnly As Boolean = False)

        Dim ElementNumber As Integer = 0

        Dim curveIterator As System.Collections.IEnumerator = curves.ForwardIterator

        curveIterator.Reset()

        ' firstElement marks that the next curve starts a loop, newCurveArray that a loop just
        ' closed, and newFirstPoint that no loop has been emitted yet, so the first one starts as
        ' the outline.
        Dim firstElement As Boolean = True
        Dim newCurveArray As Boolean = False
        Dim newFirstPoint As Boolean = True

        Dim RefPoint1x, RefPoint1y, RefPoint1z As Double
        Dim RefPoint2x, RefPoint2y, RefPoint2z As Double
        Dim X, Y, Z As Double

        Dim xminimum, xmaximum, yminimum, ymaximum, zminimum, zmaximum As Double
        ' Extents of the loop currently held as the outline, compared against each later loop.
        Dim Openningxminimum, Openningxmaximum, Openningyminimum, Openningymaximum, Openningzminimum, Openningzmaximum As Double

        Dim PointsArray() As Double
        Dim Point2Array() As Double
        Dim Point3Array() As Double

        ' Collects the object numbers of every contour created here; ContourNum counts them, and
        ' the array is kept one slot longer than the count.
        Dim ContourUbound(1) As Integer
        Dim ContourNum As Integer = 0
        Dim PointCount As Short = 0

        Dim FirstLoop As Integer
        Dim firstSegment As Boolean
        Dim newcurves As List(Of XYZ)

        Dim OpeningFound As Boolean = False

        ' Emptying the outline buffer keeps the Count > 2 test below false until a real outline
        ' has been stored.
        m_PointsArrayExt.SetSize(0)

        ' Counts curves read so far, including skipped ones, so it can be compared with
        ' curves.Size to detect the last curve.
        Dim Divider As Integer = 0
        While curveIterator.MoveNext
            If curveIterator.Current Is Nothing Then Exit While
            Divider += 1
            If newCurveArray Then
                firstElement = True
                newCurveArray = False
            End If

            newcurves = Nothing

            newcurves = XYZIList2List(curveIterator.Current.Tessellate)

            ' A failed tessellation abandons the whole import: no contours, panel data or opening
            ' ids are produced for later curves.
            If newcurves Is Nothing Then Exit Sub
            ' Curves with fewer than two tessellated points add nothing to the current loop.
            If newcurves.Count >= 2 Then

                ' Transform from RST to RSA coordinates
                clTransform.Instance.PointRST2RSA(newcurves(0), RefPoint1x, RefPoint1y, RefPoint1z)
                clTransform.Instance.PointRST2RSA(newcurves(1), RefPoint2x, RefPoint2y, RefPoint2z)

                'Get max min values
                If firstElement Then
                    X = RefPoint1x
                    Y = RefPoint1y
                    Z = RefPoint1z

                    PointCount = 0

                    ' Each coordinate array always keeps two unused trailing slots, and the next
                    ' point is written at UBound - 1. After the start point the arrays have
                    ' indices 0..2, point 1 goes to index 1, then they grow to 0..3, and so on, so
                    ' indices 0..PointCount-1 hold the loop.
                    ReDim PointsArray(1)
                    ReDim Point2Array(1)
                    ReDim Point3Array(1)
                    PointsArray(UBound(PointsArray) - 1) = RefPoint1x
                    Point2Array(UBound(Point2Array) - 1) = RefPoint1y
                    Point3Array(UBound(Point3Array) - 1) = RefPoint1z
                    ReDim Preserve PointsArray(UBound(PointsArray) + 1)
                    ReDim Preserve Point2Array(UBound(Point2Array) + 1)
                    ReDim Preserve Point3Array(UBound(Point3Array) + 1)

                    ' Extents start from the Revit2Any values and are widened only by the points
                    ' added after the start point.
                    xminimum = Revit2Any.m_xMin
                    xmaximum = Revit2Any.m_xMax
                    yminimum = Revit2Any.m_yMin
                    ymaximum = Revit2Any.m_yMax
                    zminimum = Revit2Any.m_zMin
                    zmaximum = Revit2Any.m_zMax

                    PointCount = 1
                    firstElement = False
                End If

                FirstLoop = 1
                ' Stores tessellated points 1 to Count-2 and leaves the last point in RefPoint2.
                ' The start point is skipped because it repeats the previous curve's end. For a
                ' straight line with two points, the body never runs and RefPoint2 is its end
                ' point.
                While FirstLoop < (newcurves.Count - 1)

                    PointsArray(UBound(PointsArray) - 1) = RefPoint2x
                    Point2Array(UBound(Point2Array) - 1) = RefPoint2y
                    Point3Array(UBound(Point3Array) - 1) = RefPoint2z
                    ReDim Preserve PointsArray(UBound(PointsArray) + 1)
                    ReDim Preserve Point2Array(UBound(Point2Array) + 1)
                    ReDim Preserve Point3Array(UBound(Point3Array) + 1)

                    Revit2Any.extendMinMax(RefPoint2x, xminimum, xmaximum)
                    Revit2Any.extendMinMax(RefPoint2y, yminimum, ymaximum)
                    Revit2Any.extendMinMax(RefPoint2z, zminimum, zmaximum)

                    PointCount += 1

                    FirstLoop += 1
                    clTransform.Instance.PointRST2RSA(newcurves(FirstLoop), RefPoint2x, RefPoint2y, RefPoint2z)
                End While

                'are we back at the beginning
                firstSegment = False
                ' The loop is closed when the curve's last point matches the loop's start point
                ' within 0.0001 on every axis.
                If eq(RefPoint2x, X, 0.0001) And eq(RefPoint2y, Y, 0.0001) And eq(RefPoint2z, Z, 0.0001) Then
                    firstSegment = True
                ElseIf Divider = curves.Size Then
                    ' On the last curve only, the eqFat comparison decides closure, so the final
                    ' loop can still be emitted.
                    If eqFat(RefPoint2x, X) And eqFat(RefPoint2y, Y) And eqFat(RefPoint2z, Z) Then firstSegment = True
                End If

                If firstSegment Then
                    newCurveArray = True
                    ' Loops of one or two points are dropped, but newCurveArray still makes the
                    ' next curve start a new loop.
                    If PointCount > 2 Then
                        ' The first emitted loop becomes the outline unless OpeningOnly is set. A
                        ' later loop replaces it only when extentsGreater ranks its extents above
                        ' those of the stored outline.
                        Dim firstPolygonInsideProject As Boolean = newFirstPoint
                        If OpeningOnly Then
                            firstPolygonInsideProject = False
                        ElseIf firstPolygonInsideProject = False Then
                            firstPolygonInsideProject = Revit2Any.extentsGreater(xminimum, yminimum, zminimum, xmaximum, ymaximum, zmaximum,
                                                                 Openningxminimum, Openningyminimum, Openningzminimum, Openningxmaximum, Openningymaximum, Openningzmaximum)
                        End If
                        If firstPolygonInsideProject Then
                            Openningxminimum = xminimum
                            Openningyminimum = yminimum
                            Openningzminimum = zminimum

                            Openningxmaximum = xmaximum
                            Openningymaximum = ymaximum
                            Openningzmaximum = zmaximum
                            OpeningFound = True

                            ' The displaced outline is emitted as an ordinary contour with a fresh
                            ' object number. The check skips this on the first outline, when the
                            ' buffer is still empty.
                            If m_PointsArrayExt.Count > 2 Then
                                m_ObjNumber += 1
                                m_ObjServ.CreateContour(m_ObjNumber, m_PointsArrayExt)
                                ContourNum += 1
                                ReDim Preserve ContourUbound(ContourNum)
                                ContourUbound(ContourNum - 1) = m_ObjNumber
                            End If
                            ' Point indices in the Robot point arrays start at 1, hence FirstLoop
                            ' + 1.
                            m_PointsArrayExt.SetSize(PointCount)
                            For FirstLoop = 0 To PointCount - 1    ' flatten array
                                m_PointsArrayExt.Set(FirstLoop + 1, PointsArray(FirstLoop), Point2Array(FirstLoop), Point3Array(FirstLoop))
                            Next FirstLoop
                        Else
                            ' Non-outline loops are created at once under the next shared object
                            ' number.
                            m_ObjNumber += 1
                            m_PointsArray.SetSize(PointCount)
                            For FirstLoop = 0 To PointCount - 1    ' flatten array
                                m_PointsArray.Set(FirstLoop + 1, PointsArray(FirstLoop), Point2Array(FirstLoop), Point3Array(FirstLoop))
                            Next FirstLoop
                            m_ObjServ.CreateContour(m_ObjNumber, m_PointsArray)
                            ContourNum += 1
                            ReDim Preserve ContourUbound(ContourNum)
                            ContourUbound(ContourNum - 1) = m_ObjNumber
                        End If
                        newFirstPoint = False

                    End If
                Else
                    ' The curve did not close the loop, so its end point is kept as the join to
                    ' the next curve.
                    PointsArray(UBound(PointsArray) - 1) = RefPoint2x
                    Point2Array(UBound(Point2Array) - 1) = RefPoint2y
                    Point3Array(UBound(Point3Array) - 1) = RefPoint2z
                    ReDim Preserve PointsArray(UBound(PointsArray) + 1)
                    ReDim Preserve Point2Array(UBound(Point2Array) + 1)
                    ReDim Preserve Point3Array(UBound(Point3Array) + 1)

                    Revit2Any.extendMinMax(RefPoint2x, xminimum, xmaximum)
                    Revit2Any.extendMinMax(RefPoint2y, yminimum, ymaximum)
                    Revit2Any.extendMinMax(RefPoint2z, zminimum, zmaximum)
                    PointCount += 1
                End If
            End If

        End While


        If OpeningOnly = False Then
            If OpeningFound Then
                ' The outline contour is numbered with the element's user number. ElementNumber
                ' stays 0 when OpeningOnly is set or no loop was ever closed.
                ElementNumber = GetElementUserNumber(Element)
                m_ObjServ.CreateContour(ElementNumber, m_PointsArrayExt)
                ContourNum += 1
                ReDim Preserve ContourUbound(ContourNum)
                ContourUbound(ContourNum - 1) = ElementNumber
            End If
            Dim PanelInfo As New clRMPanelInfo
            PanelInfo.Number = ElementNumber
            PanelInfo.Ruid = MainObjRuid
            ' Falls back to the extents accumulated for the last loop when no outline was stored.
            PanelInfo.Extents.Min = New Windows.Media.Media3D.Point3D(If(OpeningFound, Openningxminimum, xminimum), If(OpeningFound, Openningyminimum, yminimum), If(OpeningFound, Openningzminimum, zminimum))
            PanelInfo.Extents.Max = New Windows.Media.Media3D.Point3D(If(OpeningFound, Openningxmaximum, xmaximum), If(OpeningFound, Openningymaximum, ymaximum), If(OpeningFound, Openningzmaximum, zmaximum))
            RM_SetExternalContourData(PanelInfo, Element)
            MainObjRuid = PanelInfo.Ruid
        End If

        ' create list of openings
        Dim anObj As RobotObjObject
        ' Runs over ContourNum + 1 slots; slots without an object are skipped by the Nothing test.
        For FirstLoop = 0 To ContourNum
            anObj = m_ObjServ.Get(ContourUbound(FirstLoop))
            If (Not anObj Is Nothing) Then
                ' Excludes the outline contour, recognised by its element number, unless every
                ' contour is an opening.
                If OpeningOnly Or (anObj.Number <> ElementNumber) Then
                    ' add the new wall (opening) in our current list of walls
                    Call TheOpeningRUIDs.Add(anObj.UniqueId)
                End If
            End If
        Next FirstLoop

    End Sub


End Module
