' Turns a Revit framing instance's offset from its analytical axis into Robot bar data, and also
' gives normalized z positions for walls and floors. AddBarOffset gets the transform into the
' Robot bar frame from Gamma, then OffsetsRST2RSA pairs section centroids with curve ends and asks
' NearestCardinalPoint to snap each end to one of nine section points. It keeps that point only
' when both ends agree. GetBarOffsetLabelName encodes the cardinal point and rounded offsets in a
' label name, then creates, fills and stores the label. The module fields label and OffsetData
' hold that label between creation and storing.
Option Compare Text

Imports Autodesk.Revit.DB
Imports RobotOM
Imports System.IO
Imports REX.Common.Geometry
Imports REX.Common.Revit.Geometry
Imports REX.Common.Structure

Module Offsets
    Private Enum ElementLevel
        Top
        Structural
        Bottom
    End Enum

    Const R2R_OffsetLabelPrefix As String = "RSTOffset"
    Const R2R_PhysicalOffsetLabelPrefix As String = "RSTPhOffset"
    Const R2R_PanelPhysicalOffsetLabelPrefix As String = "RSTPhOffset"

    Const R2R_OffsetLabelLoc As String = "Loc"
    Const R2R_OffsetLabelRel As String = "Rel"

    ''' <summary>
    ''' Set by GetBarOffsetLabelName to a newly created label, or to Nothing when none is created
    ''' for a non-empty name. It is read again there to decide whether to fill and store it.
    ''' </summary>
    Dim label As RobotOM.RobotLabel = Nothing
    Dim OffsetData As RobotOM.RobotBarOffsetData = Nothing

    Public Sub AddBarOffset(
            RobotBar As RobotOM.RobotBar, FamilyInstance As Autodesk.Revit.DB.FamilyInstance,
            applyAnalyticalOffset_ As Boolean, applyPhysicalPosition As Boolean)
        Dim transBarCS_to_RSA As Transform = Nothing
        ' An existing offset label on the bar is never replaced. With one already present, only
        ' the physical position can still be written.
        Dim addApplyAnalyticalOffset As Boolean = applyAnalyticalOffset_ And Not RobotBar.HasLabel(RobotOM.IRobotLabelType.I_LT_BAR_OFFSET)

        If Not addApplyAnalyticalOffset And Not applyPhysicalPosition Then
            Exit Sub
        End If

        Dim rotationAngle As Double = 0

        ' Without a transform into the bar frame, neither offset can be expressed, so the method
        ' returns with nothing written.
        Gamma.RotationRST2RSA(FamilyInstance, rotationAngle, transBarCS_to_RSA)

        If transBarCS_to_RSA Is Nothing Then
            Exit Sub
        End If

        Dim v1RsaOffset As XYZ = Nothing
        Dim v2RsaOffset As XYZ = Nothing
        Dim v1RsaAbsolute As XYZ = Nothing
        Dim v2RsaAbsolute As XYZ = Nothing
        Dim cardinalPoint As RobotOM.IRobotBarOffsetAutoPosition = Nothing

        ' All outputs are computed once and shared by the label branch and the physical-position
        ' branch.
        OffsetsRST2RSA(FamilyInstance, transBarCS_to_RSA, v1RsaOffset, v2RsaOffset, v1RsaAbsolute, v2RsaAbsolute, cardinalPoint)


        If addApplyAnalyticalOffset Then
            If Not RobotBar.HasLabel(RobotOM.IRobotLabelType.I_LT_BAR_OFFSET) Then
                ' An empty name means zero rounded offsets with no cardinal point, or a failed
                ' label creation, so the bar is left without a label.
                Dim newLabelName As String = GetBarOffsetLabelName(FamilyInstance, v1RsaOffset, v2RsaOffset, cardinalPoint, RobotOM.IRobotLabelType.I_LT_BAR_OFFSET)

                If newLabelName <> "" Then
                    RobotBar.SetLabel(RobotOM.IRobotLabelType.I_LT_BAR_OFFSET, newLabelName)
                End If
            End If
        End If

        If applyPhysicalPosition Then
            Dim m As New MemoryStream
            Dim w As New BinaryWriter(m)

            ' Layout: Int32 version 1, then start X,Y,Z and end X,Y,Z as doubles, then the
            ' cardinal point as Int32. That is 4+48+4 = 56 bytes, which becomes 76 Base64
            ' characters. A reader must use the same order.
            Dim version As Integer = 1
            Dim cardinalPointInt As Integer = CInt(cardinalPoint)

            w.Write(version)
            w.Write(v1RsaAbsolute.X)
            w.Write(v1RsaAbsolute.Y)
            w.Write(v1RsaAbsolute.Z)
            w.Write(v2RsaAbsolute.X)
            w.Write(v2RsaAbsolute.Y)
            w.Write(v2RsaAbsolute.Z)
            w.Write(cardinalPointInt)

            Dim s As String = Convert.ToBase64String(m.ToArray)

            TheRobotParameters.SetParameter(RobotBar.UniqueId, "BarPhysicalPosition", s)

        End If

    End Sub

    Public Sub OffsetsRST2RSA(
            familyInstance As Autodesk.Revit.DB.FamilyInstance,
            transWCS2RobotBarCS As Autodesk.Revit.DB.Transform,
            ByRef v1RsaOffset As XYZ, ByRef v2RsaOffset As XYZ,
            ByRef v1RsaAbsolute As XYZ, ByRef v2RsaAbsolute As XYZ,
            ByRef cardinalPoint As RobotOM.IRobotBarOffsetAutoPosition)
        ' 0 means no cardinal point. It stays 0 unless both ends snap to the same point.
        cardinalPoint = 0

        ' The analytical ends are the ends of the instance's curve.
        Dim axis As Curve = RevitUtlCommon.GetFamilyInstanceCurveFromLocation(familyInstance)
        Dim am1 As XYZ = axis.GetEndPoint(0), am2 As XYZ = axis.GetEndPoint(1)

        Dim analyser As New REXAnalyseElement(TheRevitCommandData)
        Dim cog1 As XYZ, cog2 As XYZ
        Dim profile1Index As Integer = 0
        Dim profile2Index As Integer = 1

        ' If the geometry centre cannot be found, both centroids fall back to copies of the curve
        ' ends, so the axis-to-centroid offsets become zero.
        Try
            analyser.GetGeometryCenter(familyInstance, ViewDetailLevel.Medium, True, cog1, cog2)
        Catch ex As Exception
            cog1 = Nothing
            cog2 = Nothing
        End Try
        If (cog1 Is Nothing) Or (cog2 Is Nothing) Then
            cog1 = New XYZ() + am1
            cog2 = New XYZ() + am2
        End If
        ' Pairs each centroid with its nearer curve end by comparing total distances. For ends
        ' (0,0,0) and (10,0,0) with centroids (10,0,1) and (0,0,1), the direct sum is about 20.1
        ' and the crossed sum is 2, so they swap. The profile indices swap too, so each end keeps
        ' the section profile of its own centroid.
        If (cog1.DistanceTo(am1) + cog2.DistanceTo(am2)) > (cog1.DistanceTo(am2) + cog2.DistanceTo(am1)) Then
            Dim temp As XYZ
            temp = cog1
            cog1 = cog2
            cog2 = temp

            Dim tempInt As Integer = profile1Index
            profile1Index = profile2Index
            profile2Index = tempInt
        End If
        ' Absolute centroid positions in Robot coordinates feed only the physical-position
        ' parameter.
        v1RsaAbsolute = clTransform.Instance.PointRST2RSA(cog1)
        v2RsaAbsolute = clTransform.Instance.PointRST2RSA(cog2)

        Dim v1RstOffset As XYZ = cog1 - am1
        Dim v2RstOffset As XYZ = cog2 - am2

        Dim cardinalPoint1OffsetRobotBarCS As XYZ = New XYZ()
        Dim cardinalPoint2OffsetRobotBarCS As XYZ = New XYZ()

        cardinalPoint = REX.DRevit2Robot.Offsets.NearestCardinalPoint(analyser, familyInstance,
                                                                  transWCS2RobotBarCS.OfPoint(cog1), transWCS2RobotBarCS.OfPoint(cog2), profile1Index, profile2Index,
                                                                  transWCS2RobotBarCS.OfPoint(am1), transWCS2RobotBarCS.OfPoint(am2), transWCS2RobotBarCS, cardinalPoint1OffsetRobotBarCS, cardinalPoint2OffsetRobotBarCS)

        ' Adding the cardinal point's offset from the centroid gives, in the bar frame, the vector
        ' from the axis end to the chosen cardinal point. Its along-bar X component comes only
        ' from the centroid offset, because the cardinal offset has X = 0.
        v1RsaOffset = clTransform.Instance.VectorRST2RSA(transWCS2RobotBarCS.OfVector(v1RstOffset) + cardinalPoint1OffsetRobotBarCS)
        v2RsaOffset = clTransform.Instance.VectorRST2RSA(transWCS2RobotBarCS.OfVector(v2RstOffset) + cardinalPoint2OffsetRobotBarCS)

    End Sub

    ''' <summary>
    ''' Resolves both ends separately. If they disagree, it returns 0 and clears both cardinal
    ''' offsets, so the final offsets fall back to axis-to-centroid vectors.
    ''' </summary>
    Private Function NearestCardinalPoint(
          analyzer As REXAnalyseElement,
          familyInstance As Autodesk.Revit.DB.FamilyInstance,
          cog1RobotBarCS As XYZ, cog2RobotBarCS As XYZ, profile1Index As Integer, profile2Index As Integer,
          am1RobotBarCS As XYZ, am2RobotBarCS As XYZ,
                    transWCS2RobotBarCS As Autodesk.Revit.DB.Transform,
          ByRef cardinalPoint1OffsetRobotBarCS As XYZ,
          ByRef cardinalPoint2OffsetRobotBarCS As XYZ) As RobotOM.IRobotBarOffsetAutoPosition
        Dim cardinalPoint1 As RobotOM.IRobotBarOffsetAutoPosition = NearestCardinalPoint(analyzer, familyInstance, profile1Index, cog1RobotBarCS, am1RobotBarCS, transWCS2RobotBarCS, cardinalPoint1OffsetRobotBarCS)
        Dim cardinalPoint2 As RobotOM.IRobotBarOffsetAutoPosition = NearestCardinalPoint(analyzer, familyInstance, profile2Index, cog2RobotBarCS, am2RobotBarCS, transWCS2RobotBarCS, cardinalPoint2OffsetRobotBarCS)

        If (cardinalPoint1 = cardinalPoint2) Then
            NearestCardinalPoint = cardinalPoint1
        Else
            NearestCardinalPoint = 0
            cardinalPoint1OffsetRobotBarCS = New XYZ()
            cardinalPoint2OffsetRobotBarCS = New XYZ()
        End If
    End Function

    ''' <summary>
    ''' Returns 0 and a zero offset whenever the profile data is missing or empty, or an exception
    ''' is raised before a point is chosen.
    ''' </summary>
    Private Function NearestCardinalPoint(
          analyzer As REXAnalyseElement,
          familyInstance As Autodesk.Revit.DB.FamilyInstance,
          profileIndex As Integer,
          cogRobotBarCS As XYZ, amRobotBarCS As XYZ,
          transWCS2RobotBarCS As Autodesk.Revit.DB.Transform,
          ByRef cardinalPointOffsetRobotBarCS As XYZ) As RobotOM.IRobotBarOffsetAutoPosition
        NearestCardinalPoint = 0
        cardinalPointOffsetRobotBarCS = New XYZ()

        Try
            ' Index = row*3 + column, with rows bottom/middle/top and columns left/middle/right.
            ' This order must match allCardinalPointsBarCS, so index 4 is the centre.
            Dim allowedPos() As RobotOM.IRobotBarOffsetAutoPosition = {
                RobotOM.IRobotBarOffsetAutoPosition.I_BOAP_BOTTOM_LEFT,
                RobotOM.IRobotBarOffsetAutoPosition.I_BOAP_BOTTOM_MIDDLE,
                RobotOM.IRobotBarOffsetAutoPosition.I_BOAP_BOTTOM_RIGHT,
                RobotOM.IRobotBarOffsetAutoPosition.I_BOAP_MIDDLE_LEFT,
                RobotOM.IRobotBarOffsetAutoPosition.I_BOAP_CENTER,
                RobotOM.IRobotBarOffsetAutoPosition.I_BOAP_MIDDLE_RIGHT,
                RobotOM.IRobotBarOffsetAutoPosition.I_BOAP_TOP_LEFT,
                RobotOM.IRobotBarOffsetAutoPosition.I_BOAP_TOP_MIDDLE,
                RobotOM.IRobotBarOffsetAutoPosition.I_BOAP_TOP_RIGHT}

            Dim sectionProfiles() As REXCompoundSectionProfile = analyzer.GetProfiles(familyInstance)

            If sectionProfiles Is Nothing Then
                Exit Function
            End If
            ' Needs at least two compound profiles, each with a profile, even though only the one
            ' at profileIndex is read below.
            If sectionProfiles.Count < 2 OrElse sectionProfiles(0).Profiles.Count < 1 OrElse sectionProfiles(1).Profiles.Count < 1 Then
                Exit Function
            End If
            ' Starts inverted, so the first point sets both corners. With no points, Min stays
            ' greater than Max, which the check after the loop detects.
            Dim bounds As New BoundingBoxUV(1E+20, 1E+20, -1E+20, -1E+20)
            For Each pt In sectionProfiles(profileIndex).Profiles(0).Shape.Points
                Dim pt_Global As Autodesk.SMX.Core.REXxyz = Autodesk.SMX.Core.REXGeometry.TransformSinglePt2Global(pt, sectionProfiles(profileIndex).Transform)
                ' The bar frame's Y and Z span the section plane and become U and V. X runs along
                ' the bar and is dropped.
                Dim ptBarCS As XYZ = transWCS2RobotBarCS.OfPoint(New XYZ(pt_Global.x, pt_Global.y, pt_Global.z))
                UpdateBoundingBox(bounds, ptBarCS.Y, ptBarCS.Z)
            Next
            If bounds.Min.U > bounds.Max.U Then
                Exit Function
            End If
            Dim am_BarCS As New UV(amRobotBarCS.Y, amRobotBarCS.Z)
            Dim cog_BarCS As UV = New UV(cogRobotBarCS.Y, cogRobotBarCS.Z)
            ' The margin box moves each edge toward the centroid by 1/(1+3), a quarter of its
            ' distance. With U bounds -0.2..0.2 and centroid U 0, the margin is -0.15..0.15.
            Dim ROffsets As Double = 3.0#
            Dim closestPoint As Integer = -1
            Dim allCardinalPointsBarCS As New List(Of UV)
            allCardinalPointsBarCS.Add(bounds.Min)
            ' Middle rows and columns use the centroid's coordinates, not the box midpoints, so
            ' "middle" means the centroid line.
            allCardinalPointsBarCS.Add(New UV(cog_BarCS.U, bounds.Min.V))
            allCardinalPointsBarCS.Add(New UV(bounds.Max.U, bounds.Min.V))
            allCardinalPointsBarCS.Add(New UV(bounds.Min.U, cog_BarCS.V))
            allCardinalPointsBarCS.Add(New UV(cog_BarCS.U, cog_BarCS.V))
            allCardinalPointsBarCS.Add(New UV(bounds.Max.U, cog_BarCS.V))
            allCardinalPointsBarCS.Add(New UV(bounds.Min.U, bounds.Max.V))
            allCardinalPointsBarCS.Add(New UV(cog_BarCS.U, bounds.Max.V))
            allCardinalPointsBarCS.Add(bounds.Max)
            Dim bounds_Margin As New BoundingBoxUV(bounds.Min.U + (cog_BarCS.U - bounds.Min.U) / (1 + ROffsets),
                                                   bounds.Min.V + (cog_BarCS.V - bounds.Min.V) / (1 + ROffsets),
                                                   bounds.Max.U + (cog_BarCS.U - bounds.Max.U) / (1 + ROffsets),
                                                   bounds.Max.V + (cog_BarCS.V - bounds.Max.V) / (1 + ROffsets))

            ' An axis point inside the margin box in both U and V is taken as the centre without
            ' measuring distances.
            If bounds_Margin.Min.U <= am_BarCS.U And am_BarCS.U <= bounds_Margin.Max.U And
                bounds_Margin.Min.V <= am_BarCS.V And am_BarCS.V <= bounds_Margin.Max.V Then
                closestPoint = 4
            Else
                Dim distancesPoints As New List(Of Double)
                For Each ptBarCS As UV In allCardinalPointsBarCS
                    distancesPoints.Add(ptBarCS.DistanceTo(am_BarCS))
                Next

                Dim closestDistance As Double = 1E+20

                ' Strict "<" keeps the lowest index on ties.
                For i = 0 To 8
                    If distancesPoints(i) < closestDistance Then
                        closestPoint = i
                        closestDistance = distancesPoints(i)
                    End If
                Next
            End If
            NearestCardinalPoint = allowedPos(closestPoint)
            ' The offset runs from the centroid to the chosen point and is placed as (0, U, V) in
            ' the bar frame.
            Dim uvOffset As UV = allCardinalPointsBarCS(closestPoint) - cog_BarCS
            cardinalPointOffsetRobotBarCS = New XYZ(0, uvOffset.U, uvOffset.V)
        Catch ex As Exception
            ' The exception is logged and not rethrown. Outputs keep whatever they held when it
            ' occurred, which is 0 and a zero offset if the failure came before a point was
            ' chosen.
            TheLogger.Log(ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' BoundingBoxUV is a reference type, so assigning Min and Max here updates the caller's box.
    ''' </summary>
    Private Sub UpdateBoundingBox(box As Autodesk.Revit.DB.BoundingBoxUV, u As Double, v As Double)
        box.Min = New UV(Math.Min(box.Min.U, u), Math.Min(box.Min.V, v))
        box.Max = New UV(Math.Max(box.Max.U, u), Math.Max(box.Max.V, v))
    End Sub


    ''' <summary>
    ''' Gets the name from the private overload. When m_LabServ.IsAvailable reports false, it
    ''' creates a label, sets local-frame start and end offsets and the cardinal position, and
    ''' stores it. Otherwise it returns the name without creating or storing anything.
    ''' </summary>
    Public Function GetBarOffsetLabelName(
            FamilyInstance As Autodesk.Revit.DB.FamilyInstance,
      startOffset As XYZ, endOffset As XYZ,
      cardinalPoint As RobotOM.IRobotBarOffsetAutoPosition,
      labelType As IRobotLabelType) As String

        GetBarOffsetLabelName = GetBarOffsetLabelName(startOffset, endOffset, cardinalPoint, labelType)

        If GetBarOffsetLabelName <> "" Then
            If Not m_LabServ.IsAvailable(labelType, GetBarOffsetLabelName) Then
                label = m_LabServ.Create(labelType, GetBarOffsetLabelName)
                ' A failed creation clears the name, so the caller sets no label.
                If label Is Nothing Then
                    GetBarOffsetLabelName = ""
                End If
            Else
                label = Nothing
            End If
            If label IsNot Nothing Then
                OffsetData = label.Data
                If OffsetData IsNot Nothing Then
                    OffsetData.CoordinateSystem = IRobotGeoCoordinateSystem.I_GCS_LOCAL
                    OffsetData.Start.UX = startOffset.X
                    OffsetData.Start.UY = startOffset.Y
                    OffsetData.Start.UZ = startOffset.Z
                    OffsetData.End.UX = endOffset.X
                    OffsetData.End.UY = endOffset.Y
                    OffsetData.End.UZ = endOffset.Z
                    OffsetData.Position = cardinalPoint
                Else
                    ' Without offset data the label cannot be filled, so the name is cleared and
                    ' the label is not stored.
                    GetBarOffsetLabelName = ""
                End If
            End If
        End If

        ' Storing happens only after the data has been filled, and only for a label created in
        ' this call.
        If GetBarOffsetLabelName <> "" Then
            If label IsNot Nothing Then
                m_LabServ.Store(label)
            End If
        End If
    End Function

    ''' <summary>
    ''' The name is the prefix, a two-letter cardinal code, and the start offsets scaled by 1000 and
    ''' rounded to whole numbers. End offsets are added only when they differ from the start. For
    ''' BOTTOM_MIDDLE with both ends (0,0,-0.15), the name is "RSTOffset B0 0;0;-150".
    ''' </summary>
    Private Function GetBarOffsetLabelName(
      startOffset As XYZ, endOffset As XYZ,
      cardinalPoint As RobotOM.IRobotBarOffsetAutoPosition,
      labelType As IRobotLabelType) As Object
        GetBarOffsetLabelName = ""

        GetBarOffsetLabelName = R2R_OffsetLabelPrefix + " "
        Select Case cardinalPoint
            Case RobotOM.IRobotBarOffsetAutoPosition.I_BOAP_CENTER : GetBarOffsetLabelName += "00"
            Case RobotOM.IRobotBarOffsetAutoPosition.I_BOAP_BOTTOM_MIDDLE : GetBarOffsetLabelName += "B0"
            Case RobotOM.IRobotBarOffsetAutoPosition.I_BOAP_TOP_MIDDLE : GetBarOffsetLabelName += "T0"
            Case RobotOM.IRobotBarOffsetAutoPosition.I_BOAP_MIDDLE_LEFT : GetBarOffsetLabelName += "0L"
            Case RobotOM.IRobotBarOffsetAutoPosition.I_BOAP_BOTTOM_LEFT : GetBarOffsetLabelName += "BL"
            Case RobotOM.IRobotBarOffsetAutoPosition.I_BOAP_TOP_LEFT : GetBarOffsetLabelName += "TL"
            Case RobotOM.IRobotBarOffsetAutoPosition.I_BOAP_MIDDLE_RIGHT : GetBarOffsetLabelName += "0R"
            Case RobotOM.IRobotBarOffsetAutoPosition.I_BOAP_BOTTOM_RIGHT : GetBarOffsetLabelName += "BR"
            Case RobotOM.IRobotBarOffsetAutoPosition.I_BOAP_TOP_RIGHT : GetBarOffsetLabelName += "TR"
            ' Position 0 and any unlisted value add no code, leaving "RSTOffset " with its
            ' trailing space.
            Case Else
        End Select

        Dim start_RobotOM As String = String.Format(" {0:F0};{1:F0};{2:F0}",
                                          startOffset.X * 1000.0, startOffset.Y * 1000.0, startOffset.Z * 1000.0)
        Dim end_RobotOM As String = String.Format(" {0:F0};{1:F0};{2:F0}",
                                      endOffset.X * 1000.0, endOffset.Y * 1000.0, endOffset.Z * 1000.0)
        ' Comparison is on the rounded strings, so offsets below 0.0005 in every component count
        ' as zero.
        Dim zero_RobotOM As String = String.Format(" {0:F0};{1:F0};{2:F0}", 0, 0, 0)

        If (start_RobotOM <> zero_RobotOM) Or (end_RobotOM <> zero_RobotOM) Then
            GetBarOffsetLabelName += start_RobotOM
            If end_RobotOM <> start_RobotOM Then
                GetBarOffsetLabelName += end_RobotOM
            End If
        Else
            ' Zero offsets plus no cardinal point give an empty name for bar-offset labels, which
            ' callers treat as "no label". A set cardinal point keeps a name such as "RSTOffset
            ' B0".
            If (cardinalPoint = 0) And (labelType = RobotOM.IRobotLabelType.I_LT_BAR_OFFSET) Then
                GetBarOffsetLabelName = ""
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns a normalized thickness range of -1 to +1. The analytical plane zAM comes from the
    ''' wall's key reference: interior finish face gives -1, exterior finish face gives +1, and core
    ''' centreline or any other value gives 0.
    ''' </summary>
    Public Sub GetWallZOffset(
      wall As Wall, curvesAM As CurveArray,
      ByRef zMin As Double, ByRef zMax As Double, ByRef zAM As Double)
        zMin = -1.0#
        zAM = +0.0#
        zMax = +1.0#
        If True Then
            Dim param As Parameter = wall.Parameter(BuiltInParameter.WALL_KEY_REF_PARAM)
            If param IsNot Nothing Then
                Select Case param.AsInteger()
                    Case ElementId.InvalidElementId.Value
                        zAM = +0.0#
                    Case WallLocationLine.CoreCenterline
                        'Default
                    Case WallLocationLine.FinishFaceInterior
                        zAM = zMin
                    Case WallLocationLine.FinishFaceExterior
                        zAM = zMax
                    Case Else
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' The same normalized range for floors, with the analytical plane defaulting to the top (+1).
    ''' </summary>
    Public Sub GetFloorZOffset(
      floor As Autodesk.Revit.DB.Floor, curvesAM As Autodesk.Revit.DB.CurveArray,
      ByRef zMin As Double, ByRef zMax As Double, ByRef zAM As Double)
        zMin = -1.0#
        zAM = +1.0#
        zMax = +1.0#
        If True Then
            Dim param As Parameter = floor.Parameter(BuiltInParameter.FLOOR_HEIGHTABOVELEVEL_PARAM)
            If param IsNot Nothing Then
                ' The parameter's element id value is matched against the ElementLevel ordinals: 0
                ' gives +1 (top), 1 gives 0 (structural), 2 gives -1 (bottom). Other values keep
                ' +1.
                Select Case param.AsElementId.Value
                    Case ElementId.InvalidElementId.Value
                    Case ElementLevel.Top
                        zAM = +1.0#
                    Case ElementLevel.Structural
                        zAM = 0.0
                    Case ElementLevel.Bottom
                        zAM = -1.0#
                    Case Else
                End Select
            End If
        End If
    End Sub

End Module
