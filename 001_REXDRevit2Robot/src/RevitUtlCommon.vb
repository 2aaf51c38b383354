' Shared Revit helpers for structural work in the active document: they measure the structural
' layer thickness of wall and floor types, find and load family symbols from library .rfa files,
' move family instances to new end points with level-relative offsets, track updated elements, and
' convert between Revit curve and point collections. Family lookup runs in two tiers.
' LoadFamilySymbol tries the families already registered by slot index.
' GetFamilySymbolByTxtFileSearch scans cached catalogue .txt files for a matching row and then
' loads the sibling .rfa. Names that fail either tier are recorded, so the next lookup for them
' stops early. The updated-element set is module state, and CreateUpdatedElementsSet must run
' before InsertUpdatedElement, UpdatedElements or SetRevitSelection. Option Compare Text makes
' every plain string comparison and InStr here case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB.Structure

Module RevitUtlCommon

''' <summary>
''' GetFamilyFilesCollectionTxtFileSearch passes this to FindLibraryPath only to make it fill
''' TheLibraryTxtFileNamesCache; the path returned for this name is discarded.
''' </summary>
Friend Const DUMMY_FILE_PATH As String = "dummy1234567890"
''' <summary>
''' Cap on TheUpdatedElements. Once the set holds 1000 elements, the next insert turns registering
''' off for the rest of the run, and UpdatedElements then returns an empty set rather than a partial
''' one.
''' </summary>
Const UPDATED_ELEMENTS_LIMIT As Integer = 1000

''' <summary>
''' Names that LoadFamilySymbol failed to load, stored as the name or as "&lt;category id&gt;
''' &lt;name&gt;". RemoveFromUnknownSections blanks entries to "" instead of shrinking the array, so
''' nUnknownSectionNames only grows.
''' </summary>
Public vUnknownSectionNames() As String
Public nUnknownSectionNames As Integer

''' <summary>
''' Created by CreateUpdatedElementsSet; every member below that reads or fills it assumes that call
''' already ran.
''' </summary>
Dim TheUpdatedElements As Autodesk.Revit.DB.ElementSet
Dim OtherUpdateSignaled As Boolean
''' <summary>
''' Set once the limit is hit and reset only by CreateUpdatedElementsSet; while it is set, inserts
''' are ignored and the set reads as empty.
''' </summary>
Dim StopRegisteringUpdatedElements As Boolean

Public Function IsCurtainWall(wall As Autodesk.Revit.DB.Wall) As Boolean
    Dim bRes As Boolean = False
    ' Any exception while reading the wall type jumps to LError, so the function answers False
    ' instead of throwing.
    On Error GoTo LError
    If Not wall Is Nothing Then
        If Not wall.WallType Is Nothing Then
            If wall.WallType.Kind = Autodesk.Revit.DB.WallKind.Curtain Then
                bRes = True
            End If
        End If
    End If

LError:
    IsCurtainWall = bRes
End Function

Public Function IsLayerStructural(layer As Autodesk.Revit.DB.CompoundStructureLayer) As Boolean
    Dim bStructural As Boolean
    ' Only Structure and StructuralDeck layers count; finishes, membranes, substrate, insulation,
    ' None and any other value are treated as non-structural.
    Select Case layer.Function
        Case MaterialFunctionAssignment.None
            bStructural = False
        Case MaterialFunctionAssignment.Finish1
            bStructural = False
        Case MaterialFunctionAssignment.Finish2
            bStructural = False
        Case MaterialFunctionAssignment.Membrane
            bStructural = False
        Case MaterialFunctionAssignment.StructuralDeck
            bStructural = True
        Case MaterialFunctionAssignment.Structure
            bStructural = True
        Case MaterialFunctionAssignment.Substrate
            bStructural = False
        Case MaterialFunctionAssignment.Insulation
            bStructural = False
        Case Else
            bStructural = False
    End Select
    
    IsLayerStructural = bStructural
End Function

Public Function GetRevitElementByIdValue(IdValue As Long) As Autodesk.Revit.DB.Element
    Dim TheElement As Autodesk.Revit.DB.Element
    TheElement = Nothing
    ' An invalid id or a missing active document leaves TheElement at Nothing, which is returned
    ' instead of raising.
    On Error Resume Next
    Dim TheElementId As New Autodesk.Revit.DB.ElementId(IdValue)
    TheElement = TheRevitCommandData.Application.ActiveUIDocument.Document.GetElement(TheElementId)
    GetRevitElementByIdValue = TheElement
End Function
Public Function IsElementAnalyticalModelValid(Element As Autodesk.Revit.DB.Element) As Boolean
    Dim bRes As Boolean
    bRes = True
    IsElementAnalyticalModelValid = bRes
    Exit Function
End Function
''' <summary>
''' Sums Width over structural layers only and skips Nothing entries. For example, Finish1 0.05,
''' Structure 0.6 and Insulation 0.1 give 0.6. A Nothing list, or one with no structural layer,
''' gives 0.
''' </summary>
Public Function StructuralThickness(Layers As System.Collections.Generic.List(Of Autodesk.Revit.DB.CompoundStructureLayer)) As Double
    Dim Layer As Autodesk.Revit.DB.CompoundStructureLayer
    Dim dThickness As Double
    dThickness = 0.0#
    If Not Layers Is Nothing Then
        For Each Layer In Layers
            If Not Layer Is Nothing Then
                If IsLayerStructural(Layer) Then
                    dThickness = dThickness + Layer.Width
                End If
            End If
        Next Layer
    End If
    StructuralThickness = dThickness
End Function
Public Function StructuralWallTypeThickness(WallType As Autodesk.Revit.DB.WallType) As Double
    Dim dThickness As Double
    dThickness = 0.0#
    On Error GoTo LError
    If WallType Is Nothing Then GoTo LExit
    ' Curtain and stacked types return 0 without asking for a compound structure.
    If WallType.Kind = Autodesk.Revit.DB.WallKind.Curtain Or WallType.Kind = Autodesk.Revit.DB.WallKind.Stacked Then GoTo LExit
    dThickness = StructuralThickness(WallType.GetCompoundStructure.GetLayers)
LExit:
    StructuralWallTypeThickness = dThickness
    Exit Function
' On any failure the type name and a thickness warning go to TheLog, and the function still
' returns 0 through LExit.
LError:
    TheLog.Add(My.Resources.R2R_WallType & " " & WallType.Name & " - " & My.Resources.R2R_WarnCalcThickness, -1, False, False, True)
    GoTo LExit
End Function
Public Function StructuralFloorTypeThickness(FloorType As Autodesk.Revit.DB.FloorType) As Double
    Dim dThickness As Double
    dThickness = 0.0#
    ' Unlike the wall version, failures here are silent and the result simply stays 0.
    On Error Resume Next
    If Not FloorType Is Nothing Then
        dThickness = StructuralThickness(FloorType.GetCompoundStructure.GetLayers)
    End If
    StructuralFloorTypeThickness = dThickness
End Function

''' <summary>
''' Counts every layer, structural or not; a Nothing list gives 0.
''' </summary>
Public Function AllLayersCount(Layers As System.Collections.Generic.List(Of Autodesk.Revit.DB.CompoundStructureLayer)) As Integer
    Dim nLayersCount As Integer
    nLayersCount = 0
    If Not Layers Is Nothing Then
        nLayersCount = Layers.Count
    End If
    AllLayersCount = nLayersCount
