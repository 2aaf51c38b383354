' Keeps a module-wide registry of the Revit project's materials and translates materials in both
' directions between the Revit document and Robot material labels. MaterialsInit must run first to
' create the caches, and FindRevitMaterials then fills parallel name and id arrays that the
' name-based lookups scan. In the Revit-to-Robot direction, CreateRobotMaterial and
' FindMatchingRobotMaterial match a Robot database material by name, FindMatchingRobotMaterial
' also by strength, and otherwise a Create*Robot*Material function builds a label from a database
' default and overwrites its values from the Revit structural property set. In the Robot-to-Revit
' direction, CreateRevitMaterial and FindMatchingRevitMaterial reuse a same-named project
' material, duplicate a similar one or generate one through the content generator converters, and
' SetRevitMaterial writes the result onto a family instance. Results are cached in dictionaries,
' even empty ones, and MaterialsEnd drops those caches.
Option Compare Text
Imports REX.ContentGenerator
Imports REX.ContentGenerator.Families
Imports REX.DRevit2Robot.RevitUtl
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports REX.Foundation
Imports RobotOM
Imports RobotOM.IRobotLabelType
Imports RobotOM.IRobotMaterialType

Module Materials
    ''' <summary>
    ''' Names of the registered Revit materials, parallel to vMaterialId: index k in both arrays
    ''' describes the same material. Only indexes 0 to nMaterial - 1 hold data.
    ''' </summary>
    Private vMaterialName() As String
    ''' <summary>
    ''' Element ids matching vMaterialName index for index; lookups resolve them through the
    ''' document only when needed, so a stale id yields Nothing rather than an error.
    ''' </summary>
    Private vMaterialId() As ElementId
    ''' <summary>
    ''' Count of registered materials; it is reset only by MaterialsInit, and every scan loops from
    ''' 0 to nMaterial - 1.
    ''' </summary>
    Private nMaterial As Integer


    ''' <summary>
    ''' The values 0 to 5 of these constants are the codes GetRevitMaterialType returns and the Is*
    ''' predicates below classify; precast counts as concrete, and undefined counts as other.
    ''' </summary>
    Public Const RevitMaterialConcrete As Integer = 2
    Public Const RevitMaterialSteel As Integer = 1
    Public Const RevitMaterialWood As Integer = 3
    Public Const RevitMaterialPrecast As Integer = 5
    Public Const RevitMaterialOther As Integer = 4
    Public Const RevitMaterialUndefined As Integer = 0

    ''' <summary>
    ''' Cache of translation results keyed by material name, mapping to the name on the other side
    ''' (Robot label name or Revit material name). Empty results are stored too, so a name that
    ''' found no match is not searched again until MaterialsInit runs.
    ''' </summary>
    Private RecognizedMaterials As Dictionary(Of String, String)
    ''' <summary>
    ''' Cache from the trimmed upper-case Robot label name to the Revit material id chosen for it by
    ''' FindMatchingRevitMaterial.
    ''' </summary>
    Private RecognizedMaterialsId As Dictionary(Of String, ElementId)

    ' Store recognized materials
    Public Sub MaterialsInit()
        ' Dictionary keys compare ordinally and are not affected by Option Compare Text, which is
        ' why most callers trim and upper-case names before using them as keys.
        RecognizedMaterials = New Dictionary(Of String, String)
        RecognizedMaterialsId = New Dictionary(Of String, ElementId)
        RecognizedMaterialAliases = New Dictionary(Of String, Collection)
        ' Each array starts with one slot; AddMaterial grows them so that there is always one
        ' spare slot past the last used index.
        ReDim vMaterialName(0)
        ReDim vMaterialId(0)
        nMaterial = 0
    End Sub

    ''' <summary>
    ''' Clears the caches and shrinks the arrays but leaves nMaterial unchanged, so MaterialsInit
    ''' must run again before the module is reused.
    ''' </summary>
    Public Sub MaterialsEnd()
        ReDim vMaterialName(0)
        ReDim vMaterialId(0)
        RecognizedMaterials = Nothing
        RecognizedMaterialsId = Nothing
        RecognizedMaterialAliases = Nothing
    End Sub

    ''' <summary>
    ''' Appends one material to the parallel arrays. Example: with nMaterial = 2, the arrays are
    ''' resized to upper bound 3 and the new name and id go to index 2.
    ''' </summary>
    Public Sub AddMaterial(ByVal Material As Autodesk.Revit.DB.Material, Optional ByVal add2statistics As Boolean = True)
        nMaterial = nMaterial + 1
        ReDim Preserve vMaterialName(nMaterial)
        ReDim Preserve vMaterialId(nMaterial)
        vMaterialName(nMaterial - 1) = Material.Name
        vMaterialId(nMaterial - 1) = Material.Id
        ' Materials found already in the project are registered with add2statistics = False;
        ' materials this module creates through the converters use the default True and are
        ' counted, unless the transfer is in the IsEpilog4SMX state.
        If add2statistics AndAlso Not TransferEpilog.IsEpilog4SMX Then TheRevitStatistics.nMaterials += 1
    End Sub

    ''' <summary>
    ''' Registers every Material element of the current document without counting it in statistics;
    ''' it must run after MaterialsInit, otherwise the name scans of GetMaterialElem,
    ''' CreateRevitMaterial and FindMatchingRevitMaterial find nothing.
    ''' </summary>
    Public Sub FindRevitMaterials()
        Dim typeFilter As New List(Of Type)
        Dim returnedElements As Collections.Generic.IList(Of Element)
        typeFilter.Add(GetType(Autodesk.Revit.DB.Material))
        returnedElements = RevitUtl.GetAllElements(RevitUtl.TheRevitDocument, typeFilter)
        For Each elem As Element In returnedElements
            ' Each registration appends, so calling this twice without MaterialsInit in between
            ' lists every material twice.
            AddMaterial(CType(elem, Autodesk.Revit.DB.Material), False)
        Next elem
    End Sub

    ''' <summary>
    ''' Finds a registered project material by name for a concrete, steel or wood material type.
    ''' With an "other" or undefined type, none of the branches assign a result, so the function
    ''' returns Nothing even when the name exists.
    ''' </summary>
    Public Function GetMaterialElem(ByVal MaterialName As String, ByVal MaterType As Integer) As Autodesk.Revit.DB.Material
        Dim i As Integer
        Dim mElem As Autodesk.Revit.DB.Material
        Dim mId As ElementId
        GetMaterialElem = Nothing
        ' With On Error Resume Next, a failure while resolving an id just moves on to the next
        ' statement, and the loop continues with the remaining candidates.
        On Error Resume Next
        mElem = Nothing
        For i = 0 To nMaterial - 1
            ' Names are compared trimmed and case-insensitively; Option Compare Text already makes
            ' the = comparison case-insensitive, and UCase keeps it so either way. Example: " c30
            ' " matches "C30".
            If Trim(UCase(vMaterialName(i))) = Trim(UCase(MaterialName)) Then
                mId = vMaterialId(i)
                mElem = Nothing
                mElem = RevitUtl.TheRevitDocument.GetElement(mId)
                If Not mElem Is Nothing Then
                    If IsRevitMaterialConcrete(MaterType) Then
                        GetMaterialElem = mElem
                    ElseIf IsRevitMaterialSteel(MaterType) Then
                        GetMaterialElem = mElem
                    ElseIf IsRevitMaterialWood(MaterType) Then
                        GetMaterialElem = mElem
                    End If
                    ' The first matching name whose id still resolves wins; later materials with
                    ' the same name are not examined.
                    If Not GetMaterialElem Is Nothing Then Exit Function
                End If
            End If
        Next i
    End Function

    ''' <summary>
    ''' Resolves the material of an element in three stages: its material parameter, then the same
    ''' lookup applied to its type element, then the material of its category. Each stage runs only
    ''' while the result is still Nothing.
    ''' </summary>
    Public Function GetMaterialElem(ByVal Element As Element) As Autodesk.Revit.DB.Material
        On Error Resume Next
        GetMaterialElem = Nothing
        ' Which parameter counts as the material parameter is decided by TheRevitParameters; only
        ' a parameter that stores an ElementId is followed.
        Dim param As Parameter = Revit2Robot.TheRevitParameters.GetMaterialParameter(Element)
        If Not param Is Nothing Then
            If param.StorageType = StorageType.ElementId Then
                Dim materialId As ElementId = param.AsElementId
                ' TryCast returns Nothing when the id points to an element that is not a Material,
                ' so that case falls through to the next stage instead of raising.
                GetMaterialElem = TryCast(TheRevitDocument.GetElement(materialId), Autodesk.Revit.DB.Material)
            End If
        End If
        If GetMaterialElem Is Nothing Then
            ' The recursive call below repeats the parameter lookup on the element's type, so an
            ' instance without its own material inherits the type's material.
            Dim EntElem As ElementId = Element.GetTypeId
            If Not EntElem Is Nothing Then
                If EntElem <> ElementId.InvalidElementId Then
                    Dim TypeElem As Element = TheRevitDocument.GetElement(EntElem)
                    If Not TypeElem Is Nothing Then GetMaterialElem = GetMaterialElem(TypeElem)
                End If
            End If
        End If
        If GetMaterialElem Is Nothing Then
            ' The last fallback is the category material, which may itself be Nothing; the
            ' function then returns Nothing.
            If Not Element.Category Is Nothing Then GetMaterialElem = Element.Category.Material
        End If
    End Function

    ''' <summary>
    ''' Undefined (0) is grouped with other (4); these two codes are the ones the concrete, steel
    ''' and wood lookups reject.
    ''' </summary>
    Public Function IsRevitMaterialOther(ByVal MaterType As Integer) As Boolean
        Dim ret As Boolean = False
        If MaterType = RevitMaterialOther Or MaterType = RevitMaterialUndefined Then ret = True
        Return ret
    End Function
    ''' <summary>
    ''' Precast (5) is treated as concrete everywhere this predicate is used, for example when
    ''' choosing the Robot database list or the material template.
    ''' </summary>
    Public Function IsRevitMaterialConcrete(ByVal MaterType As Integer) As Boolean
        Dim ret As Boolean = False
        If MaterType = RevitMaterialConcrete Or MaterType = RevitMaterialPrecast Then ret = True
        Return ret
    End Function
    Public Function IsRevitMaterialSteel(ByVal MaterType As Integer) As Boolean
        Dim ret As Boolean = False
        If MaterType = RevitMaterialSteel Then ret = True
        Return ret
    End Function
    Public Function IsRevitMaterialWood(ByVal MaterType As Integer) As Boolean
        Dim ret As Boolean = False
        If MaterType = RevitMaterialWood Then ret = True
        Return ret
    End Function

    ''' <summary>
    ''' Robot material names are cut to RobotMaterialNameLimit - 1 characters with Left; a
    ''' 70-character Revit name therefore maps to its first 61 characters, and two long names that
    ''' share those characters map to the same label.
    ''' </summary>
    Public Const RobotMaterialNameLimit As Integer = 62

    ''' <summary>
    ''' Maps a Robot material type code to a Revit material code: 2 becomes concrete, 4 becomes wood
    ''' and any other code becomes steel, so the result is never "other", undefined or precast.
    ''' </summary>
    Public Function RSA2RSTMaterialType(ByVal RSAMaterialType As Integer) As Integer
        Dim retMaterialType = RevitMaterialSteel
        Select Case RSAMaterialType
            Case 2
                retMaterialType = RevitMaterialConcrete
            Case 4
                retMaterialType = RevitMaterialWood
            Case Else
        End Select
        Return retMaterialType
    End Function
    ''' <summary>
    ''' Inverse mapping to Robot codes: concrete gives 2, wood gives 4, and anything else gives 1.
    ''' Precast is not a RevitMaterialConcrete case, so RST2RSAMaterialType(5) returns 1.
    ''' </summary>
    Public Function RST2RSAMaterialType(ByVal RSTMaterialType As Integer) As Integer
        Dim retMaterialType = 1
        Select Case RSTMaterialType
            Case RevitMaterialConcrete
                retMaterialType = 2
            Case RevitMaterialWood
                retMaterialType = 4
            Case Else
        End Select
        Return retMaterialType
    End Function

    ' 2018 version has material aspect as Parameter.
    ' 2019 version has material aspect as PropertySetMariel and Structural Asset as PropertySetElement
    Public Function TryGetMaterialAspectPropertySet(ByVal FamilyInstanceMaterialElem As Object) As Autodesk.Revit.DB.Element
        ' The argument is typed Object, so StructuralAssetId is resolved late-bound at run time; a
        ' Material or any object exposing that property works.
        Dim materialPropertySetElemId As ElementId = FamilyInstanceMaterialElem.StructuralAssetId
        Dim materialPropertySetElem As Autodesk.Revit.DB.Element = TheRevitDocument.GetElement(materialPropertySetElemId)
        ' When the structural asset id does not resolve to an element, the material itself is
        ' returned, so callers read the structural parameters from whichever element is found and
        ' need no separate branch.
        If materialPropertySetElem Is Nothing Then
            Return FamilyInstanceMaterialElem
        End If
        Return materialPropertySetElem
    End Function

    ''' <summary>
    ''' Copies one parameter of MaterialElem into item, multiplied by coeff. Example with the
    ''' default coeff: a stored value of 2.0 gives 2.0 * 3.280839895013123, about 6.5617; callers
    ''' pass coeff = 1 to copy a value unchanged.
    ''' </summary>
    Private Sub SetRobotMaterDataItem(ByRef item As Double, ByVal MaterialElem As Autodesk.Revit.DB.Element, ByVal paramId As BuiltInParameter, Optional ByVal coeff As Double = 3.280839895013123)
        ' If the parameter is missing, the call on Nothing raises, the error is skipped and
        ' MaterialValue stays 0.
        On Error Resume Next
        Dim MaterialValue As Double = 0
        MaterialValue = MaterialElem.Parameter(paramId).AsDouble
        ' A zero value never overwrites item, so whatever the label already holds, for example
        ' from LoadFromDBase, survives a missing or zero Revit parameter.
        If Not MaterialValue = 0 Then
            item = MaterialValue * coeff
        End If
    End Sub

    ''' <summary>
    ''' Fills the elastic values E, Nu, Kirchoff and LX plus RO of a Robot material from a Revit
    ''' element. ForceMaterialBehavior = -1 means the behaviour is read from the element; 0, 1 or 2
    ''' selects one of the three parameter sets directly.
    ''' </summary>
    Private Sub SetRobotMaterData(ByVal labelData As RobotMaterialData, ByVal MaterialElem As Autodesk.Revit.DB.Element, Optional ByVal ForceMaterialBehavior As Integer = -1)
        Dim parMaterBehaviour As Parameter
        Dim MaterBehaviour As Integer = ForceMaterialBehavior
        If Not MaterialElem Is Nothing Then
            ' If the behaviour parameter is absent or not an integer, MaterBehaviour stays -1,
            ' none of the three branches run, and the fallback below tries all three parameter
            ' sets.
            If MaterBehaviour = -1 Then
                parMaterBehaviour = MaterialElem.Parameter(CType(-1140322, BuiltInParameter))
                If Not (parMaterBehaviour Is Nothing OrElse parMaterBehaviour.StorageType <> StorageType.Integer) Then
                    MaterBehaviour = parMaterBehaviour.AsInteger
                End If
            End If
            ' Each behaviour value reads E, Nu, Kirchoff and LX from its own group of parameters;
            ' Nu and LX are copied with coeff 1, while E and Kirchoff use the default coeff.
            If MaterBehaviour = 0 Then
                SetRobotMaterDataItem(labelData.E, MaterialElem, CType(-1140401, BuiltInParameter))
                SetRobotMaterDataItem(labelData.Nu, MaterialElem, CType(-1140412, BuiltInParameter), 1)
                SetRobotMaterDataItem(labelData.Kirchoff, MaterialElem, CType(-1140413, BuiltInParameter))
                SetRobotMaterDataItem(labelData.LX, MaterialElem, CType(-1140415, BuiltInParameter), 1)
            ElseIf MaterBehaviour = 1 Then
                SetRobotMaterDataItem(labelData.E, MaterialElem, CType(-1140300, BuiltInParameter))
                SetRobotMaterDataItem(labelData.Nu, MaterialElem, CType(-1140303, BuiltInParameter), 1)
                SetRobotMaterDataItem(labelData.Kirchoff, MaterialElem, CType(-1140306, BuiltInParameter))
                SetRobotMaterDataItem(labelData.LX, MaterialElem, CType(-1140310, BuiltInParameter), 1)
            ElseIf MaterBehaviour = 2 Then
                SetRobotMaterDataItem(labelData.E, MaterialElem, CType(-1152301, BuiltInParameter))
                SetRobotMaterDataItem(labelData.Nu, MaterialElem, CType(-1152303, BuiltInParameter), 1)
                SetRobotMaterDataItem(labelData.Kirchoff, MaterialElem, CType(-1152305, BuiltInParameter))
                SetRobotMaterDataItem(labelData.LX, MaterialElem, CType(-1152306, BuiltInParameter), 1)
            End If
            ' Only the top-level call falls back. While E is still zero, it retries with each
            ' behaviour it has not tried, in the order 0, 1, 2. The recursive calls pass a forced
            ' behaviour, so they never recurse again. A nonzero E, from the database load or the
            ' first pass, stops the fallback.
            If ForceMaterialBehavior = -1 Then
                If Not MaterBehaviour = 0 Then
                    If labelData.E = 0 Then SetRobotMaterData(labelData, MaterialElem, 0)
                End If
                If Not MaterBehaviour = 1 Then
                    If labelData.E = 0 Then SetRobotMaterData(labelData, MaterialElem, 1)
                End If
                If Not MaterBehaviour = 2 Then
                    If labelData.E = 0 Then SetRobotMaterData(labelData, MaterialElem, 2)
                End If
            End If
            ' RO is set on every pass, recursive ones included, with its own scaling factor; a
            ' zero or missing density keeps the existing RO.
            SetRobotMaterDataItem(labelData.RO, MaterialElem, CType(-1152313, BuiltInParameter), 346.31857640428603)
        End If
    End Sub

    ''' <summary>
    ''' Creates and stores a concrete Robot label named after the Revit material, or returns the
    ''' existing label's name. The result is the truncated name, or "" when label creation returns
    ''' Nothing.
    ''' </summary>
    Public Function CreateRobotConcreteMaterial(ByVal DefaultRobotMaterial As String, ByVal FamilyInstanceMaterialElem As Autodesk.Revit.DB.Material) As String
        Dim retName As String = ""
        ' create a new material - it shouldn't fail
        If Not m_LabServ.IsAvailable(I_LT_MATERIAL, Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1)) Then
            ' If a material label with the truncated name already exists, the Else branch returns
            ' that name unchanged and none of the Revit values are copied into it.
            Dim newLabel As RobotLabel = m_LabServ.Create(I_LT_MATERIAL, Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1))
            If Not newLabel Is Nothing Then
                Dim labelData As RobotMaterialData = newLabel.Data

                ' Loading the database default first gives every field a value; the Revit copies
                ' below then overwrite only the fields whose Revit parameter is nonzero.
                labelData.LoadFromDBase(DefaultRobotMaterial)
                ' Name, Nuance and secondName all receive the same truncated Revit name, so the
                ' label can later be matched back to the Revit material by name.
                labelData.Name = Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1)
                labelData.Nuance = Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1)
                labelData.secondName = Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1)
                labelData.Type = I_MT_CONCRETE

                ' Values are read from the structural property set when the material has one,
                ' otherwise from the material itself.
                Dim MaterialPropertySetElem As Autodesk.Revit.DB.Element = TryGetMaterialAspectPropertySet(FamilyInstanceMaterialElem)
                SetRobotMaterData(labelData, MaterialPropertySetElem)
                ' For concrete, the design strength RE comes from the concrete compression
                ' parameter, the same one GetRevitMaterialParams reads as concreteCompression.
                SetRobotMaterDataItem(labelData.RE, MaterialPropertySetElem, CType(-1140314, BuiltInParameter))

                ' Edits to labelData take effect in Robot only after Store; if Store were skipped,
                ' the label would keep no Revit values.
                m_LabServ.Store(newLabel)

                retName = newLabel.Name
            End If
        Else
            retName = Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1)
        End If
        Return retName
    End Function
    ''' <summary>
    ''' Duplicates SimilarRevitMaterial under the Robot label name; NewRevitMaterial receives the
    ''' new element, or Nothing, in which case "" is returned.
    ''' </summary>
    Public Function CreateRevitConcreteMaterial(ByVal SimilarRevitMaterial As Autodesk.Revit.DB.Material, ByVal MaterialData As RobotMaterialData, ByRef NewRevitMaterial As Autodesk.Revit.DB.Material) As String
        Dim retName As String = ""
        NewRevitMaterial = CreateDuplicatedRevitMaterial(SimilarRevitMaterial, MaterialData)
        If Not NewRevitMaterial Is Nothing Then retName = NewRevitMaterial.Name
        Return retName
    End Function

    ''' <summary>
    ''' Same flow as the concrete version, but the label type is steel and yield strength, tensile
    ''' strength and a reduction coefficient are copied in addition to the elastic values.
    ''' </summary>
    Public Function CreateRobotSteelMaterial(ByVal DefaultRobotMaterial As String, ByVal FamilyInstanceMaterialElem As Autodesk.Revit.DB.Material) As String
        Dim retName As String = ""
        ' create a new material - it shouldn't fail
        If Not m_LabServ.IsAvailable(I_LT_MATERIAL, Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1)) Then
            Dim newLabel As RobotLabel = m_LabServ.Create(I_LT_MATERIAL, Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1))
            If Not newLabel Is Nothing Then
                Dim labelData As RobotMaterialData = newLabel.Data

                labelData.LoadFromDBase(DefaultRobotMaterial)
                labelData.Name = Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1)
                labelData.Nuance = Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1)
                labelData.secondName = Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1)
                labelData.Type = I_MT_STEEL

                Dim MaterialPropertySetElem As Autodesk.Revit.DB.Element = TryGetMaterialAspectPropertySet(FamilyInstanceMaterialElem)
                SetRobotMaterData(labelData, MaterialPropertySetElem)
                ' RE and RT come from the same parameters that GetRevitMaterialParams reads as
                ' minimumYieldStress and minimumTensileStrength, which RobotRevitMaterialsEqual
                ' later compares against RE and RT.
                SetRobotMaterDataItem(labelData.RE, MaterialPropertySetElem, CType(-1140318, BuiltInParameter))
                SetRobotMaterDataItem(labelData.RT, MaterialPropertySetElem, CType(-1140319, BuiltInParameter))
                ' The coefficient is copied unscaled (coeff 1) because it is a ratio, not a
                ' stress.
                SetRobotMaterDataItem(labelData.CS, MaterialPropertySetElem, CType(-1140320, BuiltInParameter), 1R)

                m_LabServ.Store(newLabel)

                retName = newLabel.Name
            End If
        Else
            retName = Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1)
        End If
        Return retName
    End Function
    Public Function CreateRevitSteelMaterial(ByVal SimilarRevitMaterial As Autodesk.Revit.DB.Material, ByVal MaterialData As RobotMaterialData, ByRef NewRevitMaterial As Autodesk.Revit.DB.Material) As String
        Dim retName As String = ""
        NewRevitMaterial = CreateDuplicatedRevitMaterial(SimilarRevitMaterial, MaterialData)
        If Not NewRevitMaterial Is Nothing Then retName = NewRevitMaterial.Name
        Return retName
    End Function

    ''' <summary>
    ''' Same flow for timber. In addition to the steel fields, it copies the timber strengths for
    ''' bending, shear, tension and compression, then derives GMean.
    ''' </summary>
    Public Function CreateRobotTimberMaterial(ByVal DefaultRobotMaterial As String, ByVal FamilyInstanceMaterialElem As Autodesk.Revit.DB.Material) As String
        Dim retName As String = ""
        ' create a new material - it shouldn't fail
        If Not m_LabServ.IsAvailable(I_LT_MATERIAL, Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1)) Then
            Dim newLabel As RobotLabel = m_LabServ.Create(I_LT_MATERIAL, Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1))
            If Not newLabel Is Nothing Then
                Dim labelData As RobotMaterialData = newLabel.Data

                labelData.LoadFromDBase(DefaultRobotMaterial)
                labelData.Name = Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1)
                labelData.Nuance = Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1)
                labelData.secondName = Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1)
                labelData.Type = I_MT_TIMBER

                Dim MaterialPropertySetElem As Autodesk.Revit.DB.Element = TryGetMaterialAspectPropertySet(FamilyInstanceMaterialElem)
                SetRobotMaterData(labelData, MaterialPropertySetElem)
                SetRobotMaterDataItem(labelData.RE, MaterialPropertySetElem, CType(-1140318, BuiltInParameter))
                SetRobotMaterDataItem(labelData.RT, MaterialPropertySetElem, CType(-1140319, BuiltInParameter))
                SetRobotMaterDataItem(labelData.CS, MaterialPropertySetElem, CType(-1140320, BuiltInParameter), 1.0)
                ' The bending, axial compression and transverse compression strengths set here are
                ' the three values RobotRevitMaterialsEqual checks for wood.
                SetRobotMaterDataItem(labelData.RE_Bending, MaterialPropertySetElem, CType(-1140414, BuiltInParameter), 3.280839895013123)
                SetRobotMaterDataItem(labelData.RE_Shear, MaterialPropertySetElem, CType(-1140409, BuiltInParameter), 3.280839895013123)
                SetRobotMaterDataItem(labelData.RE_AxTens, MaterialPropertySetElem, CType(-1140414, BuiltInParameter), 1.9685039370078738)
                SetRobotMaterDataItem(labelData.RE_TrTens, MaterialPropertySetElem, CType(-1140410, BuiltInParameter), 3.280839895013123)
                SetRobotMaterDataItem(labelData.RE_AxCompr, MaterialPropertySetElem, CType(-1140407, BuiltInParameter), 3.280839895013123)
                SetRobotMaterDataItem(labelData.RE_TrCompr, MaterialPropertySetElem, CType(-1140408, BuiltInParameter), 3.280839895013123)

                ' GMean copies Kirchoff as it stands after SetRobotMaterData, so this line must
                ' stay after that call or it would copy the database default.
                labelData.GMean = labelData.Kirchoff

                m_LabServ.Store(newLabel)

                retName = newLabel.Name
            End If
        Else
            retName = Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1)
        End If
        Return retName
    End Function
    Public Function CreateRevitTimberMaterial(ByVal SimilarRevitMaterial As Autodesk.Revit.DB.Material, ByVal MaterialData As RobotMaterialData, ByRef NewRevitMaterial As Autodesk.Revit.DB.Material) As String
        Dim retName As String = ""
        NewRevitMaterial = CreateDuplicatedRevitMaterial(SimilarRevitMaterial, MaterialData)
        If Not NewRevitMaterial Is Nothing Then retName = NewRevitMaterial.Name
        Return retName
    End Function

    ''' <summary>
    ''' Same flow and fields as the steel version, with the label type set to aluminium.
    ''' </summary>
    Public Function CreateRobotAluminumMaterial(ByVal DefaultRobotMaterial As String, ByVal FamilyInstanceMaterialElem As Autodesk.Revit.DB.Material) As String
        Dim retName As String = ""
        ' create a new material - it shouldn't fail
        If Not m_LabServ.IsAvailable(I_LT_MATERIAL, Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1)) Then
            Dim newLabel As RobotLabel = m_LabServ.Create(I_LT_MATERIAL, Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1))
            If Not newLabel Is Nothing Then
                Dim labelData As RobotMaterialData = newLabel.Data

                labelData.LoadFromDBase(DefaultRobotMaterial)
                labelData.Name = Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1)
                labelData.Nuance = Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1)
                labelData.secondName = Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1)
                labelData.Type = I_MT_ALUMINIUM

                Dim MaterialPropertySetElem As Autodesk.Revit.DB.Element = TryGetMaterialAspectPropertySet(FamilyInstanceMaterialElem)
                SetRobotMaterData(labelData, MaterialPropertySetElem)
                SetRobotMaterDataItem(labelData.RE, MaterialPropertySetElem, CType(-1140318, BuiltInParameter))
                SetRobotMaterDataItem(labelData.RT, MaterialPropertySetElem, CType(-1140319, BuiltInParameter))
                SetRobotMaterDataItem(labelData.CS, MaterialPropertySetElem, CType(-1140320, BuiltInParameter), 1.0)

                m_LabServ.Store(newLabel)

                retName = newLabel.Name
            End If
        Else
            retName = Left(FamilyInstanceMaterialElem.Name, RobotMaterialNameLimit - 1)
        End If
        Return retName
    End Function
    ''' <summary>
    ''' Duplicates the similar Revit material under the Robot label name; NewRevitMaterial receives
    ''' the new element, or Nothing, in which case "" is returned.
    ''' </summary>
    Public Function CreateRevitAluminiumMaterial(ByVal SimilarRevitMaterial As Autodesk.Revit.DB.Material, ByVal MaterialData As RobotMaterialData, ByRef NewRevitMaterial As Autodesk.Revit.DB.Material) As String
        Dim retName As String = ""
        NewRevitMaterial = CreateDuplicatedRevitMaterial(SimilarRevitMaterial, MaterialData)
        If Not NewRevitMaterial Is Nothing Then retName = NewRevitMaterial.Name
        Return retName
    End Function

    ''' <summary>
    ''' Returns Nothing when either argument is Nothing; otherwise the new material takes the Robot
    ''' label name unchanged. Material.Duplicate changes the document, so it needs an open Revit
    ''' transaction.
    ''' </summary>
    Public Function CreateDuplicatedRevitMaterial(ByVal SimilarRevitMaterial As Autodesk.Revit.DB.Material, ByVal MaterialData As RobotMaterialData) As Autodesk.Revit.DB.Material
        Dim ret As Autodesk.Revit.DB.Material = Nothing
        If Not SimilarRevitMaterial Is Nothing AndAlso Not MaterialData Is Nothing Then
            ret = SimilarRevitMaterial.Duplicate(MaterialData.Name)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns the Robot material name for a Revit material: first the cache, then an exact name in
    ''' the project's Robot material database, then a newly created label. For types other than
    ''' concrete, steel or wood, "" is returned and cached.
    ''' </summary>
    Public Function CreateRobotMaterial(ByVal MaterialElem As Autodesk.Revit.DB.Material, ByVal materType As Integer) As String
        Dim retName As String = ""
        ' The key is the name truncated to the Robot limit, trimmed and upper-cased, the same
        ' normalization that FindMatchingRobotMaterial uses, so both functions share cache
        ' entries.
        If RecognizedMaterials.ContainsKey(Trim(UCase(Left(MaterialElem.Name, RobotMaterialNameLimit - 1)))) Then
            retName = RecognizedMaterials(Trim(UCase(Left(MaterialElem.Name, RobotMaterialNameLimit - 1))))
        Else
            Dim rsaMaterDb As RobotMaterialDatabase
            Dim sMaterDb As String
            Dim materNames As RobotNamesArray = Nothing
            Dim materName As String
            rsaMaterDb = Revit2Robot.TheRobotProjectPreferences.Materials
            sMaterDb = rsaMaterDb.Name
            'Find a match for RSA
            If IsRevitMaterialConcrete(materType) Then
                materNames = rsaMaterDb.Get(I_MT_CONCRETE)
            ElseIf IsRevitMaterialSteel(materType) Then
                materNames = rsaMaterDb.Get(I_MT_STEEL)
            ElseIf IsRevitMaterialWood(materType) Then
                materNames = rsaMaterDb.Get(I_MT_TIMBER)
            End If
            If Not materNames Is Nothing Then
                Dim i As Integer
                ' RobotNamesArray is indexed from 1 to Count; blank entries are skipped so an
                ' empty name cannot match.
                For i = 1 To materNames.Count
                    materName = materNames.Get(i)
                    If Not Trim(materName) = "" Then
                        If Trim(UCase(materName)) = Trim(UCase(Left(MaterialElem.Name, RobotMaterialNameLimit - 1))) Then
                            retName = materName
                            Exit For
                        End If
                    End If
                Next i
            End If
            'If we haven't found a match, create a new material for sure
            If retName = "" Then
                ' The default database material for the type is the template whose values the new
                ' label starts from.
                If IsRevitMaterialConcrete(materType) Then
                    retName = CreateRobotConcreteMaterial(Revit2Robot.TheRobotProjectPreferences.Materials.GetDefault(I_MT_CONCRETE), MaterialElem)
                ElseIf IsRevitMaterialSteel(materType) Then
                    retName = CreateRobotSteelMaterial(Revit2Robot.TheRobotProjectPreferences.Materials.GetDefault(I_MT_STEEL), MaterialElem)
                ElseIf IsRevitMaterialWood(materType) Then
                    retName = CreateRobotTimberMaterial(Revit2Robot.TheRobotProjectPreferences.Materials.GetDefault(I_MT_TIMBER), MaterialElem)
                End If
            End If
            ' The result is cached even when empty; Add throws on a duplicate key, which the
            ' ContainsKey check at the top of this function excludes.
            RecognizedMaterials.Add(Trim(UCase(Left(MaterialElem.Name, RobotMaterialNameLimit - 1))), retName)
        End If
        Return retName
    End Function

    ''' <summary>
    ''' Finds or creates the Revit material for a Robot label. Order of tries: cache, a project
    ''' material with the same name, a similar material that already carries the name, and finally a
    ''' duplicate of a similar material. NewMaterialElem is set only in the duplicate case.
    ''' </summary>
    Public Function CreateRevitMaterial(ByVal LabelData As RobotMaterialData, ByRef NewMaterialElem As Autodesk.Revit.DB.Material) As String
        Dim ret As String = ""
        Dim i As Integer
        Dim matName As String
        ' Here the key is the label name as it is, without trimming, upper-casing or truncation.
        If RecognizedMaterials.ContainsKey(LabelData.Name) Then
            ret = RecognizedMaterials(LabelData.Name)
            Return ret
        End If
        ' The project name wins when found; ret then holds the Revit spelling of the name and
        ' NewMaterialElem is left untouched.
        For i = 0 To nMaterial - 1
            matName = vMaterialName(i)
            If Not Trim(matName) = "" Then
                If Trim(UCase(matName)) = Trim(UCase(LabelData.Name)) Then
                    ret = matName
                    Exit For
                End If
            End If
        Next i
        If ret = "" Then
            Dim SimilarRevitMat As Autodesk.Revit.DB.Material = Nothing
            ' FindMatchingRevitMaterial may itself generate a new Revit material, register it with
            ' AddMaterial and return it, in which case its name already equals the label name.
            SimilarRevitMat = FindMatchingRevitMaterial(LabelData, RSA2RSTMaterialType(LabelData.Type))
            If Not SimilarRevitMat Is Nothing Then
                ' Under Option Compare Text this comparison is case-insensitive, so a similar
                ' material differing only in case is reused instead of duplicated.
                If SimilarRevitMat.Name = LabelData.Name Then
                    ret = SimilarRevitMat.Name
                Else
                    ' Only concrete, steel and timber labels are duplicated; for other types ret
                    ' stays "" and that empty result is cached.
                    If LabelData.Type = I_MT_CONCRETE Then
                        ret = CreateRevitConcreteMaterial(SimilarRevitMat, LabelData, NewMaterialElem)
                    ElseIf LabelData.Type = I_MT_STEEL Then
                        ret = CreateRevitSteelMaterial(SimilarRevitMat, LabelData, NewMaterialElem)
                    ElseIf LabelData.Type = I_MT_TIMBER Then
                        ret = CreateRevitTimberMaterial(SimilarRevitMat, LabelData, NewMaterialElem)
                    End If
                End If
            End If
        End If
        RecognizedMaterials.Add(LabelData.Name, ret)
        Return ret
    End Function
    ''' <summary>
    ''' Looks up the Robot label by name and translates it. With AlwaysReturnMaterial, a name that
    ''' resolved to an existing project material, which leaves NewMaterialElem empty, is turned back
    ''' into an element.
    ''' </summary>
    Public Function CreateRevitMaterial(ByVal RobotLabelName As String, ByRef NewMaterialElem As Autodesk.Revit.DB.Material, Optional ByVal AlwaysReturnMaterial As Boolean = False) As String
        Dim ret As String = ""
        Dim RobotLabel As RobotLabel = Nothing
        Dim RobotMaterialData As RobotMaterialData = Nothing
        ' Returns "" without touching NewMaterialElem when Robot has no material label with this
        ' name.
        If m_LabServ.IsAvailable(I_LT_MATERIAL, RobotLabelName) Then
            RobotLabel = m_LabServ.Get(I_LT_MATERIAL, RobotLabelName)
            If Not RobotLabel Is Nothing Then
                RobotMaterialData = RobotLabel.Data
                ret = CreateRevitMaterial(RobotMaterialData, NewMaterialElem)
                If AlwaysReturnMaterial AndAlso Not ret = "" AndAlso NewMaterialElem Is Nothing Then
                    ' RSA2RSTMaterialType always yields concrete, steel or wood, so
                    ' GetMaterialElem's type filter accepts it and the lookup depends only on the
                    ' name.
                    NewMaterialElem = GetMaterialElem(ret, RSA2RSTMaterialType(RobotMaterialData.Type))
                End If
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Overload for callers that need only the name; the element from the ByRef argument is
    ''' discarded.
    ''' </summary>
    Public Function CreateRevitMaterial(ByVal RobotLabelName As String) As String
        Dim ret As String
        ret = CreateRevitMaterial(RobotLabelName, Nothing)
        Return ret
    End Function

    ''' <summary>
    ''' Finds a Robot database material for a Revit material without creating labels in the model:
    ''' cache first, then an exact name, then the first database entry whose strengths lie within
    ''' 0.1 %, then 2 %, then 5 % of the Revit values. Tighter passes run first so a closer match is
    ''' preferred over an earlier entry in the list.
    ''' </summary>
    Public Function FindMatchingRobotMaterial(ByVal MaterialElem As Autodesk.Revit.DB.Material, ByVal materType As Integer) As String
        Dim retName As String = ""
        ' Uses the same normalized key as CreateRobotMaterial, so an earlier result from either
        ' function is returned here.
        If RecognizedMaterials.ContainsKey(Trim(UCase(Left(MaterialElem.Name, RobotMaterialNameLimit - 1)))) Then
            retName = RecognizedMaterials(Trim(UCase(Left(MaterialElem.Name, RobotMaterialNameLimit - 1))))
            Return retName
        End If
        Dim unitWeight As Double
        Dim dampingRatio As Double
        Dim bendingReinforcement As Double
        Dim shearReinforcement As Double
        Dim resistanceCalcStrength As Double
        Dim behaviour As Integer
        Dim concreteCompression As Double
        Dim lightWeight As Double
        Dim shearStrengthReduction As Double
        Dim minimumYieldStress As Double
        Dim minimumTensileStrength As Double
        Dim reductionFactor As Double
        Dim bending As Double
        Dim compressionParallel As Double
        Dim compressionPerpendicular As Double
        Dim grade As Double
        Dim poissonModulus As Double
        Dim shearModulus As Double
        Dim shearParallel As Double
        Dim shearPerpendicular As Double
        Dim thermalExpansionCoefficient As Double
        Dim species As String
        Dim youngModulus As Double

        ' GetRevitMaterialParams returns False for types other than concrete, steel or wood; the
        ' empty result is cached so such materials are not examined again.
        If Not GetRevitMaterialParams(MaterialElem, materType, unitWeight, dampingRatio, bendingReinforcement, shearReinforcement, resistanceCalcStrength, behaviour, concreteCompression, lightWeight, shearStrengthReduction, minimumYieldStress, minimumTensileStrength, reductionFactor, bending, compressionParallel, compressionPerpendicular, grade, poissonModulus, shearModulus, shearParallel, shearPerpendicular, thermalExpansionCoefficient, species, youngModulus) Then
            RecognizedMaterials.Add(Trim(UCase(Left(MaterialElem.Name, RobotMaterialNameLimit - 1))), retName)
            Return retName
        End If

        Dim rsaMaterDb As RobotMaterialDatabase
        Dim sMaterDb As String
        Dim materNames As RobotNamesArray = Nothing
        Dim materName As String
        rsaMaterDb = Revit2Robot.TheRobotProjectPreferences.Materials
        sMaterDb = rsaMaterDb.Name

        'Find a match for name
        If IsRevitMaterialConcrete(materType) Then
            materNames = rsaMaterDb.Get(I_MT_CONCRETE)
        ElseIf IsRevitMaterialSteel(materType) Then
            materNames = rsaMaterDb.Get(I_MT_STEEL)
        ElseIf IsRevitMaterialWood(materType) Then
            materNames = rsaMaterDb.Get(I_MT_TIMBER)
        End If
        ' When no list was chosen for the type, all matching is skipped and "" is cached.
        If Not materNames Is Nothing Then
            Dim i As Integer
            For i = 1 To materNames.Count
                materName = materNames.Get(i)
                If Not Trim(materName) = "" Then
                    If Trim(UCase(materName)) = Trim(UCase(Left(MaterialElem.Name, RobotMaterialNameLimit - 1))) Then
                        retName = materName
                        Exit For
                    End If
                End If
            Next i

            'Match strength
            'Step 0.1%
            If retName = "" Then
                For i = 1 To materNames.Count
                    materName = materNames.Get(i)
                    If Not Trim(materName) = "" Then
                        Dim OutRobotLabel As RobotLabel
                        Dim OutRobotMaterialData As RobotMaterialData
                        ' The data of each candidate is read through a label created under the
                        ' candidate name; the label is not stored here.
                        OutRobotLabel = Revit2RobotRSAOnly.TheRobotStructure.Labels.Create(I_LT_MATERIAL, materName)
                        If Not OutRobotLabel Is Nothing Then
                            OutRobotMaterialData = OutRobotLabel.Data
                            ' A candidate passes when RobotRevitMaterialsEqual finds its strengths
                            ' within 0.1 % of the Robot values. Example: a Robot RE of 30000 gives
                            ' a tolerance of 30.
                            If Not OutRobotMaterialData Is Nothing AndAlso RobotRevitMaterialsEqual(OutRobotMaterialData, materType, unitWeight, dampingRatio, behaviour, concreteCompression, lightWeight, shearStrengthReduction, minimumYieldStress, minimumTensileStrength, reductionFactor, bending, compressionParallel, compressionPerpendicular, grade, poissonModulus, shearModulus, shearParallel, shearPerpendicular, thermalExpansionCoefficient, species, youngModulus, 0.001) Then
                                retName = materName
                                Exit For
                            End If
                        End If
                    End If
                Next i
            End If
            'Step 2%
            If retName = "" Then
                For i = 1 To materNames.Count
                    materName = materNames.Get(i)
                    If Not Trim(materName) = "" Then
                        Dim OutRobotLabel As RobotLabel
                        Dim OutRobotMaterialData As RobotMaterialData
                        OutRobotLabel = Revit2RobotRSAOnly.TheRobotStructure.Labels.Create(I_LT_MATERIAL, materName)
                        If Not OutRobotLabel Is Nothing Then
                            OutRobotMaterialData = OutRobotLabel.Data
                            ' Second pass at 2 %: with a Robot RE of 30000 the tolerance becomes
                            ' 600, so a Revit value off by 300 matches here but not in the first
                            ' pass.
                            If Not OutRobotMaterialData Is Nothing AndAlso RobotRevitMaterialsEqual(OutRobotMaterialData, materType, unitWeight, dampingRatio, behaviour, concreteCompression, lightWeight, shearStrengthReduction, minimumYieldStress, minimumTensileStrength, reductionFactor, bending, compressionParallel, compressionPerpendicular, grade, poissonModulus, shearModulus, shearParallel, shearPerpendicular, thermalExpansionCoefficient, species, youngModulus, 0.02) Then
                                retName = materName
                                Exit For
                            End If
                        End If
                    End If
                Next i
            End If
            'Step 5%
            If retName = "" Then
                For i = 1 To materNames.Count
                    materName = materNames.Get(i)
                    If Not Trim(materName) = "" Then
                        Dim OutRobotLabel As RobotLabel
                        Dim OutRobotMaterialData As RobotMaterialData
                        OutRobotLabel = Revit2RobotRSAOnly.TheRobotStructure.Labels.Create(I_LT_MATERIAL, materName)
                        If Not OutRobotLabel Is Nothing Then
                            OutRobotMaterialData = OutRobotLabel.Data
                            ' Last pass at 5 %; if it also fails, retName stays "" and that empty
                            ' result is cached.
                            If Not OutRobotMaterialData Is Nothing AndAlso RobotRevitMaterialsEqual(OutRobotMaterialData, materType, unitWeight, dampingRatio, behaviour, concreteCompression, lightWeight, shearStrengthReduction, minimumYieldStress, minimumTensileStrength, reductionFactor, bending, compressionParallel, compressionPerpendicular, grade, poissonModulus, shearModulus, shearParallel, shearPerpendicular, thermalExpansionCoefficient, species, youngModulus, 0.05) Then
                                retName = materName
                                Exit For
                            End If
                        End If
                    End If
                Next i
            End If
        End If
        ' Both found and empty results are cached under the normalized Revit name.
        RecognizedMaterials.Add(Trim(UCase(Left(MaterialElem.Name, RobotMaterialNameLimit - 1))), retName)
        Return retName
    End Function

    ''' <summary>
    ''' Makes the Revit family instance use the Revit counterpart of the Robot bar's material label.
    ''' Columns use the "Column Material" type parameter and everything else uses "Beam Material".
    ''' The parameter is written only when it points to neither the found material nor a same-named
    ''' alias, and only when it is writable.
    ''' </summary>
    Public Sub SetRevitMaterial(ByVal RobotBar As RobotBar, ByVal FamilyInstance As FamilyInstance)
        Dim materType As Integer
        ' The family instance's structural material type decides the template type if a new Revit
        ' material has to be generated.
        materType = GetRevitMaterialType(FamilyInstance)
        Dim RevitMaterial As Autodesk.Revit.DB.Material = FindMatchingRevitMaterial(RobotBar, materType)
        If Not RevitMaterial Is Nothing Then
            Dim RevitParam As Parameter = Nothing
            If RevitCategories.IsRevitCategory(FamilyInstance.Symbol.Category, BuiltInCategory.OST_StructuralColumns) Then
                RevitParam = Revit2Robot.TheRevitParameters.GetParameterByTypeMaterial(FamilyInstance, "Column Material")
            Else
                RevitParam = Revit2Robot.TheRevitParameters.GetParameterByTypeMaterial(FamilyInstance, "Beam Material")
            End If
            If Not RevitParam Is Nothing Then
                ' Comparing with alias ids avoids rewriting an instance whose material has the
                ' same name as the match but a different id.
                If Not SameMaterialOrAlias(CInt(RevitParam.AsElementId.Value), CInt(RevitMaterial.Id.Value)) Then
                    If Not RevitParam.IsReadOnly Then
                        RevitParam.Set(RevitMaterial.Id)
                        ' Records the instance as changed, but only when the parameter was
                        ' actually set.
                        InsertUpdatedElement(FamilyInstance)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps a reference material id, as text, to the ids of the other project materials that share
    ''' its normalized name. It is filled by FindMatchingRevitMaterial and read by
    ''' SameMaterialOrAlias.
    ''' </summary>
    Private RecognizedMaterialAliases As Dictionary(Of String, Collection)
    ''' <summary>
    ''' True when the ids are equal, or when the instance id is listed as an alias of the reference
    ''' id. Example: project materials 100 and 200 with the same name give aliases 100 -&gt; {200},
    ''' so (200, 100) returns True.
    ''' </summary>
    Public Function SameMaterialOrAlias(ByVal FamilyInstanceMaterialIdValue As Integer, ByVal ReferenceMaterialIdValue As Integer) As Boolean
        SameMaterialOrAlias = False
        If ReferenceMaterialIdValue = FamilyInstanceMaterialIdValue Then
            SameMaterialOrAlias = True
        ElseIf RecognizedMaterialAliases.ContainsKey(ReferenceMaterialIdValue) Then
            Dim materialAliases As Collection = RecognizedMaterialAliases.Item(ReferenceMaterialIdValue)
            For Each aliasz In materialAliases
                If CType(aliasz, Integer) = FamilyInstanceMaterialIdValue Then
                    SameMaterialOrAlias = True
                    Exit For
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Finds or creates the Revit material for a Robot label. It tries the id cache, then the first
    ''' registered project material whose truncated name equals the label name, and finally
    ''' generates a new material from the label data through the content generator converters.
    ''' Returns Nothing when MaterialData is Nothing or generation fails.
    ''' </summary>
    Public Function FindMatchingRevitMaterial(ByVal MaterialData As RobotMaterialData, ByVal materType As Integer) As Autodesk.Revit.DB.Material
        Dim retMaterial As Autodesk.Revit.DB.Material
        Dim retMaterialId As ElementId = Nothing
        Dim i As Integer
        Dim matName As String

        retMaterial = Nothing
        If Not MaterialData Is Nothing Then
            ' The cache holds ids, not elements. If the cached id no longer resolves to an
            ' element, the stale entry is removed and the lookup falls through to the scan below.
            If RecognizedMaterialsId.ContainsKey(Trim(UCase(MaterialData.Name))) Then
                retMaterial = RevitUtl.SafeGetElementById(RecognizedMaterialsId(Trim(UCase(MaterialData.Name))))
                If Not retMaterial Is Nothing Then Return retMaterial
                RecognizedMaterialsId.Remove(Trim(UCase(MaterialData.Name)))
            End If
            Dim bFoundInProject As Boolean = False
            matName = MaterialData.Name
            ' Project names are truncated to the Robot limit before comparing, so a long Revit
            ' name still matches the truncated label name created from it.
            For i = 0 To nMaterial - 1
                If Trim(UCase(Left(vMaterialName(i), RobotMaterialNameLimit - 1))) = Trim(UCase(matName)) Then
                    retMaterialId = vMaterialId(i)

                    Dim j As Integer
                    Dim IEAlias As New Collection
                    ' Later materials with the same normalized name are collected as aliases of
                    ' the first match, which serves as the reference material.
                    For j = i + 1 To nMaterial - 1
                        If Trim(UCase(Left(vMaterialName(j), RobotMaterialNameLimit - 1))) = Trim(UCase(matName)) Then
                            If Not IEAlias.Contains(vMaterialId(j).Value) Then IEAlias.Add(vMaterialId(j).Value)
                        End If
                    Next j
                    ' Aliases are recorded once per reference id; a later scan for the same name
                    ' does not replace the first collection.
                    If IEAlias.Count > 0 AndAlso Not RecognizedMaterialAliases.ContainsKey(retMaterialId.Value) Then
                        RecognizedMaterialAliases.Add(retMaterialId.Value, IEAlias)
                    End If

                    bFoundInProject = True
                    Exit For
                End If
            Next i
            ' The id is cached even though the element is resolved here; a later cache hit that no
            ' longer resolves is dropped by the check at the top of this function.
            If bFoundInProject Then
                retMaterial = TheRevitDocument.GetElement(retMaterialId)
                RecognizedMaterialsId.Add(Trim(UCase(MaterialData.Name)), retMaterialId)
            End If
            If Not bFoundInProject Then
                ' We should create the material first
                Call InitCGConverters()
                ' The template type defaults to steel; concrete, including precast, and wood
                ' override it, so "other" and undefined materials are generated from the steel
                ' template.
                Dim regFamCategory As ECategoryType = ECategoryType.e_CategoryMaterial
                Dim regElemType As EElementType = EElementType.e_elemTypeGlobal
                Dim regMaterialType As EMaterial = EMaterial.e_MaterialSteel
                If IsRevitMaterialConcrete(materType) Then
                    regMaterialType = EMaterial.e_MaterialConcrete
                ElseIf IsRevitMaterialWood(materType) Then
                    regMaterialType = EMaterial.e_MaterialTimber
                End If
                Dim regMaterial As REXFamilyType_Material = TheREXFamilyConverter.GetFamilyTemplate(regElemType, regMaterialType, regFamCategory)
                ' RSA2CG_Material fills the template from the Robot data; when it reports failure,
                ' no element is created and Nothing is returned.
                If RobotContentGeneratorUtl.RSA2CG_Material(MaterialData, regMaterialType, regMaterial) Then
                    Dim materElem As Autodesk.Revit.DB.Element = TheRVTFamilyConverter.GetElement(regMaterial, ECategoryType.e_CategoryMaterial)
                    ' Only a Material result is accepted; any other element type leaves
                    ' retMaterial as Nothing.
                    If TypeOf materElem Is Autodesk.Revit.DB.Material Then
                        retMaterial = CType(materElem, Autodesk.Revit.DB.Material)
                        retMaterialId = retMaterial.Id
                        ' The new material is registered so later name scans and
                        ' CreateRevitMaterial find it, and it is counted in statistics because
                        ' add2statistics takes its default of True.
                        AddMaterial(retMaterial)
                        RecognizedMaterialsId.Add(Trim(UCase(MaterialData.Name)), retMaterialId)
                    End If
                End If
            End If
        Else
            Return Nothing
        End If
        Return retMaterial
    End Function
    ''' <summary>
    ''' Reads the Robot bar's material label and delegates to the overload above; a bar without a
    ''' material label returns Nothing.
    ''' </summary>
    Public Function FindMatchingRevitMaterial(ByVal RobotBar As RobotBar, ByVal materType As Integer) As Autodesk.Revit.DB.Material
        Dim MaterialData As RobotMaterialData
        Dim RobotLabel As RobotLabel
        Dim retMaterial As Autodesk.Revit.DB.Material
        retMaterial = Nothing
        ' HasLabel returns a number, and any nonzero value is treated as the bar having a material
        ' label.
        If Not RobotBar.HasLabel(I_LT_MATERIAL) = 0 Then
            RobotLabel = RobotBar.GetLabel(I_LT_MATERIAL)
            If Not RobotLabel Is Nothing Then
                MaterialData = RobotLabel.Data
                retMaterial = FindMatchingRevitMaterial(MaterialData, materType)
            End If
        End If
        Return retMaterial
    End Function

    ' retrieve Revit material parameters
    Public Function GetRevitMaterialParams(ByVal FamilyInstanceMaterialElement As Autodesk.Revit.DB.Material, ByRef materType As Integer, ByRef _
            unitWeight As Double, ByRef _
            dampingRatio As Double, ByRef _
            bendingReinforcement As Double, ByRef _
            shearReinforcement As Double, ByRef _
            resistanceCalcStrength As Double, ByRef _
            behaviour As Integer, ByRef _
            concreteCompression As Double, ByRef _
            lightWeight As Double, ByRef _
            shearStrengthReduction As Double, ByRef _
            minimumYieldStress As Double, ByRef _
            minimumTensileStrength As Double, ByRef _
            reductionFactor As Double, ByRef _
            bending As Double, ByRef _
            compressionParallel As Double, ByRef _
            compressionPerpendicular As Double, ByRef _
            grade As Double, ByRef _
            poissonModulus As Double, ByRef _
            shearModulus As Double, ByRef _
            shearParallel As Double, ByRef _
            shearPerpendicular As Double, ByRef _
            thermalExpansionCoefficient As Double, ByRef _
            species As String, ByRef _
            youngModulus As Double) As Boolean
        ' Reads the structural values of a Revit material into the ByRef outputs. Returns True for
        ' concrete, steel and wood types, False for any other; outputs not belonging to the type
        ' keep their incoming values.
        GetRevitMaterialParams = False
        ' A missing parameter raises on the call on Nothing; the error is skipped and the output
        ' keeps its previous value, usually the caller's zero.
        On Error Resume Next
        ' Values are read from the structural property set when the material has one, otherwise
        ' from the material element itself.
        Dim MaterialPropertySetElem As Autodesk.Revit.DB.Element = TryGetMaterialAspectPropertySet(FamilyInstanceMaterialElement)
        If (IsRevitMaterialConcrete(materType) Or IsRevitMaterialSteel(materType) Or IsRevitMaterialWood(materType)) Then
            GetRevitMaterialParams = True
            ' general params
            unitWeight = MaterialPropertySetElem.Parameter(CType(-1140309, BuiltInParameter)).AsDouble
            ' This line replaces the value just assigned, so unitWeight ends up as the scaled
            ' density parameter.
            unitWeight = 32.17404855643044 * MaterialPropertySetElem.Parameter(CType(-1152313, BuiltInParameter)).AsDouble
            bendingReinforcement = MaterialPropertySetElem.Parameter(CType(-1140315, BuiltInParameter)).AsDouble
            shearReinforcement = MaterialPropertySetElem.Parameter(CType(-1140316, BuiltInParameter)).AsDouble
            resistanceCalcStrength = MaterialPropertySetElem.Parameter(CType(-1140321, BuiltInParameter)).AsDouble
            behaviour = MaterialPropertySetElem.Parameter(CType(-1140322, BuiltInParameter)).AsInteger
            ' Only the group for the given type is filled: concrete compression, steel yield and
            ' tensile strength, or wood strengths and moduli; these are the inputs
            ' RobotRevitMaterialsEqual compares.
            If IsRevitMaterialConcrete(materType) Then
                concreteCompression = MaterialPropertySetElem.Parameter(CType(-1140314, BuiltInParameter)).AsDouble
                lightWeight = MaterialPropertySetElem.Parameter(CType(-1140323, BuiltInParameter)).AsDouble
                shearStrengthReduction = MaterialPropertySetElem.Parameter(CType(-1140317, BuiltInParameter)).AsDouble
            ElseIf IsRevitMaterialSteel(materType) Then
                minimumYieldStress = MaterialPropertySetElem.Parameter(CType(-1140318, BuiltInParameter)).AsDouble
                minimumTensileStrength = MaterialPropertySetElem.Parameter(CType(-1140319, BuiltInParameter)).AsDouble
                reductionFactor = MaterialPropertySetElem.Parameter(CType(-1140320, BuiltInParameter)).AsDouble
            ElseIf IsRevitMaterialWood(materType) Then
                bending = MaterialPropertySetElem.Parameter(CType(-1140414, BuiltInParameter)).AsDouble
                compressionParallel = MaterialPropertySetElem.Parameter(CType(-1140407, BuiltInParameter)).AsDouble
                compressionPerpendicular = MaterialPropertySetElem.Parameter(CType(-1140408, BuiltInParameter)).AsDouble
                grade = MaterialPropertySetElem.Parameter(CType(-1140417, BuiltInParameter)).AsDouble
                poissonModulus = MaterialPropertySetElem.Parameter(CType(-1140303, BuiltInParameter)).AsDouble
                shearModulus = MaterialPropertySetElem.Parameter(CType(-1140306, BuiltInParameter)).AsDouble
                shearParallel = MaterialPropertySetElem.Parameter(CType(-1140409, BuiltInParameter)).AsDouble
                shearPerpendicular = MaterialPropertySetElem.Parameter(CType(-1140410, BuiltInParameter)).AsDouble
                ' For wood the thermal expansion coefficient is a fixed constant and is not read
                ' from Revit.
                thermalExpansionCoefficient = 0.000005
                species = MaterialPropertySetElem.Parameter(CType(-1140416, BuiltInParameter)).AsString
                youngModulus = MaterialPropertySetElem.Parameter(CType(-1140300, BuiltInParameter)).AsDouble
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads the Revit values of MaterialElem and compares them with the Robot data at the given
    ''' relative tolerance; returns False for types other than concrete, steel or wood, because the
    ''' parameters are not read for them.
    ''' </summary>
    Public Function RobotRevitMaterialsEqual(ByVal MaterialData As RobotMaterialData, ByVal MaterialElem As Autodesk.Revit.DB.Material, ByVal materType As Integer, ByVal relativeToleranceCoeff As Double) As Boolean
        Dim ret As Boolean = False
        Dim unitWeight As Double
        Dim dampingRatio As Double
        Dim bendingReinforcement As Double
        Dim shearReinforcement As Double
        Dim resistanceCalcStrength As Double
        Dim behaviour As Integer
        Dim concreteCompression As Double
        Dim lightWeight As Double
        Dim shearStrengthReduction As Double
        Dim minimumYieldStress As Double
        Dim minimumTensileStrength As Double
        Dim reductionFactor As Double
        Dim bending As Double
        Dim compressionParallel As Double
        Dim compressionPerpendicular As Double
        Dim grade As Double
        Dim poissonModulus As Double
        Dim shearModulus As Double
        Dim shearParallel As Double
        Dim shearPerpendicular As Double
        Dim thermalExpansionCoefficient As Double
        Dim species As String
        Dim youngModulus As Double

        If GetRevitMaterialParams(MaterialElem, materType, unitWeight, dampingRatio, bendingReinforcement, shearReinforcement, resistanceCalcStrength, behaviour, concreteCompression, lightWeight, shearStrengthReduction, minimumYieldStress, minimumTensileStrength, reductionFactor, bending, compressionParallel, compressionPerpendicular, grade, poissonModulus, shearModulus, shearParallel, shearPerpendicular, thermalExpansionCoefficient, species, youngModulus) Then
            ret = RobotRevitMaterialsEqual(MaterialData, materType, unitWeight, dampingRatio, behaviour, concreteCompression, lightWeight, shearStrengthReduction, minimumYieldStress, minimumTensileStrength, reductionFactor, bending, compressionParallel, compressionPerpendicular, grade, poissonModulus, shearModulus, shearParallel, shearPerpendicular, thermalExpansionCoefficient, species, youngModulus, relativeToleranceCoeff)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Compares strengths only: concrete compression against RE; steel yield against RE and tensile
    ''' strength against RT; wood bending, axial compression and transverse compression against
    ''' their RE_* fields. The other arguments take no part in the result.
    ''' </summary>
    Public Function RobotRevitMaterialsEqual(ByVal MaterialData As RobotMaterialData, ByVal materType As Integer, _
                                             ByVal unitWeight As Double, _
                                             ByVal dampingRatio As Double, _
                                             ByVal behaviour As Integer, _
                                             ByVal concreteCompression As Double, _
                                             ByVal lightWeight As Double, _
                                             ByVal shearStrengthReduction As Double, _
                                             ByVal minimumYieldStress As Double, _
                                             ByVal minimumTensileStrength As Double, _
                                             ByVal reductionFactor As Double, _
                                             ByRef bending As Double, _
                                             ByRef compressionParallel As Double, _
                                             ByRef compressionPerpendicular As Double, _
                                             ByRef grade As Double, _
                                             ByRef poissonModulus As Double, _
                                             ByRef shearModulus As Double, _
                                             ByRef shearParallel As Double, _
                                             ByRef shearPerpendicular As Double, _
                                             ByRef thermalExpansionCoefficient As Double, _
                                             ByRef species As String, _
                                             ByRef youngModulus As Double, _
                                             ByVal relativeToleranceCoeff As Double) As Boolean
        Dim ret As Boolean = False
        Dim tolerance As Double

        ' The tolerance is relative to the Robot value. If that value is 0, the tolerance is 0,
        ' and because the test uses a strict <, no material matches.
        tolerance = relativeToleranceCoeff * MaterialData.RE
        ' Revit values are divided by FEET2METERS before being compared. Example: coefficient 0.05
        ' and RE 25 give tolerance 1.25, so a converted value of 24 matches.
        If IsRevitMaterialConcrete(materType) AndAlso Math.Abs(concreteCompression / FEET2METERS - MaterialData.RE) < tolerance Then ret = True
        ' For steel both tests must pass, each with a tolerance relative to its own Robot value:
        ' first yield against RE, then tensile strength against RT.
        If IsRevitMaterialSteel(materType) AndAlso Math.Abs(minimumYieldStress / FEET2METERS - MaterialData.RE) < tolerance Then
            tolerance = relativeToleranceCoeff * MaterialData.RT
            If Math.Abs(minimumTensileStrength / FEET2METERS - MaterialData.RT) < tolerance Then ret = True
        End If
        ' For wood all three strength checks must pass in sequence; each recomputes the tolerance
        ' from the Robot value it is compared with.
        If IsRevitMaterialWood(materType) Then
            tolerance = relativeToleranceCoeff * MaterialData.RE_Bending
            If Math.Abs(bending / FEET2METERS - MaterialData.RE_Bending) < tolerance Then
                tolerance = relativeToleranceCoeff * MaterialData.RE_AxCompr
                If Math.Abs(compressionParallel / FEET2METERS - MaterialData.RE_AxCompr) < tolerance Then
                    tolerance = relativeToleranceCoeff * MaterialData.RE_TrCompr
                    If Math.Abs(compressionPerpendicular / FEET2METERS - MaterialData.RE_TrCompr) < tolerance Then ret = True
                End If
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Reads the material's structural parameters, from the property set when there is one, into
    ''' local variables and returns nothing to the caller. There is no error handler, so a missing
    ''' parameter raises to the caller.
    ''' </summary>
    Public Sub DumpMaterialElem(ByVal FamilyInstanceMaterialElement As Autodesk.Revit.DB.Element)
        Dim MaterialPropertySetElem As Autodesk.Revit.DB.Element = TryGetMaterialAspectPropertySet(FamilyInstanceMaterialElement)
        Dim v As Parameter = MaterialPropertySetElem.Parameter(CType(-1140400, BuiltInParameter))
        ' material types are different in Revit 2018
        v = MaterialPropertySetElem.Parameter(CType(-1152337, BuiltInParameter)) 'structuralMaterialType
        v = MaterialPropertySetElem.Parameter(CType(-1152338, BuiltInParameter)) 'structuralMaterialGrade
        v = MaterialPropertySetElem.Parameter(CType(-1152339, BuiltInParameter)) 'structuralAssetClass
        v = MaterialPropertySetElem.Parameter(CType(-1152340, BuiltInParameter)) 'behavior
        v = MaterialPropertySetElem.Parameter(CType(-1152341, BuiltInParameter)) 'typeName
        ' v holds the parameter read last before this test, and the branches below choose which
        ' strength parameters to read from its integer value.
        If v.AsInteger > 0 Then
            ' material properties EE
            Dim dES(2) As Double
            dES(0) = MaterialPropertySetElem.Parameter(CType(-1140300, BuiltInParameter)).AsDouble 'EX
            dES(1) = MaterialPropertySetElem.Parameter(CType(-1140301, BuiltInParameter)).AsDouble 'EY
            dES(2) = MaterialPropertySetElem.Parameter(CType(-1140302, BuiltInParameter)).AsDouble 'EZ

            Dim dU(2) As Double
            dU(0) = MaterialPropertySetElem.Parameter(CType(-1140303, BuiltInParameter)).AsDouble 'uxy
            dU(1) = MaterialPropertySetElem.Parameter(CType(-1140304, BuiltInParameter)).AsDouble 'uyz
            dU(2) = MaterialPropertySetElem.Parameter(CType(-1140305, BuiltInParameter)).AsDouble 'uzx

            Dim dGS(2) As Double
            dGS(0) = MaterialPropertySetElem.Parameter(CType(-1140306, BuiltInParameter)).AsDouble 'GXY
            dGS(1) = MaterialPropertySetElem.Parameter(CType(-1140307, BuiltInParameter)).AsDouble 'GYZ
            dGS(2) = MaterialPropertySetElem.Parameter(CType(-1140308, BuiltInParameter)).AsDouble 'GZX

            Dim dAlpha(2) As Double
            dAlpha(0) = MaterialPropertySetElem.Parameter(CType(-1140310, BuiltInParameter)).AsDouble 'thermalExpansionCoefficient
            dAlpha(1) = MaterialPropertySetElem.Parameter(CType(-1140311, BuiltInParameter)).AsDouble 'thermalExpansionCoefficientY
            dAlpha(2) = MaterialPropertySetElem.Parameter(CType(-1140312, BuiltInParameter)).AsDouble 'thermalExpansionCoefficientZ
            ' material properties RR
            Dim dRE As Double = MaterialPropertySetElem.Parameter(CType(-1140309, BuiltInParameter)).AsDouble
            Dim dRT As Double = MaterialPropertySetElem.Parameter(CType(-1152313, BuiltInParameter)).AsDouble
            Dim dCS As Double = MaterialPropertySetElem.Parameter(CType(-1140315, BuiltInParameter)).AsDouble
            Dim dShearReinforcement As Double = MaterialPropertySetElem.Parameter(CType(-1140316, BuiltInParameter)).AsDouble
            Dim dResistanceCalcStrength As Double = MaterialPropertySetElem.Parameter(CType(-1140321, BuiltInParameter)).AsDouble
            Dim nBehaviour As Integer = MaterialPropertySetElem.Parameter(CType(-1140322, BuiltInParameter)).AsInteger

            If v.AsInteger = 0 Then
                Dim dRE_Con As Double = MaterialPropertySetElem.Parameter(CType(-1140314, BuiltInParameter)).AsDouble
                Dim dKLargeAgg As Double = MaterialPropertySetElem.Parameter(CType(-1140323, BuiltInParameter)).AsDouble
                Dim dKLightAgg As Double = MaterialPropertySetElem.Parameter(CType(-1140317, BuiltInParameter)).AsDouble
            ElseIf v.AsInteger = 1 Then
                Dim dRE_Steel As Double = MaterialPropertySetElem.Parameter(CType(-1140318, BuiltInParameter)).AsDouble
                Dim dRT_Steel As Double = MaterialPropertySetElem.Parameter(CType(-1140319, BuiltInParameter)).AsDouble
                Dim dAlpha_Steel As Double = MaterialPropertySetElem.Parameter(CType(-1140320, BuiltInParameter)).AsDouble
            ElseIf v.AsInteger = 2 Then

            Else

            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the project's default Robot material names for steel, concrete and timber through
    ''' the ByRef arguments.
    ''' </summary>
    Public Sub SetRMMaterialNames(ByRef MaterSteel As String, ByRef MaterConcrete As String, ByRef MaterTimber As String)
        MaterConcrete = Revit2Robot.TheRobotProjectPreferences.Materials.GetDefault(I_MT_CONCRETE)
        MaterSteel = Revit2Robot.TheRobotProjectPreferences.Materials.GetDefault(I_MT_STEEL)
        MaterTimber = Revit2Robot.TheRobotProjectPreferences.Materials.GetDefault(I_MT_TIMBER)
        ' A blank default is replaced by a fixed fallback name, so each output is never empty.
        If Trim(MaterConcrete) = "" Then MaterConcrete = "CONCR"
        If Trim(MaterSteel) = "" Then MaterSteel = "STEEL"
        If Trim(MaterTimber) = "" Then MaterTimber = "WOOD"
    End Sub
    ''' <summary>
    ''' Returns the family instance's StructuralMaterialType as an integer; the values of that Revit
    ''' enum line up with the RevitMaterial* constants of this module.
    ''' </summary>
    Public Function GetRevitMaterialType(ByVal FamilyInstance As FamilyInstance) As Integer
        On Error Resume Next
        ' Steel is the preset result, and On Error Resume Next keeps it when reading
        ' StructuralMaterialType fails, for example when FamilyInstance is Nothing.
        GetRevitMaterialType = RevitMaterialSteel
        GetRevitMaterialType = FamilyInstance.StructuralMaterialType
    End Function

End Module
