' Maps the section data of a Revit FamilySymbol to the name and file path of a profile family.
' PRSTypSec, IsCable and IsTapered read 'Shape Type', 'Cable Material' and 'Tapered' from the
' symbol through TheRevitParameters, and their results suit the ShapeType, IsCable and IsTapered
' arguments of PRSFamilyName. PRSFamilyName composes a name such as STEEL_BEAM_I, and
' PRSFamilyFilePath turns a name into an .rfa path only when that file exists. Every miss yields
' 0, False or an empty string instead of an error. Option Compare Text makes string comparisons in
' this file case-insensitive.
Option Compare Text

Public Class clSectionPRS

#Region "Function for setting PRS section"

    '1. PRSFamilyFilePath
    Public Function PRSFamilyFilePath(ByVal FileName As String) As String

        ' The path is the common data location followed by \Revit\Profiles\, the file name and
        ' .rfa, taken from a REXEnvironment built with the fixed argument shown. For example,
        ' FileName STEEL_BEAM_I gives ...\Revit\Profiles\STEEL_BEAM_I.rfa.
        Dim result As String = New Autodesk.REX.Framework.REXEnvironment("2027").GetCommonDataLocation(False, False) & "\Revit\Profiles\" & FileName & ".rfa"

        ' A missing file yields an empty string rather than an error, so callers must test the
        ' result for emptiness.
        If Not TheFileSystemObject.FileExists(result) Then result = ""

        Return result

    End Function

    '2. PRSFamilyName
    Public Function PRSFamilyName(ByVal IsConcrete As Boolean, ByVal IsCable As Boolean, ByVal ShapeType As Integer, ByVal IsInverted As Boolean, ByVal IsFilled As Boolean, ByVal IsTapered As Boolean, ByVal StructuralType As Autodesk.Revit.DB.Structure.StructuralType) As String

        ' Precedence is cable, then concrete, then everything else, which is named as steel or
        ' wood. A structural type other than column, beam or brace, or a shape with no case below,
        ' leaves the result empty. IsInverted matters only for concrete beams, IsFilled only for
        ' the steel rectangular hollow shapes, and IsTapered is ignored for cables.
        Dim result As String
        Dim result_part As String
        result = ""
        result_part = ""

        ' Cables ignore shape, taper and the concrete flag. A cable column is STEEL_COL_CABLE, and
        ' a cable beam or brace is STEEL_BEAM_CABLE.
        If IsCable Then
            If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column Then
                result = "STEEL_COL_CABLE"
            ElseIf (StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam) Or (StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Brace) Then
                result = "STEEL_BEAM_CABLE"
            End If
        ElseIf IsConcrete Then
            ' Concrete columns get CONCRETE_COL_, or CONCRETE_TCOL_ when tapered, plus a code
            ' chosen by reading ShapeType as a ConcreteShapeType. For example, a tapered
            ' rectangular column gives CONCRETE_TCOL_CQ.
            If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column Then
                If IsTapered Then
                    result_part = "CONCRETE_TCOL_"
                Else
                    result_part = "CONCRETE_COL_"
                End If
                Select Case ShapeType
                    Case Autodesk.Revit.DB.Structure.StructuralSections.ConcreteShapeType.CShape
                        result = result_part & "C"
                    Case Autodesk.Revit.DB.Structure.StructuralSections.ConcreteShapeType.CircularShape
                        result = result_part & "CH"
                    Case Autodesk.Revit.DB.Structure.StructuralSections.ConcreteShapeType.RectangularShape
                        result = result_part & "CQ"
                    Case Autodesk.Revit.DB.Structure.StructuralSections.ConcreteShapeType.LShape
                        result = result_part & "L"
                    Case Autodesk.Revit.DB.Structure.StructuralSections.ConcreteShapeType.PentagonalShape
                        result = result_part & "P"
                    Case Autodesk.Revit.DB.Structure.StructuralSections.ConcreteShapeType.DoubleChannelShape
                        result = result_part & "R"
                    Case Autodesk.Revit.DB.Structure.StructuralSections.ConcreteShapeType.FlangedCShape
                        result = result_part & "T"
                    Case Autodesk.Revit.DB.Structure.StructuralSections.ConcreteShapeType.ZShape
                        result = result_part & "Z"
                End Select
            ElseIf (StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam) Or (StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Brace) Then
                ' Concrete beams and braces share one family set, and here ShapeType is also
                ' matched against the raw codes -1, -3 and -2. Codes -1 and -3 give R, and -2
                ' gives T, or T-INV when inverted. So an inverted, untapered beam with code -2
                ' becomes CONCRETE_BEAM_T-INV.
                If IsTapered Then
                    result_part = "CONCRETE_TBEAM_"
                Else
                    result_part = "CONCRETE_BEAM_"
                End If
                Select Case ShapeType
                    Case -1, -3
                        result = result_part & "R"
                    Case -2
                        If IsInverted Then
                            result = result_part & "T-INV"
                        Else
                            result = result_part & "T"
                        End If
                    Case Autodesk.Revit.DB.Structure.StructuralSections.ConcreteShapeType.LShape
                        result = result_part & "L"
                    Case Autodesk.Revit.DB.Structure.StructuralSections.ConcreteShapeType.RoundShape
                        result = result_part & "I"
                End Select
            End If
        Else
            ' This flag is set for the three shapes whose name takes the WOOD_ prefix below
            ' instead of STEEL_.
            Dim shape_need_join_in_another_object As Boolean = False
            If (StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column) Or (StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam) Or (StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Brace) Then
                ' ShapeType is read as a SteelShapeType here, and several values share one code.
                ' For example, Channel and DoubleChannel both give C, and FlatBar and
                ' CircularSolid both give ROUND.
                Select Case ShapeType
                    Case Autodesk.Revit.DB.Structure.StructuralSections.SteelShapeType.CircularHollow
                        shape_need_join_in_another_object = True
                        result = "ROUND"
                    Case Autodesk.Revit.DB.Structure.StructuralSections.SteelShapeType.HollowRoundBar_Revit2014
                        shape_need_join_in_another_object = True
                        result = "RECT"
                    Case Autodesk.Revit.DB.Structure.StructuralSections.SteelShapeType.RectangularHollow_Revit2014
                        shape_need_join_in_another_object = True
                        result = "DRECT"
                    Case Autodesk.Revit.DB.Structure.StructuralSections.SteelShapeType.TrapezoidalShape
                        result = "BOX"
                    Case Autodesk.Revit.DB.Structure.StructuralSections.SteelShapeType.DoubleJamb
                        result = "BOX2"
                    Case Autodesk.Revit.DB.Structure.StructuralSections.SteelShapeType.Channel, Autodesk.Revit.DB.Structure.StructuralSections.SteelShapeType.DoubleChannel
                        result = "C"
                    Case Autodesk.Revit.DB.Structure.StructuralSections.SteelShapeType.FlatBar, Autodesk.Revit.DB.Structure.StructuralSections.SteelShapeType.CircularSolid
                        result = "ROUND"
                    Case Autodesk.Revit.DB.Structure.StructuralSections.SteelShapeType.AsymmetricISection
                        result = "I-ASYM"
                    Case Autodesk.Revit.DB.Structure.StructuralSections.SteelShapeType.ISection, Autodesk.Revit.DB.Structure.StructuralSections.SteelShapeType.TaperedFlangeISection, Autodesk.Revit.DB.Structure.StructuralSections.SteelShapeType.ColdFormedI
                        result = "I"
                    Case Autodesk.Revit.DB.Structure.StructuralSections.SteelShapeType.CircularTube, Autodesk.Revit.DB.Structure.StructuralSections.SteelShapeType.CircularHollowWithTolerance2015
                        result = "HOLLOW-TUBE"
                    Case Autodesk.Revit.DB.Structure.StructuralSections.SteelShapeType.RectangularHollow, Autodesk.Revit.DB.Structure.StructuralSections.SteelShapeType.RectangularHollow_Revit2014WithTolerance2015
                        ' Filled rectangular hollow sections take the solid RECT code, and open
                        ' ones take HOLLOW-RECT.
                        If IsFilled Then
                            result = "RECT"
                        Else
                            result = "HOLLOW-RECT"
                        End If
                    Case Autodesk.Revit.DB.Structure.StructuralSections.SteelShapeType.TShape
                        result = "T"

                    Case Autodesk.Revit.DB.Structure.StructuralSections.SteelShapeType.GeneralPolygon2014
                        result = "POLYGON"
                End Select
            End If

            ' The prefix is added only when a shape code was found, so unmatched shapes stay empty
            ' instead of becoming a bare prefix. Columns get COL, and beams and braces get BEAM,
            ' with a T in front when tapered. For example, ISection on a tapered column gives
            ' STEEL_TCOL_I, and CircularHollow on a beam gives WOOD_BEAM_ROUND.
            If result <> "" Then
                If Not shape_need_join_in_another_object Then
                    If (StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column) Then
                        If IsTapered Then
                            result = "STEEL_TCOL_" & result
                        Else
                            result = "STEEL_COL_" & result
                        End If
                    ElseIf ((StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam) Or (StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Brace)) Then
                        If IsTapered Then
                            result = "STEEL_TBEAM_" & result
                        Else
                            result = "STEEL_BEAM_" & result
                        End If
                    End If
                Else
                    If (StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column) Then
                        If IsTapered Then
                            result = "WOOD_TCOL_" & result
                        Else
                            result = "WOOD_COL_" & result
                        End If
                    ElseIf ((StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam) Or (StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Brace)) Then
                        If IsTapered Then
                            result = "WOOD_TBEAM_" & result
                        Else
                            result = "WOOD_BEAM_" & result
                        End If
                    End If
                End If
            End If
        End If

        Return result
    End Function

    '3. PRSTypSec (integer)
    Public Function PRSTypSec(ByVal Symbol As Autodesk.Revit.DB.FamilySymbol) As Integer

        ' Reads 'Shape Type' as an integer, or converts a double with CInt, which rounds to the
        ' nearest integer and sends halves to even, so 2.6 gives 3 and 2.5 gives 2. A missing
        ' parameter or any other storage type returns 0.
        Dim result As Integer = 0
        Dim myParam As Autodesk.Revit.DB.Parameter = Nothing

        myParam = TheRevitParameters.GetParameterByDefinitionName(Symbol, "Shape Type")

        If Not myParam Is Nothing Then
            If myParam.StorageType = Autodesk.Revit.DB.StorageType.Integer Then
                result = myParam.AsInteger
            ElseIf myParam.StorageType = Autodesk.Revit.DB.StorageType.Double Then
                result = CInt(myParam.AsDouble)
            End If
        End If

        Return result
    End Function

    '4. IsCable
    Public Function IsCable(ByVal Symbol As Autodesk.Revit.DB.FamilySymbol) As Boolean

        ' Returns True only when 'Cable Material' is a string parameter holding non-blank text. A
        ' blank or whitespace-only value, a null string, a missing parameter or another storage
        ' type all give False.
        Dim result As Boolean = False

        Dim myParam As Autodesk.Revit.DB.Parameter = Nothing

        myParam = TheRevitParameters.GetParameterByDefinitionName(Symbol, "Cable Material")

        If Not myParam Is Nothing Then
            If myParam.StorageType = Autodesk.Revit.DB.StorageType.String Then
                If Len(Trim(myParam.AsString)) > 0 Then
                    result = True
                End If
            End If
        End If

        Return result
    End Function

    '5. IsTapered
    Public Function IsTapered(ByVal Symbol As Autodesk.Revit.DB.FamilySymbol) As Boolean

        ' Returns True when 'Tapered' is an integer parameter with any nonzero value. A missing or
        ' non-integer parameter counts as not tapered.
        Dim result As Boolean = False

        Dim myParam As Autodesk.Revit.DB.Parameter = Nothing

        myParam = TheRevitParameters.GetParameterByDefinitionName(Symbol, "Tapered")


        If Not myParam Is Nothing Then
            If myParam.StorageType = Autodesk.Revit.DB.StorageType.Integer Then
                If myParam.AsInteger() <> 0 Then
                    result = True
                End If
            End If
        End If

        Return result
    End Function


#End Region

End Class