End Function
Public Function AllWallTypeLayersCount(WallType As Autodesk.Revit.DB.WallType) As Integer
    Dim nLayersCount As Integer
    nLayersCount = 0
    On Error GoTo LError
    If WallType Is Nothing Then GoTo LExit
    ' Uses the same exclusions and the same logged warning resource as
    ' StructuralWallTypeThickness, so curtain, stacked or failing types count 0 layers.
    If WallType.Kind = Autodesk.Revit.DB.WallKind.Curtain Or WallType.Kind = Autodesk.Revit.DB.WallKind.Stacked Then GoTo LExit
    nLayersCount = AllLayersCount(WallType.GetCompoundStructure.GetLayers)
LExit:
    AllWallTypeLayersCount = nLayersCount
    Exit Function
LError:
    TheLog.Add(My.Resources.R2R_WallType & " " & WallType.Name & " - " & My.Resources.R2R_WarnCalcThickness, -1, False, False, True)
    GoTo LExit
End Function
Public Function AllFloorTypeLayersCount(FloorType As Autodesk.Revit.DB.FloorType) As Integer
    Dim nLayersCount As Integer
    nLayersCount = 0
    On Error Resume Next
    If Not FloorType Is Nothing Then
        nLayersCount = AllLayersCount(FloorType.GetCompoundStructure.GetLayers)
    End If
    AllFloorTypeLayersCount = nLayersCount
End Function

''' <summary>
''' Delegates to the floor's type; a Nothing floor, or an error while reading its type, gives 0.
''' </summary>
Public Function StructuralFloorThickness(floor As Autodesk.Revit.DB.Floor) As Double
    Dim dThickness As Double
    dThickness = 0.0#
    On Error Resume Next
    If Not floor Is Nothing Then
        dThickness = StructuralFloorTypeThickness(floor.FloorType)
    End If
    StructuralFloorThickness = dThickness
End Function
''' <summary>
''' Has no error handler of its own; errors in the type calculation are caught and logged inside
''' StructuralWallTypeThickness.
''' </summary>
Public Function StructuralWallThickness(Wall As Autodesk.Revit.DB.Wall) As Double
    Dim dThickness As Double
    dThickness = 0.0#
    If Not Wall Is Nothing Then
        dThickness = StructuralWallTypeThickness(Wall.WallType)
    End If
    StructuralWallThickness = dThickness
End Function

''' <summary>
''' Keeps loaded-family slot FamilyIndex usable. If its stored id no longer resolves to a family in
''' the active document, the slot is rebound to the family of the symbol just loaded. Because errors
''' resume, a lookup that throws also leads to the rebind.
''' </summary>
Public Sub CheckFamilyReplacement(FamilyIndex As Integer, FamilySymbol As Autodesk.Revit.DB.FamilySymbol)
    On Error Resume Next
    Dim TheFamily As Autodesk.Revit.DB.Family
    TheFamily = Nothing
    TheFamily = TheRevitCommandData.Application.ActiveUIDocument.Document.GetElement(GetLoadedFamilyId(FamilyIndex))
    If TheFamily Is Nothing Then
        TheFamily = FamilySymbol.Family
        SetLoadedFamilyId(FamilyIndex, TheFamily.Id)
    End If
End Sub
''' <summary>
''' Wraps Document.LoadFamilySymbol so that any thrown exception becomes False; FamilySymbol is only
''' meaningful when the result is True.
''' </summary>
Public Function SafeLoadFamilySymbol(LibraryPath As String, newName As String, ByRef FamilySymbol As Autodesk.Revit.DB.FamilySymbol) As Boolean
    Dim ByDefault As Boolean = False
    On Error GoTo LError
    SafeLoadFamilySymbol = TheRevitCommandData.Application.ActiveUIDocument.Document.LoadFamilySymbol(LibraryPath, newName, FamilySymbol)
    Exit Function
LError:
    SafeLoadFamilySymbol = ByDefault
    Exit Function
End Function

