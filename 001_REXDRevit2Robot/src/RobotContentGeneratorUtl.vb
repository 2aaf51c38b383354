Imports REX.ContentGenerator.Families

''' <summary>
''' Conversions in both directions between Robot bar section data and Content Generator family
''' parameters. RSA2CG_ functions read from Robot and CG2RSA_ functions write to it.
''' </summary>
Module RobotContentGeneratorUtl

    ''' <summary>
    ''' Gets significant ROBOT material from SectionDataLabel as CG EMaterial
    ''' </summary>
    Function RSA2CG_MaterialType(ByVal LabelData As RobotOM.RobotBarSectionData) As EMaterial
        ' Nothing on an enum gives the enum's default value. Each branch below assigns a named
        ' member, so that default is never returned.
        Dim function_return As EMaterial = Nothing

        ' Concrete is tested before the shape type, so a concrete label is always Concrete
        ' whatever its shape. Every other label outside the wood shapes is Steel.
        If (LabelData.IsConcrete) Then
            ' A concrete label is decided from IsConcrete alone, and ShapeType is not read on this
            ' path.
            function_return = EMaterial.Concrete
        Else

            ' ShapeType is read only for labels that IsConcrete reports as not concrete.
            Select Case (LabelData.ShapeType)
                ' Wood rectangle, double rectangle and circle are all reported as Steel_I. The
                ' write path uses that value to choose WOOD_RECT, WOOD_DRECT and WOOD_CIRC again.
                Case RobotOM.IRobotBarSectionShapeType.I_BSST_WOOD_RECT, RobotOM.IRobotBarSectionShapeType.I_BSST_WOOD_DRECT, RobotOM.IRobotBarSectionShapeType.I_BSST_WOOD_CIRC
                    ' Steel_I is the value paired with the wood shape types in this module.
                    ' RSA2CG_PRS sets it for the same three shapes, and CG2RSA_PRS accepts it only
                    ' for Rectangle, CircularSolid and RectangleTimber.
                    function_return = EMaterial.Steel_I
                Case Else
                    ' Every other non-concrete shape, including UPN, HEA, HEB, tubes and all user
                    ' shapes, maps to Steel.
                    function_return = EMaterial.Steel
            End Select
        End If

        Return function_return
    End Function

    ''' <summary>
    ''' Read material data from Robot 
    ''' </summary>
    Function RSA2CG_Material(
        ByVal MaterialData As RobotOM.RobotMaterialData,
        ByVal CG_Material As EMaterial,
        ByRef CG_ParamMaterial As REXFamilyType_Material
    ) As Boolean
        ' Any exception while reading MaterialData returns False. Fields copied before the failure
        ' stay on CG_ParamMaterial, so a False result can leave it partly filled.
        Dim function_return As Boolean = True

        ' The Try covers every property read, so a failure on any MaterialData getter ends the
        ' copy at that point.
        Try

            ' Members are written through the ByRef parameter, so the caller sees them in its own
            ' variable whether the family type is a class or a structure.
            With CG_ParamMaterial
                ' TypeName and NAME both take the Robot material name, so the family type is named
                ' after the material.
                .TypeName = MaterialData.Name
                ' NAME inside Parameters repeats the value given to TypeName. Keep the two in step
                ' if the naming rule changes.
                .Parameters.NAME = MaterialData.Name

                ' The characteristics below are copied one to one with no unit conversion or
                ' validation. Family values therefore keep Robot's units, and zero or negative
                ' values pass through unchanged.
                .Parameters.Characteristics.E = MaterialData.E
                .Parameters.Characteristics.DAMPCOEF = MaterialData.DumpCoef
                .Parameters.Characteristics.KIRCHOFF = MaterialData.Kirchoff
                .Parameters.Characteristics.LX = MaterialData.LX
                .Parameters.Characteristics.NU = MaterialData.NU
                .Parameters.Characteristics.RE = MaterialData.RE
                .Parameters.Characteristics.RO = MaterialData.RO
                ' No characteristic depends on another, so the order of these assignments does not
                ' matter except for where an exception stops the copy.
                .Parameters.Characteristics.CS = MaterialData.CS
                .Parameters.Characteristics.RT = MaterialData.RT
                .Parameters.Characteristics.GMEAN = MaterialData.GMean
                .Parameters.Characteristics.RE_AXCOMP = MaterialData.RE_AxCompr
                .Parameters.Characteristics.RE_AXTENS = MaterialData.RE_AxTens
                .Parameters.Characteristics.RE_BENDING = MaterialData.RE_Bending
                .Parameters.Characteristics.RE_SHEAR = MaterialData.RE_Shear
                .Parameters.Characteristics.RE_TRCOMPR = MaterialData.RE_TrCompr
                .Parameters.Characteristics.RE_TRTENS = MaterialData.RE_TrTens
            End With

        Catch ex As Exception
            ' The exception is swallowed without logging, so the caller learns of the failure only
            ' through the False result.
            function_return = False
        End Try

        ' True means every listed field was copied.
        Return function_return
    End Function

    ''' <summary>
    ''' Reads a Robot bar section, or a cable label when IsCable is True, into CG_ParamSection.
    ''' Returns True only for shape types with a branch below, and then names the result SymbolName.
    ''' </summary>
    Function RSA2CG_PRS(ByVal SymbolName As String,
                        ByVal LabelData As RobotOM.RobotBarSectionData,
                        ByVal IsCable As Boolean,
                        ByVal pLabeCable As RobotOM.RobotLabel,
                        ByRef CG_ParamSection As REXFamilyType_ParamSection
                        ) As Boolean

        ' DimsEnd is filled only by GetTapered for concrete labels. Other shapes take their end
        ' dimensions from the second nonstandard record instead.
        Dim DimsEnd As Double
        ' Only the Select branches and the cable path set this to True. A shape type with no Case,
        ' or a Case that assigns nothing, keeps False and so skips the TypeName assignment at the
        ' end.
        Dim function_return As Boolean = False

        ' Holds the Robot shape type as an Integer so the Select below can compare it with the
        ' enum members. It is assigned only on the non-cable route.
        Dim RBS_ShapeType As Integer = 0
        ' Only the RECT and USER_RECT case reads this flag. For every other shape, concrete
        ' included, the value is computed but has no effect.
        Dim FilledRect As Boolean = False
        ' One flag serves both the concrete and the non-concrete route. Each Case below decides
        ' for itself whether to honour it, and several column and solid shapes ignore it.
        Dim Tapered As Boolean = False

        ' On the cable path LabelData is never read here. The section comes from pLabeCable alone.
        If (IsCable = False) Then
            ' IsConcrete is read once and reused, so the Material assignment and the choice of
            ' tapering rule below both rest on the same answer.
            Dim isConcrete As Boolean = LabelData.IsConcrete
            Sections.IsRMSectionInvertedT(LabelData)
            ' This is queried for every non-cable label, concrete labels included, although only
            ' the steel rectangle case reads the result.
            FilledRect = Sections.IsRMSectionFilledRect(LabelData)
            ' Concrete and non-concrete labels detect tapering by different rules. Concrete asks
            ' GetTapered on the concrete data, and every other label counts its nonstandard
            ' records.
            If (isConcrete = True) Then
                ' The concrete data object is fetched once here only for the tapering query. The
                ' Cases below read LabelData.Concrete again for each value.
                Dim m As RobotOM.RobotBarSectionConcreteData = LabelData.Concrete
                If (Not m Is Nothing) Then
                    ' GetTapered returns the flag and fills DimsEnd by reference with the end
                    ' value of BEAM_H. The beam branches below always copy the end width from the
                    ' start, so concrete tapering is carried in height only. If Concrete is
                    ' Nothing, Tapered stays False and DimsEnd stays 0.
                    Tapered = m.GetTapered(DimsEnd)
                End If
                ' Material is set here for concrete and in the wood branches only. Steel shapes
                ' keep whatever Material the caller set.
                CG_ParamSection.Material = EMaterial.Concrete
            Else
                ' Steel and timber tapering is detected only by exactly two nonstandard records.
                ' One record, or any other count, is read as a prismatic section.
                If (LabelData.NonstdCount = 2) Then
                    ' The tapered branches of the nonstandard writers in CG2RSA_PRS create records
                    ' 0 and 1, and this count test is what recognises them on the way back.
                    Tapered = True
                End If
            End If
            ' ShapeType stays 0 for cables, but the Select below is skipped for them anyway.
            RBS_ShapeType = LabelData.ShapeType
        End If

        ' Tested again because a cable's data comes from pLabeCable, a separate object, so the
        ' shape Select has nothing to read for it.
        If (IsCable = False) Then
            ' This is not initialised here. Each Case that calls GetNonstd first assigns it from
            ' FindNonstd(0), and tapered branches reassign it from FindNonstd(1) before reading
            ' the end values.
            Dim NonStdCount As Integer
            ' The Cases fall into two groups. CONCR_ shapes read LabelData.Concrete.GetValue, and
            ' all other shapes read nonstandard records through FindNonstd and GetNonstd.
            Select Case RBS_ShapeType

                ' Column shapes ignore Tapered and are always read as prismatic. The flag computed
                ' above is used only by beam shapes and nonstandard shapes.
                Case RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_C
                    ' CircularSolid is shared with ROND, USER_CIRC_FILLED and WOOD_CIRC. The
                    ' Material value set earlier in this function is what sends this one back to
                    ' the concrete column on write.
                    CG_ParamSection.Parameters.SectionType = ESectionType.CircularSolid
                    CG_ParamSection.Parameters.Tapered = False
                    ' COL_DE is the only value read. CG2RSA_PRS writes family d back to COL_DE for
                    ' a concrete CircularSolid, so the diameter survives the round trip.
                    CG_ParamSection.Parameters.Dimensions.d = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_DE)
                    function_return = True

                Case RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_CH
                    ' Only the diameter is carried. CG2RSA_PRS writes SemiCircle back only when
                    ' Material is Concrete, which this function has already set.
                    CG_ParamSection.Parameters.SectionType = ESectionType.SemiCircle
                    CG_ParamSection.Parameters.Tapered = False
                    CG_ParamSection.Parameters.Dimensions.d = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_DE)
                    function_return = True

                Case RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_CQ
                    ' Follows the same single-diameter pattern as the semicircle column, but with
                    ' the QuarterCircle family type.
                    CG_ParamSection.Parameters.SectionType = ESectionType.QuarterCircle
                    CG_ParamSection.Parameters.Tapered = False
                    CG_ParamSection.Parameters.Dimensions.d = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_DE)
                    function_return = True

                Case RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_L
                    ' The family keeps the full height and width. The Robot COL_L1 and COL_H1
                    ' values are not stored as they are but are turned into leg thicknesses below.
                    CG_ParamSection.Parameters.SectionType = ESectionType.LAsymetric
                    CG_ParamSection.Parameters.Tapered = False
                    CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H)
                    CG_ParamSection.Parameters.Dimensions.b = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B)
                    ' tw and tf are derived as leg thicknesses. BEAM_B 500 and COL_L1 300 give tw
                    ' 200, and BEAM_H 600 and COL_H1 450 give tf 150. The LAsymetric write path
                    ' stores L1 = b - tw and H1 = h - tf, which is the inverse.
                    CG_ParamSection.Parameters.Dimensions.tw = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B) - LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_L1)
                    CG_ParamSection.Parameters.Dimensions.tf = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H) - LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_H1)
                    function_return = True

                Case RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_P
                    ' The concrete polygon reads only COL_DE into d. Its side count is not
                    ' carried, and the concrete Polygon writer always sets COL_N to 6.
                    CG_ParamSection.Parameters.SectionType = ESectionType.Polygon
                    CG_ParamSection.Parameters.Tapered = False
                    CG_ParamSection.Parameters.Dimensions.d = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_DE)
                    function_return = True

                Case RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_R
                    ' Column and beam rectangles both become Rectangle. On write, CG2RSA_PRS
                    ' chooses COL_R or BEAM_RECT from ElementType, not from this shape type.
                    CG_ParamSection.Parameters.SectionType = ESectionType.Rectangle
                    CG_ParamSection.Parameters.Tapered = False
                    CG_ParamSection.Parameters.Dimensions.b = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B)
                    CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H)
                    function_return = True

                Case RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_T
                    ' All six Robot values go into the family with no derivation. CG2RSA_PRS
                    ' writes the same six values back for a concrete TUpRolled when ElementType is
                    ' CrossSectionType_1dSymmXY.
                    CG_ParamSection.Parameters.SectionType = ESectionType.TUpRolled
                    CG_ParamSection.Parameters.Tapered = False
                    CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H)
                    CG_ParamSection.Parameters.Dimensions.b = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B)
                    CG_ParamSection.Parameters.Dimensions.h1 = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_H1)
                    CG_ParamSection.Parameters.Dimensions.l1 = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_L1)
                    CG_ParamSection.Parameters.Dimensions.h2 = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_H2)
                    CG_ParamSection.Parameters.Dimensions.l2 = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_L2)
                    function_return = True

                Case RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_Z
                    ' Read like the T column, with six values copied directly. CG2RSA_PRS writes
                    ' them back unchanged for a concrete ZfLike.
                    CG_ParamSection.Parameters.SectionType = ESectionType.ZfLike
                    CG_ParamSection.Parameters.Tapered = False
                    CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H)
                    CG_ParamSection.Parameters.Dimensions.b = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B)
                    CG_ParamSection.Parameters.Dimensions.h1 = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_H1)
                    CG_ParamSection.Parameters.Dimensions.l1 = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_L1)
                    CG_ParamSection.Parameters.Dimensions.h2 = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_H2)
                    CG_ParamSection.Parameters.Dimensions.l2 = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_L2)
                    function_return = True

                Case RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_BEAM
                    ' The plain concrete beam also maps to Rectangle. The concrete Rectangle
                    ' writer produces only BEAM_RECT or COL_R, so this shape type is not written
                    ' back as itself.
                    CG_ParamSection.Parameters.SectionType = ESectionType.Rectangle
                    ' Concrete beams taper in height only. The end h is DimsEnd and the end b
                    ' repeats the start BEAM_B.
                    If (Tapered = False) Then
                        CG_ParamSection.Parameters.Tapered = False
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H)
                        CG_ParamSection.Parameters.Dimensions.b = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B)
                    Else
                        CG_ParamSection.Parameters.Tapered = True
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H)
                        CG_ParamSection.Parameters.Dimensions.b = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B)
                        ' DimsEnd was filled by GetTapered before the Select. This branch
                        ' therefore depends on the isConcrete block running first, and DimsEnd is
                        ' 0 if GetTapered was never called.
                        CG_ParamSection.Parameters.DimensionsEnd.h = DimsEnd
                        CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B)
                    End If
                    function_return = True

                Case RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_RECT
                    ' This maps the same way as the plain concrete beam, and the height-only
                    ' tapering applies here too.
                    CG_ParamSection.Parameters.SectionType = ESectionType.Rectangle
                    If (Tapered = False) Then
                        CG_ParamSection.Parameters.Tapered = False
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H)
                        CG_ParamSection.Parameters.Dimensions.b = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B)
                    Else
                        CG_ParamSection.Parameters.Tapered = True
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H)
                        CG_ParamSection.Parameters.Dimensions.b = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B)
                        ' Example: BEAM_H 600, BEAM_B 300 and DimsEnd 900 give h 600, b 300, an
                        ' end h of 900 and an end b of 300.
                        CG_ParamSection.Parameters.DimensionsEnd.h = DimsEnd
                        CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B)
                    End If
                    function_return = True

                Case RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_T
                    ' The concrete T beam is read as TUP, while the concrete T column is read as
                    ' TUpRolled, so the family type records which Robot form it came from.
                    CG_ParamSection.Parameters.SectionType = ESectionType.TUP
                    If (Tapered = False) Then
                        CG_ParamSection.Parameters.Tapered = False
                        ' Family h is the web height below the flange, not the overall depth.
                        ' BEAM_H 600 and T_HF 150 give h 450. CG2RSA_PRS adds tf back when it
                        ' writes CONCR_BEAM_T.
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H) - LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_T_HF)
                        CG_ParamSection.Parameters.Dimensions.b = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_T_BF)
                        CG_ParamSection.Parameters.Dimensions.tf = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_T_HF)
                        CG_ParamSection.Parameters.Dimensions.tw = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B)
                    Else
                        CG_ParamSection.Parameters.Tapered = True
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H) - LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_T_HF)
                        CG_ParamSection.Parameters.Dimensions.b = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_T_BF)
                        CG_ParamSection.Parameters.Dimensions.tf = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_T_HF)
                        CG_ParamSection.Parameters.Dimensions.tw = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B)
                        ' The end web height subtracts the same flange depth as the start. With
                        ' BEAM_H 600, T_HF 150 and DimsEnd 800, h is 450 and DimensionsEnd.h is
                        ' 650.
                        CG_ParamSection.Parameters.DimensionsEnd.h = DimsEnd - LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_T_HF)
                        ' Only the height varies. Flange width, flange depth and web width at the
                        ' end repeat the start values.
                        CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_T_BF)
                        CG_ParamSection.Parameters.DimensionsEnd.tf = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_T_HF)
                        CG_ParamSection.Parameters.DimensionsEnd.tw = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B)
                    End If
                    function_return = True

                Case RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_I
                    CG_ParamSection.Parameters.SectionType = ESectionType.AnglesUnequalLegs
                    If (Tapered = False) Then
                        CG_ParamSection.Parameters.Tapered = False
                        ' Family h leaves out both flanges. BEAM_H 900, I_HF1 150 and I_HF2 100
                        ' give h 650. The web thickness tw comes from BEAM_B.
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H) - LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_HF1) - LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_HF2)
                        ' BF1 and BF2 feed b1 and b2. A concrete HSection written by CG2RSA_PRS
                        ' stores the same b in both, so it comes back here with b1 equal to b2.
                        CG_ParamSection.Parameters.Dimensions.b1 = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_BF1)
                        CG_ParamSection.Parameters.Dimensions.b2 = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_BF2)
                        CG_ParamSection.Parameters.Dimensions.tf1 = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_HF1)
                        CG_ParamSection.Parameters.Dimensions.tf2 = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_HF2)
                        CG_ParamSection.Parameters.Dimensions.tw = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B)
                    Else
                        CG_ParamSection.Parameters.Tapered = True
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H) - LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_HF1) - LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_HF2)
                        CG_ParamSection.Parameters.Dimensions.b1 = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_BF1)
                        CG_ParamSection.Parameters.Dimensions.b2 = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_BF2)
                        CG_ParamSection.Parameters.Dimensions.tf1 = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_HF1)
                        CG_ParamSection.Parameters.Dimensions.tf2 = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_HF2)
                        CG_ParamSection.Parameters.Dimensions.tw = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B)
                        ' Example: DimsEnd 1100, I_HF1 150 and I_HF2 100 give an end h of 850. The
                        ' concrete AnglesUnequalLegs writer adds the start flange depths back to
                        ' reach 1100.
                        CG_ParamSection.Parameters.DimensionsEnd.h = DimsEnd - LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_HF1) - LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_HF2)
                        CG_ParamSection.Parameters.DimensionsEnd.b1 = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_BF1)
                        CG_ParamSection.Parameters.DimensionsEnd.b2 = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_BF2)
                        CG_ParamSection.Parameters.DimensionsEnd.tf1 = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_HF1)
                        CG_ParamSection.Parameters.DimensionsEnd.tf2 = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_HF2)
                        CG_ParamSection.Parameters.DimensionsEnd.tw = LabelData.Concrete.GetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B)
                    End If
                    function_return = True

                ' The wood rectangle reads the same RECT_ keys as the steel rectangle, but the
                ' Material set at the end of this Case keeps it apart from the steel form on
                ' write.
                Case RobotOM.IRobotBarSectionShapeType.I_BSST_WOOD_RECT
                    ' NonStdCount holds the index returned by FindNonstd and is passed to
                    ' GetNonstd. Index 0 feeds Dimensions. For tapered sections, FindNonstd(1)
                    ' below selects the record that feeds DimensionsEnd.
                    NonStdCount = LabelData.FindNonstd(0)
                    CG_ParamSection.Parameters.SectionType = ESectionType.Rectangle
                    If (Tapered = False) Then
                        CG_ParamSection.Parameters.Tapered = False
                        ' Both b and h come from the record at index NonStdCount. When Tapered is
                        ' False, only this one record is read.
                        CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B)
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H)
                    Else
                        CG_ParamSection.Parameters.Tapered = True
                        CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B)
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H)

                        NonStdCount = LabelData.FindNonstd(1)
                        ' The end values come from the record found by FindNonstd(1), so h and b
                        ' can differ from the start.
                        CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B)
                        CG_ParamSection.Parameters.DimensionsEnd.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H)
                    End If
                    ' Wood shapes set Material to Steel_I, the same value RSA2CG_MaterialType
                    ' gives them. CG2RSA_PRS sends Steel_I back to the wood shape types.
                    CG_ParamSection.Material = EMaterial.Steel_I
                    function_return = True

                ' UPN is read as ChanellU, and steel ChanellU is written back as USER_C_SHAPE.
                Case RobotOM.IRobotBarSectionShapeType.I_BSST_UPN, RobotOM.IRobotBarSectionShapeType.I_BSST_USER_C_SHAPE
                    ' Both the rolled UPN and the user C shape read the C_ keys, so the family
                    ' keeps h, b, tw and tf whichever form was in Robot.
                    NonStdCount = LabelData.FindNonstd(0)
                    CG_ParamSection.Parameters.SectionType = ESectionType.ChanellU
                    If (Tapered = False) Then
                        CG_ParamSection.Parameters.Tapered = False
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_H)
                        CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_B)
                        CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_TW)
                        CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_TF)
                    Else
                        CG_ParamSection.Parameters.Tapered = True
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_H)
                        CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_B)
                        CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_TW)
                        CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_TF)

                        NonStdCount = LabelData.FindNonstd(1)
                        ' The end record is read with the same C_ key set as the start record.
                        CG_ParamSection.Parameters.DimensionsEnd.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_H)
                        CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_B)
                        CG_ParamSection.Parameters.DimensionsEnd.tw = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_TW)
                        CG_ParamSection.Parameters.DimensionsEnd.tf = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_TF)
                    End If
                    function_return = True

                ' HEA, HEB and user H shapes all read the I_ record values into HSection. A steel
                ' HSection is written back as USER_H_SHAPE, so a rolled HEA or HEB returns as a
                ' user shape.
                Case RobotOM.IRobotBarSectionShapeType.I_BSST_HEA, RobotOM.IRobotBarSectionShapeType.I_BSST_HEB, RobotOM.IRobotBarSectionShapeType.I_BSST_USER_H_SHAPE
                    ' The index is looked up before the tapering test because both the prismatic
                    ' and the tapered branch read record 0.
                    NonStdCount = LabelData.FindNonstd(0)
                    CG_ParamSection.Parameters.SectionType = ESectionType.HSection
                    If (Tapered = False) Then
                        CG_ParamSection.Parameters.Tapered = False
                        CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_B)
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_H)
                        CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TF)
                        CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TW)
                    Else
                        CG_ParamSection.Parameters.Tapered = True
                        CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_B)
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_H)
                        CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TF)
                        CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TW)

                        NonStdCount = LabelData.FindNonstd(1)
                        CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_B)
                        CG_ParamSection.Parameters.DimensionsEnd.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_H)
                        CG_ParamSection.Parameters.DimensionsEnd.tf = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TF)
                        CG_ParamSection.Parameters.DimensionsEnd.tw = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TW)
                    End If
                    function_return = True

                ' TRON is read as Pipe, and steel Pipe is written back as USER_TUBE.
                Case RobotOM.IRobotBarSectionShapeType.I_BSST_TRON, RobotOM.IRobotBarSectionShapeType.I_BSST_USER_TUBE
                    ' Pipe carries the outer diameter d and the wall t. The steel Pipe writer
                    ' stores them under TUBE_D and TUBE_T.
                    NonStdCount = LabelData.FindNonstd(0)
                    CG_ParamSection.Parameters.SectionType = ESectionType.Pipe
                    If (Tapered = False) Then
                        CG_ParamSection.Parameters.Tapered = False
                        CG_ParamSection.Parameters.Dimensions.d = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D)
                        CG_ParamSection.Parameters.Dimensions.t = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_T)
                    Else
                        CG_ParamSection.Parameters.Tapered = True
                        CG_ParamSection.Parameters.Dimensions.d = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D)
                        CG_ParamSection.Parameters.Dimensions.t = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_T)
                        NonStdCount = LabelData.FindNonstd(1)
                        CG_ParamSection.Parameters.DimensionsEnd.d = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D)
                        CG_ParamSection.Parameters.DimensionsEnd.t = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_T)
                    End If
                    function_return = True

                Case RobotOM.IRobotBarSectionShapeType.I_BSST_RECT, RobotOM.IRobotBarSectionShapeType.I_BSST_USER_RECT
                    ' The index is fetched before the filled-or-hollow choice because both forms
                    ' read the same record.
                    NonStdCount = LabelData.FindNonstd(0)

                    ' Filled and hollow rectangles share the RECT and USER_RECT shape types.
                    ' FilledRect chooses the family type, and only the hollow form reads RECT_T.
                    If (FilledRect = True) Then
                        ' A filled rectangle has no wall thickness, so RECT_T is not read in this
                        ' branch.
                        CG_ParamSection.Parameters.SectionType = ESectionType.Rectangle
                        If (Tapered = False) Then
                            CG_ParamSection.Parameters.Tapered = False
                            CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H)
                            CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B)
                        Else
                            CG_ParamSection.Parameters.Tapered = True
                            CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H)
                            CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B)
                            NonStdCount = LabelData.FindNonstd(1)
                            CG_ParamSection.Parameters.DimensionsEnd.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H)
                            CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B)
                        End If
                    Else
                        ' The hollow form adds the wall thickness t to h and b.
                        CG_ParamSection.Parameters.SectionType = ESectionType.RectangleHollow
                        If (Tapered = False) Then
                            CG_ParamSection.Parameters.Tapered = False
                            CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H)
                            CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B)
                            CG_ParamSection.Parameters.Dimensions.t = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_T)
                        Else
                            CG_ParamSection.Parameters.Tapered = True
                            CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H)
                            CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B)
                            CG_ParamSection.Parameters.Dimensions.t = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_T)

                            NonStdCount = LabelData.FindNonstd(1)
                            CG_ParamSection.Parameters.DimensionsEnd.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H)
                            CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B)
                            ' The end wall thickness comes from the second record, so t can vary
                            ' along a tapered hollow rectangle.
                            CG_ParamSection.Parameters.DimensionsEnd.t = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_T)
                        End If
                    End If
                    function_return = True

                Case RobotOM.IRobotBarSectionShapeType.I_BSST_USER_BOX, RobotOM.IRobotBarSectionShapeType.I_BSST_USER_BOX_2, RobotOM.IRobotBarSectionShapeType.I_BSST_USER_BOX_3


                Case RobotOM.IRobotBarSectionShapeType.I_BSST_WOOD_CIRC
                    ' Only record 0 is looked up. No second record is read even if the label holds
                    ' two.
                    NonStdCount = LabelData.FindNonstd(0)
                    CG_ParamSection.Parameters.SectionType = ESectionType.CircularSolid
                    ' The wood circle ignores Tapered and reads only the diameter from the first
                    ' record.
                    CG_ParamSection.Parameters.Tapered = False
                    ' The diameter uses TUBE_D, the same key the steel tube and the round bar use.
                    CG_ParamSection.Parameters.Dimensions.d = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D)
                    ' This overwrites the caller's Material with Steel_I, the value CG2RSA_PRS
                    ' needs in order to write WOOD_CIRC back.
                    CG_ParamSection.Material = EMaterial.Steel_I
                    function_return = True

                Case RobotOM.IRobotBarSectionShapeType.I_BSST_WOOD_DRECT
                    NonStdCount = LabelData.FindNonstd(0)
                    ' RectangleTimber is written back by CG2RSA_PRS only when Material is Steel_I,
                    ' which this Case sets after reading.
                    CG_ParamSection.Parameters.SectionType = ESectionType.RectangleTimber
                    If (Tapered = False) Then
                        CG_ParamSection.Parameters.Tapered = False
                        CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B)
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H)
                        ' RECT_T of a double wood rectangle is carried in family d. CG2RSA_PRS
                        ' writes d back to RECT_T.
                        CG_ParamSection.Parameters.Dimensions.d = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_T)
                    Else
                        CG_ParamSection.Parameters.Tapered = True
                        CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B)
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H)
                        CG_ParamSection.Parameters.Dimensions.d = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_T)

                        NonStdCount = LabelData.FindNonstd(1)
                        CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B)
                        CG_ParamSection.Parameters.DimensionsEnd.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H)
                        ' The RECT_T to d mapping also holds for the end record.
                        CG_ParamSection.Parameters.DimensionsEnd.d = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_T)

                    End If
                    CG_ParamSection.Material = EMaterial.Steel_I
                    function_return = True

                Case RobotOM.IRobotBarSectionShapeType.I_BSST_USER_I_BISYM
                    NonStdCount = LabelData.FindNonstd(0)
                    ' IBeam uses the I_ keys like HSection. CG2RSA_PRS writes a steel IBeam back
                    ' as USER_I_BISYM with the same four keys.
                    CG_ParamSection.Parameters.SectionType = ESectionType.IBeam
                    If (Tapered = False) Then
                        CG_ParamSection.Parameters.Tapered = False
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_H)
                        CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_B)
                        CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TW)
                        CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TF)
                    Else
                        CG_ParamSection.Parameters.Tapered = True
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_H)
                        CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_B)
                        CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TW)
                        CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TF)

                        NonStdCount = LabelData.FindNonstd(1)
                        CG_ParamSection.Parameters.DimensionsEnd.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_H)
                        CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_B)
                        CG_ParamSection.Parameters.DimensionsEnd.tw = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TW)
                        CG_ParamSection.Parameters.DimensionsEnd.tf = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TF)

                    End If
                    function_return = True

                Case RobotOM.IRobotBarSectionShapeType.I_BSST_USER_I_ASYM
                    NonStdCount = LabelData.FindNonstd(0)
                    CG_ParamSection.Parameters.SectionType = ESectionType.AsymetricIBeam
                    If (Tapered = False) Then
                        CG_ParamSection.Parameters.Tapered = False
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_H)
                        CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_B)
                        CG_ParamSection.Parameters.Dimensions.b1 = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_B1)
                        CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_TW)
                        CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_TF)
                    Else
                        CG_ParamSection.Parameters.Tapered = True
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_H)
                        CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_B)
                        CG_ParamSection.Parameters.Dimensions.b1 = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_B1)
                        CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_TW)
                        CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_TF)

                        NonStdCount = LabelData.FindNonstd(1)
                        CG_ParamSection.Parameters.DimensionsEnd.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_H)
                        CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_B)
                        CG_ParamSection.Parameters.DimensionsEnd.b1 = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_B1)
                        CG_ParamSection.Parameters.DimensionsEnd.tw = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_TW)
                        CG_ParamSection.Parameters.DimensionsEnd.tf = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_TF)

                    End If
                    function_return = True

                ' ROND is read as CircularSolid, and steel CircularSolid is written back as
                ' USER_CIRC_FILLED.
                Case RobotOM.IRobotBarSectionShapeType.I_BSST_ROND, RobotOM.IRobotBarSectionShapeType.I_BSST_USER_CIRC_FILLED
                    NonStdCount = LabelData.FindNonstd(0)
                    ' A solid round bar carries only d. The steel CircularSolid writer stores
                    ' TUBE_T 0 next to it.
                    CG_ParamSection.Parameters.SectionType = ESectionType.CircularSolid
                    If (Tapered = False) Then
                        CG_ParamSection.Parameters.Tapered = False
                        CG_ParamSection.Parameters.Dimensions.d = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D)
                    Else
                        CG_ParamSection.Parameters.Tapered = True
                        CG_ParamSection.Parameters.Dimensions.d = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D)

                        NonStdCount = LabelData.FindNonstd(1)
                        CG_ParamSection.Parameters.DimensionsEnd.d = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D)
                    End If
                    function_return = True

                Case RobotOM.IRobotBarSectionShapeType.I_BSST_USER_I_MONOSYM
                    NonStdCount = LabelData.FindNonstd(0)
                    CG_ParamSection.Parameters.SectionType = ESectionType.AnglesUnequalLegs
                    If (Tapered = False) Then
                        CG_ParamSection.Parameters.Tapered = False
                        CG_ParamSection.Parameters.Dimensions.b1 = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_B1)
                        CG_ParamSection.Parameters.Dimensions.b2 = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_B2)
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_H)
                        CG_ParamSection.Parameters.Dimensions.tf1 = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_TF1)
                        CG_ParamSection.Parameters.Dimensions.tf2 = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_TF2)
                        CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_TW)
                    Else
                        CG_ParamSection.Parameters.Tapered = True
                        CG_ParamSection.Parameters.Dimensions.b1 = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_B1)
                        CG_ParamSection.Parameters.Dimensions.b2 = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_B2)
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_H)
                        CG_ParamSection.Parameters.Dimensions.tf1 = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_TF1)
                        CG_ParamSection.Parameters.Dimensions.tf2 = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_TF2)
                        CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_TW)

                        NonStdCount = LabelData.FindNonstd(1)
                        CG_ParamSection.Parameters.DimensionsEnd.b1 = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_B1)
                        CG_ParamSection.Parameters.DimensionsEnd.b2 = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_B2)
                        CG_ParamSection.Parameters.DimensionsEnd.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_H)
                        CG_ParamSection.Parameters.DimensionsEnd.tf1 = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_TF1)
                        CG_ParamSection.Parameters.DimensionsEnd.tf2 = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_TF2)
                        CG_ParamSection.Parameters.DimensionsEnd.tw = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_TW)
                    End If
                    function_return = True

                Case RobotOM.IRobotBarSectionShapeType.I_BSST_USER_T_SHAPE
                    NonStdCount = LabelData.FindNonstd(0)
                    ' The user T shape takes h from T_H directly, whereas the concrete T beam
                    ' subtracts the flange depth. Both land in TUP.
                    CG_ParamSection.Parameters.SectionType = ESectionType.TUP
                    If (Tapered = False) Then
                        CG_ParamSection.Parameters.Tapered = False
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_H)
                        CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_B)
                        CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_TF)
                        CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_TW)
                    Else
                        CG_ParamSection.Parameters.Tapered = True
                        CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_H)
                        CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_B)
                        CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_TF)
                        CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_TW)

                        NonStdCount = LabelData.FindNonstd(1)
                        CG_ParamSection.Parameters.DimensionsEnd.h = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_H)
                        CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_B)
                        CG_ParamSection.Parameters.DimensionsEnd.tf = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_TF)
                        CG_ParamSection.Parameters.DimensionsEnd.tw = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_TW)

                    End If
                    function_return = True

                Case RobotOM.IRobotBarSectionShapeType.I_BSST_USER_POLYGONAL
                    NonStdCount = LabelData.FindNonstd(0)
                    ' A user polygon is always read as PolygonHollow with d and t, and its side
                    ' count is not read. A solid Polygon written by CG2RSA_PRS has T 0, so it
                    ' comes back here as PolygonHollow with t 0.
                    CG_ParamSection.Parameters.SectionType = ESectionType.PolygonHollow
                    If (Tapered = False) Then
                        CG_ParamSection.Parameters.Tapered = False
                        ' DE goes to d and T goes to t. Neither INSCRIBED nor N is read, and the
                        ' polygon writers set them to 1 and 6.
                        CG_ParamSection.Parameters.Dimensions.d = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_DE)
                        CG_ParamSection.Parameters.Dimensions.t = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_T)
                    Else
                        CG_ParamSection.Parameters.Tapered = True
                        CG_ParamSection.Parameters.Dimensions.d = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_DE)
                        CG_ParamSection.Parameters.Dimensions.t = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_T)
                        NonStdCount = LabelData.FindNonstd(1)
                        CG_ParamSection.Parameters.DimensionsEnd.d = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_DE)
                        CG_ParamSection.Parameters.DimensionsEnd.t = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_T)
                    End If
                    function_return = True

                Case RobotOM.IRobotBarSectionShapeType.I_BSST_USER_CROSS
                    NonStdCount = LabelData.FindNonstd(0)
                    CG_ParamSection.Parameters.SectionType = ESectionType.Cross
                    ' Cross sections ignore Tapered, and only the first record is read.
                    CG_ParamSection.Parameters.Tapered = False
                    ' The four arms are read as length and thickness pairs P1 to P4, in the order
                    ' of the CROSS_L and CROSS_T keys. The Cross writer stores them back under the
                    ' same keys.
                    CG_ParamSection.Parameters.Dimensions.P1_L = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_L1)
                    CG_ParamSection.Parameters.Dimensions.P1_T = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_T1)
                    CG_ParamSection.Parameters.Dimensions.P2_L = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_L2)
                    CG_ParamSection.Parameters.Dimensions.P2_T = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_T2)
                    CG_ParamSection.Parameters.Dimensions.P3_L = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_L3)
                    CG_ParamSection.Parameters.Dimensions.P3_T = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_T3)
                    CG_ParamSection.Parameters.Dimensions.P4_L = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_L4)
                    CG_ParamSection.Parameters.Dimensions.P4_T = LabelData.GetNonstd(NonStdCount).GetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_T4)
                    function_return = True

            End Select
        Else
            ' For cables only the cross-section area is carried, and no shape dimensions are set.
            Dim m_dimsCable As RobotOM.RobotBarCableData = pLabeCable.Data
            ' Cable is the only family type set on this path. LabelData and its shape type are not
            ' consulted.
            CG_ParamSection.Parameters.SectionType = ESectionType.Cable
            CG_ParamSection.Parameters.Tapered = False
            ' A is written before CalculataMainAxisAndCharacteristics runs below, and CG2RSA_PRS
            ' writes Characteristics.A back to SectionAX.
            CG_ParamSection.Parameters.Characteristics.A = m_dimsCable.SectionAX
            function_return = True
        End If

        ' This runs on every path, including shape types with no branch where nothing was written.
        ' The characteristics therefore always match whatever Parameters hold, so it must stay
        ' after every dimension assignment.
        CG_ParamSection.Parameters.CalculataMainAxisAndCharacteristics()

        ' TypeName is set only on success, so a shape type with no branch keeps the TypeName the
        ' caller gave.
        If (function_return = True) Then CG_ParamSection.TypeName = SymbolName

        ' On False, TypeName keeps its old value, but Material may already have been set to
        ' Concrete and the characteristics have been recalculated.
        Return function_return
    End Function


    ''' <summary>
    ''' Lists the Robot shape types that correspond to a family section type. Several Robot shapes
    ''' map to one family type, so the list can hold more than one entry. Cable, Undefined and any
    ''' type not listed give an empty list, never Nothing.
    ''' </summary>
    Function CG2RSA_ShapeTypes(ByVal sectionCGSectionType As ContentGenerator.Families.ESectionType) As System.Collections.Generic.List(Of RobotOM.IRobotBarSectionShapeType)
        ' A new list is built on each call. Entries appear in the order they are added: the steel
        ' or user shape first, then concrete shapes, then the wood shape.
        Dim function_return As New List(Of RobotOM.IRobotBarSectionShapeType)()


        ' Cable, and any section type without a Case, falls through and returns the list still
        ' empty.
        Select Case sectionCGSectionType

            Case ESectionType.IBeam
                ' Each single-entry type names the one shape that CG2RSA_PRS writes for it.
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_USER_I_BISYM)

            Case ESectionType.AsymetricIBeam
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_USER_I_ASYM)

            Case ESectionType.ChanellU
                ' UPN is not listed, even though RSA2CG_PRS reads UPN as ChanellU. Only the shape
                ' that CG2RSA_PRS writes appears.
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_USER_C_SHAPE)

            Case ESectionType.Cross
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_USER_CROSS)

            Case ESectionType.RectangleTimber
                ' The double wood rectangle is the only Robot shape for this family type, matching
                ' its single Steel_I writer.
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_WOOD_DRECT)

            Case ESectionType.HSection
                ' HEA and HEB are not listed. HSection lists only shapes that CG2RSA_PRS writes
                ' for steel or concrete material.
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_USER_H_SHAPE)
                ' CONCR_BEAM_I appears under both HSection and AnglesUnequalLegs because
                ' CG2RSA_PRS writes both concrete types to it.
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_I)

            Case ESectionType.AnglesUnequalLegs
                ' USER_I_MONOSYM is the steel form of this type and CONCR_BEAM_I is its concrete
                ' form.
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_USER_I_MONOSYM)
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_I)

            Case ESectionType.LAsymetric
                ' Only the concrete column is listed, matching the single material that CG2RSA_PRS
                ' accepts for LAsymetric.
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_L)

            Case ESectionType.Polygon
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_USER_POLYGONAL)
                ' The solid polygon lists both the steel user polygon and the concrete polygon
                ' column.
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_P)

            Case ESectionType.PolygonHollow
                ' USER_POLYGONAL appears under both Polygon and PolygonHollow, so the shape type
                ' alone cannot tell the two apart.
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_USER_POLYGONAL)

            Case ESectionType.Rectangle
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_USER_RECT)
                ' COL_R and BEAM_RECT are both listed because ElementType chooses between them
                ' when a concrete Rectangle is written.
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_R)
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_RECT)
                ' WOOD_RECT is included because a Rectangle with Steel_I material is written as
                ' WOOD_RECT.
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_WOOD_RECT)

            Case ESectionType.RectangleHollow
                ' USER_RECT is shared with Rectangle, so the shape type does not show whether the
                ' rectangle is filled or hollow.
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_USER_RECT)

            Case ESectionType.CircularSolid
                ' ROND is not listed; only USER_CIRC_FILLED is.
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_USER_CIRC_FILLED)
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_C)
                ' WOOD_CIRC is included because a CircularSolid with Steel_I material is written
                ' as WOOD_CIRC.
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_WOOD_CIRC)

            Case ESectionType.SemiCircle
                ' Only the concrete semicircle column is listed, matching the concrete-only
                ' writer.
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_CH)

            Case ESectionType.QuarterCircle
                ' Only the concrete quarter-circle column is listed, for the same reason.
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_CQ)

            Case ESectionType.TUP
                ' TUP lists the steel user T and both concrete T forms, because its concrete
                ' writer picks COL_T or BEAM_T from ElementType.
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_USER_T_SHAPE)
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_T)
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_T)

            Case ESectionType.TUpRolled
                ' TUpRolled has only concrete writers, so it has no steel entry.
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_T)
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_T)

            Case ESectionType.Pipe
                ' TRON is not listed; only USER_TUBE is.
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_USER_TUBE)

            Case ESectionType.ZfLike
                ' Only the concrete Z column is listed, matching the concrete-only writer.
                function_return.Add(RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_Z)

            ' Undefined is named but adds nothing, so it gives an empty list.
            Case ESectionType.Undefined

        End Select
        Return function_return
    End Function

    ''' <summary>
    ''' Writes the family section into LabelData, or into the cable data of pLabeCable. The branch
    ''' depends on both SectionType and Material. Any pair without a branch returns False and leaves
    ''' LabelData unchanged.
    ''' </summary>
    Function CG2RSA_PRS(ByVal SymbolName As String,
                        ByVal LabelData As RobotOM.RobotBarSectionData,
                        ByVal IsCable As Boolean,
                        ByVal pLabeCable As RobotOM.RobotLabel,
                        ByRef CG_ParamSection As REXFamilyType_ParamSection
                        ) As Boolean

        ' A Boolean starts as False, so every section type and material pair without a branch
        ' below returns False.
        Dim function_return As Boolean

        ' Tapered is read once from the family. Tapered steel branches write a second nonstandard
        ' record from DimensionsEnd.
        Dim Tapered As Boolean = CG_ParamSection.Parameters.Tapered

        ' Each Case then tests Material. The nested If chooses the steel, concrete or Steel_I
        ' writer, and a material with no matching If leaves function_return False.
        Select Case (CG_ParamSection.Parameters.SectionType)

            ' IBeam has a steel writer only.
            Case ESectionType.IBeam
                If (CG_ParamSection.Material = EMaterial.Steel) Then
                    ' Steel branches set both Type and ShapeType before creating record 0.
                    ' Concrete branches set only ShapeType and write through LabelData.Concrete.
                    LabelData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_I
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_USER_I_BISYM
                    ' Record 0 always holds the start dimensions, or the only dimensions of a
                    ' prismatic section.
                    Dim [dim] As RobotOM.IRobotBarSectionNonstdData = LabelData.CreateNonstd(0)
                    If Not (Tapered = True) Then
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_H, CG_ParamSection.Parameters.Dimensions.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_B, CG_ParamSection.Parameters.Dimensions.b)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TW, CG_ParamSection.Parameters.Dimensions.tw)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TF, CG_ParamSection.Parameters.Dimensions.tf)
                    Else
                        CG_ParamSection.Parameters.Tapered = True
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_H, CG_ParamSection.Parameters.Dimensions.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_B, CG_ParamSection.Parameters.Dimensions.b)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TW, CG_ParamSection.Parameters.Dimensions.tw)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TF, CG_ParamSection.Parameters.Dimensions.tf)


                        ' Record 1 takes DimensionsEnd. RSA2CG_PRS treats exactly two records as a
                        ' tapered section.
                        [dim] = LabelData.CreateNonstd(1)
                        ' Record 1 uses the same I_ keys as record 0, with the values taken from
                        ' DimensionsEnd.
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_H, CG_ParamSection.Parameters.DimensionsEnd.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_B, CG_ParamSection.Parameters.DimensionsEnd.b)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TW, CG_ParamSection.Parameters.DimensionsEnd.tw)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TF, CG_ParamSection.Parameters.DimensionsEnd.tf)
                    End If
                    function_return = True
                End If

            ' Only a steel writer exists here, and it uses the II_ key set.
            Case ESectionType.AsymetricIBeam
                If (CG_ParamSection.Material = EMaterial.Steel) Then
                    LabelData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_I_ASYM
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_USER_I_ASYM
                    Dim [dim] As RobotOM.IRobotBarSectionNonstdData = LabelData.CreateNonstd(0)
                    If Not (Tapered = True) Then
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_H, CG_ParamSection.Parameters.Dimensions.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_B, CG_ParamSection.Parameters.Dimensions.b)
                        ' b1 is written next to b, mirroring the read of USER_I_ASYM.
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_B1, CG_ParamSection.Parameters.Dimensions.b1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_TW, CG_ParamSection.Parameters.Dimensions.tw)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_TF, CG_ParamSection.Parameters.Dimensions.tf)
                    Else
                        CG_ParamSection.Parameters.Tapered = True
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_H, CG_ParamSection.Parameters.Dimensions.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_B, CG_ParamSection.Parameters.Dimensions.b)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_B1, CG_ParamSection.Parameters.Dimensions.b1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_TW, CG_ParamSection.Parameters.Dimensions.tw)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_TF, CG_ParamSection.Parameters.Dimensions.tf)


                        [dim] = LabelData.CreateNonstd(1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_H, CG_ParamSection.Parameters.DimensionsEnd.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_B, CG_ParamSection.Parameters.DimensionsEnd.b)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_B1, CG_ParamSection.Parameters.DimensionsEnd.b1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_TW, CG_ParamSection.Parameters.DimensionsEnd.tw)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_II_TF, CG_ParamSection.Parameters.DimensionsEnd.tf)
                    End If
                    function_return = True
                End If

            ' Only a steel writer exists, and it always writes USER_C_SHAPE, never UPN.
            Case ESectionType.ChanellU
                If (CG_ParamSection.Material = EMaterial.Steel) Then
                    LabelData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_C
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_USER_C_SHAPE
                    Dim [dim] As RobotOM.IRobotBarSectionNonstdData = LabelData.CreateNonstd(0)
                    If Not (Tapered = True) Then
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_H, CG_ParamSection.Parameters.Dimensions.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_B, CG_ParamSection.Parameters.Dimensions.b)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_TW, CG_ParamSection.Parameters.Dimensions.tw)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_TF, CG_ParamSection.Parameters.Dimensions.tf)
                    Else
                        CG_ParamSection.Parameters.Tapered = True
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_H, CG_ParamSection.Parameters.Dimensions.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_B, CG_ParamSection.Parameters.Dimensions.b)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_TW, CG_ParamSection.Parameters.Dimensions.tw)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_TF, CG_ParamSection.Parameters.Dimensions.tf)

                        [dim] = LabelData.CreateNonstd(1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_H, CG_ParamSection.Parameters.DimensionsEnd.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_B, CG_ParamSection.Parameters.DimensionsEnd.b)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_TW, CG_ParamSection.Parameters.DimensionsEnd.tw)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_C_TF, CG_ParamSection.Parameters.DimensionsEnd.tf)

                    End If
                    function_return = True
                End If

            ' Only a steel writer exists, and Tapered is ignored here: only record 0 is created,
            ' so a Cross flagged as tapered meets the warning test at the end.
            Case ESectionType.Cross
                If (CG_ParamSection.Material = EMaterial.Steel) Then
                    LabelData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_CROSS
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_USER_CROSS
                    ' [dim] takes its type from CreateNonstd by inference, unlike the explicitly
                    ' typed records in the other branches.
                    Dim [dim] = LabelData.CreateNonstd(0)
                    [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_L1, CG_ParamSection.Parameters.Dimensions.P1_L)
                    [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_T1, CG_ParamSection.Parameters.Dimensions.P1_T)
                    [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_L2, CG_ParamSection.Parameters.Dimensions.P2_L)
                    [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_T2, CG_ParamSection.Parameters.Dimensions.P2_T)
                    [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_L3, CG_ParamSection.Parameters.Dimensions.P3_L)
                    [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_T3, CG_ParamSection.Parameters.Dimensions.P3_T)
                    [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_L4, CG_ParamSection.Parameters.Dimensions.P4_L)
                    [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_T4, CG_ParamSection.Parameters.Dimensions.P4_T)
                    function_return = True
                End If

            Case ESectionType.RectangleTimber
                ' RectangleTimber is written only for Steel_I material, the value RSA2CG_PRS gives
                ' to wood shapes.
                If (CG_ParamSection.Material = EMaterial.Steel_I) Then
                    ' The DRECT section type is paired with the WOOD_DRECT shape type.
                    LabelData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_DRECT
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_WOOD_DRECT
                    Dim [dim] As RobotOM.IRobotBarSectionNonstdData = LabelData.CreateNonstd(0)
                    If Not (Tapered = True) Then
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H, CG_ParamSection.Parameters.Dimensions.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B, CG_ParamSection.Parameters.Dimensions.b)
                        ' Family d is stored in RECT_T, the inverse of the read from WOOD_DRECT.
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_T, CG_ParamSection.Parameters.Dimensions.d)
                    Else
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H, CG_ParamSection.Parameters.Dimensions.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B, CG_ParamSection.Parameters.Dimensions.b)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_T, CG_ParamSection.Parameters.Dimensions.d)

                        [dim] = LabelData.CreateNonstd(1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H, CG_ParamSection.Parameters.DimensionsEnd.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B, CG_ParamSection.Parameters.DimensionsEnd.b)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_T, CG_ParamSection.Parameters.DimensionsEnd.d)
                    End If
                    function_return = True
                End If

            ' HSection has steel and concrete writers. A Steel_I HSection falls through and
            ' returns False.
            Case ESectionType.HSection
                If (CG_ParamSection.Material = EMaterial.Steel) Then
                    LabelData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_H
                    ' USER_H_SHAPE is written even when the section was first read from a rolled
                    ' HEA or HEB.
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_USER_H_SHAPE
                    Dim [dim] As RobotOM.IRobotBarSectionNonstdData = LabelData.CreateNonstd(0)
                    If Not (Tapered = True) Then
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_H, CG_ParamSection.Parameters.Dimensions.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_B, CG_ParamSection.Parameters.Dimensions.b)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TW, CG_ParamSection.Parameters.Dimensions.tw)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TF, CG_ParamSection.Parameters.Dimensions.tf)
                    Else
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_H, CG_ParamSection.Parameters.Dimensions.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_B, CG_ParamSection.Parameters.Dimensions.b)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TW, CG_ParamSection.Parameters.Dimensions.tw)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TF, CG_ParamSection.Parameters.Dimensions.tf)


                        [dim] = LabelData.CreateNonstd(1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_H, CG_ParamSection.Parameters.DimensionsEnd.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_B, CG_ParamSection.Parameters.DimensionsEnd.b)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TW, CG_ParamSection.Parameters.DimensionsEnd.tw)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_I_TF, CG_ParamSection.Parameters.DimensionsEnd.tf)
                    End If
                    function_return = True
                ElseIf (CG_ParamSection.Material = EMaterial.Concrete) Then
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_I

                    If Not (Tapered = True) Then
                        ' Example: h 500 and tf 20 give BEAM_H 540. The same tf goes to both
                        ' flange depths, so the read subtracts 40 and recovers h 500.
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H, CG_ParamSection.Parameters.Dimensions.h + 2 * CG_ParamSection.Parameters.Dimensions.tf)
                        ' Both flange widths take b, and the web width BEAM_B takes tw below.
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_BF1, CG_ParamSection.Parameters.Dimensions.b)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_BF2, CG_ParamSection.Parameters.Dimensions.b)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_HF1, CG_ParamSection.Parameters.Dimensions.tf)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_HF2, CG_ParamSection.Parameters.Dimensions.tf)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B, CG_ParamSection.Parameters.Dimensions.tw)
                    Else
                        CG_ParamSection.Parameters.Tapered = True

                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H, CG_ParamSection.Parameters.Dimensions.h + 2 * CG_ParamSection.Parameters.Dimensions.tf)
                        ' The end depth adds the start flange depth to DimensionsEnd.h. No end
                        ' flange or width values are written, so only the height varies along the
                        ' member.
                        LabelData.Concrete.SetTapered(CG_ParamSection.Parameters.DimensionsEnd.h + 2 * CG_ParamSection.Parameters.Dimensions.tf)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_BF1, CG_ParamSection.Parameters.Dimensions.b)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_BF2, CG_ParamSection.Parameters.Dimensions.b)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_HF1, CG_ParamSection.Parameters.Dimensions.tf)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_HF2, CG_ParamSection.Parameters.Dimensions.tf)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B, CG_ParamSection.Parameters.Dimensions.tw)
                    End If
                    function_return = True
                End If

            Case ESectionType.AnglesUnequalLegs
                If (CG_ParamSection.Material = EMaterial.Steel) Then
                    LabelData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_I_MONOSYM
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_USER_I_MONOSYM
                    Dim [dim] As RobotOM.IRobotBarSectionNonstdData = LabelData.CreateNonstd(0)

                    If Not (Tapered = True) Then
                        ' MI_H takes h unchanged, matching the read of USER_I_MONOSYM.
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_H, CG_ParamSection.Parameters.Dimensions.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_B1, CG_ParamSection.Parameters.Dimensions.b1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_B2, CG_ParamSection.Parameters.Dimensions.b2)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_TW, CG_ParamSection.Parameters.Dimensions.tw)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_TF1, CG_ParamSection.Parameters.Dimensions.tf1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_TF2, CG_ParamSection.Parameters.Dimensions.tf2)
                    Else
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_H, CG_ParamSection.Parameters.Dimensions.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_B1, CG_ParamSection.Parameters.Dimensions.b1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_B2, CG_ParamSection.Parameters.Dimensions.b2)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_TW, CG_ParamSection.Parameters.Dimensions.tw)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_TF1, CG_ParamSection.Parameters.Dimensions.tf1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_TF2, CG_ParamSection.Parameters.Dimensions.tf2)


                        [dim] = LabelData.CreateNonstd(1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_H, CG_ParamSection.Parameters.DimensionsEnd.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_B1, CG_ParamSection.Parameters.DimensionsEnd.b1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_B2, CG_ParamSection.Parameters.DimensionsEnd.b2)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_TW, CG_ParamSection.Parameters.DimensionsEnd.tw)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_TF1, CG_ParamSection.Parameters.DimensionsEnd.tf1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_MI_TF2, CG_ParamSection.Parameters.DimensionsEnd.tf2)
                    End If
                    function_return = True
                ElseIf (CG_ParamSection.Material = EMaterial.Concrete) Then
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_I

                    If Not (Tapered = True) Then
                        ' The overall depth is h plus both flanges: h 650, tf1 150 and tf2 100
                        ' give BEAM_H 900. This matches what RSA2CG_PRS subtracts on read.
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H, CG_ParamSection.Parameters.Dimensions.h + CG_ParamSection.Parameters.Dimensions.tf1 + CG_ParamSection.Parameters.Dimensions.tf2)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_BF1, CG_ParamSection.Parameters.Dimensions.b1)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_BF2, CG_ParamSection.Parameters.Dimensions.b2)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_HF1, CG_ParamSection.Parameters.Dimensions.tf1)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_HF2, CG_ParamSection.Parameters.Dimensions.tf2)
                        ' tw goes to BEAM_B, the value the read takes back as tw.
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B, CG_ParamSection.Parameters.Dimensions.tw)
                    Else
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H, CG_ParamSection.Parameters.Dimensions.h + CG_ParamSection.Parameters.Dimensions.tf1 + CG_ParamSection.Parameters.Dimensions.tf2)
                        ' Example: DimensionsEnd.h 850 with tf1 150 and tf2 100 gives an end depth
                        ' of 1100, which RSA2CG_PRS turns back into 850.
                        LabelData.Concrete.SetTapered(CG_ParamSection.Parameters.DimensionsEnd.h + CG_ParamSection.Parameters.Dimensions.tf1 + CG_ParamSection.Parameters.Dimensions.tf2)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_BF1, CG_ParamSection.Parameters.Dimensions.b1)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_BF2, CG_ParamSection.Parameters.Dimensions.b2)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_HF1, CG_ParamSection.Parameters.Dimensions.tf1)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_I_HF2, CG_ParamSection.Parameters.Dimensions.tf2)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B, CG_ParamSection.Parameters.Dimensions.tw)
                    End If
                    function_return = True
                End If

            ' Only a concrete writer exists; any other material returns False.
            Case ESectionType.LAsymetric
                If (CG_ParamSection.Material = EMaterial.Concrete) Then
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_L
                    ' h and b are written as the overall sizes. The leg thicknesses are folded
                    ' into L1 and H1 below.
                    LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H, CG_ParamSection.Parameters.Dimensions.h)
                    LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B, CG_ParamSection.Parameters.Dimensions.b)
                    ' L1 and H1 are stored as b - tw and h - tf, so b 500 and tw 200 give L1 300.
                    ' RSA2CG_PRS derives tw and tf back from these values.
                    LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_L1, CG_ParamSection.Parameters.Dimensions.b - CG_ParamSection.Parameters.Dimensions.tw)
                    ' Example: h 600 and tf 150 give H1 450.
                    LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_H1, CG_ParamSection.Parameters.Dimensions.h - CG_ParamSection.Parameters.Dimensions.tf)
                    function_return = True
                End If

            ' Steel writes a user polygon, and concrete writes a polygon column.
            Case ESectionType.Polygon
                If (CG_ParamSection.Material = EMaterial.Steel) Then
                    LabelData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_POLYGONAL
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_USER_POLYGONAL
                    Dim [dim] As RobotOM.IRobotBarSectionNonstdData = LabelData.CreateNonstd(0)
                    If Not (Tapered = True) Then
                        ' INSCRIBED is always 1 and POLYGONAL_N always 6 on this path, at both
                        ' ends. Family d goes to POLYGONAL_DE, and POLYGONAL_T is fixed at 0 for
                        ' the solid polygon.
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_INSCRIBED, 1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_DE, CG_ParamSection.Parameters.Dimensions.d)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_N, 6)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_T, 0)
                    Else
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_INSCRIBED, 1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_DE, CG_ParamSection.Parameters.Dimensions.d)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_N, 6)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_T, 0)

                        ' The end record repeats INSCRIBED 1, N 6 and T 0. Only DE takes the end
                        ' diameter.
                        [dim] = LabelData.CreateNonstd(1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_INSCRIBED, 1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_DE, CG_ParamSection.Parameters.DimensionsEnd.d)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_N, 6)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_T, 0)
                    End If
                    function_return = True
                ElseIf (CG_ParamSection.Material = EMaterial.Concrete) Then
                    ' For the concrete polygon column, only COL_DE and COL_N are written.
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_P
                    LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_DE, CG_ParamSection.Parameters.Dimensions.d)
                    ' The concrete polygon column gets COL_N 6 and COL_DE from d. No taper is
                    ' written.
                    LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_N, 6)
                    function_return = True
                End If

            ' Only a steel writer exists for the hollow polygon; other materials return False.
            Case ESectionType.PolygonHollow
                If (CG_ParamSection.Material = EMaterial.Steel) Then
                    LabelData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_POLYGONAL
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_USER_POLYGONAL
                    Dim [dim] As RobotOM.IRobotBarSectionNonstdData = LabelData.CreateNonstd(0)
                    If Not (Tapered = True) Then
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_INSCRIBED, 1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_DE, CG_ParamSection.Parameters.Dimensions.d)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_N, 6)
                        ' Unlike the solid polygon, POLYGONAL_T takes the family t here.
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_T, CG_ParamSection.Parameters.Dimensions.t)
                    Else
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_INSCRIBED, 1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_DE, CG_ParamSection.Parameters.Dimensions.d)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_N, 6)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_T, CG_ParamSection.Parameters.Dimensions.t)

                        [dim] = LabelData.CreateNonstd(1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_INSCRIBED, 1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_DE, CG_ParamSection.Parameters.DimensionsEnd.d)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_N, 6)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGONAL_T, CG_ParamSection.Parameters.DimensionsEnd.t)
                    End If
                    function_return = True
                End If

            ' Rectangle and CircularSolid are the two family types with writers for all three
            ' materials: Steel, Concrete and Steel_I.
            Case ESectionType.Rectangle
                If (CG_ParamSection.Material = EMaterial.Steel) Then
                    ' The NS_RECT section type is shared by the steel rectangle, the hollow
                    ' rectangle and the wood rectangle. The shape type and RECT_T tell them apart.
                    LabelData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_RECT
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_USER_RECT
                    Dim [dim] As RobotOM.IRobotBarSectionNonstdData = LabelData.CreateNonstd(0)

                    If Not (Tapered = True) Then
                        ' Only H and B are written. RECT_T is not written on this path.
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H, CG_ParamSection.Parameters.Dimensions.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B, CG_ParamSection.Parameters.Dimensions.b)
                    Else
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H, CG_ParamSection.Parameters.Dimensions.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B, CG_ParamSection.Parameters.Dimensions.b)

                        [dim] = LabelData.CreateNonstd(1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H, CG_ParamSection.Parameters.DimensionsEnd.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B, CG_ParamSection.Parameters.DimensionsEnd.b)
                    End If
                    function_return = True
                ElseIf (CG_ParamSection.Material = EMaterial.Concrete) Then
                    ' For concrete, ElementType chooses the Robot shape. CrossSectionType_1dSymmXY
                    ' gives the column form COL_R, and anything else gives the beam form
                    ' BEAM_RECT. Neither form writes end dimensions, so a tapered concrete
                    ' rectangle is written prismatic.
                    If (CG_ParamSection.ElementType = EElementType.CrossSectionType_1dSymmXY) Then
                        LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_R
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H, CG_ParamSection.Parameters.Dimensions.h)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B, CG_ParamSection.Parameters.Dimensions.b)
                    Else
                        LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_RECT
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H, CG_ParamSection.Parameters.Dimensions.h)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B, CG_ParamSection.Parameters.Dimensions.b)
                    End If
                    function_return = True
                ElseIf (CG_ParamSection.Material = EMaterial.Steel_I) Then
                    ' A Steel_I rectangle becomes a wood rectangle, the inverse of RSA2CG_PRS
                    ' reading WOOD_RECT.
                    LabelData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_RECT
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_WOOD_RECT
                    Dim [dim] As RobotOM.IRobotBarSectionNonstdData = LabelData.CreateNonstd(0)

                    If Not (Tapered = True) Then
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H, CG_ParamSection.Parameters.Dimensions.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B, CG_ParamSection.Parameters.Dimensions.b)
                    Else
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H, CG_ParamSection.Parameters.Dimensions.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B, CG_ParamSection.Parameters.Dimensions.b)

                        [dim] = LabelData.CreateNonstd(1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H, CG_ParamSection.Parameters.DimensionsEnd.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B, CG_ParamSection.Parameters.DimensionsEnd.b)
                    End If
                    function_return = True
                End If

            ' The hollow rectangle has a steel writer only. It uses the same shape type as the
            ' steel Rectangle and adds RECT_T.
            Case ESectionType.RectangleHollow
                If (CG_ParamSection.Material = EMaterial.Steel) Then
                    LabelData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_RECT
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_USER_RECT
                    Dim [dim] As RobotOM.IRobotBarSectionNonstdData = LabelData.CreateNonstd(0)
                    If Not (Tapered = True) Then
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H, CG_ParamSection.Parameters.Dimensions.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B, CG_ParamSection.Parameters.Dimensions.b)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_T, CG_ParamSection.Parameters.Dimensions.t)
                    Else
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H, CG_ParamSection.Parameters.Dimensions.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B, CG_ParamSection.Parameters.Dimensions.b)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_T, CG_ParamSection.Parameters.Dimensions.t)


                        [dim] = LabelData.CreateNonstd(1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H, CG_ParamSection.Parameters.DimensionsEnd.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B, CG_ParamSection.Parameters.DimensionsEnd.b)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_T, CG_ParamSection.Parameters.DimensionsEnd.t)
                    End If
                    function_return = True
                End If

            ' There are three writers: the steel user filled circle, the concrete circular column
            ' and the wood circle.
            Case ESectionType.CircularSolid
                If (CG_ParamSection.Material = EMaterial.Steel) Then
                    ' The NS_TUBE section type is shared with the pipe. The filled circle differs
                    ' from it by shape type and by TUBE_T 0.
                    LabelData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_TUBE
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_USER_CIRC_FILLED
                    Dim [dim] As RobotOM.IRobotBarSectionNonstdData = LabelData.CreateNonstd(0)

                    If Not (Tapered = True) Then
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D, CG_ParamSection.Parameters.Dimensions.d)
                        ' The solid circle is written as a tube record with thickness 0 at both
                        ' ends, so only the diameter varies.
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_T, 0)
                    Else
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D, CG_ParamSection.Parameters.Dimensions.d)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_T, 0)

                        [dim] = LabelData.CreateNonstd(1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D, CG_ParamSection.Parameters.DimensionsEnd.d)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_T, 0)
                    End If
                    function_return = True
                ElseIf (CG_ParamSection.Material = EMaterial.Concrete) Then
                    ' The concrete circle writes COL_DE only, the single value RSA2CG_PRS reads
                    ' from CONCR_COL_C.
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_C
                    LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_DE, CG_ParamSection.Parameters.Dimensions.d)
                    function_return = True
                ElseIf (CG_ParamSection.Material = EMaterial.Steel_I) Then
                    LabelData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_TUBE
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_WOOD_CIRC
                    ' The wood circle writes only the diameter, on a single record, whatever
                    ' Tapered says.
                    LabelData.CreateNonstd(0).SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D, CG_ParamSection.Parameters.Dimensions.d)
                    function_return = True
                End If

            ' Only a concrete writer exists. The diameter goes to COL_DE, as for the full circular
            ' column.
            Case ESectionType.SemiCircle
                If (CG_ParamSection.Material = EMaterial.Concrete) Then
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_CH
                    LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_DE, CG_ParamSection.Parameters.Dimensions.d)
                    function_return = True
                End If

            ' This matches the semicircle writer but uses the quarter-circle shape.
            Case ESectionType.QuarterCircle
                If (CG_ParamSection.Material = EMaterial.Concrete) Then
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_CQ
                    LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_DE, CG_ParamSection.Parameters.Dimensions.d)
                    function_return = True
                End If

            ' Steel writes the user T. Concrete writes one of two T forms, chosen by ElementType.
            Case ESectionType.TUP
                If (CG_ParamSection.Material = EMaterial.Steel) Then
                    LabelData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_T
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_USER_T_SHAPE
                    Dim [dim] As RobotOM.IRobotBarSectionNonstdData = LabelData.CreateNonstd(0)

                    If Not (Tapered = True) Then
                        ' For steel, T_H takes h unchanged; only the concrete beam form adds tf.
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_H, CG_ParamSection.Parameters.Dimensions.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_B, CG_ParamSection.Parameters.Dimensions.b)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_TW, CG_ParamSection.Parameters.Dimensions.tw)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_TF, CG_ParamSection.Parameters.Dimensions.tf)
                    Else
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_H, CG_ParamSection.Parameters.Dimensions.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_B, CG_ParamSection.Parameters.Dimensions.b)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_TW, CG_ParamSection.Parameters.Dimensions.tw)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_TF, CG_ParamSection.Parameters.Dimensions.tf)
                        [dim] = LabelData.CreateNonstd(1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_H, CG_ParamSection.Parameters.DimensionsEnd.h)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_B, CG_ParamSection.Parameters.DimensionsEnd.b)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_TW, CG_ParamSection.Parameters.DimensionsEnd.tw)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_T_TF, CG_ParamSection.Parameters.DimensionsEnd.tf)
                    End If
                    function_return = True
                ElseIf (CG_ParamSection.Material = EMaterial.Concrete) Then
                    ' CrossSectionType_1dSymmXY selects the column form and any other ElementType
                    ' selects the beam form, the same rule as the concrete Rectangle.
                    If (CG_ParamSection.ElementType = EElementType.CrossSectionType_1dSymmXY) Then
                        ' A TUP written here as COL_T is read back by RSA2CG_PRS as TUpRolled, not
                        ' TUP.
                        LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_T
                        ' Example: h 450 and tf 150 give BEAM_H 600.
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H, CG_ParamSection.Parameters.Dimensions.h + CG_ParamSection.Parameters.Dimensions.tf)
                        ' The two overhangs are split evenly: b 600 and tw 200 give L1 and L2 of
                        ' 200 each. BEAM_H is h + tf, and both H1 and H2 are h.
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_L1, (CG_ParamSection.Parameters.Dimensions.b - CG_ParamSection.Parameters.Dimensions.tw) / 2)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_L2, (CG_ParamSection.Parameters.Dimensions.b - CG_ParamSection.Parameters.Dimensions.tw) / 2)
                        ' H1 and H2 both take h.
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_H1, CG_ParamSection.Parameters.Dimensions.h)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_H2, CG_ParamSection.Parameters.Dimensions.h)
                        ' BEAM_B takes the full flange width b in the column form.
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B, CG_ParamSection.Parameters.Dimensions.b)
                    Else
                        ' CONCR_BEAM_T is read back as TUP, so this form returns to the same
                        ' family type.
                        LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_T
                        If Not (Tapered = True) Then
                            ' BEAM_H is the overall depth h + tf, the inverse of the read that
                            ' subtracts T_HF. The web width tw goes to BEAM_B and the flange width
                            ' b goes to T_BF.
                            LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H, CG_ParamSection.Parameters.Dimensions.h + CG_ParamSection.Parameters.Dimensions.tf)
                            LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_T_BF, CG_ParamSection.Parameters.Dimensions.b)
                            LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B, CG_ParamSection.Parameters.Dimensions.tw)
                            LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_T_HF, CG_ParamSection.Parameters.Dimensions.tf)
                        Else
                            LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H, CG_ParamSection.Parameters.Dimensions.h + CG_ParamSection.Parameters.Dimensions.tf)
                            ' The end depth adds the start flange depth tf. Flange and web widths
                            ' stay the same along the member.
                            LabelData.Concrete.SetTapered(CG_ParamSection.Parameters.DimensionsEnd.h + CG_ParamSection.Parameters.Dimensions.tf)
                            ' Only the depth gets an end value through SetTapered. T_BF, BEAM_B
                            ' and T_HF are written once for the whole member.
                            LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_T_BF, CG_ParamSection.Parameters.Dimensions.b)
                            LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B, CG_ParamSection.Parameters.Dimensions.tw)
                            LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_T_HF, CG_ParamSection.Parameters.Dimensions.tf)
                        End If
                    End If
                    function_return = True
                End If

            ' Only concrete writers exist. Like the concrete TUP, the choice between the two forms
            ' follows ElementType.
            Case ESectionType.TUpRolled
                If (CG_ParamSection.Material = EMaterial.Concrete) Then
                    If (CG_ParamSection.ElementType = EElementType.CrossSectionType_1dSymmXY) Then
                        LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_T
                        ' The column form stores the family h, b, h1, h2, l1 and l2 directly,
                        ' matching what RSA2CG_PRS reads from CONCR_COL_T.
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H, CG_ParamSection.Parameters.Dimensions.h)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B, CG_ParamSection.Parameters.Dimensions.b)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_H1, CG_ParamSection.Parameters.Dimensions.h1)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_H2, CG_ParamSection.Parameters.Dimensions.h2)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_L1, CG_ParamSection.Parameters.Dimensions.l1)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_L2, CG_ParamSection.Parameters.Dimensions.l2)
                    Else
                        ' CONCR_BEAM_T is read back as TUP, so a TUpRolled written in beam form
                        ' comes back as TUP.
                        LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_T
                        ' Here BEAM_H takes h as the overall depth, unlike the TUP beam form,
                        ' which adds tf.
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H, CG_ParamSection.Parameters.Dimensions.h)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_T_BF, CG_ParamSection.Parameters.Dimensions.b)
                        ' For the beam form the flange depth and web width are derived. h 700 and h1
                        ' 500 give T_HF 200, and b 800 with l1 and l2 of 250 give BEAM_B 300.
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_T_HF, CG_ParamSection.Parameters.Dimensions.h - CG_ParamSection.Parameters.Dimensions.h1)
                        LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B, CG_ParamSection.Parameters.Dimensions.b - CG_ParamSection.Parameters.Dimensions.l1 - CG_ParamSection.Parameters.Dimensions.l2)
                    End If
                    function_return = True
                End If

            ' Only a steel writer exists. Pipes are written as USER_TUBE even when they were read
            ' from TRON.
            Case ESectionType.Pipe
                If (CG_ParamSection.Material = EMaterial.Steel) Then
                    LabelData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_TUBE
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_USER_TUBE
                    Dim [dim] As RobotOM.IRobotBarSectionNonstdData = LabelData.CreateNonstd(0)
                    If Not (Tapered = True) Then
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D, CG_ParamSection.Parameters.Dimensions.d)
                        ' The wall t goes to TUBE_T, where the filled circle writes 0.
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_T, CG_ParamSection.Parameters.Dimensions.t)
                    Else
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D, CG_ParamSection.Parameters.Dimensions.d)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_T, CG_ParamSection.Parameters.Dimensions.t)
                        [dim] = LabelData.CreateNonstd(1)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D, CG_ParamSection.Parameters.DimensionsEnd.d)
                        [dim].SetValue(RobotOM.IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_T, CG_ParamSection.Parameters.DimensionsEnd.t)
                    End If
                    function_return = True
                End If

            ' Only a concrete writer exists, and the six values are written unchanged.
            Case ESectionType.ZfLike
                If (CG_ParamSection.Material = EMaterial.Concrete) Then
                    LabelData.ShapeType = RobotOM.IRobotBarSectionShapeType.I_BSST_CONCR_COL_Z
                    LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_H, CG_ParamSection.Parameters.Dimensions.h)
                    LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_BEAM_B, CG_ParamSection.Parameters.Dimensions.b)
                    LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_H1, CG_ParamSection.Parameters.Dimensions.h1)
                    LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_H2, CG_ParamSection.Parameters.Dimensions.h2)
                    LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_L1, CG_ParamSection.Parameters.Dimensions.l1)
                    LabelData.Concrete.SetValue(RobotOM.IRobotBarSectionConcreteDataValue.I_BSCDV_COL_L2, CG_ParamSection.Parameters.Dimensions.l2)
                    function_return = True
                End If

            ' Cable has no Material test, so any material writes the area. pLabeCable must be set
            ' whenever the section type is Cable.
            Case ESectionType.Cable
                ' The label's Data is assigned to a RobotBarCableData variable, so pLabeCable must
                ' carry cable data.
                Dim m_dimsCable As RobotOM.RobotBarCableData = pLabeCable.Data
                ' For cables only the area is written to the pLabeCable data, and LabelData is not
                ' changed. The warning test below still reads LabelData when Tapered is set.
                m_dimsCable.SectionAX = CG_ParamSection.Parameters.Characteristics.A
                function_return = True

            Case ESectionType.Undefined

        End Select

        ' The warning test runs only after a successful write, so a section type and material pair
        ' without a writer never warns.
        If (function_return = True) Then
            ' A tapered steel section is kept as two nonstandard records, one for the start and
            ' one for the end. If Tapered was asked for but the label holds one record or none,
            ' the end shape is missing and the user is warned by symbol name. Concrete branches
            ' call SetTapered or nothing and never create a nonstandard record, so a concrete
            ' label that GetTapered reports as tapered is not warned about.
            ' AndAlso skips reading LabelData.NonstdCount when Tapered is False. On the cable path
            ' LabelData must still be a valid object when the family is flagged tapered.
            Dim DimsEnd As Double
            ' Example: a steel Cross flagged Tapered creates only record 0, so it is warned about
            ' if NonstdCount reports 1. The local DimsEnd only receives GetTapered's output and is
            ' not read afterwards.
            If (Tapered = True) AndAlso Not ((CG_ParamSection.Material = EMaterial.Concrete) AndAlso LabelData.Concrete.GetTapered(DimsEnd)) AndAlso (LabelData.NonstdCount <= 1) Then
                ' SymbolName is used only here in this function, to name the section in the
                ' warning.
                Revit2Robot.TheLog.AddWarning(String.Format(My.Resources.Resources.R2R_WarnTapered, SymbolName), -1)
            End If
        End If
        ' A tapered warning is logged but does not change the result, which stays True.
        Return function_return
    End Function

End Module
