' Computes the middle point of an arc from its start, end, center and normal, compares two boxes
' by the length of their diagonals, and checks Revit curve collections for arcs. The module also
' holds one shared bounding box in its min/max fields. GetPointOnArc widens that box with each
' midpoint it computes, so the fields should be set before it is first called; otherwise they
' start at 0 and the box always includes the origin.
Option Compare Text

Imports Autodesk.Revit.DB
Imports REX.SteelConnection

Public Module Revit2Any

    ''' <summary>Min. max. spoločných súradnic</summary>
    Friend m_yMin, m_xMin, m_zMin, m_xMax, m_yMax, m_zMax As Double

    ''' <summary>Roztiahnutie min. max.</summary>
    Friend Sub extendMinMax(ByRef x, ByRef xMin, ByRef xMax)
        ' The bounds are changed in place, and a value equal to a bound leaves it alone; for
        ' example x = 5, xMin = 2, xMax = 4 sets xMax to 5.
        If xMin > x Then
            xMin = x
        End If
        If xMax < x Then
            xMax = x
        End If
    End Sub


    ''' <summary>If uhlopriečka prvého extents > uhlopriečka druhého extents</summary>
    Friend Function extentsGreater(ByRef xMin1, ByRef yMin1, ByRef zMin1, ByRef xMax1, ByRef yMax1, ByRef zMax1,
                                   ByRef xMin2, ByRef yMin2, ByRef zMin2, ByRef xMax2, ByRef yMax2, ByRef zMax2) As Boolean
        Dim l1, l2 As Double
        ' These are the diagonal lengths; a box from (0,0,0) to (3,4,0) gives 5. Equal lengths
        ' return False.
        l1 = Math.Sqrt((xMax1 - xMin1) * (xMax1 - xMin1) + (yMax1 - yMin1) * (yMax1 - yMin1) + (zMax1 - zMin1) * (zMax1 - zMin1))
        l2 = Math.Sqrt((xMax2 - xMin2) * (xMax2 - xMin2) + (yMax2 - yMin2) * (yMax2 - yMin2) + (zMax2 - zMin2) * (zMax2 - zMin2))
        extentsGreater = False
        If l1 > l2 Then
            extentsGreater = True
        End If
    End Function

    ''' <summary>Stred kružnice opísanej medzi štart, end bodmi a stred centrálneho uhla, vzhľadom na normál</summary>
    Friend Sub GetPointOnArc(ByVal xStart As Double, ByVal yStart As Double, ByVal zStart As Double, ByVal xEnd As Double, ByVal yEnd As Double, _
                            ByVal zEnd As Double, ByVal xCenter As Double, ByVal yCenter As Double, ByVal zCenter As Double, _
                            ByVal xNormal As Double, ByVal yNormal As Double, ByVal zNormal As Double, _
                            ByRef xMid As Double, ByRef yMid As Double, ByRef zMid As Double, Optional ByVal reversed As Boolean = False)

        Dim op As New clRBCT_Geom
        Dim vHalf(3), vHalf_proj(3), vStart(3) As Object
        Dim vEnd(3), vNormal(3) As Double
        Dim vNormal_unit, vFullOpp, vHalf_proj_unit As Object
        ' This sign factor flips the normal when reversed is set.
        Dim m_dBelowZero As Double = 1

        If reversed Then m_dBelowZero = -1

        Dim vHalf_length, arcR As Double
        ' The chord midpoint, taken relative to the center, points toward the middle of the arc.
        op.InitPoint(vHalf, -xCenter + (xStart + xEnd) / 2, -yCenter + (yStart + yEnd) / 2, -zCenter + (zStart + zEnd) / 2)
        op.InitPoint(vStart, xStart - xCenter, yStart - yCenter, zStart - zCenter)
        op.InitPoint(vEnd, xEnd - xCenter, yEnd - yCenter, zEnd - zCenter)
        op.InitPoint(vNormal, m_dBelowZero * xNormal, m_dBelowZero * yNormal, m_dBelowZero * zNormal)
        vNormal_unit = op.Unit_vector(vNormal)
        vFullOpp = op.Prod_vect(vStart, vEnd)
        arcR = op.VectorLength(vStart)
        vHalf_length = op.VectorLength(vHalf)
        Dim tmp(3) As Double
        ' When the chord midpoint lies within 0.1% of the radius from the center, start and end
        ' are nearly opposite, and that direction is unusable.
        If vHalf_length > 0.001 * arcR Then
            vHalf_proj_unit = op.Unit_vector(vHalf)
            vHalf(0) = vHalf_proj_unit(0) * arcR
            vHalf(1) = vHalf_proj_unit(1) * arcR
            vHalf(2) = vHalf_proj_unit(2) * arcR
            ' When the unit normal minus start×end is longer than 1, the midpoint is mirrored
            ' through the center onto the other half of the circle.
            op.InitPoint(tmp, vNormal_unit(0) - vFullOpp(0), vNormal_unit(1) - vFullOpp(1), vNormal_unit(2) - vFullOpp(2))
            If op.VectorLength(tmp) > 1 Then
                vHalf(0) = -vHalf(0)
                vHalf(1) = -vHalf(1)
                vHalf(2) = -vHalf(2)
            End If
        Else
            ' The direction comes from normal×start, a quarter turn from the start within the arc
            ' plane.
            vHalf_proj_unit = op.Prod_vect(vNormal_unit, vStart)
            vHalf(0) = vHalf_proj_unit(0) * arcR
            vHalf(1) = vHalf_proj_unit(1) * arcR
            vHalf(2) = vHalf_proj_unit(2) * arcR
        End If
        xMid = vHalf(0) + xCenter
        yMid = vHalf(1) + yCenter
        zMid = vHalf(2) + zCenter
        ' Each computed midpoint widens the shared bounding box.
        Revit2Any.extendMinMax(xMid, m_xMin, m_xMax)
        Revit2Any.extendMinMax(yMid, m_yMin, m_yMax)
        Revit2Any.extendMinMax(zMid, m_zMin, m_zMax)
    End Sub


    ''' <summary>If an arc is in the curves</summary>
    Friend Function CurvesWithArcs(ByVal curves As CurveArray) As Boolean
        CurvesWithArcs = False
        ' The loop stops at the first Arc; an empty collection returns False.
        For Each crv As Curve In curves
            If TypeOf (crv) Is Arc Then
                CurvesWithArcs = True
                Exit Function
            End If
        Next
    End Function

    Friend Function CurveLoopWithArcs(ByVal curves As CurveLoop) As Boolean
        CurveLoopWithArcs = False
        ' This is the same check for a CurveLoop.
        For Each crv As Curve In curves
            If TypeOf (crv) Is Arc Then
                CurveLoopWithArcs = True
                Exit Function
            End If
        Next
    End Function


End Module