''' <summary>
''' Looks for "&lt;name&gt;.rfa" first. If FindLibraryPath returns an empty string, it retries with
''' "M_" prepended, so "Beam" tries Beam.rfa and then M_Beam.rfa. The prefixed name is also the
''' family name matched after loading.
''' </summary>
Public Function LoadFamilyAndSampleFamilyInstance(LibraryName As String) As Boolean
    Dim bRes As Boolean = False
    Dim S As String = LibraryName + ".rfa"
    Dim LibraryPath As String = FindLibraryPath(S)
    If LibraryPath = "" Then
        LibraryName = "M_" & LibraryName
        S = LibraryName + ".rfa"
        LibraryPath = FindLibraryPath(S)
    End If
    bRes = DoLoadFamilyAndSampleFamilyInstance(LibraryPath, LibraryName)
    LoadFamilyAndSampleFamilyInstance = bRes
End Function
''' <summary>
''' Loads the whole family file, then registers every symbol in the document whose family name
''' equals LibraryName after trimming, ignoring case. All types of the family are therefore added,
''' not just one. Returns False for an empty path or when LoadFamily reports that nothing was
''' loaded.
''' </summary>
Public Function DoLoadFamilyAndSampleFamilyInstance(LibraryPath As String, LibraryName As String) As Boolean
    Dim bRes As Boolean = False
    If LibraryPath <> "" Then
        If TheRevitCommandData.Application.ActiveUIDocument.Document.LoadFamily(LibraryPath) Then
            Dim CurtainGridLineAlls As IList(Of Autodesk.Revit.DB.Element) = New Autodesk.Revit.DB.FilteredElementCollector(TheRevitDocument).OfClass(GetType(Autodesk.Revit.DB.FamilySymbol)).ToElements
            For Each tmpFS As Autodesk.Revit.DB.FamilySymbol In CurtainGridLineAlls
                Dim tmpF As Autodesk.Revit.DB.Family = tmpFS.Family
                If Not tmpF Is Nothing Then
                    If UCase(Trim(tmpF.Name)) = UCase(Trim(LibraryName)) Then
                       AddFamilySymbol(tmpFS)
                       bRes = True
                    End If
                End If
               
            Next tmpFS
        End If
    End If
    DoLoadFamilyAndSampleFamilyInstance = bRes
End Function

''' <summary>
''' Builds the same key form that LoadFamilySymbol records: the name with spaces removed and
''' upper-cased, prefixed by the category id when that id is non-zero. For example, "ipe 200" with
''' 123 becomes "123 IPE200"; Trim strips the leading space that Str adds to positive numbers.
''' Matching entries are blanked, not removed.
''' </summary>
Public Sub RemoveFromUnknownSections(name As String, Optional CategoryIdValue As Long = 0)
    Dim sUtl As New clStringUtl
    Dim SectionName As String
    SectionName = UCase(sUtl.NoSpaces(name))
    If CategoryIdValue <> 0 Then
        SectionName = Trim(Str(CategoryIdValue)) + " " + SectionName
    End If
    Dim I As Integer
    For I = 0 To nUnknownSectionNames - 1
        If vUnknownSectionNames(I) = SectionName Then
            vUnknownSectionNames(I) = ""
        End If
    Next I
End Sub
Public Sub Add2UnknownSections(name As String, Optional CategoryIdValue As Long = 0)
    ' Grows the array by one and writes at index n-1, so entries stay in insertion order and
    ' duplicates are not checked. The key is stored as given, so callers must pass it already
    ' normalised, as LoadFamilySymbol does.
    nUnknownSectionNames = nUnknownSectionNames + 1
    ReDim Preserve vUnknownSectionNames(0 To nUnknownSectionNames)
    If CategoryIdValue <> 0 Then
        vUnknownSectionNames(nUnknownSectionNames - 1) = Trim(Str(CategoryIdValue)) + " " + name
    Else
        vUnknownSectionNames(nUnknownSectionNames - 1) = name
    End If
End Sub
''' <summary>
''' Reads the file as a comma-separated catalogue. The first line is skipped, and any later line
''' whose text before the first comma matches name or name1, ignoring case, makes the result True;
''' for example, "ABC,1,2" matches "abc". Lines without a comma are ignored, and a missing or
''' unreadable file leaves the result False because errors resume.
''' </summary>
Public Function LibraryTxtFileContains(txtFilePath As String, name As String, name1 As String) As Boolean
    LibraryTxtFileContains = False
    On Error Resume Next
    Dim TS As Scripting.TextStream
    TS = Nothing
    TS = TheFileSystemObject.OpenTextFile(FileName:=txtFilePath, iomode:=Scripting.IOMode.ForReading, Create:=False)
    If Not TS Is Nothing Then
        Dim S As String
        Dim N As Integer
        Dim FamilyName As String
        TS.SkipLine()
        While Not TS.AtEndOfStream
            S = TS.ReadLine()
            N = InStr(S, ",")
            If N > 0 Then
                FamilyName = UCase(Left(S, N - 1))
                If FamilyName = UCase(name) Or FamilyName = UCase(name1) Then
                    LibraryTxtFileContains = True
                    Exit While
                End If
            End If
        End While
    End If

End Function

''' <summary>
''' Scans the cached catalogue index, where each key is a .txt file name and each value is a
''' collection of folders holding that file. A folder whose path contains "column" is used only for
''' column lookups, one containing "framing" only for other structural types, and one containing
''' neither for both. A catalogue counts only if the .rfa with the same base name sits beside it and
''' the catalogue lists newName or newName1. Its .rfa path then goes into the with-category or
''' without-category collection, and True is returned if any file matched.
''' </summary>
Public Function GetFamilyFilesCollectionTxtFileSearch(FamilyFileNamesWithCategory As Collection, FamilyFileNamesWithoutCategory As Collection, StructuralType As Autodesk.Revit.DB.Structure.StructuralType, newName As String, newName1 As String) As Boolean
    Dim bRes As Boolean = False
    
    ' FindLibraryPath is called only for its side effect of building the cache; the path it
    ' returns is discarded.
    If TheLibraryTxtFileNamesCache Is Nothing Then
        FindLibraryPath(DUMMY_FILE_PATH)
    End If
     
    If TheLibraryTxtFileNamesCache Is Nothing Then Return bRes
    ' A name already recorded by Add2NotFoundSections for this structural type is not searched
    ' again.
    If IsNotFoundSection(newName, StructuralType) Then Return bRes
    
    Dim Items As Dictionary(Of String, Microsoft.VisualBasic.Collection)
    Items = TheLibraryTxtFileNamesCache.CachedFileItems.Items
    Dim iCount As Integer = Items.Count
    Dim FileItem As Collection
    Dim Str As String
    Dim StrExt As String
    Dim StrCollection As String
    For Each KV As KeyValuePair(Of String, Microsoft.VisualBasic.Collection) In Items
        StrCollection = KV.Key
        
        StrExt = Right(StrCollection, 4)
        ' Only catalogue entries are used; under Option Compare Text a ".TXT" ending also passes.
        If StrExt <> ".txt" Then Continue For
        
        FileItem = KV.Value
        If FileItem Is Nothing Then Continue For
        
        For I As Integer = 1 To FileItem.Count
            Str = FileItem(I)
            
            Dim IsColumn As Boolean = False
            Dim IsFraming As Boolean = False
            Dim UseThisTxtFile As Boolean = False
            
            If InStr(Str, "column", CompareMethod.Text) <> 0 Then IsColumn = True
            If InStr(Str, "framing", CompareMethod.Text) <> 0 Then IsFraming = True
            If StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column Then
                If IsColumn Then UseThisTxtFile = True
            Else
                If IsFraming Then UseThisTxtFile = True
            End If
            
            If UseThisTxtFile Or Not (IsColumn Or IsFraming) Then
                ' Str becomes the full catalogue path, for example folder Lib\Framing plus
                ' Beams.txt gives Lib\Framing\Beams.txt. FullPath then replaces the last three
                ' characters to give Lib\Framing\Beams.rfa.
                Str = Str & "\" & StrCollection
            
                Dim FileName As String = Left(StrCollection, Len(StrCollection) - 3) + "rfa"
               
                Dim FullPath As String = Left(Str, Len(Str) - 3) & "rfa"
                
                If FileUtl_FileExists(FullPath) Then
                    If LibraryTxtFileContains(Str, newName, newName1) Then
                        If UseThisTxtFile Then
                            ' The collections are keyed by the path itself, so the Contains check
                            ' keeps each file only once.
                            If Not FamilyFileNamesWithCategory.Contains(FullPath) Then
                                FamilyFileNamesWithCategory.Add(FullPath, FullPath)
                            End If
                        Else
                            If Not FamilyFileNamesWithoutCategory.Contains(FullPath) Then
                                FamilyFileNamesWithoutCategory.Add(FullPath, FullPath)
                            End If
                        End If
                        bRes = True
                    End If
                End If
            End If
        Next
    Next
    GetFamilyFilesCollectionTxtFileSearch = bRes
End Function

''' <summary>
''' Normalises the name (spaces removed, upper case) and returns Nothing at once if it is already
''' recorded as unknown for this category. Otherwise it tries each loaded-family slot in order,
''' loading the named symbol from that slot's library .rfa. The first success repairs the slot
''' through CheckFamilyReplacement and is returned. If every slot fails, the name is recorded, so
''' the next request for it returns Nothing without touching the libraries.
''' </summary>
Public Function LoadFamilySymbol(SymbolName1 As String, CategoryIdValue As Long) As Autodesk.Revit.DB.FamilySymbol
    Dim TheFamilySymbol As Autodesk.Revit.DB.FamilySymbol
    TheFamilySymbol = Nothing
    Dim sUtl As New clStringUtl
    Dim SymbolName As String
    SymbolName = UCase(sUtl.NoSpaces(SymbolName1))
    
    If IsUnknownSection(SymbolName, CategoryIdValue) Then
        LoadFamilySymbol = Nothing
        Exit Function
    End If
    Dim J As Integer
    For J = 0 To GetLoadedFamilyCount() - 1
        ' Or does not short-circuit, and any CategoryIdValue of 0 or more admits every slot; only
        ' a negative value limits the slots to that category.
        If IsRevitCategory(GetLoadedFamilyCategoryId(J), CategoryIdValue) Or CategoryIdValue >= 0 Then
            Dim TheFamily As Autodesk.Revit.DB.Family
            TheFamily = TheRevitCommandData.Application.ActiveUIDocument.Document.GetElement(GetLoadedFamilyId(J))
            If Not TheFamily Is Nothing Then
                Dim FamilyName As String = TheFamily.Name
                    FamilyName = FamilyName & ".rfa"
                    Dim LibraryPath As String = GetLoadedLibraryPath(J, FamilyName)
                    ' A path of three characters or fewer is treated as no path, and the slot is
                    ' skipped.
                    If Len(LibraryPath) > 3 Then
                        If SafeLoadFamilySymbol(LibraryPath, SymbolName, TheFamilySymbol) Then
                            If Not TheFamilySymbol Is Nothing Then
                                CheckFamilyReplacement(J, TheFamilySymbol)
                                GoTo ENDLoad
                            End If
                        End If
                    End If
            End If
        End If
    Next J
    
    Add2UnknownSections(SymbolName, CategoryIdValue)
    
