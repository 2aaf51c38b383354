' Maps a Revit structural type to a content-generator element type: beams and braces become Beam,
' columns become Column.
Imports Autodesk.Revit
Imports REX.ContentGenerator.Families

Module RevitContentGeneratorUtl
    Public Function RST2CG_ElementType(StructuralType As Autodesk.Revit.DB.Structure.StructuralType) As EElementType
        ' Starts at zero, which is returned unchanged for any StructuralType not matched below.
        Dim ElementType As EElementType = 0

        Select Case StructuralType
            Case Autodesk.Revit.DB.Structure.StructuralType.Beam, Autodesk.Revit.DB.Structure.StructuralType.Brace
                ElementType = EElementType.Beam

            Case Autodesk.Revit.DB.Structure.StructuralType.Column
                ElementType = EElementType.Column
        End Select

        RST2CG_ElementType = ElementType
    End Function

End Module
