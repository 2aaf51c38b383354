' Keeps module-wide registries that map structural sections onto Revit family types: per-element
' section records, unique sections, loaded family symbols with their families, and footing, wall
' and floor types. Each registry is a count field plus parallel arrays grown with ReDim Preserve,
' and the same index across a registry's arrays describes one item. SectionsInit zeroes the
' counters and clears the section map before a pass, and SectionsEnd empties the arrays
' afterwards. Revit types come in through the Add* routines and are looked up by name, category or
' thickness, while ApplyReplacementWithAliasNames retypes unmatched family instances by alias.
' Option Compare Text makes string = and <> comparisons in this module case-insensitive, and both
' the SecRSFullDesc equality and the name searches depend on it.
Option Compare Text

Imports System.Globalization
Imports Autodesk.Revit.DB

Public Module SectionsCommon

    ''' <summary>
    ''' Key made of a type name and a family name. It is used both for dictionary lookups in
    ''' mSecRS2RM and for the linear searches over vSecFullDesc.
    ''' </summary>
    Public Structure SecRSFullDesc
        Public _familySymbolName As String
        Public _familyName As String

        Public Sub New(ByVal familySymbolName As String, ByVal familyName As String)
            _familySymbolName = familySymbolName
            _familyName = familyName
        End Sub

        Public ReadOnly Property FamilySymbolName As String
            Get
                Return Me._familySymbolName
            End Get
        End Property

        Public ReadOnly Property FamilyName As String
            Get
                Return Me._familyName
            End Get
        End Property

        ''' <summary>
        ''' Both names must match. Because of Option Compare Text, "heb 200" equals "HEB 200", and a
        ''' Nothing string compares equal to "".
        ''' </summary>
        Public Shared Operator =(ByVal s0 As SecRSFullDesc, ByVal s1 As SecRSFullDesc) As Boolean
            Return (s0._familySymbolName = s1._familySymbolName) And (s0._familyName = s1._familyName)
        End Operator
        Public Shared Operator <>(ByVal s0 As SecRSFullDesc, ByVal s1 As SecRSFullDesc) As Boolean
            Return Not (s0 = s1)
        End Operator
        ''' <summary>
        ''' Hashes each name with IgnoreCase, IgnoreKanaType and IgnoreWidth, then XORs the two
        ''' results. Names that differ only in letter case therefore hash the same, which keeps the
        ''' hash consistent with the case-insensitive = operator when the struct is a Dictionary
        ''' key.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Dim opts As CompareOptions = CompareOptions.IgnoreCase Or CompareOptions.IgnoreKanaType Or CompareOptions.IgnoreWidth
            Dim hash1 As Integer = CultureInfo.CurrentCulture.CompareInfo.GetHashCode(Me._familyName, opts)
            Dim hash2 As Integer = CultureInfo.CurrentCulture.CompareInfo.GetHashCode(Me._familySymbolName, opts)
            Return hash1 Xor hash2
        End Function
        ''' <summary>
        ''' Delegates to the = operator after converting obj with CType. A Nothing argument becomes
        ''' a default instance whose names are Nothing.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return Me = CType(obj, SecRSFullDesc)
        End Function
    End Structure

    ''' <summary>
    ''' Target-side description: a label name, a label type code and an element category code. Only
    ''' the first two are exposed through properties.
    ''' </summary>
    Public Structure SecRMFullDesc
        Public _labelName As String
        Public _labelType As Integer
        Public _elementCategory As Integer

        Public Sub New(ByVal labelName As String, ByVal labelType As Integer, ByVal elementCategory As Integer)
            _labelName = labelName
            _labelType = labelType
            _elementCategory = elementCategory
        End Sub

        Public ReadOnly Property LabelName As String
            Get
                Return Me._labelName
            End Get
        End Property

        Public ReadOnly Property LabelType As Integer
            Get
                Return Me._labelType
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Maps a source section key to its target description. Both SectionsInit and SectionsEnd clear
    ''' it.
    ''' </summary>
    Public mSecRS2RM As New Dictionary(Of SecRSFullDesc, SecRMFullDesc)

    ''' <summary>
    ''' Shared by two registries. SectionsAddName writes it at index nSecElem - 1, while AddSection
    ''' writes it at index nSec - 1 and FindSection searches it.
    ''' </summary>
    Public vSecFullDesc() As SecRSFullDesc

    ''' <summary>
    ''' Unique-section table filled by AddSection. Index i of each array belongs to section i, and
    ''' the table holds nSec entries.
    ''' </summary>
    Public vSecName() As String
    Public vSecCreated() As Boolean
    Public vSecDim1() As Double
    Public vSecDim2() As Double
    Public vSecDim3() As Double
    Public vSecMater() As Integer
    Public vSecMaterName() As String

    ''' <summary>
    ''' Per-element arrays indexed by element order, up to nSecElem. SectionsAddName grows one
    ''' subset of them and AddElem grows another, and both advance the same nSecElem counter.
    ''' </summary>
    Public vElemNum() As Integer
    Public vElemSec() As Integer
    Public vElemMat() As String
    Public vElemIsMatSet() As Boolean
    Public vSecAliasName() As String
    Public vSecFound() As Boolean
    Public vSecLoaded() As Boolean
    Public vSec4New() As Boolean
    Public vSecElemId() As ElementId

    ''' <summary>
    ''' Per-element alias, category name and category id written by SectionsAddName.
    ''' ApplyReplacementWithAliasNames reads vNameAlias as the name of the replacement type.
    ''' </summary>
    Public vNameAlias() As String
    Public vCategoryName() As String
    Public vCategoryIdValue() As Int64

    ''' <summary>
    ''' Loaded family symbols with their ids and categories, plus the families they belong to.
    ''' AddFamilySymbol and AddFamily size these arrays to count + 1, so the last slot stays empty.
    ''' Loops must therefore use nFamilySymbol or nFamily as the bound, not the array length.
    ''' </summary>
    Public vFamilySymbolName() As SecRSFullDesc

    Public vFamilySymbolId() As ElementId
    Public vFamilySymbolCategory() As String
    Public vFamilySymbolCategoryId() As Int64

    Public vFamilyName() As String
    Public vFamilyId() As ElementId
    Public vFamilyCategory() As String
    Public vFamilyCategoryId() As Int64
    Public vFamilyLibraryPath() As String

    Public vFootingName() As String
    Public vFootingId() As ElementId

    Public vContFootTypeName() As String

    Public vContFootTypeId() As ElementId

    Public vWallTypeName() As String
    Public vWallTypeId() As ElementId
    Public vWallTypeThickness() As Double
    Public vWallTypeLayers() As Integer

    Public vFloorTypeName() As String
    Public vFloorTypeId() As ElementId
    Public vFloorTypeThickness() As Double
    Public vFloorTypeLayers() As Integer


    ''' <summary>
    ''' Each count is the number of valid entries in its arrays. SectionsInit sets them to zero, but
    ''' SectionsEnd leaves them unchanged.
    ''' </summary>
    Public nSec As Integer
    Public nSecElem As Integer
    Public nFamilySymbol As Integer
    Public nFamily As Integer
    Public nFooting As Integer
    Public nContFootType As Integer
    Public nWallType As Integer
    Public nFloorType As Integer


    ''' <summary>
    ''' Current material kept as module state. AddSection and AddElem copy it into each new record,
    ''' so callers must set it before adding.
    ''' </summary>
    Public m_MaterType As Integer
    Public m_MaterName As String

    ''' <summary>
    ''' Holds the text of a Boolean ("True" by default). AddElem converts it back with CType, so any
    ''' value stored here must still parse as a Boolean.
    ''' </summary>
    Public m_IsMaterSet As String = CType(True, String)
    Public m_nElemsToUpdate As Integer
    Public m_nElemsUpdated As Integer
    Public m_FamilyCategoryName As String
    Public m_FamilyCategoryIdValue As Int64

    Public vSecNotCreated() As String
    Public vSecNotCreatedId() As ElementId
    Public nSecNotCreated As Integer

    Public vSec4MappingFS() As FamilySymbol
    Public nSec4Mapping As Integer

    ''' <summary>
    ''' Revit reports lengths in feet. Wall and floor thicknesses are multiplied by this factor so
    ''' that they are stored and compared in metres.
    ''' </summary>
    Private Const FEET2METERS As Double = 0.3048

    Public mIsDoubleT As Boolean


    ''' <summary>
    ''' Zeroes the counters and clears the map without shrinking the arrays. New entries then
    ''' overwrite old slots through the ReDim Preserve growth in the Add routines.
    ''' </summary>
    Public Sub SectionsInit()
        nSec = 0
        mSecRS2RM.Clear()
        nSecElem = 0
        nFamilySymbol = 0
        nFamily = 0
        nFooting = 0
        nWallType = 0
        nContFootType = 0
        nFloorType = 0
        nSecNotCreated = 0
        mIsDoubleT = False
    End Sub

    ''' <summary>
    ''' ReDim to -1 leaves each array empty but allocated, with length 0. Because the counters are
    ''' left as they are, SectionsInit must run before the lookups are used again. Otherwise their
    ''' count-bounded loops would index these empty arrays.
    ''' </summary>
    Public Sub SectionsEnd()
        ReDim vSecFullDesc(-1)
        mSecRS2RM.Clear()
        ReDim vSecAliasName(-1)
        ReDim vSecMater(-1)
        ReDim vSecMaterName(-1)
        ReDim vSecName(-1)
        ReDim vSecCreated(-1)
        ReDim vSecDim1(-1)
        ReDim vSecDim2(-1)
        ReDim vSecDim3(-1)
        ReDim vSecFound(-1)
        ReDim vSec4New(-1)
        ReDim vSecLoaded(-1)
        ReDim vElemNum(-1)

        ReDim vElemSec(-1)
        ReDim vElemMat(-1)
        ReDim vElemIsMatSet(-1)
        ReDim vSecElemId(-1)
        ReDim vNameAlias(-1)
        ReDim vCategoryName(-1)
        ReDim vCategoryIdValue(-1)

        ReDim vFamilySymbolName(-1)

        ReDim vFamilySymbolId(-1)
        ReDim vFamilySymbolCategory(-1)
        ReDim vFamilySymbolCategoryId(-1)

        ReDim vFamilyName(-1)
        ReDim vFamilyId(-1)
        ReDim vFamilyCategory(-1)
        ReDim vFamilyCategoryId(-1)
        ReDim vFamilyLibraryPath(-1)

        ReDim vFootingName(-1)
        ReDim vFootingId(-1)

        ReDim vWallTypeName(-1)
        ReDim vWallTypeId(-1)
        ReDim vWallTypeThickness(-1)
        ReDim vWallTypeLayers(-1)

        ReDim vFloorTypeName(-1)
        ReDim vFloorTypeId(-1)
        ReDim vFloorTypeThickness(-1)
        ReDim vFloorTypeLayers(-1)
    End Sub

    ''' <summary>
    ''' Records an element with a known Revit element id. It forwards a blank category name and id 0
    ''' to the full overload.
    ''' </summary>
    Public Sub SectionsAddName(ByVal elemNum As Integer, ByVal elemId As ElementId,
                      ByVal RobotSecName As String, ByVal RobotSecAliasName As String,
                      ByVal RevitSecName As String, ByVal foundInRevit As Boolean, Optional ByVal isNewElem As Boolean = False)
        SectionsAddName(elemNum, RobotSecName, RobotSecAliasName, RevitSecName, "", 0, foundInRevit, isNewElem)
        ' Must follow the call. The overload has just advanced nSecElem, so nSecElem - 1 is the
        ' slot it created.
        vSecElemId(nSecElem - 1) = elemId
    End Sub

    ''' <summary>
    ''' Appends one element record. The given section name becomes the symbol part of its key, with
    ''' an empty family name, and the record starts as not loaded.
    ''' </summary>
    Public Sub SectionsAddName(ByVal elemNum As Integer,
                    ByVal RobotSecName As String, ByVal RobotSecAliasName As String,
                    ByVal RevitSecName As String, ByVal RevitCategoryName As String,
                    ByVal RevitCategoryIdValue As Int64, ByVal foundInRevit As Boolean, Optional ByVal isNewElem As Boolean = False)
        ' Grows only the arrays listed below. vElemSec, vElemMat and vElemIsMatSet are grown by
        ' AddElem, not here.
        nSecElem += 1
        ReDim Preserve vElemNum(nSecElem - 1)
        ReDim Preserve vSecElemId(nSecElem - 1)
        ReDim Preserve vSecFullDesc(nSecElem - 1)

        ReDim Preserve vSecAliasName(nSecElem - 1)
        ReDim Preserve vSecFound(nSecElem - 1)
        ReDim Preserve vSec4New(nSecElem - 1)
        ReDim Preserve vSecLoaded(nSecElem - 1)
        ReDim Preserve vNameAlias(nSecElem - 1)
        ReDim Preserve vCategoryName(nSecElem - 1)
        ReDim Preserve vCategoryIdValue(nSecElem - 1)

        vElemNum(nSecElem - 1) = elemNum

        vSecFullDesc(nSecElem - 1) = New SecRSFullDesc(RobotSecName, "")
        vSecAliasName(nSecElem - 1) = RobotSecAliasName
        vSecFound(nSecElem - 1) = foundInRevit
        vSec4New(nSecElem - 1) = isNewElem
        vSecLoaded(nSecElem - 1) = False
        vNameAlias(nSecElem - 1) = RevitSecName

        ' When no category name is supplied, one is derived from the id for the columns and
        ' framing category constants. For any other id the name stays blank.
        If Trim(RevitCategoryName) = "" Then
            If RevitCategoryIdValue = CategoryIdStructuralColumns Then
                RevitCategoryName = "Structural Columns"
            ElseIf RevitCategoryIdValue = CategoryIdStructuralFraming Then
                RevitCategoryName = "Structural Framing"
            End If
        End If
        vCategoryName(nSecElem - 1) = RevitCategoryName
        vCategoryIdValue(nSecElem - 1) = RevitCategoryIdValue
    End Sub

    ''' <summary>
    ''' True when every element record is either found or loaded. It also returns True when no
    ''' records exist, and stops at the first unmatched record.
    ''' </summary>
    Public Function AllSectionsFound() As Boolean
        AllSectionsFound = True
        Dim je As Integer
        For je = 0 To nSecElem - 1
            If Not vSecFound(je) AndAlso Not vSecLoaded(je) Then
                AllSectionsFound = False
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Out-of-range indexes are ignored without error. Being ByRef, the arguments are not changed.
    ''' </summary>
    Public Sub SetAlias(ByRef ind As Integer, ByRef alias_Renamed As String)
        If (ind >= 0) And (ind < nSecElem) Then vNameAlias(ind) = alias_Renamed
    End Sub

    ''' <summary>
    ''' For each element that is neither found nor loaded and has an alias, looks for a loaded
    ''' family symbol with that alias name in a compatible category. It then assigns that symbol to
    ''' this element and to every later unmatched element with the same section key. It returns True
    ''' if at least one instance was retyped. Setting FamilyInstance.Symbol changes the model, so it
    ''' needs an open Revit transaction.
    ''' </summary>
    Public Function ApplyReplacementWithAliasNames() As Boolean
        Dim je1 As Int32, je2 As Int32
        Dim IsFamilySymbol As Boolean
        Dim aFamSymbol As FamilySymbol, ReplFamilySymbol As FamilySymbol

        ApplyReplacementWithAliasNames = False

        For je1 = 0 To nSecElem - 1
            ' Records already matched, either found in Revit or loaded, need no replacement.
            If vSecFound(je1) OrElse vSecLoaded(je1) Then
                Continue For
            End If

            If Not vNameAlias(je1) = "" Then
                IsFamilySymbol = False
                ' The element's current symbol supplies the category that a replacement must be
                ' compatible with. Elements without a named symbol and category are skipped.
                aFamSymbol = RevitUtl.GetFamilyInstanceSymbol(vSecElemId(je1))
                If (aFamSymbol IsNot Nothing) AndAlso
                  (aFamSymbol.Category IsNot Nothing) AndAlso
                   (aFamSymbol.Name <> "" And
                   aFamSymbol.Category.Name <> "") Then

                    ' Takes the first loaded symbol whose name equals the alias,
                    ' case-insensitively, and whose category IsRevitCategory accepts against the
                    ' element's category.
                    For je2 = 0 To nFamilySymbol - 1
                        If vFamilySymbolName(je2).FamilySymbolName = vNameAlias(je1) And
                            RevitCategories.IsRevitCategory(vFamilySymbolCategoryId(je2), aFamSymbol.Category.Id.Value) Then
                            IsFamilySymbol = True
                            ' ReplFamilySymbol keeps its value across outer iterations. It is only
                            ' used when IsFamilySymbol was set on this iteration.
                            ReplFamilySymbol = RevitUtl.TheRevitDocument.GetElement(vFamilySymbolId(je2))
                            Exit For
                        End If
                    Next


                End If
                If IsFamilySymbol Then
                    ' Starts at je1, so the current element is retyped as well. Each retyped
                    ' element is marked found, which makes the outer loop skip it later, so each
                    ' section key is handled once.
                    For je2 = je1 To nSecElem - 1
                        ' New elements are excluded, and only elements sharing je1's section key
                        ' are considered. Each one must also pass a category check against je1's
                        ' symbol category.
                        If (Not vSecFound(je2)) And (Not vSecLoaded(je2)) And (Not vSec4New(je2)) AndAlso vSecFullDesc(je1) = vSecFullDesc(je2) Then
                            Dim curElemSymbol As FamilySymbol = RevitUtl.GetFamilyInstanceSymbol(vSecElemId(je2))
                            If (curElemSymbol IsNot Nothing) AndAlso
                                  (curElemSymbol.Category IsNot Nothing) AndAlso (
                                   RevitCategories.IsRevitCategory(aFamSymbol.Category.Id, curElemSymbol.Category.Id)) Then
                                Dim fi As FamilyInstance = RevitUtl.TheRevitDocument.GetElement(vSecElemId(je2))
                                If fi IsNot Nothing Then
                                    fi.Symbol = ReplFamilySymbol
                                    vSecFound(je2) = True
                                    ApplyReplacementWithAliasNames = True
                                End If
                            End If
                        End If
                    Next
                End If


            End If
        Next

    End Function


    ''' <summary>
    ''' Sorts a symbol by its category. Foundation symbols go to the footing list without any
    ''' duplicate check. Columns, framing, truss, connection, framing system and two further raw
    ''' category ids go to the family symbol list, keyed by symbol name, family name and category.
    ''' All other categories are ignored, as are symbols with an empty name or no category.
    ''' </summary>
    Public Sub AddFamilySymbol(ByVal FamilySymbol As FamilySymbol)

        Dim nam, fam As String
        Dim i As Int32
        Dim CategoryName As String
        Dim CategoryIdValue As Int64
        Dim cat As Category

        nam = FamilySymbol.Name
        If nam <> "" Then
            For i = 1 To 1
                cat = FamilySymbol.Category
            Next
        Else
            Exit Sub
        End If

        If Not (cat Is Nothing) Then

            CategoryName = cat.Name
            CategoryIdValue = cat.Id.Value

            If RevitCategories.IsRevitCategory(cat, BuiltInCategory.OST_StructuralFoundation) Then
                AddFooting(FamilySymbol)
            ElseIf RevitCategories.IsRevitCategory(cat, BuiltInCategory.OST_StructuralColumns) Or
                ( _
                    RevitCategories.IsRevitCategory(cat, BuiltInCategory.OST_StructuralFraming) Or
                    RevitCategories.IsRevitCategory(cat, BuiltInCategory.OST_StructuralTruss) Or
                    RevitCategories.IsRevitCategory(cat, CType(CategoryIdStructuralConnections, BuiltInCategory)) Or
                    RevitCategories.IsRevitCategory(cat, BuiltInCategory.OST_StructuralFramingSystem) Or
                    RevitCategories.IsRevitCategory(cat, CType(-2000995, BuiltInCategory)) Or
                    RevitCategories.IsRevitCategory(cat, CType(-2001321, BuiltInCategory))
                ) Then
                ' Symbols in these categories are added only if FindFamilySymbol finds no entry
                ' with the same names in a compatible category. A new entry also registers its
                ' family and bumps the statistics counter.
                fam = FamilySymbol.Family.Name

                If (FindFamilySymbol(nam, fam, cat.Id.Value) < 0) Then
                    nFamilySymbol += 1
                    ' The upper bound equals the new count, which leaves one spare slot after the
                    ' entry written at nFamilySymbol - 1.
                    ReDim Preserve vFamilySymbolName(nFamilySymbol)
                    ReDim Preserve vFamilySymbolId(nFamilySymbol)
                    ReDim Preserve vFamilySymbolCategory(nFamilySymbol)
                    ReDim Preserve vFamilySymbolCategoryId(nFamilySymbol)
                    vFamilySymbolName(nFamilySymbol - 1) = New SecRSFullDesc(nam, fam)
                    vFamilySymbolId(nFamilySymbol - 1) = FamilySymbol.Id
                    vFamilySymbolCategory(nFamilySymbol - 1) = CategoryName
                    vFamilySymbolCategoryId(nFamilySymbol - 1) = CategoryIdValue
                    AddFamily(FamilySymbol.Family, CategoryName, CategoryIdValue)
                    Revit2Robot.TheRevitStatistics.nFamilySymbols += 1
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Adds the family once per name and compatible category. Its library path starts empty, which
    ''' GetLoadedLibraryPath treats as "not yet looked up".
    ''' </summary>
    Public Sub AddFamily(ByVal Family As Family, ByRef CategoryName As String, ByRef CategoryIdValue As Int64)
        Dim nam As String
        Dim ind As Integer

        nam = Family.Name
        ind = FindFamily(nam, CategoryIdValue)
        If ind < 0 Then
            nFamily += 1
            ReDim Preserve vFamilyName(nFamily)
            ReDim Preserve vFamilyId(nFamily)
            ReDim Preserve vFamilyCategory(nFamily)
            ReDim Preserve vFamilyCategoryId(nFamily)
            ReDim Preserve vFamilyLibraryPath(nFamily)
            vFamilyName(nFamily - 1) = nam
            vFamilyId(nFamily - 1) = Family.Id
            vFamilyCategory(nFamily - 1) = CategoryName
            vFamilyCategoryId(nFamily - 1) = CategoryIdValue
            vFamilyLibraryPath(nFamily - 1) = ""
            Revit2Robot.TheRevitStatistics.nFamilies += 1
        End If
    End Sub

    ''' <summary>
    ''' Returns every index, in ascending order, whose symbol name matches name after both go
    ''' through clStringUtl.NoSpaces and a case-insensitive compare. The list is empty when nothing
    ''' matches.
    ''' </summary>
    Public Function FindFamilySymbols(ByVal name As String, ByVal CategoryIdValue As Int64) As List(Of Int32)
        FindFamilySymbols = New List(Of Int32)
        Dim k As Integer
        Dim FilledFamilySymbol As New clStringUtl
        For k = 0 To nFamilySymbol - 1
            ' The category test passes either when IsRevitCategory accepts it or when
            ' CategoryIdValue is non-negative. Built-in Revit categories have negative ids, so
            ' only they are checked against the stored category. Any non-negative id matches every
            ' category.
            If (FilledFamilySymbol.NoSpaces(vFamilySymbolName(k).FamilySymbolName) = FilledFamilySymbol.NoSpaces(name)) And
                ((RevitCategories.IsRevitCategory(vFamilySymbolCategoryId(k), CategoryIdValue)) Or (CategoryIdValue >= 0)) Then
                FindFamilySymbols.Add(k)
            End If
        Next k
    End Function

    ''' <summary>
    ''' Returns -1 when no symbol matches. Otherwise it returns the lowest matching index.
    ''' </summary>
    Public Function FindFirstFamilySymbol(ByVal name As String, ByVal CategoryIdValue As Int64) As Int32
        FindFirstFamilySymbol = -1
        Dim LoadedFamilySymbolIndexes As List(Of Int32) = FindFamilySymbols(name, CategoryIdValue)
        If LoadedFamilySymbolIndexes.Count > 0 Then FindFirstFamilySymbol = LoadedFamilySymbolIndexes.First
    End Function

    ''' <summary>
    ''' Like FindFamilySymbols, but the family name must match too, and only the first index is
    ''' returned. It returns -1 when nothing matches, which is what AddFamilySymbol checks for
    ''' duplicates.
    ''' </summary>
    Public Function FindFamilySymbol(ByVal name As String, ByVal familyName As String, ByVal CategoryIdValue As Int64) As Integer
        Dim k As Integer

        Dim FilledFamilySymbol As New clStringUtl
        For k = 0 To nFamilySymbol - 1
            If (FilledFamilySymbol.NoSpaces(vFamilySymbolName(k).FamilySymbolName) = FilledFamilySymbol.NoSpaces(name)) And
                (FilledFamilySymbol.NoSpaces(vFamilySymbolName(k).FamilyName) = FilledFamilySymbol.NoSpaces(familyName)) And
                ((RevitCategories.IsRevitCategory(vFamilySymbolCategoryId(k), CategoryIdValue)) Or (CategoryIdValue >= 0)) Then
                FindFamilySymbol = k
                Exit Function
            End If
        Next k
        FindFamilySymbol = -1
    End Function

    Public Function GetLoadedFamilySymbolCount() As Integer
        GetLoadedFamilySymbolCount = nFamilySymbol
    End Function


    ''' <summary>
    ''' These index-based accessors do no bounds checking. The index must lie in 0 to count - 1 of
    ''' its registry.
    ''' </summary>
    Public Function GetLoadedFamilySymbolId(ByRef LoadedFamilySymbolIndex As Integer) As ElementId
        GetLoadedFamilySymbolId = vFamilySymbolId(LoadedFamilySymbolIndex)
    End Function


    Public Function GetLoadedFamilySymbolCategory(ByRef LoadedFamilySymbolIndex As Integer) As String
        GetLoadedFamilySymbolCategory = vFamilySymbolCategory(LoadedFamilySymbolIndex)
    End Function


    ''' <summary>
    ''' Plain case-insensitive name compare without NoSpaces. The category rule is the same as in
    ''' FindFamilySymbols, so a non-negative CategoryIdValue skips the category test.
    ''' </summary>
    Public Function FindFamily(ByVal name As String, ByVal CategoryIdValue As Int64) As Integer
        Dim k As Integer
        For k = 0 To nFamily - 1
            If (vFamilyName(k) = name) And ((RevitCategories.IsRevitCategory(vFamilyCategoryId(k), CategoryIdValue)) Or (CategoryIdValue >= 0)) Then
                FindFamily = k
                Exit Function
            End If
        Next k
        FindFamily = -1
    End Function

    Public Function GetLoadedFamilyCount() As Integer
        GetLoadedFamilyCount = nFamily
    End Function


    Public Function GetLoadedFamilyId(ByRef LoadedFamilyIndex As Integer) As ElementId
        GetLoadedFamilyId = vFamilyId(LoadedFamilyIndex)
    End Function


    ''' <summary>
    ''' Lets a caller replace the stored id, for example after a family has been loaded into the
    ''' document.
    ''' </summary>
    Public Sub SetLoadedFamilyId(ByRef LoadedFamilyIndex As Integer, ByVal id As ElementId)
        vFamilyId(LoadedFamilyIndex) = id
    End Sub

    Public Function GetLoadedFamilyCategory(ByRef LoadedFamilyIndex As Integer) As String
        GetLoadedFamilyCategory = vFamilyCategory(LoadedFamilyIndex)
    End Function


    Public Function GetLoadedFamilyCategoryId(ByRef LoadedFamilyIndex As Integer) As Int64
        GetLoadedFamilyCategoryId = vFamilyCategoryId(LoadedFamilyIndex)
    End Function


    ''' <summary>
    ''' Looks the path up once per family and caches it. "???" marks a failed lookup, so later calls
    ''' skip the lookup and return "". For example, if the first call's FindLibraryPath returns "",
    ''' then "???" is stored and "" is returned. The second call then returns "" without searching
    ''' again. LibraryName is only used on the first call.
    ''' </summary>
    Public Function GetLoadedLibraryPath(ByRef LoadedFamilyIndex As Integer, ByVal LibraryName As String) As String
        If (Len(vFamilyLibraryPath(LoadedFamilyIndex)) = 0) Then
            vFamilyLibraryPath(LoadedFamilyIndex) = RevitUtl.FindLibraryPath(LibraryName)
            If vFamilyLibraryPath(LoadedFamilyIndex) = "" Then vFamilyLibraryPath(LoadedFamilyIndex) = "???"
        End If
        If vFamilyLibraryPath(LoadedFamilyIndex) = "???" Then
            GetLoadedLibraryPath = ""
        Else
            GetLoadedLibraryPath = vFamilyLibraryPath(LoadedFamilyIndex)
        End If
    End Function


    ''' <summary>
    ''' Appends a per-element record pointing at section index elemSec. It advances the same
    ''' nSecElem counter that SectionsAddName uses.
    ''' </summary>
    Public Sub AddElem(ByRef elemNum As Integer, ByRef elemId As ElementId, ByRef elemSec As Integer)
        nSecElem += 1
        ReDim Preserve vElemNum(nSecElem - 1)
        ReDim Preserve vSecElemId(nSecElem - 1)
        ReDim Preserve vElemSec(nSecElem - 1)
        ReDim Preserve vElemMat(nSecElem - 1)
        ReDim Preserve vElemIsMatSet(nSecElem - 1)
        vElemNum(nSecElem - 1) = elemNum
        vSecElemId(nSecElem - 1) = elemId
        vElemSec(nSecElem - 1) = elemSec
        ' Takes the current m_MaterName and m_IsMaterSet, so these must describe this element when
        ' AddElem is called.
        vElemMat(nSecElem - 1) = m_MaterName
        vElemIsMatSet(nSecElem - 1) = CType(m_IsMaterSet, Boolean)
    End Sub

    ''' <summary>
    ''' Appends a unique section, snapshotting the current material and marking it not yet created.
    ''' It is reached only through FindSection.
    ''' </summary>
    Private Sub AddSection(ByRef SecDesc As SecRSFullDesc, ByRef sname As String, ByRef Dim1 As Double, ByRef Dim2 As Double, ByRef Dim3 As Double)
        nSec += 1
        ReDim Preserve vSecFullDesc(nSec - 1)

        ReDim Preserve vSecMater(nSec - 1)
        ReDim Preserve vSecMaterName(nSec - 1)
        ReDim Preserve vSecName(nSec - 1)
        ReDim Preserve vSecCreated(nSec - 1)
        ReDim Preserve vSecDim1(nSec - 1)
        ReDim Preserve vSecDim2(nSec - 1)
        ReDim Preserve vSecDim3(nSec - 1)
        vSecFullDesc(nSec - 1) = SecDesc
        vSecMater(nSec - 1) = m_MaterType
        vSecMaterName(nSec - 1) = m_MaterName
        vSecName(nSec - 1) = sname
        vSecDim1(nSec - 1) = Dim1
        vSecDim2(nSec - 1) = Dim2
        vSecDim3(nSec - 1) = Dim3
        vSecCreated(nSec - 1) = False
    End Sub


    ''' <summary>
    ''' Find-or-add: matches on the section key alone, case-insensitively, so the result is always a
    ''' valid index of at least 0. When a match exists, the sname and dimensions passed in this call
    ''' are discarded and the first registration's values remain.
    ''' </summary>
    Friend Function FindSection(ByVal SecDesc As SecRSFullDesc, ByVal sname As String, ByVal Dim1 As Double, ByVal Dim2 As Double, ByVal Dim3 As Double) As Integer
        Dim i As Integer
        Dim IndSection As Integer = -1
        For i = 0 To nSec - 1
            If (SecDesc = vSecFullDesc(i)) Then
                IndSection = i
                Exit For
            End If
        Next i

        If IndSection < 0 Then
            AddSection(SecDesc, sname, Dim1, Dim2, Dim3)
            IndSection = nSec - 1
        End If
        FindSection = IndSection
    End Function


    ''' <summary>
    ''' Appends without checking for duplicates. GetFootingId therefore returns the earliest entry
    ''' with a given name.
    ''' </summary>
    Public Sub AddFooting(ByVal Footing As FamilySymbol)

        Dim nam As String
        nam = Footing.Name

        ' The arrays are sized using the old count as the upper bound, which fits exactly. The
        ' counter is only incremented afterwards.
        ReDim Preserve vFootingName(nFooting)
        ReDim Preserve vFootingId(nFooting)
        vFootingName(nFooting) = nam
        vFootingId(nFooting) = Footing.Id

        nFooting += 1
        Revit2Robot.TheRevitStatistics.nFootings += 1
    End Sub

    ''' <summary>
    ''' Case-insensitive name match. symbolId is left untouched when the result is False.
    ''' </summary>
    Public Function GetFootingId(ByVal footingName As String, ByRef symbolId As ElementId) As Boolean
        GetFootingId = False
        Dim i As Integer
        For i = 0 To nFooting - 1
            If UCase(vFootingName(i)) = UCase(footingName) Then
                symbolId = vFootingId(i)
                GetFootingId = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' The first footing registered serves as the default. The result is False when there are none.
    ''' </summary>
    Public Function GetDefaultFootingId(ByRef symbolId As ElementId) As Boolean
        GetDefaultFootingId = False
        If nFooting > 0 Then
            symbolId = vFootingId(0)
            GetDefaultFootingId = True
        End If
    End Function

    ''' <summary>
    ''' Appends without a duplicate check. It stores the thickness in metres and the total layer
    ''' count, both taken from the RevitUtlCommon helpers.
    ''' </summary>
    Public Sub AddWallType(ByVal WallType As WallType)

        Dim WallTypeName As String
        WallTypeName = WallType.Name

        nWallType += 1
        ReDim Preserve vWallTypeName(nWallType)
        ReDim Preserve vWallTypeId(nWallType)
        ReDim Preserve vWallTypeThickness(nWallType)
        ReDim Preserve vWallTypeLayers(nWallType)

        vWallTypeName(nWallType - 1) = WallTypeName
        vWallTypeId(nWallType - 1) = WallType.Id
        ' The thickness helper returns feet. For example, a 0.656168 ft value times 0.3048 gives
        ' about 0.2 m.
        vWallTypeThickness(nWallType - 1) = RevitUtlCommon.StructuralWallTypeThickness(WallType) * FEET2METERS
        vWallTypeLayers(nWallType - 1) = RevitUtlCommon.AllWallTypeLayersCount(WallType)

        Revit2Robot.TheRevitStatistics.nWallTypes += 1
    End Sub

    ''' <summary>
    ''' Continuous footing types have their own name and id arrays. They still count toward the
    ''' footing statistic.
    ''' </summary>
    Public Sub AddContFootType(ByVal ContFootType As WallFoundationType)

        Dim ContFootTypeName As String
        ContFootTypeName = ContFootType.Name

        nContFootType += 1
        ReDim Preserve vContFootTypeName(nContFootType)
        ReDim Preserve vContFootTypeId(nContFootType)

        vContFootTypeName(nContFootType - 1) = ContFootTypeName
        vContFootTypeId(nContFootType - 1) = ContFootType.Id

        Revit2Robot.TheRevitStatistics.nFootings += 1
    End Sub

    Public Sub AddFloorType(ByVal FloorType As FloorType)

        Dim FloorTypeName As String
        FloorTypeName = FloorType.Name

        nFloorType += 1
        ReDim Preserve vFloorTypeName(nFloorType)
        ReDim Preserve vFloorTypeId(nFloorType)
        ReDim Preserve vFloorTypeThickness(nFloorType)
        ReDim Preserve vFloorTypeLayers(nFloorType)

        vFloorTypeName(nFloorType - 1) = FloorTypeName
        vFloorTypeId(nFloorType - 1) = FloorType.Id
        vFloorTypeThickness(nFloorType - 1) = RevitUtlCommon.StructuralFloorTypeThickness(FloorType) * FEET2METERS
        vFloorTypeLayers(nFloorType - 1) = RevitUtlCommon.AllFloorTypeLayersCount(FloorType)

        Revit2Robot.TheRevitStatistics.nFloorTypes += 1
    End Sub

    ''' <summary>
    ''' WallThickness is in metres, like the stored values, and entries with a thickness of zero or
    ''' less are skipped. In exact mode it returns the first type within 1% of WallThickness. In
    ''' closest mode it scans all entries and keeps the best candidate that is a basic wall, not
    ''' curtain or stacked, in the Walls category. It returns Nothing when nothing qualifies.
    ''' </summary>
    Public Function FindWallTypeByThickness(ByVal WallThickness As Double, Optional ByVal closest As Boolean = False, Optional ByVal minNumberOfLayers As Boolean = False) As WallType
        FindWallTypeByThickness = Nothing
        ' With On Error Resume Next, a failing lookup or conversion does not abort the scan.
        ' Execution continues with the next statement.
        On Error Resume Next
        Dim i As Integer
        Dim ThicknessDelta As Double
        Dim NumberOfLayers As Integer
        Dim takeIt As Boolean
        Dim minDelta As Double = 0
        Dim minNLayers As Integer = 0
        Dim minInd As Integer = -1
        For i = 0 To nWallType - 1
            If vWallTypeThickness(i) <= 0 Then
                Continue For
            End If

            ThicknessDelta = Math.Abs(WallThickness - vWallTypeThickness(i))
            NumberOfLayers = vWallTypeLayers(i)

            ' Closest mode without layer preference: a strictly smaller difference replaces the
            ' current best, so ties keep the earlier type. For a 0.25 m request against A 0.20, B
            ' 0.30 and C 0.26, the scan picks A, keeps A over B, then picks C.
            If closest Then
                takeIt = False
                If minInd < 0 Then
                    takeIt = True
                ElseIf minNumberOfLayers Then
                    If minNLayers < 1 Then
                        takeIt = True
                    ElseIf minNLayers > NumberOfLayers Then
                        If NumberOfLayers > 0 Then
                            takeIt = True
                        End If
                    ElseIf minNLayers = NumberOfLayers Then
                        If (minDelta > ThicknessDelta) Then
                            takeIt = True
                        End If
                    End If
                Else
                    If (minDelta > ThicknessDelta) Then
                        takeIt = True
                    End If
                End If

                ' A candidate that fails the kind or category check leaves minInd unchanged. If
                ' nothing has been accepted yet, the next entry is then taken as the first
                ' candidate.
                If takeIt Then
                    Dim wt As WallType = Nothing
                    wt = RevitUtl.TheRevitDocument.GetElement(vWallTypeId(i))
                    If wt IsNot Nothing Then
                        If wt.Kind <> WallKind.Curtain AndAlso wt.Kind <> WallKind.Stacked Then
                            If RevitCategories.IsRevitCategory(wt.Category, BuiltInCategory.OST_Walls) Then
                                FindWallTypeByThickness = wt
                                minInd = i
                                minDelta = ThicknessDelta
                                minNLayers = NumberOfLayers
                            End If
                        End If
                    End If

                End If
            Else
                ' The tolerance is 1% of the request, so 0.20 m accepts 0.198 to 0.202. A request
                ' of zero or less never matches, because stored thicknesses are positive. This
                ' mode applies no kind or category filter.
                If (ThicknessDelta <= 0.01 * WallThickness) Then
                    FindWallTypeByThickness = RevitUtl.TheRevitDocument.GetElement(vWallTypeId(i))
                    If FindWallTypeByThickness IsNot Nothing Then Exit Function

                End If
            End If
        Next i
    End Function


    ''' <summary>
    ''' Same algorithm as FindWallTypeByThickness, but for floors. Candidates only need to belong to
    ''' the Floors category, and there is no kind filter.
    ''' </summary>
    Public Function FindFloorTypeByThickness(ByVal FloorThickness As Double, Optional ByVal closest As Boolean = False, Optional ByVal minNumberOfLayers As Boolean = False) As FloorType
        FindFloorTypeByThickness = Nothing
        On Error Resume Next
        Dim i As Integer
        Dim ThicknessDelta As Double
        Dim NumberOfLayers As Integer
        Dim takeIt As Boolean
        Dim minDelta As Double = 0
        Dim minNLayers As Integer = 0
        Dim minInd As Integer = -1
        For i = 0 To nFloorType - 1
            If vFloorTypeThickness(i) <= 0 Then
                Continue For
            End If

            ThicknessDelta = Math.Abs(FloorThickness - vFloorTypeThickness(i))
            NumberOfLayers = vFloorTypeLayers(i)

            If closest Then
                takeIt = False
                If minInd < 0 Then
                    takeIt = True
                ElseIf minNumberOfLayers Then
                    If minNLayers < 1 Then
                        takeIt = True
                    ElseIf minNLayers > NumberOfLayers Then
                        If NumberOfLayers > 0 Then
                            takeIt = True
                        End If
                    ElseIf minNLayers = NumberOfLayers Then
                        If (minDelta > ThicknessDelta) Then
                            takeIt = True
                        End If
                    End If
                Else
                    If (minDelta > ThicknessDelta) Then
                        takeIt = True
                    End If
                End If

                If takeIt Then
                    Dim ft As FloorType = Nothing
                    ft = RevitUtl.TheRevitDocument.GetElement(vFloorTypeId(i))
                    If ft IsNot Nothing Then
                        If RevitCategories.IsRevitCategory(ft.Category, BuiltInCategory.OST_Floors) Then
                            FindFloorTypeByThickness = ft
                            minInd = i
                            minDelta = ThicknessDelta
                            minNLayers = NumberOfLayers
                        End If
                    End If

                End If
            Else
                ' Exact mode returns the first floor type within 1% of FloorThickness whose
                ' element still resolves in the document.
                If (ThicknessDelta <= 0.01 * FloorThickness) Then
                    FindFloorTypeByThickness = RevitUtl.TheRevitDocument.GetElement(vFloorTypeId(i))
                    If FindFloorTypeByThickness IsNot Nothing Then Exit Function
                End If
            End If
        Next i
    End Function

    ''' <summary>
    ''' Case-insensitive name match that returns the first entry whose id still resolves in the
    ''' document. The result is Nothing otherwise.
    ''' </summary>
    Public Function FindWallTypeByName(ByVal WallName As String) As WallType
        FindWallTypeByName = Nothing
        Dim i As Integer
        For i = 0 To nWallType - 1
            If (UCase(vWallTypeName(i)) = UCase(WallName)) Then
                FindWallTypeByName = RevitUtl.TheRevitDocument.GetElement(vWallTypeId(i))
                If FindWallTypeByName IsNot Nothing Then Exit Function
            End If
        Next i
    End Function


    Public Function FindFloorTypeByName(ByVal FloorName As String) As FloorType
        FindFloorTypeByName = Nothing
        Dim i As Integer
        For i = 0 To nFloorType - 1
            If (UCase(vFloorTypeName(i)) = UCase(FloorName)) Then
                FindFloorTypeByName = RevitUtl.TheRevitDocument.GetElement(vFloorTypeId(i))
                If FindFloorTypeByName IsNot Nothing Then Exit Function
            End If
        Next i
    End Function

    ''' <summary>
    ''' Builds "d1xd2xd3" and stops at the first zero dimension, so 10, 0, 5 gives just the Dim1
    ''' text. Str always uses "." as the decimal separator and adds a leading space for non-negative
    ''' numbers. For example, 10, 5, 0 gives " 10x 5".
    ''' </summary>
    Private Sub MakeSecDims(ByRef sdim As Object, ByVal Dim1 As Double, ByVal Dim2 As Double, ByVal Dim3 As Double)
        Dim s As String

        sdim = ""
        If Not (Dim1 = 0.0#) Then
            s = Str(Dim1)
            sdim = sdim + s
            If Not (Dim2 = 0.0#) Then
                s = Str(Dim2)
                sdim = sdim + "x"
                sdim = sdim + s
                If Not (Dim3 = 0.0#) Then
                    s = Str(Dim3)
                    sdim = sdim + "x"
                    sdim = sdim + s
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Converts a parsed HSS name into square or rectangular form. It returns True only for HSS
    ''' names, and writes the rebuilt "name dims" text to s1 in every case.
    ''' </summary>
    Private Function InConvertParsedSection(ByRef s1 As Object, ByRef name As Object, ByRef Dim1 As Object, ByRef Dim2 As Object, ByRef Dim3 As Object) As Boolean
        Dim InConvertParsedSection_Renamed As Boolean
        Dim s As String

        InConvertParsedSection_Renamed = True
        ' The name is lowercased, yet it still matches "HSS" because Option Compare Text makes the
        ' comparison case-insensitive. Names that are not HSS stay lowercased in s1.
        name = LCase(name)
        If (name = "HSS") Then
            ' With two dimensions the section is treated as square, and the dimensions shift: 6,
            ' 0.25, 0 becomes 6, 6, 0.25 under "HSSQ". With three dimensions, equal first and
            ' second dimensions give "HSSQ" and unequal ones give "HSRE".
            If (Dim3 = 0) Then
                name = "HSSQ"
                Dim3 = Dim2
                Dim2 = Dim1
            Else
                If (Dim1 = Dim2) Then
                    name = "HSSQ"
                Else
                    name = "HSRE"
                End If
            End If
        Else
            InConvertParsedSection_Renamed = False
        End If
        MakeSecDims(s, Dim1, Dim2, Dim3)
        s1 = name + " " + s
        InConvertParsedSection = InConvertParsedSection_Renamed
    End Function

    ''' <summary>
    ''' Splits a section name at its first digit or ".". The trimmed text before it is name, the
    ''' trimmed rest is dimm, and up to three numbers are read from successive digit runs. For
    ''' example, "HSS 6x4x0.5" gives name "HSS" and dimensions 6, 4 and 0.5. "IPE 200" gives 200, 0
    ''' and 0, because once the text runs out Val reads an empty string as 0. With no digit at all,
    ''' name is the whole string and every dimension is 0.
    ''' </summary>
    Friend Sub ParseSectionName(ByVal sname As String, ByRef name As Object, ByRef dimm As Object, ByRef sdim As Object, ByRef Dim1 As Object, ByRef Dim2 As Object, ByRef Dim3 As Object)
        Dim i, j, k As Integer
        Dim s As String

        i = 1
        Dim1 = 0
        Dim2 = 0
        Dim3 = 0

        j = Len(sname)

        ' k is the 1-based position of the first digit or ".", or Len + 1 when there is none.
        k = PosDigit(sname, i)

        name = Microsoft.VisualBasic.Left(sname, k - 1)
        name = Trim(name)

        dimm = Microsoft.VisualBasic.Right(sname, j - k + 1)
        dimm = Trim(dimm)

        s = Microsoft.VisualBasic.Right(sname, j - k + 1)
        ' Val reads the leading number of s and stops at a character such as "x". sscanfDim then
        ' moves k past the digit run, and the next PosDigit call finds the start of the following
        ' number.
        sscanfDim(sname, s, k, Dim1)
        k = PosDigit(sname, k)
        s = Microsoft.VisualBasic.Right(sname, j - k + 1)
        sscanfDim(sname, s, k, Dim2)
        k = PosDigit(sname, k)
        s = Microsoft.VisualBasic.Right(sname, j - k + 1)
        sscanfDim(sname, s, k, Dim3)
        MakeSecDims(sdim, Dim1, Dim2, Dim3)

    End Sub

    ''' <summary>
    ''' True only for a single character from 0 to 9. Empty or longer strings give False.
    ''' </summary>
    Private Function isdigit(ByVal s As String) As Boolean
        Dim S0 As String
        Dim i As Integer
        Dim result As Boolean
        result = False
        If Len(s) = 1 Then
            S0 = "0123456789"
            For i = 1 To Len(S0)
                If Mid(S0, i, 1) = s Then
                    result = True
                End If
            Next i
        End If
        isdigit = result
    End Function

    ''' <summary>
    ''' Returns the 1-based position at or after start of the first digit or "." character. When
    ''' none exists, the For loop exits with i = Len + 1, or with start if start is already past the
    ''' end.
    ''' </summary>
    Private Function PosDigit(ByRef s As Object, ByRef start As Object) As Integer
        Dim i, len1 As Integer

        len1 = Len(s)
        For i = start To len1
            If isdigit(Mid(s, i, 1)) OrElse Mid(s, i, 1) = "." Then
                Exit For
            End If
        Next i
        PosDigit = i
    End Function

    ''' <summary>
    ''' Mirror of PosDigit: returns the position of the first character that is neither a digit nor
    ''' ".", or Len + 1 when there is none.
    ''' </summary>
    Private Function PosNonDigit(ByRef s As Object, ByRef start As Object) As Integer
        Dim i, len1 As Integer

        len1 = Len(s)
        For i = start To len1
            If (Mid(s, i, 1) <> ".") AndAlso (Not isdigit(Mid(s, i, 1))) Then
                Exit For
            End If
        Next i
        PosNonDigit = i
    End Function

    ''' <summary>
    ''' pos is ByRef, so the caller's position moves to the first character after the current
    ''' number.
    ''' </summary>
    Private Sub sscanfDim(ByRef sname As Object, ByRef s As Object, ByRef pos As Object, ByRef dimm As Object)
        dimm = Val(s)
        pos = PosNonDigit(sname, pos)
    End Sub

    ''' <summary>
    ''' Calls FindAlias on labData through late binding with the key "NAME_REVIT". Any runtime
    ''' error, including a missing member, clears RevitAliasName and returns False.
    ''' </summary>
    Public Function FindRevitAlias(ByRef labData As Object, ByRef RevitAliasName As String) As Boolean
        On Error GoTo L0

        Return labData.FindAlias("NAME_REVIT", RevitAliasName)