ENDLoad:
    LoadFamilySymbol = TheFamilySymbol
End Function

''' <summary>
''' Tries newName first, then newName1 only if it differs; a symbol that loads is registered with
''' AddFamilySymbol before True is returned.
''' </summary>
Private Function GetFamilySymbolHelper(rfaFilePath As String, newName As String, newName1 As String, ByRef FamilySymbol As Autodesk.Revit.DB.FamilySymbol)
    Dim bRes = False
    If SafeLoadFamilySymbol(rfaFilePath, newName, FamilySymbol) Then
        bRes = True
        AddFamilySymbol(FamilySymbol)
    Else
        If newName1 <> newName Then
            If SafeLoadFamilySymbol(rfaFilePath, newName1, FamilySymbol) Then
                bRes = True
                AddFamilySymbol(FamilySymbol)
            End If
        End If
    End If
    GetFamilySymbolHelper = bRes
End Function

''' <summary>
''' Makes two passes over the files found by GetFamilyFilesCollectionTxtFileSearch. Files from
''' category-matching folders are accepted on the first symbol that loads. Files from neutral
''' folders are accepted only if the loaded symbol's category is CategoryIdStructuralColumns for a
''' Column type, or CategoryIdStructuralFraming otherwise. A symbol that loads with the wrong
''' category is still registered and the search continues, so FamilySymbol may hold it even when the
''' result is False. On failure the name is recorded as not found for this structural type.
''' </summary>
Public Function GetFamilySymbolByTxtFileSearch(ByRef FamilySymbol As Autodesk.Revit.DB.FamilySymbol, StructuralType As Autodesk.Revit.DB.Structure.StructuralType, newName As String, newName1 As String) As Boolean
    Dim bRes As Boolean = False
    
    Dim FamilyFileNamesWithCategory As New Collection
    Dim FamilyFileNamesWithoutCategory As New Collection

    If GetFamilyFilesCollectionTxtFileSearch(FamilyFileNamesWithCategory, FamilyFileNamesWithoutCategory, StructuralType, newName, newName1) Then
        For I As Integer = 1 To FamilyFileNamesWithCategory.Count
            Dim FamilyFileName As String = FamilyFileNamesWithCategory(I)
            If GetFamilySymbolHelper(FamilyFileName, newName, newName1, FamilySymbol) Then
                bRes = True
                GoTo ENDLoad
            End If
        Next
        Dim CategoryIdValue As Long = CategoryIdStructuralColumns
        If StructuralType <> Autodesk.Revit.DB.Structure.StructuralType.Column Then CategoryIdValue = CategoryIdStructuralFraming
        For I As Integer = 1 To FamilyFileNamesWithoutCategory.Count
            Dim FamilyFileName As String = FamilyFileNamesWithoutCategory(I)
            If GetFamilySymbolHelper(FamilyFileName, newName, newName1, FamilySymbol) Then
                If IsRevitCategory(FamilySymbol.Category, CategoryIdValue) Then
                    bRes = True
                    GoTo ENDLoad
                End If
            End If
        Next
    End If
    
    Add2NotFoundSections(newName, StructuralType)

ENDLoad:
    GetFamilySymbolByTxtFileSearch = bRes
End Function
''' <summary>
''' Replaces the instance's type only when the search succeeds, and leaves the instance unchanged
''' otherwise. Setting Symbol edits the document, so this has to run inside an open Revit
''' transaction.
''' </summary>
Public Function GetFamilyInstanceSymbolByTxtFileSearch(FamilyInstance As Autodesk.Revit.DB.FamilyInstance, newName As String, newName1 As String) As Boolean
    Dim FamilySymbol As Autodesk.Revit.DB.FamilySymbol
    Dim bRes As Boolean
    bRes = GetFamilySymbolByTxtFileSearch(FamilySymbol, FamilyInstance.StructuralType, newName, newName1)
    If bRes Then
        FamilyInstance.Symbol = FamilySymbol
    End If
    GetFamilyInstanceSymbolByTxtFileSearch = bRes
End Function

''' <summary>
''' Must be called before InsertUpdatedElement, UpdatedElements or SetRevitSelection; it also clears
''' both flags, which starts a new tracking run.
''' </summary>
Public Sub CreateUpdatedElementsSet()
    TheUpdatedElements = TheRevitApplication.Create.NewElementSet
    OtherUpdateSignaled = False
    StopRegisteringUpdatedElements = False
End Sub

''' <summary>
''' Ignores elements once registering has stopped. Size is checked before the insert, so the set
''' stops at exactly 1000 and the 1001st element switches registering off.
''' </summary>
Public Sub InsertUpdatedElement(element As Autodesk.Revit.DB.Element)
    If StopRegisteringUpdatedElements Then Exit Sub
    
    If TheUpdatedElements.Size >= UPDATED_ELEMENTS_LIMIT Then
        StopRegisteringUpdatedElements = True
        Return
    End If
    
    TheUpdatedElements.Insert(element)
End Sub

''' <summary>
''' Only records that an update happened outside the element set; the flag is read by
''' IsOtherUpdateSignaled and cleared only by CreateUpdatedElementsSet.
''' </summary>
Public Sub SignalOtherUpdate()
    OtherUpdateSignaled = True
End Sub

Public Function UpdatedElements() As Autodesk.Revit.DB.ElementSet
    ' Once the limit has been reached the set is emptied, so callers see no elements rather than
    ' the first 1000; the clear lasts for the rest of the run.
    If StopRegisteringUpdatedElements Then TheUpdatedElements.Clear()
    Return TheUpdatedElements
End Function

Public Function IsOtherUpdateSignaled() As Boolean
    Return OtherUpdateSignaled
End Function

''' <summary>
''' Replaces the current selection with the updated elements, or leaves the selection empty once the
''' limit was hit. A new UIDocument wrapper is built around the active document, and the id
''' collection from GetElementIds is cleared, refilled and passed back to SetElementIds.
''' </summary>
Public Sub SetRevitSelection()
    Dim TheUiDocument As Autodesk.Revit.UI.UIDocument = New Autodesk.Revit.UI.UIDocument(TheRevitCommandData.Application.ActiveUIDocument.Document)
    Dim TheElementIds As System.Collections.Generic.ICollection(Of Autodesk.Revit.DB.ElementId) = TheUiDocument.Selection.GetElementIds()
    TheElementIds.Clear()
    Dim UpdatedElement As Autodesk.Revit.DB.Element
    If Not StopRegisteringUpdatedElements Then
        For Each UpdatedElement In TheUpdatedElements
            TheElementIds.Add(UpdatedElement.Id())
        Next
    End If
    TheUiDocument.Selection.SetElementIds(TheElementIds)
