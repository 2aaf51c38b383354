' Turns a Revit element's boundary curves, which may hold several closed loops, into Robot panel
' and opening objects. RM_ImportPanelWithHolesComplex walks the curves twice. The first walk picks
' the loop with the largest extents as the panel outline. The second walk builds a Robot contour
' for each loop and creates one object per loop, numbering the outline from the element and the
' others from the module counter m_ObjNumber. RM_SetExternalContourData then names, orients and
' labels the outline object and folds its extents into the module-wide m_*StrExtents box, which
' RM_GetMeshElementSize reads to pick a rounded mesh size.
Option Compare Text
Option Strict Off
Option Explicit On

Imports REX.DRevit2Robot.REX.Common
Imports REX.StructuralAnalysis.Interoperability.Common
Imports System.Collections.Generic
Imports System.Windows.Media.Media3D
Imports RobotOM
Imports REX.Geometry
Imports SMM = SMX.Core.Data.Geometry
Imports REX.DRevit2Robot.Transform

Partial Module Revit2Robot

	''' <summary>
	''' Curves are expected in loop order, each loop closing on its own first start point.
	''' MainObjRuid comes back as the outline object's unique id, or unchanged when no outline is
	''' created. With OpeningOnly set, the first walk is skipped and every loop becomes an opening.
	''' </summary>
	Public Sub RM_ImportPanelWithHolesComplex(ByVal Element As Autodesk.Revit.DB.Element, ByVal curves As Autodesk.Revit.DB.CurveArray, ByRef MainObjRuid As Integer, Optional ByVal OpeningOnly As Boolean = False)

        Dim xStart As Double, yStart As Double, zStart As Double
        Dim xEnd As Double, yEnd As Double, zEnd As Double
        Dim xPrevEnd As Double, yPrevEnd As Double, zPrevEnd As Double
        Dim xArcPoint As Double, yArcPoint As Double, zArcPoint As Double
        Dim RefArcX As Double, refArcY As Double, refArcZ As Double
        Dim ArcBoundics As Boolean
        Dim CenterX As Double, CenterY As Double
        Dim Radius As Double
        Dim xMin As Double, xMax As Double, yMin As Double, yMax As Double, zMin As Double, zMax As Double

		Dim LineCounter As Integer
        Dim FirstArc As Boolean
        ' SegmentCompleted defers the reset of FirstSegment to the next curve, so the closing
        ' curve of a loop is still handled as part of that loop.
        Dim SegmentCompleted, FirstSegment As Boolean
        Dim SegmentsLineCounter As Integer
        ' One-based index of the loop chosen as outline; it stays 0 when OpeningOnly is set, so no
        ' loop matches it in the second walk.
        Dim MainSegmentNumber As Integer = 0
        Dim FirstxMin, FirstyMin, FirstzMin As Double
        Dim xMinSeg, xMaxSeg, yMinSeg, yMaxSeg, zMinSeg, zMaxSeg As Double
        Dim itor As System.Collections.IEnumerator

        Dim TmpContour As New RobotGeoContour
        ' Holds one segment per contour vertex, with P1 at the vertex; the latest segment sits at
        ' UBound - 2 and UBound - 1 is the free slot for the next one.
        Dim RobSegments() As RobotGeoSegment
        Dim RobSegment As RobotGeoSegment
        Dim RobSegmentArc As RobotGeoSegmentArc
        Dim RobPointsNumber As Integer = 0
        Dim ib As Integer
        Dim geom As New clRBCT_Geom
        Dim swapped As Boolean = False
        Dim contourpoints As List(Of Autodesk.Revit.DB.XYZ)

        itor = curves.ForwardIterator
		FirstSegment = True
		SegmentCompleted = False
		FirstArc = True
		SegmentsLineCounter = 0

		Dim Obj As RobotOM.RobotObjObject
        Dim LineCounterRevit As Integer
        Dim EndOfSegment As Boolean

		' The first walk only measures each loop's extents, so the largest loop is known before
		' any object is created.
		If Not OpeningOnly Then
            itor.Reset()
            LineCounterRevit = 0

			While itor.MoveNext
				'nothing more to get
				If itor.Current Is Nothing Then
					Exit While
				End If
				LineCounterRevit = LineCounterRevit + 1
				If SegmentCompleted Then
					FirstSegment = True
					SegmentCompleted = False
				End If

				' The previous curve's end is kept to detect a curve that runs backwards along the
				' chain.
				xPrevEnd = xEnd
				yPrevEnd = yEnd
				zPrevEnd = zEnd
				GetCurveData(DirectCast(itor.Current, Autodesk.Revit.DB.Curve), ArcBoundics, xStart, yStart, zStart, xEnd, yEnd, zEnd, RefArcX, refArcY, refArcZ, CenterX, CenterY, Radius)
				swapped = False

				If FirstSegment Then
					FirstxMin = xStart
					FirstyMin = yStart
					FirstzMin = zStart

					RobPointsNumber = 0

					' Each loop's box starts from the Revit2Any extents fields and is widened by
					' every vertex that follows.
					xMin = Revit2Any.m_xMin
					xMax = Revit2Any.m_xMax
					yMin = Revit2Any.m_yMin
					yMax = Revit2Any.m_yMax
					zMin = Revit2Any.m_zMin
					zMax = Revit2Any.m_zMax
					RobPointsNumber = 1

					FirstSegment = False

				ElseIf Math.Abs(xEnd - xPrevEnd) < ABS_EPS AndAlso Math.Abs(yEnd - yPrevEnd) < ABS_EPS AndAlso Math.Abs(zEnd - zPrevEnd) < ABS_EPS Then
					geom.Swap(xStart, xEnd)
					geom.Swap(yStart, yEnd)
					geom.Swap(zStart, zEnd)
					swapped = True
				End If

				EndOfSegment = False

				' A loop closes when the curve ends on the loop's first start point within 0.0001
				' on each axis; the last curve in the array may instead pass the looser eqFat
				' test.
				If (eq(xEnd, FirstxMin, 0.0001) And eq(yEnd, FirstyMin, 0.0001) And eq(zEnd, FirstzMin, 0.0001)) Then
					EndOfSegment = True
				ElseIf LineCounterRevit = curves.Size AndAlso (eqFat(xEnd, FirstxMin) And eqFat(yEnd, FirstyMin) And eqFat(zEnd, FirstzMin)) Then
					EndOfSegment = True
				End If

				If EndOfSegment Then
					SegmentsLineCounter = SegmentsLineCounter + 1
					SegmentCompleted = True
					' The first closed loop is always taken; a later loop replaces it only when
					' extentsGreater judges its box larger than the stored one.
					If FirstArc OrElse Revit2Any.extentsGreater(xMin, yMin, zMin, xMax, yMax, zMax, xMinSeg, yMinSeg, zMinSeg, xMaxSeg, yMaxSeg, zMaxSeg) Then
						xMinSeg = xMin
						yMinSeg = yMin
						zMinSeg = zMin
						xMaxSeg = xMax
						yMaxSeg = yMax
						zMaxSeg = zMax
						MainSegmentNumber = SegmentsLineCounter
					End If
					FirstArc = False

				Else
					Revit2Any.extendMinMax(xEnd, xMin, xMax)
					Revit2Any.extendMinMax(yEnd, yMin, yMax)
					Revit2Any.extendMinMax(zEnd, zMin, zMax)
					RobPointsNumber = RobPointsNumber + 1

				End If

			End While
		End If

		' The second walk rebuilds the same loops as Robot segments and creates one Robot object
		' for each closed loop.
		FirstSegment = True
		SegmentCompleted = False
		FirstArc = True
		SegmentsLineCounter = 0
        itor.Reset()
        LineCounterRevit = 0
		'*************************************************
		While itor.MoveNext
			'nothing more to get
			If itor.Current Is Nothing Then
				Exit While
			End If
			LineCounterRevit = LineCounterRevit + 1
			If SegmentCompleted Then
				FirstSegment = True
				SegmentCompleted = False
			End If
			contourpoints = Nothing
			' Curves that are neither arcs nor lines are approximated by their tessellation
			' points; the inner points become straight segments below.
			If Not (TypeOf itor.Current Is Autodesk.Revit.DB.Arc) And Not (TypeOf itor.Current Is Autodesk.Revit.DB.Line) Then
				contourpoints = RevitUtlCommon.XYZIList2List(itor.Current.Tessellate)
			End If
			xPrevEnd = xEnd
			yPrevEnd = yEnd
			zPrevEnd = zEnd
			GetCurveData(DirectCast(itor.Current, Autodesk.Revit.DB.Curve), ArcBoundics, xStart, yStart, zStart, xEnd, yEnd, zEnd, RefArcX, refArcY, refArcZ, CenterX, CenterY, Radius)
			swapped = False

			If FirstSegment Then
				FirstxMin = xStart
				FirstyMin = yStart
				FirstzMin = zStart

				TmpContour.Clear()

				RobPointsNumber = 0
				RobSegment = New RobotGeoSegmentLine

				' ReDim (1) gives slots 0 and 1; the first segment goes into slot 0 and the array
				' grows to 0..2, so the next segment lands in slot 1.
				ReDim RobSegments(1)
				RobSegments(UBound(RobSegments) - 1) = RobSegment
				ReDim Preserve RobSegments(0 To UBound(RobSegments) + 1)
				RobSegment.P1.Set(xStart, yStart, zStart)
				RobPointsNumber = 1

				FirstSegment = False

			ElseIf Math.Abs(xEnd - xPrevEnd) < ABS_EPS AndAlso Math.Abs(yEnd - yPrevEnd) < ABS_EPS AndAlso Math.Abs(zEnd - zPrevEnd) < ABS_EPS Then
				geom.Swap(xStart, xEnd)
				geom.Swap(yStart, yEnd)
				geom.Swap(zStart, zEnd)
				swapped = True
			End If

			' Points 1 to Count - 2 are added as vertices, and on exit xEnd holds the converted
			' last point. With 4 points, points 1 and 2 are added and xEnd ends as point 3.
			If Not contourpoints Is Nothing AndAlso contourpoints.Count > 2 Then
				clTransform.Instance.PointRST2RSA(contourpoints.Item(1), xEnd, yEnd, zEnd)
				ib = 1
				While ib < contourpoints.Count - 1
					RobSegment = New RobotGeoSegmentLine

					RobSegments(UBound(RobSegments) - 1) = RobSegment
					ReDim Preserve RobSegments(0 To UBound(RobSegments) + 1)
					RobSegment.P1.Set(xEnd, yEnd, zEnd)
					Revit2Any.extendMinMax(xEnd, xMin, xMax)
					Revit2Any.extendMinMax(yEnd, yMin, yMax)
					Revit2Any.extendMinMax(zEnd, zMin, zMax)
					RobPointsNumber = RobPointsNumber + 1
					ib = ib + 1
					clTransform.Instance.PointRST2RSA(contourpoints.Item(ib), xEnd, yEnd, zEnd)
				End While
			End If

			' The latest line segment, whose P1 is the arc start, is replaced by an arc segment
			' with P1 at that start and P2 at a point on the arc from GetPointOnArc; the entry
			' that follows it in the contour supplies the next vertex.
			If ArcBoundics Then
				Revit2Any.GetPointOnArc(xStart, yStart, zStart, xEnd, yEnd, zEnd, RefArcX, refArcY, refArcZ, CenterX, CenterY, Radius, _
				     xArcPoint, yArcPoint, zArcPoint, swapped)
				RobSegmentArc = New RobotGeoSegmentArc
				RobSegment = RobSegments(UBound(RobSegments) - 2)
				RobSegmentArc.P2.Set(xArcPoint, yArcPoint, zArcPoint)
				RobSegmentArc.P1.Set(xStart, yStart, zStart)
				SetAnalyticalArc(RobSegmentArc, True)

				RobSegments(UBound(RobSegments) - 2) = Nothing
				RobSegments(UBound(RobSegments) - 2) = RobSegmentArc

			End If

			EndOfSegment = False

			' This is the same closing test as in the first walk, so both walks count the same
			' loops and SegmentsLineCounter can be matched against MainSegmentNumber.
			If (eq(xEnd, FirstxMin, 0.0001) And eq(yEnd, FirstyMin, 0.0001) And eq(zEnd, FirstzMin, 0.0001)) Then
				EndOfSegment = True
			ElseIf LineCounterRevit = curves.Size AndAlso (eqFat(xEnd, FirstxMin) And eqFat(yEnd, FirstyMin) And eqFat(zEnd, FirstzMin)) Then
				EndOfSegment = True
			End If

			' The closing point equals the loop start and is not added again; the object gets the
			' RobPointsNumber segments collected so far.
			If EndOfSegment Then
                SegmentCompleted = True
                SegmentsLineCounter = SegmentsLineCounter + 1

                Dim createOK As Boolean

                createOK = False

                If Not OpeningOnly Then
                    If SegmentsLineCounter = MainSegmentNumber Then
                        createOK = True
                    End If
				End If

				' The outline takes the element's user number; any other loop takes the next
				' m_ObjNumber, which advances only in that case.
				Dim ObjNumber As Integer = m_ObjNumber + 1
				If createOK Then
					ObjNumber = GetElementUserNumber(Element)
				Else
					m_ObjNumber = m_ObjNumber + 1
				End If

				Obj = m_ObjServ.Create(ObjNumber)
				If createOK Then
					LineCounter = Obj.Number
				Else
					' Opening unique ids are collected in TheOpeningRUIDs; for the outline only
					' its number is kept, in LineCounter, for RM_SetExternalContourData.
					TheOpeningRUIDs.Add(Obj.UniqueId)
				End If

				For ib = 0 To RobPointsNumber - 1
					RobSegment = RobSegments(ib)
					TmpContour.Add(RobSegment)
				Next
				TmpContour.Initialize()
				Obj.Main.Geometry = TmpContour
				' New objects are left unmeshed here; RM_SetExternalContourData switches the
				' outline to -1.
				Obj.Main.Attribs.Meshed = 0
				Obj.Initialize()

				FirstArc = False

			Else
				' A curve that does not close the loop adds its end as the next vertex and widens
				' the extents.
				RobSegment = New RobotGeoSegmentLine
				RobSegments(UBound(RobSegments) - 1) = RobSegment
				ReDim Preserve RobSegments(0 To UBound(RobSegments) + 1)
				RobSegment.P1.Set(xEnd, yEnd, zEnd)
				Revit2Any.extendMinMax(xEnd, xMin, xMax)
				Revit2Any.extendMinMax(yEnd, yMin, yMax)
				Revit2Any.extendMinMax(zEnd, zMin, zMax)
				RobPointsNumber = RobPointsNumber + 1
			End If

		End While
		TmpContour = Nothing

		' The panel info starts with the passed ruid, and RM_SetExternalContourData replaces it
		' with the object's unique id; when LineCounter is 0 that method does nothing, so the ruid
		' stays as passed.
		If Not OpeningOnly Then
			Dim ImportInfo As New clRMPanelInfo()
			ImportInfo.Number = LineCounter
			ImportInfo.Ruid = MainObjRuid
			ImportInfo.Extents.Min = New System.Windows.Media.Media3D.Point3D(xMin, yMin, zMin)
			ImportInfo.Extents.Max = New System.Windows.Media.Media3D.Point3D(xMax, yMax, zMax)
			RM_SetExternalContourData(ImportInfo, Element)
			MainObjRuid = ImportInfo.Ruid
		End If

	End Sub

	''' <summary>
	''' Acts only when RMPanelInfo.Number is positive and names an existing Robot object. It then
	''' names, orients, types and labels that object, sets its mesh options and merges the panel
	''' extents into the module-wide box.
	''' </summary>
	Public Sub RM_SetExternalContourData(ByVal RMPanelInfo As clRMPanelInfo, ByVal Element As Autodesk.Revit.DB.Element)

		Dim strParam As String
		If (RMPanelInfo.Number > 0) Then
			Dim RMObject As RobotObjObject
			RMObject = CType(m_ObjServ.Get(RMPanelInfo.Number), RobotObjObject)
			If RMObject Is Nothing = False Then
				Dim MainObjRuid As Integer = RMObject.UniqueId

				'Setting the name of the object
                Dim revParam As Autodesk.Revit.DB.Parameter
                ' Naming requires a Robot COM version above 21.8; the Mark parameter is looked up
                ' by built-in enum first and by definition name as a fallback.
                If RobotCOMVersion.RM_COMVersion > 21.8 Then
					TheLogger.Trace("Mark")
                    revParam = TheRevitParameters.GetParameterByEnum(Element, Autodesk.Revit.DB.BuiltInParameter.ALL_MODEL_MARK)
					If revParam Is Nothing Then
						revParam = TheRevitParameters.GetParameterByDefinitionName(Element, "Mark")
					End If
					If revParam Is Nothing = False Then
						strParam = Trim(revParam.AsString())
                        If strParam <> "" Then
                            RMObject.NameTemplate = strParam
                        Else
                            ' A blank mark keeps any existing name template and sets "%s_%n" only
                            ' when none exists.
                            If RMObject.NameTemplate = "" Then
                                RMObject.NameTemplate = "%s_%n"
                            End If
                        End If
                    End If
				End If

				RMPanelInfo.Ruid = MainObjRuid

                RMObject.Main.Attribs.Meshed = -1

                Dim GlobDirX As Double
                Dim GlobDirY As Double

                ' For floors, local X follows the span direction: angle 0 gives (1, 0, 0) and an
                ' angle of pi/2 gives about (0, 1, 0). Walls point local X straight down.
                If TypeOf Element Is Autodesk.Revit.DB.Floor Then
                    Dim floor As Autodesk.Revit.DB.Floor = DirectCast(Element, Autodesk.Revit.DB.Floor)
                    Dim angle As Double = floor.SpanDirectionAngle
                    GlobDirX = Math.Cos(angle)
                    GlobDirY = Math.Sin(angle)
                    RMObject.Main.Attribs.SetDirX(IRobotObjLocalXDirDefinitionType.I_OLXDDT_CARTESIAN, GlobDirX, GlobDirY, 0)
                ElseIf TypeOf Element Is Autodesk.Revit.DB.Wall Then
                    RMObject.Main.Attribs.SetDirX(IRobotObjLocalXDirDefinitionType.I_OLXDDT_CARTESIAN, 0.0, 0.0, -1.0)
                End If

                ' The thickness is built from the module thickness fields and the element
                ' category; the same m_ThicknessName is set as the panel thickness label below.
                RM_CreateThickness(m_ThicknessName, m_Thickness, m_ThicknessMaterName, Element.Category)

                If TypeOf Element Is Autodesk.Revit.DB.Wall Then
                    Dim wall As Autodesk.Revit.DB.Wall = DirectCast(Element, Autodesk.Revit.DB.Wall)
                    If RevitUtlCommon.IsCurtainWall(wall) Then
                        ' From version 22.8, curtain walls get a calculation model named
                        ' "RevitCurtainWall", followed by the element name when that name isn't
                        ' blank.
                        If RobotCOMVersion.RM_COMVersion >= 22.8 Then
                            Dim calcsname As String = "RevitCurtainWall"
                            If Trim(Element.Name) <> "" Then
                                calcsname += " " + Element.Name
                            End If
                            CurtainWalls.AssignCurtainWallCalcModel(RMObject, calcsname)
                        End If
                    End If
                    If RobotCOMVersion.RM_COMVersion > 22.5 Then
                        RM_SetStructuralTypeWall(RMObject)
                    End If
                ElseIf TypeOf Element Is Autodesk.Revit.DB.Floor Then
                    If RobotCOMVersion.RM_COMVersion > 22.5 Then
                        RM_SetStructuralTypeSlab(RMObject)
                    End If
				End If

				' PartsCount is used as a condition, so any nonzero count sets the thickness label
				' on part 1.
				If RMObject.PartsCount Then
					RMObject.GetPart(CInt(1)).Attribs.SetLabel(IRobotLabelType.I_LT_PANEL_THICKNESS, m_ThicknessName)
				End If
				RMObject.Update()


				' The object is fetched again after Update, before mesh options are copied from
				' the element.
				If ProjectInfo.CanRetrieveMeshOptions(Element) Then
					RMObject = CType(m_ObjServ.Get(RMPanelInfo.Number), RobotObjObject)
					ProjectInfo.RetrieveRobotObjectMeshOptions(RMObject, Element)
				End If

				ProjectInfo.RetrieveRobotObjectLabels(RMObject, Element)

				'This is used for mesh generation
				'Max and min are calculated only for the panel object
				'Openings are not present to these values
				If Not m_IsStrExtentsSet Then
					' The first panel sets the module-wide box outright; later panels widen it
					' with both their min and max corners, so it spans every panel sent so far.
					m_IsStrExtentsSet = True
					m_xMinStrExtents = RMPanelInfo.Extents.Min.X
					m_xMaxStrExtents = RMPanelInfo.Extents.Max.X
					m_yMinStrExtents = RMPanelInfo.Extents.Min.Y
					m_yMaxStrExtents = RMPanelInfo.Extents.Max.Y
					m_zMinStrExtents = RMPanelInfo.Extents.Min.Z
					m_zMaxStrExtents = RMPanelInfo.Extents.Max.Z
				Else
                    Revit2Any.extendMinMax(RMPanelInfo.Extents.Min.X, m_xMinStrExtents, m_xMaxStrExtents)
                    Revit2Any.extendMinMax(RMPanelInfo.Extents.Min.Y, m_yMinStrExtents, m_yMaxStrExtents)
                    Revit2Any.extendMinMax(RMPanelInfo.Extents.Min.Z, m_zMinStrExtents, m_zMaxStrExtents)
                    Revit2Any.extendMinMax(RMPanelInfo.Extents.Max.X, m_xMinStrExtents, m_xMaxStrExtents)
                    Revit2Any.extendMinMax(RMPanelInfo.Extents.Max.Y, m_yMinStrExtents, m_yMaxStrExtents)
                    Revit2Any.extendMinMax(RMPanelInfo.Extents.Max.Z, m_zMinStrExtents, m_zMaxStrExtents)
                End If

				'When process is running on entire project, set the Revit parameters
				If TheFilter.NoFilter Or TheSendOptions.Selection = clSendOptions.SelectionEnum.EntireProject Then
					' ID parameters are written back to the element only when no filter is active
					' or the entire project is sent.
					TheRevitParameters.SetIDParameters(Element, RMPanelInfo.Number, MainObjRuid)
				End If
			End If
		End If
	End Sub

    ''' <summary>
    ''' Returns 0 until a panel has set the module-wide box; otherwise it divides the box diagonal
    ''' by MESH_SIZE_DIV and snaps the result to a round size.
    ''' </summary>
    Public Function RM_GetMeshElementSize() As Double
        Dim retVal As Double = 0.0
		If m_IsStrExtentsSet Then
			Dim xL As Double = m_xMaxStrExtents - m_xMinStrExtents
			Dim yL As Double = m_yMaxStrExtents - m_yMinStrExtents
            Dim zL As Double = m_zMaxStrExtents - m_zMinStrExtents
            Dim size As Double = Math.Sqrt(xL * xL + yL * yL + zL * zL) / MESH_SIZE_DIV
			' Sizes under 0.05, and sizes that pass every test, are returned unrounded. For
			' example, a raw size of 0.3 becomes 0.2 and a raw 3 becomes 2.
			If Not (size < 0.05) Then
                If size < 0.15 Then
                    size = 0.1
                ElseIf size < 0.4 Then
                    size = 0.2
                ElseIf size < 0.85 Then
                    size = 0.5
                ElseIf size < 1.5 Then
                    size = 1
                ElseIf size < 4 Then
                    size = 2
                ElseIf size < 8.5 Then
                    size = 5
                ElseIf size < 15 Then
                    size = 10
                ElseIf size < MESH_SIZE_DIV Then
                    size = 20
                ElseIf size < 85 Then
                    size = 50
                End If
            End If
            retVal = size
        End If
		Return retVal
	End Function



	''' <summary>
	''' Uses the family type name unless ProjectInfo supplies a non-blank "SUPPORT" node label for
	''' the instance, in which case the label is used.
	''' </summary>
	Public Function GetSupportName(ByVal FamilyInstance As Autodesk.Revit.DB.FamilyInstance) As String
		Dim SupportName As String
		SupportName = FamilyInstance.Symbol.Name

		Dim SupTypeLabel As String = ProjectInfo.GetRobotNodeLabelName(FamilyInstance, "SUPPORT")
		If Trim(SupTypeLabel) <> "" Then
			SupportName = SupTypeLabel
		End If

		Return SupportName
	End Function

End Module
