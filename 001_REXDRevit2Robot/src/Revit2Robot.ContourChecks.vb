' Geometric tests and conversions that decide how Robot structural objects map onto Revit
' elements. The verticality and segment tests treat a contour or CurveArray as a closed polygon of
' its segments' start points: segment i runs to the start of segment i+1, and the last segment
' wraps to the first. RobotContour2CurveArray, IsWall and IsOpening build Revit CurveArrays from
' Robot contours, using the shared clTransform instance for coordinates. IsWall calls
' IsProfileVertical and IsHorizontalCurve on a profile that the caller has already converted. Many
' routines run under On Error Resume Next, so a failing statement is skipped and the result keeps
' the value it last received.
Imports REX.DRevit2Robot.REX_Interfaces
Imports REX.DRevit2Robot.RME

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB.Structure
Imports RobotOM

Imports System.IO
Imports REX.DRevit2Robot.RCXTransform
Imports REX.ContentGeneratorLT
Imports Autodesk.REX.Framework

Imports System.Windows
Imports System.Windows.Interop

Partial Module Revit2Robot

	' --- Constants ---

	' --- Criteria ---

	Public Function RM_ContourIsVertical(ByVal contour As RobotGeoContour) As Boolean

		' Starts as True, so a contour with no segments, or with no edge that departs from
		' vertical, counts as vertical.
		Dim RetVal As Boolean
		RetVal = True

        Dim NumSegm As Integer
		NumSegm = contour.Segments.Count

		' From here a failing statement is skipped instead of aborting the check, and RetVal keeps
		' whatever value it last received.
		On Error Resume Next

        Dim i As Integer
        Dim Segm As RobotGeoSegment
		' The Do block runs once and leaves through the Exit Do at its end; it only groups the
		' steps.
		Do
			Dim eps As Double
			' Tolerance on the point-to-plane distance, a multiple of the absolute epsilon.
			eps = FAT_EPS_COEFF * ABS_EPS

			Dim ContTool As New clRBCT_Geom

            Dim P0, V_Base As XYZ
			' Global Z axis. Crossing an edge direction with it gives a horizontal vector
			' perpendicular to that edge, which is the normal of the vertical plane through the
			' edge.
			V_Base = New XYZ(0, 0, 1)

			Dim V_Norm, V_New, V_Const As XYZ
			V_Norm = New XYZ(0, 0, 0)
			V_Const = New XYZ(0, 0, 0)

			V_New = New XYZ
            Dim P0_New As XYZ
			P0_New = New XYZ

			Dim V_Up, V_N, V_New_Proj As XYZ

			Dim v1_prev As XYZ
			v1_prev = New XYZ

			Dim IsV_ConstFound As Boolean
			IsV_ConstFound = False

			' Each pass after the first forms an edge from the previous segment's start point to
			' this segment's start point. Robot segment indices are 1-based.
			For i = 1 To NumSegm
				Segm = contour.Segments.Get(i)

				If Not Segm Is Nothing Then

					' The first start point seeds the running point and is also the point the test
					' plane passes through.
					If i = 1 Then
						v1_prev = New XYZ(Segm.P1.x, Segm.P1.y, Segm.P1.z)
						P0 = New XYZ(Segm.P1.x, Segm.P1.y, Segm.P1.z)
						P0_New = P0
					Else
						V_Up = v1_prev

						v1_prev = New XYZ(Segm.P1.x, Segm.P1.y, Segm.P1.z)

						V_N = v1_prev - V_Up
						V_New_Proj = V_N.Normalize()

						' The length of Z×d is the sine of the angle between the unit edge d and
						' Z. For d=(1,0,0) the result is (0,1,0) with length 1. For d=(1,0,1)/√2
						' the length is about 0.707. A purely vertical edge gives zero and is
						' skipped.
						V_New = V_Base.CrossProduct(V_New_Proj)

						If Not V_New.IsZeroLength Then


							' The longest cross product is kept, so the plane normal comes from
							' the edge that is closest to horizontal.
							If Not IsV_ConstFound Then
								V_Const = V_New
								IsV_ConstFound = True
							Else
								If V_New.GetLength() > V_Const.GetLength() Then
									V_Const = V_New
								End If
							End If
						End If

                    End If
                    End If

			Next i

			' When no non-vertical edge was found, the plane test is skipped and the contour stays
			' vertical.
			If IsV_ConstFound Then

				V_Const = V_Const.Normalize()
				V_Norm = (-V_Base.CrossProduct(V_Const))
				V_Norm = V_Norm.Normalize()
                
                ' The point and the normal are copied into Double arrays for def_plan_by_vector.
                ' This defines a plane through the first start point with the horizontal normal
                ' V_Const.
                Dim V0_New() As Double
                ReDim V0_New(3)
                V0_New(0) = P0_New.x
                V0_New(1) = P0_New.y
                V0_New(2) = P0_New.z
                Dim Vn_New() As Double
                ReDim Vn_New(3)
                Vn_New(0) = V_Const.x
                Vn_New(1) = V_Const.y
                Vn_New(2) = V_Const.z

                Dim OP_New As Object : OP_New = ContTool.def_plan_by_vector(V0_New, Vn_New)

				Dim P_tmp(3) As Double

				Dim dist As Double

				' Every start point must lie within eps of that plane, on either side. The first
				' point that does not makes the contour non-vertical and ends the scan.
				For i = 1 To NumSegm
                    Segm = contour.Segments.Get(i)

					P_tmp(0) = Segm.P1.x
					P_tmp(1) = Segm.P1.y
					P_tmp(2) = Segm.P1.z

					dist = ContTool.dist_to_plan(OP_New, P_tmp)

					If Math.Abs(dist) > eps Then
						RetVal = False
						Exit For
					End If

				Next i

        End If

			Exit Do
		Loop

        RM_ContourIsVertical = RetVal

    End Function


        ''' <summary>
        ''' Same test as RM_ContourIsVertical, applied to a Revit CurveArray. A curve's start point
        ''' plays the role of a segment's P1, and items are indexed from 0 while i counts from 1.
        ''' </summary>
        Public Function IsProfileVertical(ByVal profile As CurveArray) As Boolean

            Dim RetVal As Boolean
            RetVal = True

            Dim NumSegm As Integer
            NumSegm = profile.Size

            On Error Resume Next

            Dim i As Integer
            Dim Segm As Curve
            Do
                Dim eps As Double
                eps = FAT_EPS_COEFF * ABS_EPS

                Dim ContTool As New clRBCT_Geom

                Dim P0, V_Base As XYZ
                V_Base = New XYZ(0, 0, 1)

                Dim V_Norm, V_New, V_Const As XYZ
                V_Norm = New XYZ(0, 0, 0)
                V_Const = New XYZ(0, 0, 0)

                V_New = New XYZ
                Dim P0_New As XYZ
                P0_New = New XYZ

                Dim V_Up, V_N, V_New_Proj As XYZ

                Dim v1_prev As XYZ
                v1_prev = New XYZ

                Dim IsV_ConstFound As Boolean
                IsV_ConstFound = False

                For i = 1 To NumSegm
                    Segm = profile.Item(i - 1)

                    If Not Segm Is Nothing Then

                        If i = 1 Then
                            ' GetEndPoint(0) is the start of the curve. As in the Robot variant,
                            ' only start points define the polygon, so arc bulges play no part.
                            v1_prev = Segm.GetEndPoint(0)
                            P0 = Segm.GetEndPoint(0)
                            P0_New = P0
                        Else
                            V_Up = v1_prev

                            v1_prev = Segm.GetEndPoint(0)

                            V_N = v1_prev - V_Up
                            V_New_Proj = V_N.Normalize()

                            V_New = V_Base.CrossProduct(V_New_Proj)

                            If Not V_New.IsZeroLength Then


                                If Not IsV_ConstFound Then
                                    V_Const = V_New
                                    IsV_ConstFound = True
                                Else
                                    If V_New.GetLength() > V_Const.GetLength() Then
                                        V_Const = V_New
                                    End If
                                End If
                            End If

                        End If
                    End If

                Next i

                If IsV_ConstFound Then

                    V_Const = V_Const.Normalize()
                    V_Norm = (-V_Base.CrossProduct(V_Const))
                    V_Norm = V_Norm.Normalize()

                    Dim V0_New() As Double
                    ReDim V0_New(3)
                    V0_New(0) = P0_New.x
                    V0_New(1) = P0_New.y
                    V0_New(2) = P0_New.z
                    Dim Vn_New() As Double
                    ReDim Vn_New(3)
                    Vn_New(0) = V_Const.x
                    Vn_New(1) = V_Const.y
                    Vn_New(2) = V_Const.z

                    Dim OP_New As Object : OP_New = ContTool.def_plan_by_vector(V0_New, Vn_New)

                    Dim P_tmp(3) As Double

                    Dim dist As Double

                    For i = 1 To NumSegm
                        Segm = profile.Item(i - 1)
                        P_tmp(0) = Segm.GetEndPoint(0).x
                        P_tmp(1) = Segm.GetEndPoint(0).y
                        P_tmp(2) = Segm.GetEndPoint(0).z

                        dist = ContTool.dist_to_plan(OP_New, P_tmp)

                        ' A start point farther than eps from the plane on either side fails the
                        ' whole profile.
                        If Math.Abs(dist) > eps Then
                            RetVal = False
                            Exit For
                        End If

                    Next i

                End If

                Exit Do
            Loop

            IsProfileVertical = RetVal

        End Function

	''' <summary>
	''' Segment ind1 is taken to run from its P1 to the P1 of the next segment. It is horizontal
	''' when the two heights differ by less than eps.
	''' </summary>
	Public Function RM_IsHorizontalSegment(ByVal contour As RobotGeoContour, ByVal ind1 As Integer, ByVal eps As Double) As Boolean

		Dim RetVal As Boolean
		RetVal = False

        Dim NumSegm As Integer
		NumSegm = contour.Segments.Count

        Dim ind2 As Integer
		ind2 = ind1 + 1

		' The last segment closes the contour: with 4 segments, ind1=4 is compared against segment
		' 1.
		If ind2 > NumSegm Then
			ind2 = 1
		End If

		Dim d1 As Double
		' Both segments are read as line segments, and only their start points are used.
		d1 = CType(contour.Segments.Get(ind1), RobotGeoSegmentLine).P1.z

		Dim d2 As Double
		d2 = CType(contour.Segments.Get(ind2), RobotGeoSegmentLine).P1.z

		If Math.Abs(d1 - d2) < eps Then
			RetVal = True
		End If

		RM_IsHorizontalSegment = RetVal

	End Function

        ''' <summary>
        ''' Compares the heights of the curve's two endpoints. An arc with equal end heights passes
        ''' even if it bulges vertically, because interior points are not examined.
        ''' </summary>
        Public Function IsHorizontalCurve(ByVal curve As Curve, ByVal eps As Double) As Boolean

            Dim RetVal As Boolean
            RetVal = False

            Dim d1 As Double = curve.GetEndPoint(0).Z
            Dim d2 As Double = curve.GetEndPoint(1).Z

            If Math.Abs(d1 - d2) < eps Then
                RetVal = True
            End If

            IsHorizontalCurve = RetVal

        End Function

        ''' <summary>
        ''' Vertical here means the two start points nearly coincide in plan. Only x and y enter the
        ''' distance, so the height difference has no effect.
        ''' </summary>
        Public Function RM_IsVerticalSegment(ByVal contour As RobotGeoContour, ByVal ind1 As Integer, ByVal eps As Double) As Boolean

            Dim d0 As Double

            Dim RetVal As Boolean
            RetVal = False

            Dim NumSegm As Integer
            NumSegm = contour.Segments.Count

            Dim ind2 As Integer
            ind2 = ind1 + 1

            If ind2 > NumSegm Then
                ind2 = 1
            End If

            Dim tool As New clRBCT_Geom

            Dim rl As RobotGeoSegmentLine
            rl = contour.Segments.Get(ind1)

            Dim p1() As Double
            ReDim p1(3)

            tool.InitPoint(p1, rl.P1.x, rl.P1.y, rl.P1.z)

            rl = contour.Segments.Get(ind2)

            Dim p2() As Double
            ReDim p2(3)
            tool.InitPoint(p2, rl.P1.x, rl.P1.y, rl.P1.z)

            ' Example: (2,1,0) to (2,1,3) gives d0=0 and counts as vertical. (0,0,0) to
            ' (0.3,0.4,5) gives d0=0.5, which counts as vertical only if eps exceeds 0.5.
            d0 = Math.Sqrt((p1(0) - p2(0)) * (p1(0) - p2(0)) + (p1(1) - p2(1)) * (p1(1) - p2(1)))

            If d0 < eps Then
                RetVal = True
            End If

            RM_IsVerticalSegment = RetVal

        End Function

        Public Function RM_SegmentLength(ByVal contour As RobotGeoContour, ByVal ind1 As Integer) As Double

            Dim NumSegm As Integer
            NumSegm = contour.Segments.Count

            Dim ind2 As Integer
            ind2 = ind1 + 1

            If ind2 > NumSegm Then
                ind2 = 1
            End If

            Dim tool As New clRBCT_Geom

            Dim rl As RobotGeoSegmentLine
            rl = contour.Segments.Get(ind1)

            Dim p1() As Double
            ReDim p1(3)

            tool.InitPoint(p1, rl.P1.x, rl.P1.y, rl.P1.z)

            rl = contour.Segments.Get(ind2)

            Dim p2() As Double
            ReDim p2(3)
            tool.InitPoint(p2, rl.P1.x, rl.P1.y, rl.P1.z)

            Dim V(3) As Double
            ' Example: start points (0,0,0) and (3,0,4) give V=(3,0,4) and a length of 5.
            tool.InitVect(V, p2(0) - p1(0), p2(1) - p1(1), p2(2) - p1(2))
            RM_SegmentLength = tool.VectorLength(V)

        End Function

        ' --- Floor Profile Get ---

        Public Function IsFloor(ByVal RobotObj As RobotObjObject, ByVal Def As RobotObjPartMain, ByVal RobotContourProfile As CurveArray, ByRef profile As CurveArray) As Boolean

            Dim RetVal As Boolean
            RetVal = False

            On Error Resume Next

            ' The caller's already converted contour is passed back unchanged through profile, and
            ' the function reports True.
            profile = RobotContourProfile
            RetVal = True

            IsFloor = RetVal

        End Function

    ' --- Floor Profile Get ---

    Public Function RobotContour2CurveArray(ByVal RobotObj As RobotObjObject, ByVal Def As RobotObjPartMain, ByRef profile As CurveArray)

        ' The function declares no return type, so it returns an Object holding True or False.
        ' Errors during curve creation are skipped rather than raised.
        On Error Resume Next

        ' Contours and polylines are converted. Any other geometry type, or no geometry at all,
        ' falls through to the final False.
        If Not Def.Geometry Is Nothing Then

            Dim cl As Curve

            Dim pnt(2) As XYZ
            pnt(0) = New XYZ(0, 0, 0)
            pnt(1) = New XYZ(0, 0, 0)
            pnt(2) = New XYZ(0, 0, 0)

             ' Contour segments may be lines or arcs, and each keeps its kind in the Revit curve.
             If Def.Geometry.Type = IRobotGeoObjectType.I_GOT_CONTOUR Then
			Dim Geom As RobotGeoContour
            Geom = Def.Geometry

            If Not Geom Is Nothing Then
                ' Revit document creation doc !
                profile = RevitUtl.TheRevitApplication.Create.NewCurveArray()

                Dim NumSegm As Integer
                NumSegm = Geom.Segments.Count
                Dim IsArc As Boolean
                IsArc = False
                If NumSegm > 1 Then
					Dim Segm1, Segm2 As RobotGeoSegment
					Dim i As Integer
					' i runs to NumSegm+1 so that the last pass pairs the final segment with the
					' first and closes the loop. With 4 segments the pairs are 1-2, 2-3, 3-4 and
					' 4-1.
					For i = 2 To NumSegm + 1
						Segm1 = Geom.Segments.Get(i - 1)
						If i <= NumSegm Then
							Segm2 = Geom.Segments.Get(i)
						Else
							Segm2 = Geom.Segments.Get(1)
						End If
						If Not Segm1 Is Nothing And Not Segm2 Is Nothing Then

							' Robot points are mapped into Revit coordinates through the shared
							' clTransform instance before any curve is built.
							pnt(0) = clTransform.Instance.PointRSA2RST(Segm1.P1.X, Segm1.P1.Y, Segm1.P1.Z)
							pnt(1) = clTransform.Instance.PointRSA2RST(Segm2.P1.X, Segm2.P1.Y, Segm2.P1.Z)

							' Cleared on each pass so that a failed creation, or a segment type
							' not handled below, appends nothing instead of repeating the previous
							' curve.
							cl = Nothing
							If Segm1.Type = IRobotGeoSegmentType.I_GST_LINE Then

								cl = Line.CreateBound(pnt(0), pnt(1))

                                    ElseIf Segm1.Type = IRobotGeoSegmentType.I_GST_ARC Then

                                        Dim TmpGeom As RobotGeoSegmentArc
                                        TmpGeom = Segm1
                                        If Not TmpGeom Is Nothing Then

                                            ' For an arc, Arc.Create takes the two ends plus a
                                            ' third point on the arc, which here is the segment's
                                            ' P2.
                                            pnt(2) = clTransform.Instance.PointRSA2RST(TmpGeom.P2.X, TmpGeom.P2.Y, TmpGeom.P2.Z)

                                            cl = Arc.Create(pnt(0), pnt(1), pnt(2))
                                            IsArc = True

                                        End If
                                    End If

							If Not cl Is Nothing Then
								' Revit document creation doc !
								profile.Append(cl)
							End If

						End If
					Next i
				End If

				' Three curves are enough to close an outline. Two suffice only when an arc is
				' among them, for example a circle stored as two arcs.
				If profile.Size >= 3 Or (profile.Size = 2 And IsArc) Then
					' --- ret val = true ----
					Return True

				Else
					' --- ret val = false ----
					RobotContour2CurveArray = False

				End If

			End If

			ElseIf Def.Geometry.Type = IRobotGeoObjectType.I_GOT_POLYLINE Then

				' A polyline's nodes come from the path of the object's first edge and are joined
				' by straight lines only.
				Dim edge As IRobotObjEdge
				edge = Def.Edges.Get(1)

				Dim polyline As IRobotCollection
				polyline = edge.Path

				If Not polyline Is Nothing Then
					' Revit document creation doc !
					profile = RevitUtl.TheRevitApplication.Create.NewCurveArray()

					Dim NumSegm As Integer
					NumSegm = polyline.Count
					If NumSegm > 1 Then
                        Dim Node1, Node2 As RobotGeoPoint3D
						Dim i As Integer
						' Same wrap-around pairing as for contours, so the last node joins the
						' first.
						For i = 2 To NumSegm + 1
							Node1 = polyline.Get(i - 1)
							If i <= NumSegm Then
								Node2 = polyline.Get(i)
							Else
                                Node2 = polyline.Get(1)
							End If
                            If Not Node1 Is Nothing And Not Node2 Is Nothing Then

                                pnt(0) = clTransform.Instance.PointRSA2RST(Node1.X, Node1.Y, Node1.Z)
                                pnt(1) = clTransform.Instance.PointRSA2RST(Node2.X, Node2.Y, Node2.Z)

                                cl = Nothing


                                ' Line.CreateBound fails for coincident nodes. With errors
                                ' resumed, cl then stays Nothing and is not appended.
                                cl = Line.CreateBound(pnt(0), pnt(1))

                                If Not cl Is Nothing Then
                                    ' Revit document creation doc !
                                    profile.Append(cl)
                                End If

                            End If
                        Next i
				End If
				' This branch produces no arcs, so only three or more lines can close a polygon.
				If profile.Size >= 3 Then
					' --- ret val = true ----
					Return True
				Else
					' --- ret val = false ----
					RobotContour2CurveArray = False
				End If

			End If

		End If

        End If

        ' --- ret val = false ----
        RobotContour2CurveArray = False

    End Function

    ''' <summary>
    ''' Decides whether a contour object is a wall. If it is, the outline is rebuilt to start at the
    ''' bottom edge, and the base, height and vertical extent are reported. Def supplies the Robot
    ''' geometry type, while RobotContourProfile, already a Revit CurveArray, supplies the points.
    ''' </summary>
    Public Function IsWall( _
            ByVal RobotObj As RobotObjObject, _
            ByVal Def As RobotObjPartMain, _
            ByVal RobotContourProfile As CurveArray, _
            ByRef profile As CurveArray, _
            ByRef zBottom As Double, _
            ByRef WallHeight As Double, _
            ByRef zMin As Double, _
            ByRef zMax As Double _
    ) As Boolean

        Dim RetVal As Boolean
        RetVal = False

        On Error Resume Next

        If Not Def.Geometry Is Nothing Then
            If Def.Geometry.Type = IRobotGeoObjectType.I_GOT_CONTOUR Then

                ' --- contours ---

                Dim geom As RobotGeoContour
                geom = Def.Geometry

                If Not geom Is Nothing Then

                    ' Only contours without arcs are considered; a contour with arcs returns
                    ' False.
                    If RM_ContourHasArcs(geom) = False Then

                        ' --- Not Arcs ---

                        Dim IsWallType As Boolean
                        IsWallType = False

                        ' The structural-type query is used only when the Robot COM version is
                        ' above 22.5. Otherwise the decision rests on geometry alone.
                        If RobotCOMVersion.RM_COMVersion > 22.5 Then
                            IsWallType = RM_IsStructuralTypeWall(RobotObj)
                        End If

                        ' Either a wall structural type or a vertical outline qualifies the
                        ' contour.
                        If IsWallType Or IsProfileVertical(RobotContourProfile) Then

                            Dim TopPointTmp As New XYZ(0, 0, 0)
                            Dim BottomPointTmp As New XYZ(0, 0, 0)
                            Dim RevitCurveTmp As Curve

                            Dim IsFirstHorizontalTmp As Boolean
                            IsFirstHorizontalTmp = False

                            Dim BottomLevelChangeTmp As Boolean
                            BottomLevelChangeTmp = False

                            Dim NumSegmentTmp As Integer
                            NumSegmentTmp = RobotContourProfile.Size

                            Dim epsb As Double
                            ' Tolerance for deciding that a line is horizontal.
                            epsb = ABS_EPS * 1

                            ' Fewer than three curves cannot enclose an area, so the result stays
                            ' False.
                            If NumSegmentTmp >= 3 Then
                                Dim Pos As Integer
                                Dim BottomFaceTmp As Double

                                Dim BottomPositionTmp As Integer
                                BottomPositionTmp = 0

                                Dim i As Integer
                                For i = 1 To NumSegmentTmp

                                    RevitCurveTmp = RobotContourProfile.Item(i - 1)

                                    ' zMin and zMax track the extreme heights of the curve start
                                    ' points, taken in the profile's own coordinates.
                                    If i = 1 Then
                                        zMin = RevitCurveTmp.GetEndPoint(0).Z
                                        zMax = zMin
                                    Else


                                        If zMin > RevitCurveTmp.GetEndPoint(0).Z Then
                                            zMin = RevitCurveTmp.GetEndPoint(0).Z
                                        End If

                                        If zMax < RevitCurveTmp.GetEndPoint(0).Z Then
                                            zMax = RevitCurveTmp.GetEndPoint(0).Z
                                        End If

                                    End If


                                    ' Among horizontal lines, zBottom and BottomPositionTmp follow
                                    ' the lowest one and BottomFaceTmp follows the highest. Moving
                                    ' either past the first value found sets BottomLevelChangeTmp.
                                    If TypeOf RevitCurveTmp Is Line Then
                                        If IsHorizontalCurve(RevitCurveTmp, epsb) Then
                                            If Not IsFirstHorizontalTmp Then
                                                zBottom = RevitCurveTmp.GetEndPoint(0).Z
                                                BottomFaceTmp = zBottom
                                                IsFirstHorizontalTmp = True
                                                BottomPositionTmp = i

                                            Else
                                                If zBottom > RevitCurveTmp.GetEndPoint(0).Z Then
                                                    zBottom = RevitCurveTmp.GetEndPoint(0).Z
                                                    BottomPositionTmp = i
                                                    BottomLevelChangeTmp = True
                                                End If


                                                If BottomFaceTmp < RevitCurveTmp.GetEndPoint(0).Z Then
                                                    BottomFaceTmp = RevitCurveTmp.GetEndPoint(0).Z
                                                    BottomLevelChangeTmp = True
                                                End If

                                            End If
                                        End If
                                    End If

                                Next i

                                ' --- ajusting top and bottom face poaitions ---

                                If BottomLevelChangeTmp Or zMax > zBottom Then
                                    If Not BottomLevelChangeTmp Then
                                        BottomFaceTmp = zMax
                                    End If

                                    ' When the outline has height, the wall spans the full
                                    ' vertical extent: the top is at zMax and the base at zMin,
                                    ' whatever the heights of the horizontal edges were.
                                    BottomFaceTmp = zMax
                                    zBottom = zMin

                                    ' Walks backward from the lowest horizontal line past any
                                    ' horizontal neighbours. The start becomes the curve after the
                                    ' first non-horizontal one, which is the first line of that
                                    ' horizontal run. Example: curve 1 non-horizontal and curves 2
                                    ' and 3 horizontal with 3 lowest gives a start of 2. The loop
                                    ' stops after one full turn if every curve is horizontal.
                                    Pos = BottomPositionTmp
                                    Do
                                        RevitCurveTmp = RobotContourProfile.Item(Pos - 1)

                                        If Not IsHorizontalCurve(RevitCurveTmp, epsb) Then
                                            BottomPositionTmp = Pos + 1
                                            If BottomPositionTmp > NumSegmentTmp Then
                                                BottomPositionTmp = 1
                                            End If
                                            Exit Do
                                        End If

                                        Pos = Pos - 1
                                        If Pos < 1 Then
                                            Pos = NumSegmentTmp
                                        End If
                                    Loop Until Pos = BottomPositionTmp
                                Else
                                    ' With no rise above the base, the rebuild simply starts at
                                    ' the first curve.
                                    BottomPositionTmp = 1
                                End If

                                ' The new profile visits every curve once, starting at
                                ' BottomPositionTmp and wrapping past the last. Each curve is
                                ' replaced by a straight line between consecutive start points.
                                profile = RevitUtl.TheRevitApplication.Create.NewCurveArray()

                                Pos = BottomPositionTmp
                                Do
                                    RevitCurveTmp = RobotContourProfile.Item(Pos - 1)
                                    BottomPointTmp = RevitCurveTmp.GetEndPoint(0)

                                    Pos = Pos + 1
                                    If Pos > NumSegmentTmp Then
                                        Pos = 1
                                    End If

                                    RevitCurveTmp = RobotContourProfile.Item(Pos - 1)
                                    TopPointTmp = RevitCurveTmp.GetEndPoint(0)

                                    Dim FloorCurveTmp As Curve
                                    FloorCurveTmp = Line.CreateBound(BottomPointTmp, TopPointTmp)
                                    profile.Append(FloorCurveTmp)

                                Loop Until Pos = BottomPositionTmp

                                ' For a rectangle with start points at heights 0, 0, 3 and 3, this
                                ' gives 3 - 0 = 3.
                                WallHeight = BottomFaceTmp - zBottom

                                ' --- ret val = true ----
                                RetVal = True

                            End If
                        End If
                    End If ' --- ok is wall ---

                End If

            Else

                ' --- !!! polylines  !!! ----

            End If
        End If

        IsWall = RetVal

    End Function

    ' --- Opening Profile Get ---

    Public Function IsOpening(ByVal RobotObj As RobotObjObject, ByVal Def As RobotObjPartMain, ByRef profile As CurveArray, ByRef zMin As Double, ByRef zMax As Double) As Boolean

        Dim RetVal As Boolean
        RetVal = False

        On Error Resume Next

        ' Polylines and missing geometry leave the result False.
        If Not Def.Geometry Is Nothing Then
            If Def.Geometry.Type = IRobotGeoObjectType.I_GOT_CONTOUR Then

                ' --- contours ---

                Dim RobotContour As RobotGeoContour
                RobotContour = Def.Geometry

                If Not RobotContour Is Nothing Then

                    If RM_ContourHasArcs(RobotContour) = False Then

                        ' --- Not Arcs ---

                        Dim TopPoint As New XYZ(0, 0, 0)
                        Dim BottomPoint As New XYZ(0, 0, 0)
                        Dim OpeningPoint As New XYZ(0, 0, 0)

                        Dim NumSegm As Integer
                        NumSegm = RobotContour.Segments.Count

                        ' An opening outline needs three or more segments to close.
                        If NumSegm > 2 Then

                            ' Revit document creation doc !
                            profile = RevitUtl.TheRevitApplication.Create.NewCurveArray()

                            Dim RobotSegm As RobotGeoSegmentLine
                            Dim LocalSegm As Curve

                            Dim i As Integer
                            For i = 1 To NumSegm

                                RobotSegm = RobotContour.Segments.Get(i)

                                ' Heights are gathered from the raw Robot start points and
                                ' converted to Revit lengths only after the loop.
                                If i = 1 Then
                                    zMin = RobotSegm.P1.z
                                    zMax = zMin
                                Else
                                    If zMin > RobotSegm.P1.z Then
                                        zMin = RobotSegm.P1.z
                                    End If

                                    If zMax < RobotSegm.P1.z Then
                                        zMax = RobotSegm.P1.z
                                    End If

                                End If


                                ' The first converted point is kept in TopPoint so the closing
                                ' line can return to it. Each later point is joined to the point
                                ' before it.
                                If i = 1 Then

                                    OpeningPoint = clTransform.Instance.PointRSA2RST(RobotSegm.P1.X, RobotSegm.P1.Y, RobotSegm.P1.Z)
                                    TopPoint = New XYZ(OpeningPoint.X, OpeningPoint.Y, OpeningPoint.Z)

                                Else
                                    BottomPoint = New XYZ(OpeningPoint.X, OpeningPoint.Y, OpeningPoint.Z) ' previous point
                                    OpeningPoint = clTransform.Instance.PointRSA2RST(RobotSegm.P1.X, RobotSegm.P1.Y, RobotSegm.P1.Z)

                                    LocalSegm = Line.CreateBound(BottomPoint, OpeningPoint)
                                    profile.Append(LocalSegm)

                                End If

                            Next i

                            ' Closes the outline from the last point back to the first, so N
                            ' segments give N lines.
                            LocalSegm = Line.CreateBound(OpeningPoint, TopPoint)
                            profile.Append(LocalSegm)

                            zMin = clTransform.Instance.LengthRSA2RST(zMin)
                            zMax = clTransform.Instance.LengthRSA2RST(zMax)

                            ' --- ret val = true ----
                            RetVal = True

                        End If

                    End If ' --- ok is wall ---

                End If

            Else

                ' --- !!! polylines  !!! ----

            End If
        End If

        IsOpening = RetVal

    End Function


#Region "Service"

    ''' <summary>
    ''' Keys are built with Str, which prefixes a non-negative number with a space (Str(5) is " 5"),
    ''' so the set must hold keys formatted the same way. An id found in the set is not new.
    ''' </summary>
    Private Function IsNewObject(ByVal RobotElemUsedSet As Scripting.Dictionary, ByRef UniqueId As Integer) As Boolean
        IsNewObject = Not RobotElemUsedSet.Exists(Str(UniqueId))
    End Function

    ''' <summary>
    ''' Returns item i of the collection, or Nothing when the update is limited to the current Robot
    ''' selection and the object's number is not in that selection.
    ''' </summary>
    Public Function RM_ObjAllGet(ByVal i As Integer, ByVal ObjAll As RobotLabelCollection) As RobotObjObject

        Dim ObjGet As RobotObjObject : ObjGet = Nothing

        On Error Resume Next

        ' If Get fails, ObjGet keeps its initial Nothing instead of raising an error.
        ObjGet = ObjAll.Get(i)

        If TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRobotSelection Then
            If Not TheRobotObjectSelection.Contains(ObjGet.Number) Then
                ObjGet = Nothing
            End If
        End If

        RM_ObjAllGet = ObjGet

    End Function

    ''' <summary>
    ''' Bar counterpart of RM_ObjAllGet, with the same selection filter.
    ''' </summary>
    Public Function RM_BarAllGet(ByVal i As Integer, ByVal BarAll As RobotLabelCollection) As RobotBar

        Dim BarGet As RobotBar : BarGet = Nothing

        On Error Resume Next

        BarGet = BarAll.Get(i)

        If TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRobotSelection Then
            If Not TheRobotObjectSelection.Contains(BarGet.Number) Then
                BarGet = Nothing
            End If
        End If

        RM_BarAllGet = BarGet

    End Function

    ''' <summary>
    ''' A bar is a column when its structure-type label maps to Column. It is also a column when the
    ''' mapped type is NonStructural and the bar's axis is close to vertical.
    ''' </summary>
    Public Function IsRobotBarColumn(ByVal RobotBar As RobotBar) As Boolean

        Dim RetVal As Boolean
        RetVal = False

        Dim tp As StructuralType = Nothing
        Dim us As StructuralInstanceUsage = Nothing
        Dim an As AnalyzeAs = -1

        If RobotBar.HasLabel(IRobotLabelType.I_LT_BAR_STRUCTURE_TYPE) Then
            RM_RDimLabelsGetRevitTypes(RobotBar.GetLabelName(IRobotLabelType.I_LT_BAR_STRUCTURE_TYPE), tp, us, an)
        End If

        If tp = StructuralType.NonStructural Then

            Dim NodeBeg, NodeEnd As Integer

            NodeBeg = RobotBar.Start.Node
            NodeEnd = RobotBar.End.Node

            ' Both end nodes must exist; otherwise tp stays NonStructural and the result is False.
            If m_NodServ.Exist(NodeBeg) And m_NodServ.Exist(NodeEnd) Then
                Dim RobNodeBeg, RobNodeEnd As RobotNode

                Dim spnt As Double()
                ReDim spnt(2)

                Dim epnt As Double()
                ReDim epnt(2)

                RobNodeBeg = m_NodServ.Get(NodeBeg)
                ' End points are converted to Revit coordinates before the bar is measured.
                clTransform.Instance.PointRSA2RST(RobNodeBeg.X, RobNodeBeg.Y, RobNodeBeg.Z, spnt(0), spnt(1), spnt(2))

                RobNodeEnd = m_NodServ.Get(NodeEnd)
                clTransform.Instance.PointRSA2RST(RobNodeEnd.X, RobNodeEnd.Y, RobNodeEnd.Z, epnt(0), epnt(1), epnt(2))

                Dim TempGeom As New clRBCT_Geom

                Dim v(3) As Double

                Dim l As Double
                Dim dz As Double

                TempGeom.InitVect(v, epnt(0) - spnt(0), epnt(1) - spnt(1), epnt(2) - spnt(2))
                l = TempGeom.VectorLength(v)
                dz = epnt(2) - spnt(2)

                ' l - |dz| < 0.01·l means |dz|/l > 0.99, so the axis lies within about 8.1° of
                ' vertical. Example: l=3 and dz=3 give 0 < 0.03, which is a column. l=3 and
                ' dz=2.95 give 0.05 < 0.03, which is false. A zero-length bar gives 0 < 0, also
                ' false.
                If l - Math.Abs(dz) < 0.01 * l Then
                    tp = StructuralType.Column
                End If

            End If


        End If

        If tp = StructuralType.Column Then
            RetVal = True
        End If

        IsRobotBarColumn = RetVal

    End Function

#End Region

End Module