End Sub

''' <summary>
''' Selects every FamilyInstance, Wall and Floor in TheRevitDocument by OR-combining one class
''' filter per type. Family instances are matched by class alone, so non-structural ones are
''' selected too.
''' </summary>
Public Sub TestSetRevitSelectionForStructuralElements()
    Dim types As New List(Of Type) From {
        GetType(FamilyInstance),
        GetType(Wall),
        GetType(Floor)
    }

    ' Create a filter for elements of each type
    Dim elementFilters As New List(Of ElementFilter)
    For Each typeName As Type In types
        elementFilters.Add(New ElementClassFilter(typeName))
    Next

    ' Create a logical OR filter to combine all type filters
    Dim combinedFilter As LogicalOrFilter = New LogicalOrFilter(elementFilters)

    ' Use the collector to get elements passing the combined filter
    Dim collector As New FilteredElementCollector(TheRevitDocument)
    Dim structuralElements As IList(Of Element) = collector.WherePasses(combinedFilter).ToElements()
    
    Dim TheUiDocument As Autodesk.Revit.UI.UIDocument = New Autodesk.Revit.UI.UIDocument(TheRevitCommandData.Application.ActiveUIDocument.Document)
    Dim TheElementIds As System.Collections.Generic.ICollection(Of Autodesk.Revit.DB.ElementId) = TheUiDocument.Selection.GetElementIds()
    TheElementIds.Clear()
 
    For Each UpdatedElement As Element In structuralElements
        TheElementIds.Add(UpdatedElement.Id())
    Next
    
    TheUiDocument.Selection.SetElementIds(TheElementIds)
End Sub

''' <summary>
''' Any failure, including a Nothing element, returns Nothing instead of raising.
''' </summary>
Public Function GetElementLevel(Element As Autodesk.Revit.DB.Element) As Autodesk.Revit.DB.Element
    On Error GoTo LError
    Dim TheElement As Autodesk.Revit.DB.Element
    TheElement = Nothing
    GetElementLevel = TheRevitDocument.GetElement(Element.LevelId)
    Exit Function
LError:
    GetElementLevel = Nothing
End Function