L0:
        RevitAliasName = ""
        Return False
    End Function


    ''' <summary>
    ''' Appends each non-zero dimension to SecName: a space goes before the first one and "x" before
    ''' the others. Zeros are skipped rather than ending the list, so "RECT" with 30, 0, 50 gives
    ''' "RECT 30x50", and "IPE" with 200, 0, 0 gives "IPE 200".
    ''' </summary>
    Friend Function MakeSecName(ByVal SecName As String, ByVal Dim1 As Double, ByVal Dim2 As Double, ByVal Dim3 As Double) As String
        Dim Name As String
        Dim Number As Double
        Dim notFirst As Boolean
        MakeSecName = ""
        notFirst = True
        Name = SecName
        For i As Integer = 1 To 3
            Select Case i
                Case 1
                    Number = Dim1
                Case 2
                    Number = Dim2
                Case 3
                    Number = Dim3
            End Select

            If Number <> 0 Then
                If notFirst Then
                    Name = Name & " "
                    notFirst = False
                Else
                    Name = Name & "x"
                End If

                ' Format with an empty style gives the general form, using the current culture's
                ' decimal separator, unlike Str in MakeSecDims.
                Name = Name & Format(Number, "")


            End If
        Next
        MakeSecName = Name
    End Function

    ''' <summary>
    ''' Writes Value to the parameter found for ParamName, and does nothing if the parameter is
    ''' missing or read-only. Parameter.Set changes the model, so the caller needs an open Revit
    ''' transaction.
    ''' </summary>
    Friend Sub SetValue(ByVal Symbol As Autodesk.Revit.DB.FamilySymbol, ByVal ParamName As String, ByVal Value As Double)
        Dim param As Autodesk.Revit.DB.Parameter = Revit2Robot.TheRevitParameters.GetParameterBySectionDim(Symbol, ParamName)
        If param IsNot Nothing AndAlso Not param.IsReadOnly Then
            param.Set(Value)
        End If
    End Sub

    ''' <summary>
    ''' Copies txt and inserts a single space before the first ASCII digit, so "IPE200" becomes "IPE
    ''' 200". Existing spaces are not checked, so "IPE 200" becomes "IPE  200". An empty string
    ''' gives "".
    ''' </summary>
    Friend Function InsertSpaceBeforeFirstDigit(txt As String) As String
        Dim i As Integer = txt.Length
        Dim ch As Char

        Dim isSpaceInserted As Boolean = False
        InsertSpaceBeforeFirstDigit = ""
        For k As Integer = 1 To i
            ' Mid returns the rest of the string from position k. Assigning it to a Char keeps
            ' only its first character.
            ch = Mid(txt, k)
            ' ASCII codes 48 to 57 are the characters 0 to 9. isSpaceInserted limits the insertion
            ' to the first digit found.
            If Not isSpaceInserted AndAlso 48 <= Asc(ch) AndAlso Asc(ch) <= 57 Then
                InsertSpaceBeforeFirstDigit += " "
                isSpaceInserted = True
            End If
            InsertSpaceBeforeFirstDigit += ch

        Next
    End Function

End Module
