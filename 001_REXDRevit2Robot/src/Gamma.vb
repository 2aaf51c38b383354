' Turns the rotation (gamma) of Robot bars into cross-section rotation of Revit family instances,
' and supplies the angle and geometry helpers this needs. RobotBarGamma2FamilyInstance reads the
' instance's current rotation through RotationRST2RSA. It adds the bar's own Gamma to the section
' label's gamma, which the RobotSectionGamma overload chain (bar, label server, label, section
' data) supplies. It then applies the difference either to the cross-section rotation parameter or
' by rotating the element's location. The SetGammaOfCreatedNew wrappers run this over newly
' created columns, framing, or both. Angles are in degrees, normalized to (-180, 180] and rounded
' to a thousandth of a degree on every Deg2Rad/Rad2Deg conversion.
Imports REX.ContentGenerator.Families
Imports REX.Geometry

Module Gamma

    ''' <summary>
    ''' Tolerance in radians for EqualAngles, roughly 0.57 degrees.
    ''' </summary>
    Public Const GAMMA_EPS As Double = 0.01

    ''' <summary>
    ''' Fetches both end nodes from the shared m_NodServ; a bar whose start node lies higher than
    ''' its end node counts as upside down, and equal heights do not.
    ''' </summary>
    Public Function IsRSAcolumnUpsideDown(ByVal robotBar As RobotOM.RobotBar) As Boolean

        Dim ptStart(3) As Double
        Dim ptEnd(3) As Double

        Dim node1 As RobotOM.RobotNode = m_NodServ.Get(robotBar.StartNode)
        Dim node2 As RobotOM.RobotNode = m_NodServ.Get(robotBar.EndNode)

        Return node1.Z > node2.Z

    End Function

    ''' <summary>
    ''' Brings the instance's cross-section rotation to the bar's gamma plus its section gamma,
    ''' changing nothing when they already differ by no more than 0.1 degree.
    ''' </summary>
    Public Sub RobotBarGamma2FamilyInstance(ByVal RobotBar As RobotOM.RobotBar, ByVal FamilyInstance As Autodesk.Revit.DB.FamilyInstance)

        Dim rotationRST As Double
        Dim rotationRSA As Double

        Dim transWCS2RobotBarCS As Autodesk.Revit.DB.Transform

        ' rotationRST starts at 0 and stays 0 when RotationRST2RSA exits early for an instance
        ' without a curve, so the whole target angle is then applied.
        RotationRST2RSA(FamilyInstance, rotationRST, transWCS2RobotBarCS)
        rotationRSA = RobotSectionGamma(RobotBar)

        ' Target angle in degrees, e.g. bar Gamma 30 with a section gamma of 15 gives 45.
        Dim newRotationRST As Double = RobotBar.Gamma + rotationRSA

        ' An upside-down column has its local axis reversed, so the same gamma must be applied
        ' with the opposite sign, e.g. 45 becomes -45.
        If FamilyInstance.StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column And
            IsRSAcolumnUpsideDown(RobotBar) Then newRotationRST = -newRotationRST

        NormalizeDegAngleToMinusPlus180(newRotationRST)
        ' Example: target 45, current 10 gives Deg2Rad(35), about 0.611 rad; the sign of the
        ' difference drives both the parameter change and the location rotation below.
        Dim delta As Double = Deg2Rad(newRotationRST - rotationRST)
        ' Threshold of 0.1 degree in radians, about 0.00175, below which no change is written.
        Dim eps As Double = 0.1 * Math.PI / 180
        Dim rotationParam As Autodesk.Revit.DB.Parameter
        Dim rotationParamValue As Double
        Dim rotationLine As Autodesk.Revit.DB.Line

        If Math.Abs(delta) > eps Then
            rotationParam = TheRevitParameters.GetParameterByEnum(FamilyInstance, Autodesk.Revit.DB.BuiltInParameter.STRUCTURAL_BEND_DIR_ANGLE, "Cross-Section Rotation")
            If rotationParam IsNot Nothing Then 'Rotation parameter named 'Cross-Section Rotation'
                rotationParamValue = rotationParam.AsDouble
                If Not rotationParam.IsReadOnly Then
                    ' The parameter is lowered by delta, so the stored rotation runs opposite to
                    ' the Robot-side angle; the element is then recorded as updated.
                    rotationParam.Set(rotationParamValue - delta)
                    RevitUtlCommon.InsertUpdatedElement(FamilyInstance)
                End If
            Else   'Element location rotation
                If TypeOf FamilyInstance.Location Is Autodesk.Revit.DB.LocationCurve Then
                    Dim loc As Autodesk.Revit.DB.LocationCurve = FamilyInstance.Location
                    ' A curve whose ends nearly coincide gives no usable axis, so a vertical line
                    ' through the start point is used instead.
                    If loc.Curve.GetEndPoint(0).DistanceTo(loc.Curve.GetEndPoint(1)) < eps Then
                        rotationLine = Autodesk.Revit.DB.Line.CreateBound(loc.Curve.GetEndPoint(0), loc.Curve.GetEndPoint(0) + New Autodesk.Revit.DB.XYZ(0, 0, 1))
                    Else
                        ' If Revit rejects the bound line between the two ends, the vertical axis
                        ' through the start point is the fallback.
                        Try
                            rotationLine = Autodesk.Revit.DB.Line.CreateBound(loc.Curve.GetEndPoint(0), loc.Curve.GetEndPoint(1))
                        Catch ex As Exception
                            rotationLine = Autodesk.Revit.DB.Line.CreateBound(loc.Curve.GetEndPoint(0), loc.Curve.GetEndPoint(0) + New Autodesk.Revit.DB.XYZ(0, 0, 1))
                        End Try
                    End If
                ElseIf TypeOf FamilyInstance.Location Is Autodesk.Revit.DB.LocationPoint Then
                    Dim loc As Autodesk.Revit.DB.LocationPoint = DirectCast(FamilyInstance.Location, Autodesk.Revit.DB.LocationPoint)
                    rotationLine = Autodesk.Revit.DB.Line.CreateBound(loc.Point, loc.Point + New Autodesk.Revit.DB.XYZ(0, 0, 1))
                End If

                ' For a location that is neither a curve nor a point, rotationLine stays Nothing
                ' and the element is not rotated.
                If rotationLine IsNot Nothing Then
                    FamilyInstance.Location.Rotate(rotationLine, delta)
                    RevitUtlCommon.InsertUpdatedElement(FamilyInstance)
                End If
            End If
        End If

    End Sub

    '''<summary>
    '''  Makes transform from GCS to RST for family instance regarding structural type of element
    '''</summary>
    '''<remarks>BasisX vector of transform is ONLY NOT TRANSFORMED and retains his original direction!</remarks>
    Public Sub RotationRST2RSA(ByVal familyInstance As Autodesk.Revit.DB.FamilyInstance, ByRef rotation As Double, ByRef transWCS2RobotBarCS As Autodesk.Revit.DB.Transform)

        ' Builds the bar frame of the instance: X runs from the curve's start to its end, Z comes
        ' from the instance transform and is made perpendicular to X, and Y = Z x X. It returns
        ' the frame's inverse and the signed rotation in degrees of Z about X. Any exception
        ' yields rotation 0 and a Nothing transform.
        Try
            Dim transWCS2ELCS As Autodesk.Revit.DB.Transform = familyInstance.GetTransform()
            Dim transELCS2WCS As Autodesk.Revit.DB.Transform = transWCS2ELCS.Inverse

            Dim _handFlipped As Boolean = False
            ' The bar axis runs along the instance's curve; an instance placed by a point has none.
            Dim axis As Autodesk.Revit.DB.Curve = RevitUtlCommon.GetFamilyInstanceCurveFromLocation(familyInstance)
            ' An instance without a location curve gets no axis, and the sub then leaves both
            ' ByRef outputs as the caller passed them.
            Dim basisX As Autodesk.Revit.DB.XYZ = If(axis Is Nothing, Nothing, (axis.GetEndPoint(1) - axis.GetEndPoint(0)).Normalize())
            Dim basisZ As Autodesk.Revit.DB.XYZ

            If basisX Is Nothing Then Exit Sub

            Dim plAxisX As Autodesk.Revit.DB.XYZ = basisX

            ' Columns take the instance's BasisY as their section Z, beams and braces take BasisZ,
            ' and every other structural type takes BasisY.
            Select Case familyInstance.StructuralType
                Case Autodesk.Revit.DB.Structure.StructuralType.Column
                    basisZ = transWCS2ELCS.BasisY
                Case Autodesk.Revit.DB.Structure.StructuralType.Beam
                    basisZ = transWCS2ELCS.BasisZ
                Case Autodesk.Revit.DB.Structure.StructuralType.Brace
                    basisZ = transWCS2ELCS.BasisZ
                Case Else
                    basisZ = transWCS2ELCS.BasisY.Normalize
            End Select


            Dim transRSA2WCS As Autodesk.Revit.DB.Transform = transWCS2ELCS
            ' Removes the component of Z along the bar axis, e.g. axis (1,0,0) with Z (0.1,0,1)
            ' leaves (0,0,1).
            basisZ = (basisZ - basisX.DotProduct(basisZ) * basisX).Normalize()
            transRSA2WCS.BasisX = plAxisX
            transRSA2WCS.BasisZ = basisZ
            ' Z x X keeps the frame right-handed, e.g. Z (0,0,1) and X (1,0,0) give Y (0,1,0).
            transRSA2WCS.BasisY = transRSA2WCS.BasisZ.CrossProduct(transRSA2WCS.BasisX)
            transWCS2RobotBarCS = transRSA2WCS.Inverse 'robotbar csys is rsa csys

            'Compute rotation angle between Z axis of Revit and Z axis of family instance in a Revit model
            If _handFlipped Then
                rotation = Rad2Deg(Math.Atan2(basisZ.Y, basisZ.X)) 'Z axis in RSA
                If familyInstance.Mirrored Then
                    rotation = rotation - 180
                Else
                    rotation = rotation + 180
                End If

            Else
                'not hand flip
                Dim basisZ_ As Autodesk.Revit.DB.XYZ
                ' Reference Z is global Z projected onto the plane normal to the bar axis; for a
                ' vertical axis this is the zero vector.
                basisZ_ = Autodesk.Revit.DB.XYZ.BasisZ - plAxisX.DotProduct(Autodesk.Revit.DB.XYZ.BasisZ) * plAxisX

                ' Signed angle from the reference Z to the section Z, measured about the bar axis.
                ' For a beam along X with section Z (0,1,0): the cross product is (-1,0,0), its
                ' dot with X is -1, the dot term is 0, so the rotation is -90. With a zero
                ' reference, both Atan2 arguments are 0 and the result is 0.
                rotation = Rad2Deg(Math.Atan2(basisZ_.CrossProduct(basisZ).DotProduct(plAxisX), basisZ.DotProduct(basisZ_)))

            End If

            'Add rotation angle for symmetric sections to compliance
            Dim famType As REXFamilyType = TheRVTFamilyConverter.GetFamily(familyInstance, ECategoryType.Section)
            ' Sections whose family description carries an angle have it added, so the reported
            ' rotation includes that built-in section angle.
            If famType IsNot Nothing AndAlso TypeOf famType.Description Is REXSectionParamDescription Then
                Dim symAngle As Double = Rad2Deg(DirectCast(famType.Description, REXSectionParamDescription).Angle)
                rotation += symAngle
                If _handFlipped AndAlso familyInstance.Mirrored Then rotation -= 2 * symAngle
            End If

            ' Final rotation lies in (-180, 180], e.g. 190 becomes -170.
            NormalizeDegAngleToMinusPlus180(rotation)

        Catch ex As Exception
            ' On any failure the caller gets no rotation and no transform;
            ' RobotBarGamma2FamilyInstance then treats the current rotation as 0.
            rotation = 0
            transWCS2RobotBarCS = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Writes the negated bar gamma (plus GammaPlus) into a rotation parameter of the instance. Any
    ''' runtime error jumps to PlanB and skips the remaining steps.
    ''' </summary>
    Public Sub RobotBarGamma2FamilyInstance_Old(ByVal RobotBar As RobotOM.RobotBar, ByVal FamilyInstance As Autodesk.Revit.DB.FamilyInstance, Optional ByVal GammaPlus As Double = 0, Optional ByVal NewElement As Boolean = False)

        Dim GammaDaVinci As Double
        GammaDaVinci = 0
        Dim Ang As Double = Deg2Rad(RobotBar.Gamma + GammaDaVinci + GammaPlus)


        ' Existing mirrored instances are offset by half a turn; new elements are not.
        If (Not NewElement) And FamilyInstance.Mirrored Then
            Ang = Ang - Math.PI
        End If

        Dim Param As Autodesk.Revit.DB.Parameter
        ' Parameter lookup order: the built-in bend direction angle, then a parameter named
        ' "Angle", then an angle-typed parameter matched by name.
        Param = TheRevitParameters.GetParameterByEnum(FamilyInstance, Autodesk.Revit.DB.BuiltInParameter.STRUCTURAL_BEND_DIR_ANGLE, "Cross-Section Rotation")
        Dim ParAng As Boolean = False
        If Param Is Nothing Then
            Param = TheRevitParameters.GetParameterByDefinitionName(FamilyInstance, "Angle")
        Else
            ParAng = True
        End If

        If Param Is Nothing Then
            Param = TheRevitParameters.GetParameterByTypeAngle(FamilyInstance, "Cross-Section Rotation")
        End If

        On Error GoTo PlanB
        If Param IsNot Nothing Then
            ' Writes only when the stored value differs by more than GAMMA_EPS modulo a full turn,
            ' which avoids needless element updates.
            If Not EqualAngles(Param.AsDouble, -Ang) Then
                If Not Param.IsReadOnly Then
                    Param.Set(-Ang)
                    RevitUtlCommon.InsertUpdatedElement(FamilyInstance)
                End If
            End If

            ' When the built-in parameter was used, any separate "Angle" parameter is reset to 0
            ' so the rotation is not counted twice.
            If ParAng Then
                Dim Param1 As Autodesk.Revit.DB.Parameter
                Param1 = TheRevitParameters.GetParameterByDefinitionName(FamilyInstance, "Angle")
                If Param1 IsNot Nothing Then
                    If Not EqualAngles(Param1.AsDouble, 0) Then
                        Param1.Set(0)
                        RevitUtlCommon.InsertUpdatedElement(FamilyInstance)
                    End If
                End If
            End If
        Else
            If IsVerticalBar(RobotBar) Then
                Ang = Ang - 3 * Math.PI / 2
            Else
                If (Materials.GetRevitMaterialType(FamilyInstance) = 2) Or
                   (Materials.GetRevitMaterialType(FamilyInstance) = 5) Then Ang = Ang + Math.PI / 2
            End If

            If (Not NewElement) Or (Math.Abs(Ang) > 0.1) Then
                Dim Loc As Autodesk.Revit.DB.Location
                Loc = FamilyInstance.Location
                If Loc IsNot Nothing AndAlso TypeOf Loc Is Autodesk.Revit.DB.LocationPoint Then

                    Dim LocPoint As Autodesk.Revit.DB.LocationPoint = Loc
                    Dim origBeam As Autodesk.Revit.DB.XYZ = New Autodesk.Revit.DB.XYZ(0, 0, 0)
                    Dim dirBeam As Autodesk.Revit.DB.XYZ = New Autodesk.Revit.DB.XYZ(0, 0, 0)

                    Dim NodeStart As Integer = RobotBar.Start.Node
                    Dim NodeEnd As Integer = RobotBar.End.Node

                    Dim ptStart(3) As Double
                    Dim ptEnd(3) As Double

                End If

            End If

        End If
PlanB:

    End Sub

    Public Function RobotSectionGamma(ByVal RobotBar As RobotOM.RobotBar) As Double
        Dim r As Double

        ' Any failure in the label lookup leaves the result at 0.
        On Error Resume Next

        r = 0

        ' Section gamma is read only when the Robot COM version exceeds 21.8; otherwise 0 is
        ' returned. Bars without a section label also give 0.
        If RobotCOMVersion.RM_COMVersion > 21.8 Then
            If RobotBar.HasLabel(RobotOM.IRobotLabelType.I_LT_BAR_SECTION) <> 0 Then
                Dim rbSecLab As RobotOM.RobotLabel = RobotBar.GetLabel(RobotOM.IRobotLabelType.I_LT_BAR_SECTION)
                r = RobotSectionGamma(rbSecLab)
            End If
        End If

        Return r

    End Function

    ''' <summary>
    ''' Looks up a section label by name and returns its gamma; a missing label gives 0.
    ''' </summary>
    Public Function RobotSectionGamma(ByVal LabServ As RobotOM.RobotLabelServer, ByVal LabName As String) As Double
        Dim r As Double
        Dim pLab As RobotOM.RobotLabel

        On Error Resume Next

        r = 0

        If RobotCOMVersion.RM_COMVersion > 21.8 Then
            pLab = Nothing
            pLab = LabServ.Get(RobotOM.IRobotLabelType.I_LT_BAR_SECTION, LabName)
            r = RobotSectionGamma(pLab)
        End If

        Return r

    End Function

    Public Function RobotSectionGamma(ByVal pLabel As RobotOM.RobotLabel) As Double

        ' With On Error Resume Next, unreadable label data passes Nothing down, where the read
        ' fails and 0 is returned.
        On Error Resume Next

        Dim r As Double
        Dim pBSDat As RobotOM.RobotBarSectionData
        pBSDat = pLabel.Data

        r = RobotSectionGamma(pBSDat)
        Return r

    End Function

    Public Function RobotSectionGamma(ByVal LabData As RobotOM.RobotBarSectionData) As Double

        Dim r As Double
        On Error Resume Next
        r = 0
        ' The section's gamma rotation value as stored in the label data; 0 stays if the read
        ' fails.
        r = LabData.GetValue(RobotOM.IRobotBarSectionDataValue.IRBSD_ROTATION_G)

        Dim typ As Integer
        typ = LabData.Type

        Return r

    End Function


    ''' <summary>
    ''' Applies bar gamma only to the new elements that are structural columns.
    ''' </summary>
    Public Sub SetGammaOfCreatedNewColumns(ByVal _NewBarsToRefineAfterAdd As Dictionary(Of Integer, Autodesk.Revit.DB.ElementId), ByVal vRobotBar() As RobotOM.RobotBar)

        SetGammaOfCreatedNewElements(True, False, _NewBarsToRefineAfterAdd, vRobotBar)

    End Sub

    ''' <summary>
    ''' Applies bar gamma only to the new elements that are structural framing.
    ''' </summary>
    Public Sub SetGammaOfCreatedNewFraming(ByVal _NewBarsToRefineAfterAdd As Dictionary(Of Integer, Autodesk.Revit.DB.ElementId), ByVal vRobotBar() As RobotOM.RobotBar)

        SetGammaOfCreatedNewElements(False, True, _NewBarsToRefineAfterAdd, vRobotBar)

    End Sub

    ''' <summary>
    ''' Applies bar gamma to new columns and framing alike.
    ''' </summary>
    Public Sub SetGammaOfCreatedNewElements(ByVal _NewBarsToRefineAfterAdd As Dictionary(Of Integer, Autodesk.Revit.DB.ElementId), ByVal vRobotBar() As RobotOM.RobotBar)

        SetGammaOfCreatedNewElements(True, True, _NewBarsToRefineAfterAdd, vRobotBar)

    End Sub

    ''' <summary>
    ''' Keys of the dictionary index into vRobotBar; values are the ids of the Revit instances
    ''' created for those bars. Each element passes the column test first, then the framing test, so
    ''' a column is never processed twice. The progress stage text is set per element, and
    ''' ProgressStep is called only when a category test fails.
    ''' </summary>
    Private Sub SetGammaOfCreatedNewElements(ByVal setColumns As Boolean, ByVal setFraming As Boolean, ByVal _NewBarsToRefineAfterAdd As Dictionary(Of Integer, Autodesk.Revit.DB.ElementId), ByVal vRobotBar() As RobotOM.RobotBar)

        Dim nCrelem As Integer = _NewBarsToRefineAfterAdd.Keys.Count
        Dim ne As Integer = 0
        Progress.ProgressSteps = nCrelem

        Dim setted As Boolean
        For Each k As Integer In _NewBarsToRefineAfterAdd.Keys
            Dim RobotBar As RobotOM.RobotBar
            RobotBar = vRobotBar(k)
            Dim addedFamilyInstance As Autodesk.Revit.DB.FamilyInstance
            addedFamilyInstance = RevitUtl.TheRevitDocument.GetElement(_NewBarsToRefineAfterAdd.Item(k))

            ne = ne + 1
            Progress.SetProgressStage(My.Resources.Resources.R2R_ProgUpdateCreatedElem + ":  " + "(" + My.Resources.Resources.R2R_BarNumber + " " + Trim(Format(RobotBar.Number, "")) + "). " + My.Resources.Resources.R2R_Item + " " + Trim(Format(ne, "")) + "/" + Trim(Format(nCrelem, "")), 0, False)

            setted = False
            If setColumns Then
                If IsRevitCategory(addedFamilyInstance.Category, CategoryIdStructuralColumns) Then
                    RobotBarGamma2FamilyInstance(RobotBar, addedFamilyInstance)
                    setted = True
                Else
                    Progress.ProgressStep()
                End If
            End If

            If Not setted And setFraming Then
                If IsRevitCategory(addedFamilyInstance.Category, CategoryIdStructuralFraming) Then
                    RobotBarGamma2FamilyInstance(RobotBar, addedFamilyInstance)
                Else
                    Progress.ProgressStep()
                End If
            End If

        Next

        Progress.SetProgressStageEmpty()

    End Sub

    Public Function IsVerticalBar(ByVal xStart As Double, ByVal xEnd As Double, ByVal yStart As Double,
              ByVal yEnd As Double, ByVal zStart As Double, ByVal zEnd As Double) As Boolean

        Dim r As Boolean
        r = False

        ' Vertical when the plan offset |dx|+|dy| is under a thousandth of the bar length, e.g. dx
        ' 0.0005, dy 0, dz 1 gives 0.0005 < 0.001. A zero-length bar gives 0 < 0 and is not
        ' vertical.
        If Math.Abs(xStart - xEnd) + Math.Abs(yStart - yEnd) < 0.001 * Math.Sqrt(
         (xStart - xEnd) * (xStart - xEnd) + (yStart - yEnd) * (yStart - yEnd) +
         (zStart - zEnd) * (zStart - zEnd)) Then
            r = True
        End If

        Return r

    End Function

    ''' <summary>
    ''' Returns False when either end node is missing from m_NodServ.
    ''' </summary>
    Public Function IsVerticalBar(ByVal RobotBar As RobotOM.RobotBar) As Boolean

        Dim r As Boolean
        r = False

        Dim nodeStart As RobotOM.RobotNode
        Dim nodeEnd As RobotOM.RobotNode
        Dim startNodeNumber As Integer = RobotBar.Start.Node
        Dim endNodeNumber As Integer = RobotBar.End.Node

        Dim ptStart(3) As Double
        Dim ptEnd(3) As Double

        If m_NodServ.Exist(startNodeNumber) And m_NodServ.Exist(endNodeNumber) Then
            nodeStart = m_NodServ.Get(startNodeNumber)
            ' Node coordinates are passed through clTransform before the vertical test, so
            ' verticality is judged in the converted coordinates.
            clTransform.Instance.PointRSA2RST(nodeStart.X, nodeStart.Y, nodeStart.Z, ptStart(0), ptStart(1), ptStart(2))

            nodeEnd = m_NodServ.Get(endNodeNumber)
            clTransform.Instance.PointRSA2RST(nodeEnd.X, nodeEnd.Y, nodeEnd.Z, ptEnd(0), ptEnd(1), ptEnd(2))

            r = IsVerticalBar(ptStart(0), ptEnd(0), ptStart(1), ptEnd(1), ptStart(2), ptEnd(2))
        End If

        Return r

    End Function

    Public Sub NormalizeDegAngle(ByRef angle As Double)

        Dim t As Integer

        ' Rounds to the nearest 0.001 degree, e.g. 12.34567 becomes floor(12346.17)/1000 = 12.346.
        ' CInt throws for angles beyond about 2.1 million degrees.
        t = CInt(Math.Floor(angle * 1000 + 0.5))
        angle = t
        angle = angle / 1000

    End Sub

    '''<summary> 
    '''  Normalizes an angle in degrees to the range (-180, 180]
    ''' </summary>
    Public Sub NormalizeDegAngleToMinusPlus180(ByRef angle As Double)
        ' Subtracting whole turns puts the angle in [0, 360); values above 180 then move down,
        ' e.g. -190 becomes 170 and -180 becomes 180.
        angle = angle - Math.Floor(angle / 360) * 360
        If (angle > 180) Then angle = angle - 360
    End Sub


    Public Function Deg2Rad(ByVal angle As Double) As Double

        ' The degree value is rounded to 0.001 before conversion, so results are consistent with
        ' Rad2Deg.
        NormalizeDegAngle(angle)
        Deg2Rad = angle * Math.PI / 180.0#

    End Function

    Public Function Rad2Deg(ByVal angle As Double) As Double

        Rad2Deg = angle * 180.0# / Math.PI
        NormalizeDegAngle(Rad2Deg)

    End Function

    ''' <summary>
    ''' Angles in radians count as equal when their difference is within GAMMA_EPS after removing
    ''' whole turns.
    ''' </summary>
    Public Function EqualAngles(ByVal angle1 As Double, ByVal angle2 As Double) As Boolean

        Dim delta As Double

        delta = Math.Abs(angle1 - angle2)
        ' Removes whole turns from the difference and may end slightly negative. Example: a
        ' difference of 6.2782 gives -0.005, within tolerance, so the result is True. A difference
        ' of 6.3 goes to 0.0168, then to -6.266, so the result is False.
        While delta > GAMMA_EPS
            delta = delta - 6.28318530717958
        End While

        EqualAngles = False

        If Math.Abs(delta) <= GAMMA_EPS Then EqualAngles = True

    End Function


    Public Function IsGamma180(ByVal angle As Double) As Boolean
        ' Degree inputs are compared in radians, so 540 or -180 also count as 180.
        IsGamma180 = EqualAngles(Deg2Rad(angle), Deg2Rad(180))
    End Function
    Public Function IsGamma90(ByVal angle As Double) As Boolean
        IsGamma90 = EqualAngles(Deg2Rad(angle), Deg2Rad(90))
    End Function
    Public Function IsGamma270(ByVal angle As Double) As Boolean
        IsGamma270 = EqualAngles(Deg2Rad(angle), Deg2Rad(270))
    End Function

    Public Sub GetMullionLCS(ByVal Mullion As Autodesk.Revit.DB.Mullion, ByRef line As Autodesk.Revit.DB.Curve, _
     ByRef DirZ As Autodesk.Revit.DB.XYZ)

        ' On failure the outputs keep the values the caller passed in.
        On Error Resume Next

        Dim Element As Autodesk.Revit.DB.FamilyInstance
        Element = Mullion
        line = Mullion.LocationCurve
        DirZ = Element.FacingOrientation

    End Sub

    ''' <summary>
    ''' Returns the angle of DirZ against a reference direction. It returns Nothing when the line or
    ''' DirZ is missing.
    ''' </summary>
    Public Function CalcDirZGamma(ByVal line As Autodesk.Revit.DB.Curve, ByVal DirZ As Autodesk.Revit.DB.XYZ, ByVal isVertical As Boolean)

        On Error Resume Next

        If Not (line Is Nothing) And Not (DirZ Is Nothing) Then
            Dim RBCT_Geom As New clRBCT_Geom
            Dim vx(3), vz(3) As Double
            Dim vy As Object
            Dim vvv As Object

            vz(0) = DirZ.X : vz(1) = DirZ.Y : vz(2) = DirZ.Z

            ' For vertical members the reference is global X, and DirZ is flattened to plan by
            ' dropping its Z component.
            If isVertical Then
                vx(0) = 1 : vx(1) = 0 : vx(2) = 0
                vz(2) = 0
                CalcDirZGamma = RBCT_Geom.GetAngleByVectors(vx, vz)

            Else
                Dim PointA(3), PointB(3), PointC(3) As Double

                PointA(0) = line.GetEndPoint(0).X : PointA(1) = line.GetEndPoint(0).Y : PointA(2) = line.GetEndPoint(0).Z
                PointB(0) = line.GetEndPoint(1).X : PointB(1) = line.GetEndPoint(1).Y : PointB(2) = line.GetEndPoint(1).Z
                vx(0) = 0 : vx(1) = 0 : vx(2) = 1
                PointC(0) = PointA(0) + vx(0) : PointC(1) = PointA(1) + vx(1) : PointC(2) = PointA(2) + vx(2)
                Dim vz_(3) As Double
                ' For other members the reference is built from the unit line direction and global
                ' Z through two vector products. The sign flip that follows sets its orientation
                ' before the angle to DirZ is taken.
                RBCT_Geom.InitVect(vz_, PointB(0) - PointA(0), PointB(1) - PointA(1), PointB(2) - PointA(2))
                RBCT_Geom.Unit_vector(vz_)

                vy = RBCT_Geom.Prod_vect(vz_, vx)
                RBCT_Geom.Unit_vector(vy)

                vvv = RBCT_Geom.Prod_vect(vz_, vy)
                vx(0) = -vvv(0) : vx(1) = -vvv(1) : vx(2) = -vvv(2)

                CalcDirZGamma = RBCT_Geom.GetAngleByVectors(vx, vz)
            End If
        End If

        Return CalcDirZGamma

    End Function
End Module