''' <summary>
''' Reads the reference level parameter and uses it only when it stores an element id. Assigning the
''' element to a Level variable throws for a non-level element, which jumps to LError. A non-level
''' reference, a missing parameter or any error therefore yields Nothing.
''' </summary>
Public Function GetElementReferenceLevel(Element As Autodesk.Revit.DB.Element) As Autodesk.Revit.DB.Element
    Dim TheElement As Autodesk.Revit.DB.Element
    On Error GoTo LError
    Dim TheParameter As Autodesk.Revit.DB.Parameter = Element.Parameter(Autodesk.Revit.DB.BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM)
    If Not TheParameter Is Nothing Then
        If TheParameter.StorageType = Autodesk.Revit.DB.StorageType.ElementId Then
            Dim TheElementId As Autodesk.Revit.DB.ElementId = TheParameter.AsElementId
            TheElement = TheRevitDocument.GetElement(TheElementId)
            Dim TheLevel As Autodesk.Revit.DB.Level = TheElement
            GoTo LRes
        End If
    End If
LError:
    GetElementReferenceLevel = Nothing
    Exit Function
LRes:
    GetElementReferenceLevel = TheElement
End Function

''' <summary>
''' Moves a family instance so that it runs from Point1 to Point2, choosing the method by structural
''' type. A Column goes through the IsBeam branch, a Brace through IsFraming (new location line),
''' and a Beam through IsBeamSystem (a line on one level plus end offsets). Any other structural
''' type returns True without changes. If no level is found for Point1, nothing changes and False is
''' returned. Point1 and Point2 are indexed 0 to 2 as X, Y, Z.
''' </summary>
Public Function MoveRevitElement(element As Autodesk.Revit.DB.FamilyInstance, ByRef Point1 As Object, ByRef Point2 As Object) As Boolean
    Dim bRes As Boolean
    Dim StructuralType_ As Autodesk.Revit.DB.Structure.StructuralType = element.StructuralType
    Dim IsReversed As Boolean = False
    If IsReversed Then
        Dim Point As Double()
        ReDim Point(2)
        Point(0) = Point1(0)
        Point(1) = Point1(1)
        Point(2) = Point1(2)
        
        Point1(0) = Point2(0)
        Point1(1) = Point2(1)
        Point1(2) = Point2(2)
        
        Point2(0) = Point(0)
        Point2(1) = Point(1)
        Point2(2) = Point(2)
    End If
    
    Dim NewPoint1 As New Autodesk.Revit.DB.XYZ(Point1(0), Point1(1), Point1(2))
    Dim NewPoint2 As Autodesk.Revit.DB.XYZ = New Autodesk.Revit.DB.XYZ(Point2(0), Point2(1), Point2(2))
    
    Dim TheLevelPoint1 As Autodesk.Revit.DB.Level
    Dim TheLevelPoint2 As Autodesk.Revit.DB.Level
    ' Levels come from Storeys, and offsets are heights above them; for example, Z 12.0 over a
    ' level at elevation 10.0 gives 2.0. When no level is found, the raw Z is kept as the offset.
    TheLevelPoint1 = Storeys.FindStorey4Point(Point1)
    TheLevelPoint2 = Storeys.FindStorey4Point(Point2)
    
    Dim OffsetPoint1 As Double
    Dim OffsetPoint2 As Double
    OffsetPoint1 = Point1(2)
    OffsetPoint2 = Point2(2)
    If TheLevelPoint1 IsNot Nothing Then OffsetPoint1 = Point1(2) - TheLevelPoint1.ProjectElevation
    If TheLevelPoint2 IsNot Nothing Then OffsetPoint2 = Point2(2) - TheLevelPoint2.ProjectElevation

    Dim IsBeam As Boolean
    Dim IsBeamSystem As Boolean
    Dim IsFraming As Boolean
    IsBeam = False
    IsBeamSystem = False
    IsFraming = False
    
    Dim RGeom As clRBCT_Geom
    RGeom = New clRBCT_Geom
    Dim NewVector(0 To 3) As Double
    RGeom.InitVect(NewVector, Point2(0) - Point1(0), Point2(1) - Point1(1), Point2(2) - Point1(2))
    Dim vri0 As Integer = element.Category.Id.Value
    If StructuralType_ = Autodesk.Revit.DB.Structure.StructuralType.Column Then
        IsBeam = True
    ElseIf StructuralType_ = Autodesk.Revit.DB.Structure.StructuralType.Brace Then
        IsFraming = True
    ElseIf StructuralType_ = Autodesk.Revit.DB.Structure.StructuralType.Beam Then
        IsBeamSystem = True
        ' A beam measures its end offset from the start level as well, so both ends share one
        ' reference. For example, start level 10 with Z1 12 and Z2 13 gives offsets 2 and 3, even
        ' if Point2 lies over another level.
        If TheLevelPoint1 IsNot Nothing Then OffsetPoint2 = Point2(2) - TheLevelPoint1.ProjectElevation
    End If
    
    bRes = False
    
    If TheLevelPoint1 IsNot Nothing Then
        Dim TmpLine As Autodesk.Revit.DB.Line = Autodesk.Revit.DB.Line.CreateBound(NewPoint1, NewPoint2)
        If IsBeam Then
            ' Column
            Dim theLocationPoint As Autodesk.Revit.DB.LocationPoint
            If TypeOf element.Location Is Autodesk.Revit.DB.LocationPoint Then
                theLocationPoint = element.Location
                ' Moves by the difference between the new base point and the current location
                ' point, so the instance's base ends exactly at NewPoint1.
                element.Location.Move(NewPoint1.Subtract(theLocationPoint.Point))
                If Not TheLevelPoint1 Is Nothing Then
                    Dim TheParameter As Autodesk.Revit.DB.Parameter
                    TheParameter = element.Parameter(Autodesk.Revit.DB.BuiltInParameter.FAMILY_BASE_LEVEL_PARAM)
                    If Not TheParameter Is Nothing Then
                        TheParameter.Set(TheLevelPoint1.Id)
                    End If
                    
                    ' Set to "at Levels" to consider OffsetPoint1
                    If Math.Abs(OffsetPoint1) > 0.000001 Then
                        ' Offsets within 1e-6 of zero leave the projection untouched. The
                        ' parameter is looked up by display name first and set to id -1. If it is
                        ' missing, a fallback lookup by built-in enum and name sets id -2.
                        ' Read-only parameters are skipped.
                        Dim TheAnalyticalProjectionParameter As Parameter = TheRevitParameters.GetParameterByDefinitionName(element, "Analytical Projection Plane Bottom")
                        If Not TheAnalyticalProjectionParameter Is Nothing Then
                            Dim theElementId As Autodesk.Revit.DB.ElementId = TheAnalyticalProjectionParameter.AsElementId()
                            theElementId = New ElementId(-1L)
                            If Not TheAnalyticalProjectionParameter.IsReadOnly Then
                                TheAnalyticalProjectionParameter.Set(theElementId)
                            End If
                        Else
                            TheAnalyticalProjectionParameter = TheRevitParameters.GetParameterByEnum(element, CType(-1001535, Autodesk.Revit.DB.BuiltInParameter), "Bottom Vertical Projection")
                            If Not TheAnalyticalProjectionParameter Is Nothing Then
                                Dim theElementId As Autodesk.Revit.DB.ElementId = TheAnalyticalProjectionParameter.AsElementId()
                                theElementId = New ElementId(-2L)
                                If Not TheAnalyticalProjectionParameter.IsReadOnly Then
                                    TheAnalyticalProjectionParameter.Set(theElementId)
                                End If
                            End If
                        End If
                    End If
                End If
                
                If Not TheLevelPoint2 Is Nothing Then
                    Dim TheParameter As Autodesk.Revit.DB.Parameter
                    TheParameter = element.Parameter(Autodesk.Revit.DB.BuiltInParameter.FAMILY_TOP_LEVEL_PARAM)
                    If Not TheParameter Is Nothing Then
                        TheParameter.Set(TheLevelPoint2.Id)
                    End If
                    
                    If Math.Abs(OffsetPoint2) > 0.000001 Then
                        ' Mirrors the bottom case for the top end, using OffsetPoint2 and
                        ' TheLevelPoint2.
                        Dim TheAnalyticalProjectionParameter As Parameter = TheRevitParameters.GetParameterByDefinitionName(element, "Analytical Projection Plane Top")
                        If Not TheAnalyticalProjectionParameter Is Nothing Then
                            Dim theElementId As Autodesk.Revit.DB.ElementId = TheAnalyticalProjectionParameter.AsElementId()
                            theElementId = New ElementId(-1L)
                            If Not TheAnalyticalProjectionParameter.IsReadOnly Then
                                TheAnalyticalProjectionParameter.Set(theElementId)
                            End If
                        Else
                            TheAnalyticalProjectionParameter = TheRevitParameters.GetParameterByEnum(element, CType(-1001534, Autodesk.Revit.DB.BuiltInParameter), "Top Vertical Projection")
                            If Not TheAnalyticalProjectionParameter Is Nothing Then
                                Dim theElementId As Autodesk.Revit.DB.ElementId = TheAnalyticalProjectionParameter.AsElementId()
                                theElementId = New ElementId(-2L)
                                If Not TheAnalyticalProjectionParameter.IsReadOnly Then
                                    TheAnalyticalProjectionParameter.Set(theElementId)
                                End If
                            End If
                        End If
                    End If
                End If
                
                Dim TheBaseOffset As Autodesk.Revit.DB.Parameter
                ' Writes the offsets computed from the levels found for each point; a point that
                ' had no level gets its raw Z.
                TheBaseOffset = TheRevitParameters.GetParameterByEnum(element, CType(-1001357, Autodesk.Revit.DB.BuiltInParameter), "Base Offset")
                If Not TheBaseOffset Is Nothing Then
                    If TheBaseOffset.IsReadOnly = False Then
                        TheBaseOffset.Set(OffsetPoint1)
                    End If
                End If
                Dim TheTopOffset As Autodesk.Revit.DB.Parameter
                TheTopOffset = TheRevitParameters.GetParameterByEnum(element, CType(-1001358, Autodesk.Revit.DB.BuiltInParameter), "Top Offset")
                If Not TheTopOffset Is Nothing Then
                    If TheTopOffset.IsReadOnly = False Then
                        TheTopOffset.Set(OffsetPoint2)
                    End If
                End If
                Dim TheRMIsReversedParameter As Autodesk.Revit.DB.Parameter
                ' Stores 1 if the end points were swapped at the top of the function and 0 if not.
                TheRMIsReversedParameter = TheRevitParameters.GetRMIsReversedParameterByGUID(element)
                If TheRMIsReversedParameter IsNot Nothing Then
                    Dim ValueRMIsReversed As Integer = 0
                    If IsReversed Then ValueRMIsReversed = 1
                    TheRMIsReversedParameter.Set(ValueRMIsReversed)
                End If
            ElseIf TypeOf element.Location Is Autodesk.Revit.DB.LocationCurve Then
                ' Framing in space
                Dim LocationCurve As Autodesk.Revit.DB.LocationCurve = element.Location
                If LocationCurve IsNot Nothing Then
                    ' Replaces the curve outright; levels and offsets are not touched on this
                    ' path.
                    Dim NewLine As Autodesk.Revit.DB.Line = Autodesk.Revit.DB.Line.CreateBound(NewPoint1, NewPoint2)
                    LocationCurve.Curve = NewLine
                End If
            End If
        End If
        If IsBeamSystem Then
            ' Beam from BeamSystem
            Dim TheLevelStartPoint As Autodesk.Revit.DB.XYZ
            Dim TheLevelEndPoint As Autodesk.Revit.DB.XYZ

            ' The beam's own level wins. Otherwise the reference level parameter is used, and the
            ' level Storeys found for Point1 is kept only when neither applies.
            If Not GetElementLevel(element) Is Nothing Then
                TheLevelPoint1 = GetElementLevel(element)
            Else
                Dim TheParameter As Autodesk.Revit.DB.Parameter = element.Parameter(Autodesk.Revit.DB.BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM)
                If Not TheParameter Is Nothing Then
                    If TheParameter.StorageType = Autodesk.Revit.DB.StorageType.ElementId Then
                        Dim TheElementId As Autodesk.Revit.DB.ElementId = TheParameter.AsElementId
                        TheLevelPoint1 = TheRevitDocument.GetElement(TheElementId)
                    End If
                End If
            End If
            
            ' Both curve ends are flattened to the chosen level's elevation; the heights go into
            ' the start and end offsets below instead.
            TheLevelStartPoint = New Autodesk.Revit.DB.XYZ(NewPoint1.X, NewPoint1.Y, TheLevelPoint1.ProjectElevation)
            TheLevelEndPoint = New Autodesk.Revit.DB.XYZ(NewPoint2.X, NewPoint2.Y, TheLevelPoint1.ProjectElevation)
            
            Dim theLocationCurve As LocationCurve = GetFamilyInstanceLocationCurve(element)
            If Not theLocationCurve Is Nothing Then
                Dim NewLine As Autodesk.Revit.DB.Line = Autodesk.Revit.DB.Line.CreateBound(TheLevelStartPoint, TheLevelEndPoint)
                theLocationCurve.Curve = NewLine
            End If
            Dim TheParameter1 As Autodesk.Revit.DB.Parameter
            ' Offsets are measured again from the level chosen above, which can differ from the
            ' level Storeys found.
            TheParameter1 = TheRevitParameters.GetParameterByEnum(element, CType(-1001571, Autodesk.Revit.DB.BuiltInParameter), "Start Level Offset")
            If Not TheParameter1 Is Nothing Then
                If TheParameter1.IsReadOnly = False Then
                    TheParameter1.Set(Point1(2) - TheLevelPoint1.ProjectElevation)
                End If
            End If
            Dim TheParameter2 As Autodesk.Revit.DB.Parameter
            TheParameter2 = TheRevitParameters.GetParameterByEnum(element, CType(-1001572, Autodesk.Revit.DB.BuiltInParameter), "End Level Offset")
            If Not TheParameter2 Is Nothing Then
                If TheParameter2.IsReadOnly = False Then
                    TheParameter2.Set(Point2(2) - TheLevelPoint1.ProjectElevation)
                End If
            End If
            
            Dim ValueOfGeometryOffset As Double = 0.0
            Dim TheParameter3 As Autodesk.Revit.DB.Parameter = TheRevitParameters.GetParameterByDefinitionName(element, "Geometry Offset")
            If Not TheParameter3 Is Nothing Then
                If TheParameter3.IsReadOnly = False Then
                    TheParameter3.Set(ValueOfGeometryOffset)
                End If
            End If
            
            Dim TheStructuralWallProjectionParameter As Parameter
            TheStructuralWallProjectionParameter = TheRevitParameters.GetParameterByEnum(element, CType(-1001508, Autodesk.Revit.DB.BuiltInParameter), "Vertical Projection")
            If Not TheStructuralWallProjectionParameter Is Nothing Then
                Dim theElementId As Autodesk.Revit.DB.ElementId = TheStructuralWallProjectionParameter.AsElementId()
                theElementId = New ElementId(-2L)
                If Not TheStructuralWallProjectionParameter.IsReadOnly Then
                    TheStructuralWallProjectionParameter.Set(theElementId)
                End If
            End If

        End If
        If IsFraming Then
            ' not BeamSystem
            ' Framing
            Dim theLocationCurve As Autodesk.Revit.DB.LocationCurve = GetFamilyInstanceLocationCurve(element)
            If Not theLocationCurve Is Nothing Then
                Dim NewLine As Autodesk.Revit.DB.Line = Autodesk.Revit.DB.Line.CreateBound(NewPoint1, NewPoint2)
                theLocationCurve.Curve = NewLine
            End If
        End If
        ' True only means a level was found for Point1, not that every parameter write succeeded.
        bRes = True
    End If
    MoveRevitElement = bRes
End Function

''' <summary>
''' Returns Nothing when the instance has no location curve: the Nothing from
''' GetFamilyInstanceLocationCurve makes the Curve access fail, and the error is skipped.
''' </summary>
Public Function GetFamilyInstanceCurveFromLocation(FamilyInstance As Autodesk.Revit.DB.FamilyInstance) As Autodesk.Revit.DB.Curve
    On Error Resume Next
    Dim theLocationCurve As Autodesk.Revit.DB.LocationCurve = GetFamilyInstanceLocationCurve(FamilyInstance)
    GetFamilyInstanceCurveFromLocation = Nothing
    GetFamilyInstanceCurveFromLocation = theLocationCurve.Curve
End Function

''' <summary>
''' Under Option Strict Off the Location is converted implicitly. A LocationPoint or other non-curve
''' location fails the cast, the error is skipped, and Nothing is returned.
''' </summary>
Public Function GetFamilyInstanceLocationCurve(FamilyInstance As Autodesk.Revit.DB.FamilyInstance) As Autodesk.Revit.DB.LocationCurve
    On Error Resume Next
    Dim theLocation As Autodesk.Revit.DB.Location = FamilyInstance.Location
    GetFamilyInstanceLocationCurve = Nothing
    GetFamilyInstanceLocationCurve = theLocation
End Function
''' <summary>
''' Copies the curves into a List. A Nothing input and an empty input both return Nothing, because
''' the list is only created on the first item.
''' </summary>
Public Function CurveIList2List(ilistCurve As System.Collections.Generic.IList(Of Autodesk.Revit.DB.Curve)) As System.Collections.Generic.List(Of Autodesk.Revit.DB.Curve)
    Dim res As System.Collections.Generic.List(Of Autodesk.Revit.DB.Curve) = Nothing
    If Not ilistCurve Is Nothing Then
        Dim Lst As System.Collections.Generic.List(Of Autodesk.Revit.DB.Curve) = Nothing
        Dim curve As Autodesk.Revit.DB.Curve

        For Each curve In ilistCurve
            If Lst Is Nothing Then
                Lst = New System.Collections.Generic.List(Of Autodesk.Revit.DB.Curve)
            End If
            If Not Lst Is Nothing Then
                Lst.Add(curve)
            End If
        Next curve
        res = Lst
    End If
    CurveIList2List = res
End Function
''' <summary>
''' Unlike CurveIList2List, an empty input gives an empty CurveArray; only a Nothing input gives
''' Nothing.
''' </summary>
Public Function IList2CurveArray(ilistCurve As System.Collections.Generic.IList(Of Autodesk.Revit.DB.Curve)) As Autodesk.Revit.DB.CurveArray
    Dim res As Autodesk.Revit.DB.CurveArray = Nothing
    If Not ilistCurve Is Nothing Then
        Dim crCurveArray As Autodesk.Revit.DB.CurveArray
        Dim curve As Autodesk.Revit.DB.Curve
        crCurveArray = TheRevitApplication.Create.NewCurveArray
        If Not crCurveArray Is Nothing Then

            For Each curve In ilistCurve
                crCurveArray.Append(curve)
            Next curve

        End If
        res = crCurveArray
    End If
    IList2CurveArray = res
End Function

''' <summary>
''' Reverse of IList2CurveArray; an empty array gives an empty list and a Nothing array gives
''' Nothing.
''' </summary>
Public Function CurveArray2IList(CurveArray As Autodesk.Revit.DB.CurveArray) As System.Collections.Generic.IList(Of Autodesk.Revit.DB.Curve)
    Dim res As System.Collections.Generic.IList(Of Autodesk.Revit.DB.Curve) = Nothing
    If Not CurveArray Is Nothing Then
        Dim crCurveArray As System.Collections.Generic.List(Of Autodesk.Revit.DB.Curve)
        Dim curve As Autodesk.Revit.DB.Curve
        crCurveArray = New System.Collections.Generic.List(Of Autodesk.Revit.DB.Curve)
        If Not crCurveArray Is Nothing Then

            For Each curve In CurveArray
                crCurveArray.Add(curve)
            Next curve

        End If
        res = crCurveArray
    End If
    CurveArray2IList = res
End Function
''' <summary>
''' Same rules as CurveIList2List: a Nothing or empty input returns Nothing.
''' </summary>
Public Function XYZIList2List(ilistXYZ As System.Collections.Generic.IList(Of Autodesk.Revit.DB.XYZ)) As System.Collections.Generic.List(Of Autodesk.Revit.DB.XYZ)
    Dim res As System.Collections.Generic.List(Of Autodesk.Revit.DB.XYZ) = Nothing
    If Not ilistXYZ Is Nothing Then
        Dim Lst As System.Collections.Generic.List(Of Autodesk.Revit.DB.XYZ) = Nothing
        Dim XYZs As Autodesk.Revit.DB.XYZ

        For Each XYZs In ilistXYZ
            If Lst Is Nothing Then
                Lst = New System.Collections.Generic.List(Of Autodesk.Revit.DB.XYZ)
            End If
            If Not Lst Is Nothing Then
                Lst.Add(XYZs)
            End If
        Next XYZs
        res = Lst
    End If
    XYZIList2List = res
End Function
''' <summary>
''' Any exception from GetPlane, such as for a loop that is not planar, gives Nothing.
''' </summary>
Public Function SafeGetProfilePlane(profile As Autodesk.Revit.DB.CurveLoop) As Autodesk.Revit.DB.Plane
    Dim res As Autodesk.Revit.DB.Plane = Nothing
    Try
        res = profile.GetPlane()
    Catch ex As Exception
        res = Nothing
    End Try

    SafeGetProfilePlane = res
End Function
''' <summary>
''' Origin, Origin+XVec and Origin+YVec are passed as the bubble end, free end and third point, so
''' the reference plane spans the same plane as DBPlane; no view is given. Any exception gives
''' Nothing.
''' </summary>
Public Function SafeCreateReferencePlane(DBPlane As Autodesk.Revit.DB.Plane) As Autodesk.Revit.DB.ReferencePlane
    Dim res As Autodesk.Revit.DB.ReferencePlane = Nothing
    Try
        res = TheRevitDocument.Create.NewReferencePlane2(DBPlane.Origin, DBPlane.Origin + DBPlane.XVec, DBPlane.Origin + DBPlane.YVec, Nothing)
    Catch ex As Exception
        res = Nothing
    End Try
    SafeCreateReferencePlane = res
End Function
''' <summary>
''' Returns a four-element Double array with 0 as the last value, the form passed to clRBCT_Geom
''' below; for example, (1, 2, 3) becomes {1, 2, 3, 0}.
''' </summary>
Public Function XYZ2Geom(point As Autodesk.Revit.DB.XYZ)

    XYZ2Geom = New Double() {point.X, point.Y, point.Z, 0.0}
End Function
''' <summary>
''' Builds the geometry plane from the origin and the normal XVec × YVec; for example, XVec (1,0,0)
''' and YVec (0,1,0) give the normal (0,0,1).
''' </summary>
Public Function Plane2Geom(DBPlane As Autodesk.Revit.DB.Plane, geom As clRBCT_Geom)
    Dim Plane As Object
    Dim origin As Object = XYZ2Geom(DBPlane.Origin)
    Dim Vector As Object = XYZ2Geom(DBPlane.XVec.CrossProduct(DBPlane.YVec))
        Plane = geom.def_plan_by_vector(origin, Vector)

    Plane2Geom = Plane
End Function
''' <summary>
''' Three non-collinear points of DBPlane1 (origin, origin+XVec, origin+YVec) must each lie within
''' 1e-6 of DBPlane2. The planes then coincide whatever their origins or in-plane axes. Only
''' absolute distances are tested.
''' </summary>
Public Function SamePlane(DBPlane1 As Autodesk.Revit.DB.Plane, DBPlane2 As Autodesk.Revit.DB.Plane) As Boolean
    Dim bRes As Boolean = False
    Dim RGeom As clRBCT_Geom = New clRBCT_Geom
    Dim Plane2 As Object = Plane2Geom(DBPlane2, RGeom)
    If Math.Abs(RGeom.dist_to_plan(Plane2, XYZ2Geom(DBPlane1.Origin))) < 0.000001 Then
        If Math.Abs(RGeom.dist_to_plan(Plane2, XYZ2Geom(DBPlane1.Origin + DBPlane1.XVec))) < 0.000001 Then
            If Math.Abs(RGeom.dist_to_plan(Plane2, XYZ2Geom(DBPlane1.Origin + DBPlane1.YVec))) < 0.000001 Then
                bRes = True
            End If
        End If
    End If
    SamePlane = bRes
End Function

''' <summary>
''' Loops is set to an empty list first, so on failure the caller gets an empty list and False
''' rather than Nothing.
''' </summary>
Public Function SafeGetLoops4BoundaryCondition(BC As Autodesk.Revit.DB.Structure.BoundaryConditions, ByRef Loops As System.Collections.Generic.List(Of Autodesk.Revit.DB.CurveLoop)) As Boolean
    Loops = New System.Collections.Generic.List(Of Autodesk.Revit.DB.CurveLoop)
    Try
        Loops = BC.GetLoops()
        SafeGetLoops4BoundaryCondition = True
    Catch ex As Exception
        SafeGetLoops4BoundaryCondition = False
    End Try
End Function

End Module
