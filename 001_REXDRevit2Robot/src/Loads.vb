' Moves structural loads between a Revit document and a Robot case server, in both directions. To
' send, LoadsAdd collects element ids and LoadsDefine then works through them: it creates Robot
' simple cases for LoadCase elements and Robot combinations for LoadCombination elements, with a
' second pass that sets factors once every number exists, and finally load records for point, line
' and area loads, each tied to its case by name. The parallel arrays vCasName, vCasNum, vCasId and
' vCasRuid, counted by nCas, carry the case mapping that the later passes and the id builders
' read. To receive, LoadsDefineFromRSA maps stored Robot ids to existing Revit elements and
' creates the missing natures, cases and combinations, including envelopes built from Robot code
' combinations; in one debug mode it also creates loads. When the whole project is processed, both
' directions swap the shared RUID dictionaries in and out around the work, store the new mapping
' and clear every reference at the end.
Option Compare Text
#Region " Imports "

Option Explicit On

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports REX.RevitUtl
Imports REX.RevitUtlCommon
Imports REX.SMX.RSA
Imports RobotOM

#End Region

''' <summary>
''' State kept here persists between calls, so LoadsInit or LoadsReInit has to run before a new
''' collection; otherwise LoadsAdd appends after the ids left by the previous run.
''' </summary>
Friend Module Loads

#Region " Members "

  ''' <summary>
  ''' Ids collected by LoadsAdd, of which only the first nLoadElem entries are valid. Because each
  ''' ReDim uses 0 To n, the array always has one spare slot past the count.
  ''' </summary>
  Dim vLoadElemId() As ElementId
  ''' <summary>
  ''' vCasName, vCasNum, vCasId and vCasRuid are parallel: entry k holds the name, Robot number,
  ''' Revit id and Robot unique id of the kth case or combination created. The name is the key that
  ''' FindLoadCase searches.
  ''' </summary>
  Dim vCasName() As String
  Dim vCasNum() As Integer
  Dim vCasId() As ElementId
  Dim vCasRuid() As Integer

  ''' <summary>
  ''' nCas counts filled case entries. Right after an increment it is the 1-based ordinal of the
  ''' case being created, which ConvertLoadCaseNature and the dead-load check rely on.
  ''' </summary>
  Dim nCas As Integer
  Dim nLoadElem As Integer

  ''' <summary>
  ''' Case server used by every private creator. Each public entry point assigns it first, and
  ''' Loads_CanCreateDeadLoad replaces it with TheRobotStructure.Cases.
  ''' </summary>
  Dim m_CasServ As RobotCaseServer
  ''' <summary>
  ''' Revit case that SetCurrentLoadCase assigns to each load created while LoadsDefineLoadsFromRSA
  ''' walks one Robot case.
  ''' </summary>
  Dim m_CurrentCase As LoadCase

  ''' <summary>
  ''' Load types registered through the Register region. The first registration wins, and LoadsInit
  ''' clears them so the next session can register again.
  ''' </summary>
  Private LoadsPointLoadType As PointLoadType
  Private LoadsLineLoadType As LineLoadType
  Private LoadsAreaLoadType As AreaLoadType
  Private LoadsSketchPlane As SketchPlane
  ''' <summary>
  ''' Nothing means the category id values below have not been read yet. GetRSTSettings fills them
  ''' once, so this field doubles as the cache flag.
  ''' </summary>
  Private SettingsCategories As Autodesk.Revit.DB.Categories = Nothing

  ''' <summary>
  ''' Category id values compared with a load case's SubcategoryId in ConvertLoadCaseNature; they
  ''' are only valid after GetRSTSettings has run.
  ''' </summary>
  Dim OST_LoadCasesDeadIdValue As Integer
  Dim OST_LoadCasesLiveIdValue As Integer
  Dim OST_LoadCasesRoofLiveIdValue As Integer
  Dim OST_LoadCasesSeismicIdValue As Integer
  Dim OST_LoadCasesSnowIdValue As Integer
  Dim OST_LoadCasesTemperatureIdValue As Integer
  Dim OST_LoadCasesWindIdValue As Integer
  Dim OST_LoadCasesAccidentalIdValue As Integer

  ''' <summary>
  ''' Scale factors applied to load values in both directions. KG2N is 1.0, so multiplying or
  ''' dividing by it leaves values unchanged; every change in magnitude comes from FEET2METERS.
  ''' </summary>
  Private Const FEET2METERS = 0.3048
  Private Const KG2N = 1.0
  ''' <summary>
  ''' Tolerance for point-on-segment tests, endpoint matching and the collinearity check;
  ''' AreXYZEqual uses its own tighter local value.
  ''' </summary>
  Private Const ABS_EPS As Double = 0.001
  ''' <summary>
  ''' Marks Revit combinations made from Robot code combinations. Matching uses String.EndsWith,
  ''' which Option Compare Text does not affect, so the suffix check is case-sensitive.
  ''' </summary>
  Private Const RSA_CODE_COMBINATION_SUFFIX As String = "[RobotCodeCombination]"

#End Region

#Region " Initialization "

  ''' <summary>
  ''' Full reset. Besides the counters, it drops the cached category settings and the registered
  ''' load types, so the next GetRSTSettings call rereads the document.
  ''' </summary>
  Public Sub LoadsInit()
    LoadsReInit()
    SettingsCategories = Nothing
    LoadsPointLoadType = Nothing
    LoadsLineLoadType = Nothing
    LoadsAreaLoadType = Nothing
    LoadsSketchPlane = Nothing
  End Sub

  Public Sub LoadsReInit()
    ' Only the counters are reset. The arrays keep their old contents, but nothing past the counts
    ' is read, and the next LoadsAdd or AddLoadCase overwrites from slot 0.
    nCas = 0
    nLoadElem = 0
  End Sub

  Public Sub LoadsAdd(ByVal Element As Element)
    ' The count is raised first, the array then grows to 0..nLoadElem and the id is written at
    ' nLoadElem - 1. After the first call the array has slots 0 and 1, with the id in slot 0.
    nLoadElem = nLoadElem + 1
    ReDim Preserve vLoadElemId(0 To nLoadElem)
    vLoadElemId(nLoadElem - 1) = Element.Id
  End Sub

  ''' <summary>
  ''' Drains a caller's pending batch by appending its first nLoad2Process elements. The caller's
  ''' count and array are then reset through ByRef, so the same batch cannot be added twice.
  ''' </summary>
  Public Sub LoadsAdd(ByRef nLoad2Process As Integer, ByRef vLoad2Process() As Element)

    For i As Integer = 0 To nLoad2Process - 1
      LoadsAdd(vLoad2Process(i))
    Next i

    nLoad2Process = 0
    ReDim vLoad2Process(0 To nLoad2Process)

  End Sub

  ''' <summary>
  ''' Send pass. Cases go first so FindLoadCase can resolve names. All combinations are created
  ''' before any factors are set, so a combination may reference another one collected later. Loads
  ''' come last because each needs its case's Robot number.
  ''' </summary>
  Public Sub LoadsDefine(ByVal CasServ As RobotCaseServer)

    ' Only for full sends. Fresh old and new dictionaries are created, and the current pointers
    ' aim at the old ones so RetrieveRobotUpdateLoadElemRUIDs loads the stored mapping into them.
    ' AddLoadCase and AddLoadCombination read from the old dictionaries and write to the new ones.
    If (TheFilter.NoFilter Or ((TheSendOptions.Selection = clSendOptions.SelectionEnum.EntireProject))) Then
      TheLoadCaseOldElemRUIDs = New clRobotElemRUIDs
      TheLoadCombinationOldElemRUIDs = New clRobotElemRUIDs
      TheLoadCaseNewElemRUIDs = New clRobotElemRUIDs
      TheLoadCombinationNewElemRUIDs = New clRobotElemRUIDs
      TheLoadCaseElemRUIDs = TheLoadCaseOldElemRUIDs
      TheLoadCombinationElemRUIDs = TheLoadCombinationOldElemRUIDs
      ProjectInfo.RetrieveRobotUpdateLoadElemRUIDs()
    End If

    ' Must be set before the Add calls below, which all use m_CasServ.
    m_CasServ = CasServ

    Dim myElement As Element
    Dim myLoadCombination As LoadCombination
    Dim myLoadBase As LoadBase
    Dim i As Integer
    Dim Percentage As Double
    Dim TotalElementsNum As Integer
    Dim ElementsNum As Integer

    '-----------------------------------------------------------------------------------------------------------
    For i = 0 To nLoadElem - 1
      myElement = RevitUtl.TheRevitDocument.GetElement(vLoadElemId(i))
      If (TypeOf myElement Is LoadCase) Then AddLoadCase(DirectCast(myElement, LoadCase))
    Next i
    '-----------------------------------------------------------------------------------------------------------

    Dim bIsRobotCodeCombination As Boolean = False
    ' Indexed by the same i as vLoadElemId, so the factor pass finds the Robot number created for
    ' the same element; slots for other elements stay Nothing.
    Dim vCombinationCasesIDs(nLoadElem + 1) As Object
    For i = 0 To nLoadElem - 1
      myElement = RevitUtl.TheRevitDocument.GetElement(vLoadElemId(i))
      If (TypeOf myElement Is LoadCombination) Then
        ' Reset for each element so an earlier suffixed combination does not mark the next one.
        bIsRobotCodeCombination = False
        'Ignore Robot Code Combinations generated by Revit from previous import of Analytical Model from RSA
        If RSA_CODE_COMBINATION_SUFFIX <> "" Then
          If (myElement.Name.EndsWith(RSA_CODE_COMBINATION_SUFFIX)) Then bIsRobotCodeCombination = True
        End If
        If (Not bIsRobotCodeCombination) Then
          myLoadCombination = DirectCast(myElement, LoadCombination)
          ' Holds the Robot combination number, or 0 when creation returned Nothing.
          vCombinationCasesIDs(i) = AddLoadCombination(myLoadCombination)
        End If
      End If
    Next i

    ' Uses the same filter as the creation pass, so exactly the combinations that were created get
    ' their factors.
    For i = 0 To nLoadElem - 1
      myElement = RevitUtl.TheRevitDocument.GetElement(vLoadElemId(i))
      If (TypeOf myElement Is LoadCombination) Then
        bIsRobotCodeCombination = False
        'Ignore Robot Code Combinations generated by Revit from previous import of Analytical Model from RSA
        If RSA_CODE_COMBINATION_SUFFIX <> "" Then
          If (myElement.Name.EndsWith(RSA_CODE_COMBINATION_SUFFIX)) Then bIsRobotCodeCombination = True
        End If
        If (Not bIsRobotCodeCombination) Then
          myLoadCombination = DirectCast(myElement, LoadCombination)
          SetCombinationCasesFactors(myLoadCombination, CInt(vCombinationCasesIDs(i)))
        End If
      End If
    Next i

    '-----------------------------------------------------------------------------------------------------------
    For i = 0 To nLoadElem - 1
      myElement = RevitUtl.TheRevitDocument.GetElement(vLoadElemId(i))
      If (TypeOf myElement Is LoadCase) Then Continue For
      If (TypeOf myElement Is LoadCombination) Then Continue For
      If (TypeOf myElement Is LoadBase) Then
        myLoadBase = DirectCast(myElement, LoadBase)
        ' The parameter is read by built-in id. A non-zero value keeps the load out of Robot,
        ' while a missing parameter leaves the load to be sent. LoadsEraseReactions deletes point
        ' loads by the same test.
        Dim paramLoadCreated As Parameter = TheRevitParameters.GetParameterByEnum(myLoadBase, CType(-1015005, BuiltInParameter))
        Dim bIsCreated As Boolean = True
        If paramLoadCreated IsNot Nothing Then
          If paramLoadCreated.AsInteger() <> 0 Then bIsCreated = False
        End If
        If bIsCreated Then
          AddLoadBase(myLoadBase)
        End If
      End If
    Next i
    '-----------------------------------------------------------------------------------------------------------

    ProjectInfo.StoreRobotRevitLoads()

    ' Mirrors the setup above. The current pointers move to the new mapping so
    ' StoreRobotLoadElemRUIDs saves it, then all six references are cleared, so the creators see
    ' Nothing until the next full send sets them up again.
    If (TheFilter.NoFilter Or ((TheSendOptions.Selection = clSendOptions.SelectionEnum.EntireProject))) Then
      TheLoadCaseElemRUIDs = TheLoadCaseNewElemRUIDs
      TheLoadCombinationElemRUIDs = TheLoadCombinationNewElemRUIDs
      ProjectInfo.StoreRobotLoadElemRUIDs()
      TheLoadCaseNewElemRUIDs = Nothing
      TheLoadCombinationNewElemRUIDs = Nothing
      TheLoadCaseOldElemRUIDs = Nothing
      TheLoadCombinationOldElemRUIDs = Nothing
      TheLoadCaseElemRUIDs = Nothing
      TheLoadCombinationElemRUIDs = Nothing
    End If

  End Sub

  Public Sub LoadsEnd()

    ' The arrays shrink to one slot, but nCas and nLoadElem are not reset here, so LoadsReInit or
    ' LoadsInit must run before any method reads the arrays by those counts again.
    ReDim vCasName(0 To 0)
    ReDim vCasNum(0 To 0)
    ReDim vCasId(0 To 0)
    ReDim vCasRuid(0 To 0)

    ReDim vLoadElemId(0 To 0)

    m_CasServ = Nothing

  End Sub

#End Region

#Region " Private "

  '----------------------------------------------------------------------------
  Private Function ConvertLoadCaseNature(nCas As Integer,
                 LoadCase As LoadCase) As IRobotCaseNature
    '----------------------------------------------------------------------------

    On Error Resume Next

    ' Default used when the subcategory matches nothing: the first case created (nCas = 1) becomes
    ' permanent and any later one exploitation. Under On Error Resume Next, a failing lookup below
    ' leaves whatever was assigned last.
    If (nCas = 1) Then   'ROBAT_CASES
      ConvertLoadCaseNature = IRobotCaseNature.I_CN_PERMANENT
    Else
      ConvertLoadCaseNature = IRobotCaseNature.I_CN_EXPLOATATION
    End If

    Dim LoadCaseNatureTypeId As ElementId = Nothing

    ' The subcategory id is compared against category id values cached by GetRSTSettings. No match
    ' keeps the default.
    LoadCaseNatureTypeId = LoadCase.SubcategoryId
    If LoadCaseNatureTypeId IsNot Nothing Then
      ' Fills the category id cache on first use only.
      GetRSTSettings()
      ' For example, the first case sent with the Wind subcategory starts as permanent above and
      ' ends here as I_CN_WIND.
      If LoadCaseNatureTypeId.Value = OST_LoadCasesDeadIdValue Then
        ConvertLoadCaseNature = IRobotCaseNature.I_CN_PERMANENT
      ElseIf LoadCaseNatureTypeId.Value = OST_LoadCasesLiveIdValue Then
        ConvertLoadCaseNature = IRobotCaseNature.I_CN_EXPLOATATION
      ElseIf LoadCaseNatureTypeId.Value = OST_LoadCasesRoofLiveIdValue Then
        ConvertLoadCaseNature = IRobotCaseNature.I_CN_EXPLOATATION
      ElseIf LoadCaseNatureTypeId.Value = OST_LoadCasesSeismicIdValue Then
        ConvertLoadCaseNature = IRobotCaseNature.I_CN_SEISMIC
      ElseIf LoadCaseNatureTypeId.Value = OST_LoadCasesSnowIdValue Then
        ConvertLoadCaseNature = IRobotCaseNature.I_CN_SNOW
      ElseIf LoadCaseNatureTypeId.Value = OST_LoadCasesTemperatureIdValue Then
        ConvertLoadCaseNature = IRobotCaseNature.I_CN_TEMPERATURE
      ElseIf LoadCaseNatureTypeId.Value = OST_LoadCasesWindIdValue Then
        ConvertLoadCaseNature = IRobotCaseNature.I_CN_WIND
      ElseIf LoadCaseNatureTypeId.Value = OST_LoadCasesAccidentalIdValue Then
        ConvertLoadCaseNature = IRobotCaseNature.I_CN_ACCIDENTAL
      End If
    End If

  End Function

  Public Function Loads_CanCreateDeadLoad(ByRef DLCase As IRobotCase) As Boolean

    Dim DeadLoadCaseDefined As Boolean = False
    DLCase = Nothing
    If TheSendOptions.DeadLoadCase > 0 Then
      Dim CategoryTypes As List(Of Type) = New List(Of Type)()
      CategoryTypes.Add(GetType(LoadCase))
      Dim allElements As IList(Of Element) = GetAllElements(RevitUtl.TheRevitDocument, CategoryTypes)

      ' Takes the live server from TheRobotStructure, overwriting whatever LoadsDefine set.
      m_CasServ = TheRobotStructure.Cases
      Dim CaseColl As IRobotCaseCollection = m_CasServ.GetAll()
      Dim i As Integer
      Dim myCase As IRobotCase
      Dim counterSimpleCases As Integer = 0
      ' Robot collections are 1-based.
      For i = 1 To CaseColl.Count
        myCase = DirectCast(CaseColl.Get(i), IRobotCase)
        If myCase.Type <> RobotOM.IRobotCaseType.I_CT_SIMPLE Then Continue For
        Dim mySCase As RobotSimpleCase = CType(myCase, RobotSimpleCase)
        counterSimpleCases = counterSimpleCases + 1
        ' Counts simple cases only. With cases [simple, combination, simple] and DeadLoadCase = 2,
        ' the third item is selected.
        If counterSimpleCases <> TheSendOptions.DeadLoadCase Then Continue For
        DLCase = myCase
        Dim RecordsMngr As RobotLoadRecordMngr = mySCase.Records
        For j As Integer = 1 To RecordsMngr.Count
          ' If reading the record fails, the flag stays False and the record is checked like any
          ' other.
          Dim isAutoGeneratedRecord As Boolean = False
          Dim rec As IRobotLoadRecord = Nothing
          Try
            rec = RecordsMngr.Get(j)
            Dim loadRecordCommon As IRobotLoadRecordCommon = TryCast(rec, IRobotLoadRecordCommon)
            isAutoGeneratedRecord = loadRecordCommon.IsAutoGenerated
          Catch ex As Exception

          End Try

          If isAutoGeneratedRecord Then
            Continue For
          End If

          Dim LoadRecord As RobotLoadRecord = TryCast(rec, RobotLoadRecord)
          If (LoadRecord IsNot Nothing) Then
            If LoadRecord.Type = IRobotLoadRecordType.I_LRT_DEAD Then
              ' A dead record already exists, so none should be added; clearing DLCase also
              ' triggers the exit from the outer loop.
              DLCase = Nothing
              Exit For
            End If
          End If
        Next

        ' The loop exits only after a dead record was found. Otherwise it keeps going, so
        ' counterSimpleCases ends as the total count of simple cases that the check below needs.
        If DLCase Is Nothing Then Exit For
      Next
      ' For example, three simple Robot cases, three Revit LoadCase elements and no dead record in
      ' the selected case give True; four simple Robot cases against three Revit cases give False.
      If counterSimpleCases = allElements.Count And DLCase IsNot Nothing Then DeadLoadCaseDefined = True
      If Not DeadLoadCaseDefined Then DLCase = Nothing
    End If
    Return DeadLoadCaseDefined

  End Function

  Public Sub Loads_CreateDeadLoad(ByVal SimpleCase As RobotSimpleCase)
    ' The record is created by type and fetched back by the number New returns; when Get yields
    ' Nothing, the new record keeps its defaults.
    Dim loadNum As Integer = SimpleCase.Records.[New](IRobotLoadRecordType.I_LRT_DEAD)
    Dim LRecord As RobotLoadRecord = SimpleCase.Records.Get(loadNum)
    If LRecord IsNot Nothing Then
      LRecord.SetValue(2, -1.0)
      LRecord.SetValue(3, 1)
      LRecord.SetValue(15, 1.0)
    End If
  End Sub

  ''' <summary>
  ''' Creates the Robot simple case for one Revit case and appends its entry to the parallel arrays.
  ''' The free number is read before the arrays grow. The entry is stored even if CreateSimple
  ''' returns Nothing, so the name can still be found.
  ''' </summary>
  Private Sub AddLoadCase(ByVal LoadCase As LoadCase)

    Dim CasNum As Integer = m_CasServ.FreeNumber
    nCas = nCas + 1
    ReDim Preserve vCasName(0 To nCas)
    ReDim Preserve vCasNum(0 To nCas)
    ReDim Preserve vCasId(0 To nCas)
    ReDim Preserve vCasRuid(0 To nCas)

    vCasName(nCas - 1) = LoadCase.Name
    vCasNum(nCas - 1) = CasNum
    vCasId(nCas - 1) = LoadCase.Id

    ' Passing nCas lets the nature default treat the first case sent as permanent.
    Dim LoadCaseNature As IRobotCaseNature = ConvertLoadCaseNature(nCas, LoadCase)
    Dim SimpleCase As RobotSimpleCase = m_CasServ.CreateSimple(CasNum, LoadCase.Name, LoadCaseNature, IRobotCaseAnalizeType.I_CAT_STATIC_LINEAR)
    If SimpleCase IsNot Nothing Then
      'Update Dictionaries
      If (TheFilter.NoFilter Or ((TheSendOptions.Selection = clSendOptions.SelectionEnum.EntireProject))) Then
        If (TheRUIDSynchronizer IsNot Nothing) Then
          Dim oldLoadCaseRuid As Integer = 0
          If TheLoadCaseOldElemRUIDs IsNot Nothing Then oldLoadCaseRuid = CInt(TheLoadCaseOldElemRUIDs.GetRUID(LoadCase))
          TheRUIDSynchronizer.SetOldRUID(LoadCase, oldLoadCaseRuid)
          TheRUIDSynchronizer.SetNewRUID(LoadCase.Id, SimpleCase.UniqueId)
          If oldLoadCaseRuid > 0 Then TheLoadCaseRUIDs.Add(oldLoadCaseRuid)
        End If
        ' The new mapping receives the Robot unique id just created; LoadsDefine stores it at the
        ' end.
        TheLoadCaseNewElemRUIDs.Add(LoadCase, SimpleCase.UniqueId)
      End If
      vCasRuid(nCas - 1) = SimpleCase.UniqueId

      ' The dead record goes to the DeadLoadCase-th case sent, so DeadLoadCase = 1 means the first
      ' LoadCase. Nothing is added when CanMergeLinkedRTDFile returns True.
      If TheSendOptions.DeadLoadCase > 0 AndAlso Not RobotMerge.CanMergeLinkedRTDFile() Then
        If nCas = TheSendOptions.DeadLoadCase Then
          Loads_CreateDeadLoad(SimpleCase)
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Creates a Robot combination and adds it to the same parallel arrays as the cases, so
  ''' FindLoadCase also finds combination names and one combination can be a component of another.
  ''' Serviceability maps to SLS and every other state to ULS, and the nature is always
  ''' exploitation. Returns the Robot number, or 0 when creation fails.
  ''' </summary>
  Private Function AddLoadCombination(ByVal LoadCombination As LoadCombination) As Integer

    Dim CasNum As Integer = m_CasServ.FreeNumber
    nCas = nCas + 1
    ReDim Preserve vCasName(0 To nCas)
    ReDim Preserve vCasNum(0 To nCas)
    ReDim Preserve vCasId(0 To nCas)
    ReDim Preserve vCasRuid(0 To nCas)

    vCasName(nCas - 1) = LoadCombination.Name
    vCasNum(nCas - 1) = CasNum
    vCasId(nCas - 1) = LoadCombination.Id

    Dim combinationType As IRobotCombinationType = IRobotCombinationType.I_CBT_ULS
    Dim combinationState As LoadCombinationState = LoadCombination.State
    Dim state As String = CStr(CInt(LoadCombination.State))
    If combinationState = LoadCombinationState.Serviceability Then combinationType = IRobotCombinationType.I_CBT_SLS
    Dim nature As IRobotCaseNature = IRobotCaseNature.I_CN_EXPLOATATION

    Dim caseCombination As RobotCaseCombination = m_CasServ.CreateCombination(CasNum, LoadCombination.Name, combinationType, nature, IRobotCaseAnalizeType.I_CAT_COMB)
    If caseCombination IsNot Nothing Then
      'Update Dictionaries
      If (TheFilter.NoFilter Or ((TheSendOptions.Selection = clSendOptions.SelectionEnum.EntireProject))) Then
        ' Same synchronizer steps as in AddLoadCase, using the combination dictionaries.
        If (TheRUIDSynchronizer IsNot Nothing) Then
          Dim oldLoadCombinationRuid As Integer = 0
          If TheLoadCombinationOldElemRUIDs IsNot Nothing Then oldLoadCombinationRuid = CInt(TheLoadCombinationOldElemRUIDs.GetRUID(LoadCombination))
          TheRUIDSynchronizer.SetOldRUID(LoadCombination, oldLoadCombinationRuid)
          TheRUIDSynchronizer.SetNewRUID(LoadCombination.Id, caseCombination.UniqueId)
          If oldLoadCombinationRuid > 0 Then TheLoadCombinationRUIDs.Add(oldLoadCombinationRuid)
        End If
        TheLoadCombinationNewElemRUIDs.Add(LoadCombination, caseCombination.UniqueId)
      End If
      vCasRuid(nCas - 1) = caseCombination.UniqueId
      AddLoadCombination = CasNum
    Else
      AddLoadCombination = 0
    End If

  End Function

  ''' <summary>
  ''' Adds one Robot factor per Revit component. GetComponents and GetCaseAndCombinationIds are
  ''' walked in step through the counter i, so component k is paired with the kth id. Each id's
  ''' element name is looked up in vCasName and replaced by its Robot number: a component naming
  ''' "Wind" found at index 2 with vCasNum(2) = 5 adds a factor for Robot case 5. Components whose
  ''' element was never sent are skipped, and On Error Resume Next skips any failing statement.
  ''' </summary>
  Private Sub SetCombinationCasesFactors(ByVal LoadCombination As LoadCombination, ByVal caseNum As Integer)

    On Error Resume Next

    Dim CaseComb As IRobotCaseCombination
    Dim myCase As IRobotCase = Nothing
    myCase = m_CasServ.[Get](caseNum)
    If myCase IsNot Nothing Then

      ' Only a combination-type Robot case receives factors; any other case is left unchanged.
      If myCase.Type = IRobotCaseType.I_CT_COMBINATION Then
        CaseComb = CType(myCase, IRobotCaseCombination)
        Dim i As Integer = 0
        For Each myLoadComponent As LoadComponent In LoadCombination.GetComponents()
          Dim loadCaseOrCombinationId As ElementId = LoadCombination.GetCaseAndCombinationIds().Item(i)
          Dim loadCaseOrCombinationName As String = RevitUtl.TheRevitDocument.GetElement(loadCaseOrCombinationId).Name
          Dim idxLoadCase As Integer = FindLoadCase(loadCaseOrCombinationName)
          If (idxLoadCase >= 0) Then
            idxLoadCase = vCasNum(idxLoadCase)
            CaseComb.CaseFactors.[New](idxLoadCase, CDbl(myLoadComponent.Factor))
          End If
          i = i + 1
        Next
      End If

    End If

  End Sub

  ''' <summary>
  ''' Resolves the target Robot case by LoadCaseName, so a load whose case was not sent is left out.
  ''' Point loads lying on a collected bar become bar concentrated records with an offset from the
  ''' bar start; other point loads become free point records. Line loads are split over bars by
  ''' ApplyLineLoad, and area loads become one contour record per loop.
  ''' </summary>
  Private Sub AddLoadBase(ByVal LoadBase As LoadBase)

    Dim Offs As Double
    Dim elemRMNumber As Integer
    Dim geom As New clRBCT_Geom

    Dim ipos As Integer = FindLoadCase(LoadBase.LoadCaseName)
    If ipos < 0 Then Return
    Dim CasNum As Integer = vCasNum(ipos)
    Dim IDList As String = ""
    ' The case was created by AddLoadCase; if the server returns Nothing, the load is dropped.
    Dim SimpleCase As RobotSimpleCase = CType(m_CasServ.[Get](CasNum), RobotSimpleCase)
    If SimpleCase Is Nothing Then Return
    If TypeOf LoadBase Is PointLoad Then
      Dim PointLoad As PointLoad = TryCast(LoadBase, PointLoad)
      If PointLoad Is Nothing Then Return
      If PointLoadOnElement(PointLoad, elemRMNumber, Offs, geom) Then
        AddElemForceConcentratedLoad(SimpleCase, PointLoad, IDList, elemRMNumber, Offs)
      Else
        AddPointAuxLoad(SimpleCase, PointLoad, IDList)
      End If
    End If

    If TypeOf LoadBase Is LineLoad Then
      Dim LineLoad As LineLoad = TryCast(LoadBase, LineLoad)
      If LineLoad Is Nothing Then Return
      ApplyLineLoad(SimpleCase, LineLoad, IDList, geom)
    End If

    If TypeOf LoadBase Is AreaLoad Then
      Dim AreaLoad As AreaLoad = TryCast(LoadBase, AreaLoad)
      If AreaLoad Is Nothing Then Return
      Dim loadNum As Integer
      Dim recordInContour As RobotLoadRecordInContour
      ' One record per loop of the area load. If FillRMLoad fails, the record is deleted and a
      ' warning logged, so a failed loop leaves no partial record.
      For iloop As Integer = 0 To AreaLoad.GetLoops().Count - 1
        loadNum = SimpleCase.Records.[New](28)
        recordInContour = TryCast(SimpleCase.Records.Get(loadNum), RobotLoadRecordInContour)
        If (recordInContour IsNot Nothing) Then
          Dim retVal As Boolean = FillRMLoad(loadNum, recordInContour, AreaLoad, iloop, geom)
          If Not retVal Then
            SimpleCase.Records.Delete(loadNum) 'Cancel record
            TheLog.AddError(My.Resources.R2R_WarnLoad, -1)
          End If
        End If
      Next
    End If

  End Sub

  ''' <summary>
  ''' Writes the auto-detect value to record slot -1. Under On Error Resume Next, a record that
  ''' rejects the slot is left unchanged and the caller is not interrupted.
  ''' </summary>
  Private Sub SetAutoDetectObjectsFlag(ByVal LoadRecordInContour As RobotLoadRecordInContour,
                                       ByVal val As Double)

    On Error Resume Next

    LoadRecordInContour.SetValue(-1, val)

  End Sub

  ''' <summary>
  ''' Fills a contour record from one loop of an area load and returns True only if the loop has
  ''' curves and no runtime error occurs. The first pass counts the contour points. The second
  ''' writes them in chain order while picking three non-collinear points to get the plane normal.
  ''' Then the reference-point forces, geometry limits and flags are set. Any error jumps to
  ''' Err_Handler with the result False, and AddLoadBase then deletes the record.
  ''' </summary>
  Private Function FillRMLoad(ByRef loadNum As Integer, ByVal LoadRecordInContour As RobotLoadRecordInContour, ByVal AreaLoad As AreaLoad, ByRef iloop As Integer, ByRef geom As clRBCT_Geom) As Boolean

    Dim PprevX As Double
    Dim PprevY As Double
    Dim PprevZ As Double
    Dim idx As Integer
    Dim vTmpXYZ As XYZ

    On Error GoTo Err_Handler

    FillRMLoad = False

    ' The record applies to a full object selection; the contour geometry set below bounds where
    ' it acts.
    LoadRecordInContour.Objects.Add(TheRobotStructure.Selections.CreateFull(RobotOM.IRobotObjectType.I_OT_OBJECT))

    Revit2Robot.TheRevitLoads.Add(LoadRecordInContour.UniqueId)
    Revit2Robot.TheLoadRUIDs.Add(LoadRecordInContour.UniqueId)

    Dim tmpLayer As RobotGeoLayer = New RobotGeoLayer
    Dim n As Integer

    Dim v As List(Of XYZ)
    Dim Loop_i As CurveArray

    Dim C As Curve
    Dim Cs() As Curve
    Dim offsetPoints As Integer
    Dim icrv As Integer


    '*****************************************************************************************************************************************************************************************************

    offsetPoints = AreaLoad.GetLoops().Item(iloop).Count
    If offsetPoints <> 0 Then
      ReDim Cs(0 To offsetPoints + 1)
      icrv = 0

      ' Each tessellated curve adds Count - 1 points because neighbouring curves share an
      ' endpoint. A square of four straight edges tessellates into four two-point lists, giving n
      ' = 4. The total goes into slot 13 before any contour point is written.
      For Each C In AreaLoad.GetLoops().Item(iloop)
        v = XYZIList2List(C.Tessellate)
        Cs(idx) = C
        n = n + v.Count - 1
        idx = idx + 1
      Next
      LoadRecordInContour.SetValue(13, n)
      n = 0

      '*******************************************************************************************
      'add contours
      Dim gwork As Integer = 0
      Dim vp1(3) As Double
      Dim vp2(3) As Double
      Dim vres(3) As Double
      Dim scmp As Integer
      Dim scmp1 As Integer
      Dim scmp2 As Integer
      Dim kont As Integer
      Dim di As Integer
      Dim len As Double
      Dim v1(2) As Double
      Dim v2(2) As Double
      Dim v3(2) As Double
      Dim p1(2) As Double
      Dim p2(2) As Double
      Dim refpt As Integer
      Dim gNumRefPoints As Integer
      Dim gRefPt As XYZ
      kont = 0
      Dim OnEdge As Boolean

      ' Second pass over the same curves, numbering contour points from 1 with kont.
      For i As Integer = 0 To offsetPoints - 1
        C = Cs(i)

        'Is this closed curve?
        v = XYZIList2List(C.Tessellate)

        OnEdge = False
        ' A curve whose last point equals the previous curve's end runs against the chain, so it
        ' is written backwards. The first curve has no predecessor and is always written forward.
        If i > 0 Then
          If Math.Abs(PprevX - v.Item(v.Count - 1).X) < ABS_EPS Then
            If Math.Abs(PprevY - v.Item(v.Count - 1).Y) < ABS_EPS Then
              If Math.Abs(PprevZ - v.Item(v.Count - 1).Z) < ABS_EPS Then
                OnEdge = True
              End If
            End If
          End If
        End If

        If Not OnEdge Then

          ' Forward: skip index 0, which repeats the previous end, and write points 1 to Count -
          ' 1.
          For iv As Integer = 1 To v.Count - 1
            kont = kont + 1
            Dim vp As XYZ = clTransform.Instance.PointRST2RSA(v.Item(iv))
            LoadRecordInContour.SetContourPoint(kont, vp.X, vp.Y, vp.Z)
          Next
        Else

          ' Reversed: skip the last point, which repeats the previous end, and write Count - 2
          ' down to 0. Each curve again contributes exactly Count - 1 points, matching the total
          ' in slot 13.
          For iv As Integer = v.Count - 2 To 0 Step -1
            kont = kont + 1
            Dim vp As XYZ = clTransform.Instance.PointRST2RSA(v.Item(iv))
            LoadRecordInContour.SetContourPoint(kont, vp.X, vp.Y, vp.Z)
          Next

        End If

        ' When the curve was reversed, the chain's new end is its first tessellated point.
        Dim vLast As XYZ = v.Item(If(OnEdge, 0, v.Count - 1))
        PprevX = vLast.X
        PprevY = vLast.Y
        PprevZ = vLast.Z


        Dim pend As XYZ = clTransform.Instance.PointRST2RSA(v.Item(v.Count - 1))


        ' Three stages pick P1, P2 and an acceptable P3 from curve ends. The checks run in reverse
        ' order (2, then 1, then 0) so each curve advances by at most one stage; testing 0 first
        ' would let one curve fill several points.
        If gwork = 2 Then
          tmpLayer.P3.Set(pend.X, pend.Y, pend.Z)


          vp1(0) = tmpLayer.P2.X - tmpLayer.P1.X
          vp1(1) = tmpLayer.P2.Y - tmpLayer.P1.Y
          vp1(2) = tmpLayer.P2.Z - tmpLayer.P1.Z
          vp2(0) = tmpLayer.P3.X - tmpLayer.P1.X
          vp2(1) = tmpLayer.P3.Y - tmpLayer.P1.Y
          vp2(2) = tmpLayer.P3.Z - tmpLayer.P1.Z
          vres = geom.Prod_vect_unnormalized(vp1, vp2)
          Dim Len_res = geom.VectorLength(vres)
          Dim Len_vp1 = geom.VectorLength(vp1)
          Dim Len_vp2 = geom.VectorLength(vp2)

          ' Accepts P3 only when the sine of the angle between P2 - P1 and P3 - P1 exceeds ABS_EPS
          ' squared (1e-6). For (1,0,0) and (0,1,0) the cross product length is 1, far above 1
          ' times 1 times 1e-6. A collinear P3 keeps gwork at 2, and the next curve is tried
          ' instead.
          If (Len_res > Len_vp1 * Len_vp2 * ABS_EPS * ABS_EPS) Then

            ' The normalized normal stays in vres and is used for PDir and SetVector below.
            vres = geom.Prod_vect(vp1, vp2)
            gwork = gwork + 1


          End If

        End If

        If gwork = 1 Then
          tmpLayer.P2.Set(pend.X, pend.Y, pend.Z)
          gwork = gwork + 1

        End If

        If gwork = 0 Then

          tmpLayer.P1.Set(pend.X, pend.Y, pend.Z)
          gwork = gwork + 1

        End If

      Next

      '*******************************************************************************************
      For j As Integer = 1 To AreaLoad.NumRefPoints
        'add points

        If (j <= 3) Then
          ' Only the first three reference points are sent. Point j writes its force to slots
          ' 3(j-1)..3(j-1)+2 and its position to point j, so j = 2 uses slots 3, 4, 5 and point 2.
          Select Case j
            Case 1
              vTmpXYZ = AreaLoad.ForceVector1
            Case 2
              vTmpXYZ = AreaLoad.ForceVector2
            Case 3
              vTmpXYZ = AreaLoad.ForceVector3
          End Select
          ' Area force scaling: F times KG2N times 0.3048, divided by 0.3048 squared, equals F /
          ' 0.3048, so a component of 1.0 becomes about 3.2808.
          LoadRecordInContour.SetValue(3 * (j - 1) + 0, ((vTmpXYZ.X * KG2N * FEET2METERS) / (FEET2METERS * FEET2METERS)))
          LoadRecordInContour.SetValue(3 * (j - 1) + 1, ((vTmpXYZ.Y * KG2N * FEET2METERS) / (FEET2METERS * FEET2METERS)))
          LoadRecordInContour.SetValue(3 * (j - 1) + 2, ((vTmpXYZ.Z * KG2N * FEET2METERS) / (FEET2METERS * FEET2METERS)))
          ' Reference points are converted to Robot coordinates with the same transform as the
          ' contour.
          Dim vTmpXYZPt As XYZ = clTransform.Instance.PointRST2RSA(AreaLoad.GetRefPoint(j - 1))
          LoadRecordInContour.SetPoint(j, vTmpXYZPt.X, vTmpXYZPt.Y, vTmpXYZPt.Z)
        End If

      Next j

      tmpLayer.IsThickDefined = True
      ' Fixed layer thickness of 0.1 scaled by FEET2METERS, which gives 0.03048.
      tmpLayer.Thickness = 0.1 * FEET2METERS


      '**********************************************************************************************************************************************************
      tmpLayer.PDir.Set(tmpLayer.P1.X + vres(0), tmpLayer.P1.Y + vres(1), tmpLayer.P1.Z + vres(2))

      LoadRecordInContour.SetVector(vres(0), vres(1), vres(2))
      LoadRecordInContour.SetGeoLimits(tmpLayer)


      ' Host-local orientation is flagged in slot 15 of the contour record; otherwise the slot
      ' keeps its default.
      Dim loadOrientationX As [Boolean] = DirectCast(AreaLoad, LoadBase).OrientTo = Autodesk.Revit.DB.Structure.LoadOrientTo.HostLocalCoordinateSystem
      If loadOrientationX Then
        LoadRecordInContour.SetValue(15, 1)
      End If

      ' Auto-detect is set only when the Robot COM version reports at least 20.1.
      If (RobotCOMVersion.RM_COMVersion() >= 20.1) Then
        SetAutoDetectObjectsFlag(LoadRecordInContour, 1)
      End If

      FillRMLoad = True
    End If

' Reached both on normal completion and on error; the result is whatever was set last, which stays
' False unless the end of the main block ran.
Err_Handler:

  End Function

  ''' <summary>
  ''' Fills a record for a load on one host object given by number. The object selection is built
  ''' from the number's text, and ForceVector1 goes into slots 0 to 2 with the same area scaling as
  ''' FillRMLoad (1.0 becomes about 3.2808). Any runtime error returns False.
  ''' </summary>
  Private Function FillRMHostLoad(ByVal HostUNum As Integer, ByRef loadNum As Integer, ByVal LoadRecord As RobotLoadRecord, ByVal AreaLoad As AreaLoad, ByRef geom As clRBCT_Geom) As Boolean

    On Error GoTo Err_Handler

    FillRMHostLoad = False
    ' Str puts a leading space before non-negative numbers, so Str(12) is " 12".
    LoadRecord.Objects.FromText(Str(HostUNum))
    Revit2Robot.TheRevitLoads.Add(LoadRecord.UniqueId)
    Revit2Robot.TheLoadRUIDs.Add(LoadRecord.UniqueId)
    LoadRecord.SetValue(0, (AreaLoad.ForceVector1.X * KG2N * FEET2METERS) / (FEET2METERS * FEET2METERS))
    LoadRecord.SetValue(1, (AreaLoad.ForceVector1.Y * KG2N * FEET2METERS) / (FEET2METERS * FEET2METERS))
    LoadRecord.SetValue(2, (AreaLoad.ForceVector1.Z * KG2N * FEET2METERS) / (FEET2METERS * FEET2METERS))
    Dim loadOrientationX As [Boolean] = DirectCast(AreaLoad, LoadBase).OrientTo = Autodesk.Revit.DB.Structure.LoadOrientTo.HostLocalCoordinateSystem
    If loadOrientationX Then
      LoadRecord.SetValue(11, 1)
    End If

    FillRMHostLoad = True

Err_Handler:

  End Function

  ''' <summary>
  ''' Concentrated bar record. Forces scale by FEET2METERS (10 becomes 3.048) and moments by its
  ''' square (10 becomes about 0.929). Slot 6 takes the distance from the bar start computed by
  ''' PointLoadOnElement, and host-local orientation sets slot 11.
  ''' </summary>
  Private Sub AddElemForceConcentratedLoad(
               ByVal SimpleCase As RobotSimpleCase,
               ByVal PointLoad As PointLoad,
               ByRef IDList As String,
               ByVal elemRMNumber As Integer,
               ByVal offs As Double)

    Dim loadNum As Integer = SimpleCase.Records.[New](3)
    Dim LRecord As RobotLoadRecord = SimpleCase.Records.Get(loadNum)
    LRecord.Objects.FromText(Format(elemRMNumber))
    If LRecord IsNot Nothing Then
      Revit2Robot.TheRevitLoads.Add(LRecord.UniqueId)
      Revit2Robot.TheLoadRUIDs.Add(LRecord.UniqueId)
      LRecord.SetValue(0, (PointLoad.ForceVector.X * KG2N * FEET2METERS))
      LRecord.SetValue(1, (PointLoad.ForceVector.Y * KG2N * FEET2METERS))
      LRecord.SetValue(2, (PointLoad.ForceVector.Z * KG2N * FEET2METERS))
      LRecord.SetValue(3, (PointLoad.MomentVector.X * FEET2METERS * FEET2METERS * KG2N))
      LRecord.SetValue(4, (PointLoad.MomentVector.Y * FEET2METERS * FEET2METERS * KG2N))
      LRecord.SetValue(5, (PointLoad.MomentVector.Z * FEET2METERS * FEET2METERS * KG2N))
      LRecord.SetValue(6, offs)

      Dim loadOrientationX As [Boolean] = DirectCast(PointLoad, LoadBase).OrientTo = Autodesk.Revit.DB.Structure.LoadOrientTo.HostLocalCoordinateSystem
      If loadOrientationX Then
        LRecord.SetValue(11, 1)
      End If

    End If

  End Sub

  ''' <summary>
  ''' Trapezoidal bar record with two force/offset pairs. With offs1 at most offs2, ForceVector2
  ''' goes to slots 0 to 2 with offs2 in slot 6, and ForceVector1 goes to slots 3 to 5 with offs1 in
  ''' slot 7. When offs1 &gt; offs2 (for example 4 and 1), knod1 = 3 and knod2 = 1 swap both groups,
  ''' so each force stays paired with its own offset.
  ''' </summary>
  Private Sub AddElemTrapezoidalLoad(
               ByVal SimpleCase As RobotSimpleCase,
               ByVal LineLoad As LineLoad,
               ByRef IDList As String,
               ByVal elemRMNumber As Integer,
               ByVal offs1 As Double,
               ByVal offs2 As Double)

    Dim loadNum As Integer = SimpleCase.Records.[New](6)
    Dim LRecord As RobotLoadRecord = SimpleCase.Records.Get(loadNum)
    LRecord.Objects.FromText(Format(elemRMNumber))
    Dim knod1 As Integer = 0
    Dim knod2 As Integer = 0

    If (offs1 > offs2) Then
      knod1 = 3
      knod2 = 1
    End If


    If LRecord IsNot Nothing Then
      Revit2Robot.TheRevitLoads.Add(LRecord.UniqueId)
      Revit2Robot.TheLoadRUIDs.Add(LRecord.UniqueId)
      LRecord.SetValue(0 + knod1, (LineLoad.ForceVector2.X * KG2N * FEET2METERS))
      LRecord.SetValue(1 + knod1, (LineLoad.ForceVector2.Y * KG2N * FEET2METERS))
      LRecord.SetValue(2 + knod1, (LineLoad.ForceVector2.Z * KG2N * FEET2METERS))

      LRecord.SetValue(3 - knod1, (LineLoad.ForceVector1.X * KG2N * FEET2METERS))
      LRecord.SetValue(4 - knod1, (LineLoad.ForceVector1.Y * KG2N * FEET2METERS))
      LRecord.SetValue(5 - knod1, (LineLoad.ForceVector1.Z * KG2N * FEET2METERS))

      LRecord.SetValue(6 + knod2, offs2)
      LRecord.SetValue(7 - knod2, offs1)

    End If

  End Sub

  ''' <summary>
  ''' Free point record, with the same force and moment scaling as the bar concentrated record; the
  ''' load point is converted to Robot coordinates and written to slots 11 to 13.
  ''' </summary>
  Private Sub AddPointAuxLoad(ByVal SimpleCase As RobotSimpleCase,
                              ByVal PointLoad As PointLoad,
                              ByRef IDList As String)

    Dim loadNum As Integer = SimpleCase.Records.[New](23)
    Dim LRecord As RobotLoadRecord = SimpleCase.Records.Get(loadNum)

    If LRecord IsNot Nothing Then
      Revit2Robot.TheRevitLoads.Add(LRecord.UniqueId)
      Revit2Robot.TheLoadRUIDs.Add(LRecord.UniqueId)

      LRecord.SetValue(0, (PointLoad.ForceVector.X * KG2N * FEET2METERS))
      LRecord.SetValue(1, (PointLoad.ForceVector.Y * KG2N * FEET2METERS))
      LRecord.SetValue(2, (PointLoad.ForceVector.Z * KG2N * FEET2METERS))
      LRecord.SetValue(3, (PointLoad.MomentVector.X * FEET2METERS * FEET2METERS * KG2N))
      LRecord.SetValue(4, (PointLoad.MomentVector.Y * FEET2METERS * FEET2METERS * KG2N))
      LRecord.SetValue(5, (PointLoad.MomentVector.Z * FEET2METERS * FEET2METERS * KG2N))

      Dim vpointx As XYZ
      vpointx = clTransform.Instance.PointRST2RSA(PointLoad.Point)
      LRecord.SetValue(11, vpointx.X)
      LRecord.SetValue(12, vpointx.Y)
      LRecord.SetValue(13, vpointx.Z)


    End If
  End Sub

  ''' <summary>
  ''' Linear 3D record between the converted start and end points. Slots 0 to 5 hold the start force
  ''' and moment, and slots 6 to 11 the end force and moment. Forces pass through unchanged because
  ''' the FEET2METERS factor is divided out again, while moments are scaled by FEET2METERS.
  ''' </summary>
  Private Sub AddLinear3DLoad(ByVal SimpleCase As RobotSimpleCase, ByVal LineLoad As LineLoad, ByRef IDList As String)

    Dim loadNum As Integer = SimpleCase.Records.[New](19)

    Dim LRecord As RobotLoadRecordLinear3D = SimpleCase.Records.Get(loadNum)
    ' The record applies to a full object selection; the two points define the loaded line.
    LRecord.Objects.Add(TheRobotStructure.Selections.CreateFull(RobotOM.IRobotObjectType.I_OT_OBJECT))

    If LRecord IsNot Nothing Then
      Revit2Robot.TheRevitLoads.Add(LRecord.UniqueId)
      Revit2Robot.TheLoadRUIDs.Add(LRecord.UniqueId)
      Dim X1 As XYZ
      Dim X2 As XYZ
      X1 = clTransform.Instance.PointRST2RSA(LineLoad.StartPoint)
      X2 = clTransform.Instance.PointRST2RSA(LineLoad.EndPoint)

      LRecord.SetPoint(1, X1.X, X1.Y, X1.Z)
      LRecord.SetPoint(2, X2.X, X2.Y, X2.Z)

      LRecord.SetValue(0, (LineLoad.ForceVector1.X * KG2N * FEET2METERS) / (FEET2METERS))
      LRecord.SetValue(1, (LineLoad.ForceVector1.Y * KG2N * FEET2METERS) / (FEET2METERS))
      LRecord.SetValue(2, (LineLoad.ForceVector1.Z * KG2N * FEET2METERS) / (FEET2METERS))
      LRecord.SetValue(3, (LineLoad.MomentVector1.X * KG2N * FEET2METERS))
      LRecord.SetValue(4, (LineLoad.MomentVector1.Y * KG2N * FEET2METERS))
      LRecord.SetValue(5, (LineLoad.MomentVector1.Z * KG2N * FEET2METERS))

      LRecord.SetValue(6, (LineLoad.ForceVector2.X * KG2N * FEET2METERS) / (FEET2METERS))
      LRecord.SetValue(7, (LineLoad.ForceVector2.Y * KG2N * FEET2METERS) / (FEET2METERS))
      LRecord.SetValue(8, (LineLoad.ForceVector2.Z * KG2N * FEET2METERS) / (FEET2METERS))
      LRecord.SetValue(9, (LineLoad.MomentVector2.X * KG2N * FEET2METERS))
      LRecord.SetValue(10, (LineLoad.MomentVector2.Y * KG2N * FEET2METERS))
      LRecord.SetValue(11, (LineLoad.MomentVector2.Z * KG2N * FEET2METERS))

    End If
  End Sub

  ''' <summary>
  ''' Returns the array index (not the Robot number) of the first entry named LoadCaseName, or -1 if
  ''' there is none. Under Option Compare Text the comparison ignores case, so "wind" finds "Wind";
  ''' with duplicate names the earliest entry wins.
  ''' </summary>
  Private Function FindLoadCase(ByVal LoadCaseName As String) As Integer

    Dim i As Integer
    For i = 0 To nCas - 1
      If LoadCaseName = vCasName(i) Then
        FindLoadCase = i
        Exit Function
      End If
    Next i
    FindLoadCase = -1

  End Function

  ''' <summary>
  ''' Finds the first collected bar (nElem entries in the vElem arrays) whose segment contains the
  ''' converted load point within ABS_EPS. It returns that bar's Robot number and the distance from
  ''' its start, clamped to the bar length. A bar from (0,0,0) to (5,0,0) with the point at (2,0,0)
  ''' gives offs = 2.
  ''' </summary>
  Private Function PointLoadOnElement( _
                ByVal PointLoad As PointLoad,
                ByRef elemRMNumber As Integer,
                ByRef offs As Double,
                ByRef geom As clRBCT_Geom) As Boolean

    Dim vstart(3) As Double
    Dim vend(3) As Double
    Dim vpoint(3) As Double
    Dim i As Integer
    Dim dist As Double
    Dim offsAll As Double
    Dim offsEnd As Double

    clTransform.Instance.PointRST2RSA(PointLoad.Point, vpoint(0), vpoint(1), vpoint(2))

    For i = 0 To nElem - 1

      vstart(0) = vElemStartX(i)
      vstart(1) = vElemStartY(i)
      vstart(2) = vElemStartZ(i)
      vend(0) = vElemEndX(i)
      vend(1) = vElemEndY(i)
      vend(2) = vElemEndZ(i)

      If geom.test_point_on_segment(vstart, vend, vpoint, ABS_EPS) Then

        elemRMNumber = vElemRMNumber(i)

        offsAll = geom.PointsDistance(vstart, vend)
        offs = geom.PointsDistance(vstart, vpoint)
        ' The clamp covers the tolerance placing the point slightly past the bar end.
        If offs > offsAll Then offs = offsAll

        PointLoadOnElement = True
        Exit Function

      End If

    Next i

    PointLoadOnElement = False

  End Function

  ''' <summary>
  ''' Linear interpolation along a length: offs = 0 gives vstart and offs = offsAll gives vend. With
  ''' offsAll 10, offs 4, vstart 2 and vend 12 the result is 6. offsAll must be non-zero, since
  ''' Double division by zero gives infinity or NaN.
  ''' </summary>
  Private Function ProportionalValue(ByVal offsAll As Double, ByVal offs As Double, _
                ByVal vstart As Double, ByVal vend As Double) As Double

    ProportionalValue = vstart + (offs * (vend - vstart)) / offsAll

  End Function

  ''' <summary>
  ''' Splits a line load over the collected bars. Positions along the load are distances from its
  ''' start vpp1. offsx1 and offsx2 list the still-uncovered intervals (numSeg of them), starting as
  ''' [0, offsAll]. Each bar is tested against each interval; covered parts are recorded per bar in
  ''' offs1/offs2 and removed from, or split within, the interval list. Afterwards each remaining
  ''' interval longer than 0.01 becomes a free linear 3D record. Each covered part becomes a
  ''' trapezoidal bar record when forces are non-zero and a uniform moment record when moments are
  ''' non-zero.
  ''' </summary>
  Private Sub ApplyLineLoad(ByVal SimpleCase As RobotSimpleCase, ByVal LineLoad As LineLoad, ByRef IDList As String, ByRef geom As clRBCT_Geom)

    Dim ielem() As Integer
    Dim irm() As Integer
    Dim ireversed() As Boolean
    Dim LoadElement As Boolean
    Dim offs1() As Double
    Dim offs2() As Double

    Dim kElem As Integer = 0

    Dim vp1(3) As Double
    Dim vp2(3) As Double
    Dim vpp1(3) As Double
    Dim vpp2(3) As Double
    Dim vppp1(3) As Double
    Dim vppp2(3) As Double
    Dim vpread1 As Double
    Dim vpread2 As Double
    Dim offsx1() As Double
    Dim offsx2() As Double
    Dim numSeg As Integer
    Dim kSeg As Integer
    Dim tmpOffsx1 As Double
    Dim tmpOffsx2 As Double
    Dim elemLenght As Double
    Dim tmpOffs1 As Double
    Dim tmpOffs2 As Double

    Dim offsAll As Double
    Dim offs As Double
    Dim offsEnd As Double
    Dim Result As Double
    Dim Len1 As Double
    Dim Len2 As Double

    Dim i As Integer
    Dim j As Integer

    Dim previuosElem As Boolean = False
    Dim previousElemRevit As Element = Nothing
    Dim loadOrientationX As Boolean = False


    numSeg = 1
    ReDim offsx1(0 To numSeg)
    ReDim offsx2(0 To numSeg)

    clTransform.Instance.PointRST2RSA(LineLoad.StartPoint, vpp1(0), vpp1(1), vpp1(2))
    clTransform.Instance.PointRST2RSA(LineLoad.EndPoint, vpp2(0), vpp2(1), vpp2(2))
    ' The single starting interval spans the whole load; offsx2(0) is set once offsAll is known.
    offsx1(0) = 0.0

    Dim imin As Integer
    Dim imax As Integer


    imin = 0
    imax = nElem - 1

    offsAll = geom.PointsDistance(vpp1, vpp2)

    If (offsAll <= 0.0) Then
      If (previuosElem) Then
        For i = 0 To nElem - 1
          If (vElemId(i).Value = previousElemRevit.Id.Value) Then
            vpp1(0) = vElemStartX(i)
            vpp1(1) = vElemStartY(i)
            vpp1(2) = vElemStartZ(i)
            vpp2(0) = vElemEndX(i)
            vpp2(1) = vElemEndY(i)
            vpp2(2) = vElemEndZ(i)
            imin = i
            imax = i
            offsAll = geom.PointsDistance(vpp1, vpp2)
            Exit For
          End If
        Next
      End If
    End If

    offsx2(0) = offsAll

    For i = imin To imax

      vp1(0) = vElemStartX(i)
      vp1(1) = vElemStartY(i)
      vp1(2) = vElemStartZ(i)
      vp2(0) = vElemEndX(i)
      vp2(1) = vElemEndY(i)
      vp2(2) = vElemEndZ(i)

      Dim vperp(3) As Double
      ' Bar direction vector, compared below with the interval direction.
      geom.InitVect(vperp, vp2(0) - vp1(0), vp2(1) - vp1(1), vp2(2) - vp1(2))

      j = 0
      While j < numSeg

        LoadElement = False

        ' Interval ends as 3D points, interpolated along the load by their distances.
        vppp1(0) = vpp1(0) + offsx1(j) * (vpp2(0) - vpp1(0)) / offsAll
        vppp1(1) = vpp1(1) + offsx1(j) * (vpp2(1) - vpp1(1)) / offsAll
        vppp1(2) = vpp1(2) + offsx1(j) * (vpp2(2) - vpp1(2)) / offsAll
        vppp2(0) = vpp1(0) + offsx2(j) * (vpp2(0) - vpp1(0)) / offsAll
        vppp2(1) = vpp1(1) + offsx2(j) * (vpp2(1) - vpp1(1)) / offsAll
        vppp2(2) = vpp1(2) + offsx2(j) * (vpp2(2) - vpp1(2)) / offsAll

        Dim vaperp(3) As Double
        geom.InitVect(vaperp, vppp2(0) - vppp1(0), vppp2(1) - vppp1(1), vppp2(2) - vppp1(2))
        Dim vp As Boolean = False

        Dim xscal As Double = geom.scalar_prod(vaperp, vperp)

        ' A negative dot product means the bar runs against the load. Its ends are swapped, and vp
        ' marks the bar as reversed so the slots are swapped when its record is written.
        If (xscal < 0) Then
          vp = True
          vp1(0) = vElemEndX(i)
          vp1(1) = vElemEndY(i)
          vp1(2) = vElemEndZ(i)
          vp2(0) = vElemStartX(i)
          vp2(1) = vElemStartY(i)
          vp2(2) = vElemStartZ(i)
        End If

        ' test1 and test2 ask whether the bar ends lie on the interval; test3 and test4 ask
        ' whether the interval ends lie on the bar.
        Dim test1 As Boolean = geom.test_point_on_segment(vppp1, vppp2, vp1, ABS_EPS)
        Dim test2 As Boolean = geom.test_point_on_segment(vppp1, vppp2, vp2, ABS_EPS)
        Dim test3 As Boolean = geom.test_point_on_segment(vp1, vp2, vppp1, ABS_EPS)
        Dim test4 As Boolean = geom.test_point_on_segment(vp1, vp2, vppp2, ABS_EPS)
        Dim tmpOffsSegX1 = offsx2(j)
        Dim tmpOffsSegX2 = offsx1(j)

        Dim l3 As Double
        Dim l4 As Double
        Dim l5 As Double
        l3 = geom.PointsDistance(vp1, vppp1)
        l4 = geom.PointsDistance(vp1, vppp2)
        l5 = geom.PointsDistance(vp2, vppp1)
        Dim l6 As Double
        l6 = geom.PointsDistance(vp2, vppp2)

        ' Distances under ABS_EPS are snapped to 0 so that coincident points fail the l4 > 0 and
        ' l5 > 0 checks below.
        If l3 < ABS_EPS Then l3 = 0
        If l4 < ABS_EPS Then l4 = 0
        If l5 < ABS_EPS Then l5 = 0

        Dim okEnd As Boolean = False

        ' The interval start lies on the bar. If it is not the bar end (l5 > 0), one of two things
        ' applies. If the interval end is also on the bar, the whole interval is covered and
        ' dropped. If instead the bar ends inside the interval, the interval now starts at the bar
        ' end.
        If test3 Then  'vppp1 inside SEG(vp1,vp2)

          offs = geom.PointsDistance(vpp1, vppp1)

          If l5 > 0 Then

            If test4 Then 'vppp2 inside SEG(vp1,vp2)

              LoadElement = True
              offsEnd = geom.PointsDistance(vpp1, vppp2)
              okEnd = True

            ElseIf test2 Then 'vp2 inside SEG(vppp1,vppp2)

              LoadElement = True
              offsEnd = geom.PointsDistance(vpp1, vp2)
              offsx1(j) = offsEnd

            End If

          End If

        Else

          ' The interval start is off the bar, so distances are measured from the bar start
          ' instead.
          offs = geom.PointsDistance(vpp1, vp1)
          offsEnd = geom.PointsDistance(vpp1, vppp2)

          ' The bar lies strictly inside the interval. The bar span is recorded, interval j is cut
          ' to end at the bar start, and a new interval from the bar end to the old end is
          ' appended. A load along x from 0 to 10 with a bar from 2 to 6 leaves intervals [0,2]
          ' and [6,10] and records offs 2 and offsEnd 6.
          If test1 And test2 And (Not test4) Then   'vp1 and vp2 inside SEG(vppp1,vppp2)

            LoadElement = True
            offsEnd = geom.PointsDistance(vpp1, vp2)

            numSeg = numSeg + 1
            ReDim Preserve offsx1(0 To numSeg)
            ReDim Preserve offsx2(0 To numSeg)

            offsx2(numSeg - 1) = offsx2(j)
            offsx2(j) = offs
            offsx1(numSeg - 1) = offsEnd

          ElseIf test1 And test4 And l4 > 0 Then

            LoadElement = True
            offsx2(j) = offs

          End If

        End If


        If (LoadElement) Then

          ' For each covered piece, the bar index, Robot number, reversal flag and start/end
          ' distances along the load are appended in step.
          kElem = kElem + 1
          ReDim Preserve ielem(0 To kElem)
          ReDim Preserve irm(0 To kElem)
          ReDim Preserve ireversed(0 To kElem)
          ReDim Preserve offs1(0 To kElem)
          ReDim Preserve offs2(0 To kElem)

          ielem(kElem - 1) = i
          irm(kElem - 1) = vElemRMNumber(i)
          ireversed(kElem - 1) = vp
          offs1(kElem - 1) = offs
          offs2(kElem - 1) = offsEnd

        End If


        ' ***************************************************************
        ' split segment
        ' ***************************************************************

        If (Not okEnd) Then

          ' An interval shorter than ABS_EPS counts as consumed.
          If (offsx2(j) - offsx1(j)) < ABS_EPS Then okEnd = True

        End If

        If (okEnd) Then

          ' Removing interval j shifts the later ones down. j is decremented so the increment
          ' below revisits index j, which now holds the next interval.
          For k As Integer = j + 1 To numSeg - 1
            offsx1(k - 1) = offsx1(k)
            offsx2(k - 1) = offsx2(k)
          Next
          numSeg = numSeg - 1
          j = j - 1
        End If

        j = j + 1
      End While

    Next i


    Dim nCosenti As Integer
    Dim loadNum As Integer
    Dim idx1 As Integer

    For j = 0 To numSeg - 1
      ' Offsets are measured from vpp1, so the full load length is needed for interpolation.
      offsAll = geom.PointsDistance(vpp1, vpp2)
      vppp1(0) = ProportionalValue(offsAll, offsx1(j), vpp1(0), vpp2(0))
      vppp1(1) = ProportionalValue(offsAll, offsx1(j), vpp1(1), vpp2(1))
      vppp1(2) = ProportionalValue(offsAll, offsx1(j), vpp1(2), vpp2(2))
      vppp2(0) = ProportionalValue(offsAll, offsx2(j), vpp1(0), vpp2(0))
      vppp2(1) = ProportionalValue(offsAll, offsx2(j), vpp1(1), vpp2(1))
      vppp2(2) = ProportionalValue(offsAll, offsx2(j), vpp1(2), vpp2(2))

      Dim lenSeg As Double = geom.PointsDistance(vppp1, vppp2)

      ' Uncovered pieces no longer than 0.01 are dropped rather than sent as free loads.
      If (lenSeg > 1.0E-2) Then

        loadNum = SimpleCase.Records.[New](19)
        Dim LRecord As RobotLoadRecordLinear3D = SimpleCase.Records.Get(loadNum)

        LRecord.Objects.Add(TheRobotStructure.Selections.CreateFull(RobotOM.IRobotObjectType.I_OT_OBJECT))


        If LRecord IsNot Nothing Then
          Revit2Robot.TheRevitLoads.Add(LRecord.UniqueId)
          Revit2Robot.TheLoadRUIDs.Add(LRecord.UniqueId)
          LRecord.SetPoint(1, vppp1(0), vppp1(1), vppp1(2))
          LRecord.SetPoint(2, vppp2(0), vppp2(1), vppp2(2))


          Dim tmpValx As Double
          ' Start values are interpolated at the interval start and end values at its end. With
          ' FV1.Z = -2 and FV2.Z = -4 over a load of length 10, the interval [6,10] gets -3.2 at
          ' its start and -4 at its end.
          tmpValx = ProportionalValue(offsAll, offsx1(j), (LineLoad.ForceVector1.X * KG2N * FEET2METERS) / FEET2METERS, (LineLoad.ForceVector2.X * KG2N * FEET2METERS) / FEET2METERS)
          LRecord.SetValue(0, tmpValx)

          tmpValx = ProportionalValue(offsAll, offsx1(j), (LineLoad.ForceVector1.Y * KG2N * FEET2METERS) / FEET2METERS, (LineLoad.ForceVector2.Y * KG2N * FEET2METERS) / FEET2METERS)
          LRecord.SetValue(1, tmpValx)

          tmpValx = ProportionalValue(offsAll, offsx1(j), (LineLoad.ForceVector1.Z * KG2N * FEET2METERS) / FEET2METERS, (LineLoad.ForceVector2.Z * KG2N * FEET2METERS) / FEET2METERS)
          LRecord.SetValue(2, tmpValx)

          tmpValx = ProportionalValue(offsAll, offsx1(j), (LineLoad.MomentVector1.X * KG2N * FEET2METERS), (LineLoad.MomentVector2.X * KG2N * FEET2METERS))
          LRecord.SetValue(3, tmpValx)

          tmpValx = ProportionalValue(offsAll, offsx1(j), (LineLoad.MomentVector1.Y * KG2N * FEET2METERS), (LineLoad.MomentVector2.Y * KG2N * FEET2METERS))
          LRecord.SetValue(4, tmpValx)

          tmpValx = ProportionalValue(offsAll, offsx1(j), (LineLoad.MomentVector1.Z * KG2N * FEET2METERS), (LineLoad.MomentVector2.Z * KG2N * FEET2METERS))
          LRecord.SetValue(5, tmpValx)

          tmpValx = ProportionalValue(offsAll, offsx2(j), (LineLoad.ForceVector1.X * KG2N * FEET2METERS) / FEET2METERS, (LineLoad.ForceVector2.X * KG2N * FEET2METERS) / FEET2METERS)
          LRecord.SetValue(6, tmpValx)

          tmpValx = ProportionalValue(offsAll, offsx2(j), (LineLoad.ForceVector1.Y * KG2N * FEET2METERS) / FEET2METERS, (LineLoad.ForceVector2.Y * KG2N * FEET2METERS) / FEET2METERS)
          LRecord.SetValue(7, tmpValx)

          tmpValx = ProportionalValue(offsAll, offsx2(j), (LineLoad.ForceVector1.Z * KG2N * FEET2METERS) / FEET2METERS, (LineLoad.ForceVector2.Z * KG2N * FEET2METERS) / FEET2METERS)
          LRecord.SetValue(8, tmpValx)

          tmpValx = ProportionalValue(offsAll, offsx2(j), (LineLoad.MomentVector1.X * KG2N * FEET2METERS), (LineLoad.MomentVector2.X * KG2N * FEET2METERS))
          LRecord.SetValue(9, tmpValx)

          tmpValx = ProportionalValue(offsAll, offsx2(j), (LineLoad.MomentVector1.Y * KG2N * FEET2METERS), (LineLoad.MomentVector2.Y * KG2N * FEET2METERS))
          LRecord.SetValue(10, tmpValx)

          tmpValx = ProportionalValue(offsAll, offsx2(j), (LineLoad.MomentVector1.Z * KG2N * FEET2METERS), (LineLoad.MomentVector2.Z * KG2N * FEET2METERS))
          LRecord.SetValue(11, tmpValx)

        End If

      End If

    Next


    Dim tstart(3) As Double
    Dim tend(3) As Double

    ' Trapezoidal records are written only when at least one end has a non-zero force.
    If (LineLoad.ForceVector1.GetLength() + LineLoad.ForceVector2.GetLength()) > 0 Then

      For i = 0 To kElem - 1

        loadNum = SimpleCase.Records.[New](6)

        Dim LRecord As RobotLoadRecord = SimpleCase.Records.Get(loadNum)
        Revit2Robot.TheRevitLoads.Add(LRecord.UniqueId)
        Revit2Robot.TheLoadRUIDs.Add(LRecord.UniqueId)

        ' Each record targets one bar through its Robot number.
        LRecord.Objects.FromText(Format(irm(i)))
        Dim i1 As Integer = ielem(i)

        geom.InitPoint(tstart, vElemStartX(i1), vElemStartY(i1), vElemStartZ(i1))
        geom.InitPoint(tend, vElemEndX(i1), vElemEndY(i1), vElemEndZ(i1))
        Dim elemLen As Double = geom.PointsDistance(tstart, tend)
        ' Distances are measured from the bar start point as stored, whether or not the bar was
        ' marked reversed.
        Dim dstart As Double = geom.PointsDistance(vpp1, tstart)
        Dim dend As Double = geom.PointsDistance(vpp2, tstart)

        ' Negates dstart when the bar start lies before the load start. A load from 0 to 10 and a
        ' bar from -2 to 4 give dstart = 2 and dend = 12, which is at least 10, so dstart becomes
        ' -2 and a piece starting at 0 gets tmpOffs1 = 2 from the bar start.
        If (dstart < dend) And dend >= offsAll Then
          dstart = -dstart
        End If

        tmpOffs1 = Math.Abs(offs1(i) - dstart)
        tmpOffs2 = Math.Abs(offs2(i) - dstart)
        Dim setInverseCos As Boolean = False

        If (previuosElem) Then
          If (elemLen > ABS_EPS) Then
            vpread1 = tmpOffs1 / elemLen
            vpread2 = tmpOffs2 / elemLen
            setInverseCos = True
          End If
        End If

        Dim kOnEdge1 As Integer = 0
        Dim kOnEdge2 As Integer = 0

        ' Reversed bars swap the force slots and the offset slots together, as in
        ' AddElemTrapezoidalLoad, so each end value stays paired with its offset.
        If (ireversed(i)) Then
          kOnEdge1 = 3
          kOnEdge2 = 1
        End If

        'coefficiento invertito
        If (LRecord IsNot Nothing) Then
          ' Values at offs2 go to slots 0 to 2 and values at offs1 to slots 3 to 5, each
          ' interpolated along the whole load.
          LRecord.SetValue(0 + kOnEdge1, (ProportionalValue(offsAll, offs2(i), (LineLoad.ForceVector1.X * KG2N * FEET2METERS) / FEET2METERS, (LineLoad.ForceVector2.X * KG2N * FEET2METERS) / FEET2METERS)))
          LRecord.SetValue(1 + kOnEdge1, (ProportionalValue(offsAll, offs2(i), (LineLoad.ForceVector1.Y * KG2N * FEET2METERS) / FEET2METERS, (LineLoad.ForceVector2.Y * KG2N * FEET2METERS) / FEET2METERS)))
          LRecord.SetValue(2 + kOnEdge1, (ProportionalValue(offsAll, offs2(i), (LineLoad.ForceVector1.Z * KG2N * FEET2METERS) / FEET2METERS, (LineLoad.ForceVector2.Z * KG2N * FEET2METERS) / FEET2METERS)))
          LRecord.SetValue(3 - kOnEdge1, (ProportionalValue(offsAll, offs1(i), (LineLoad.ForceVector1.X * KG2N * FEET2METERS) / FEET2METERS, (LineLoad.ForceVector2.X * KG2N * FEET2METERS) / FEET2METERS)))
          LRecord.SetValue(4 - kOnEdge1, (ProportionalValue(offsAll, offs1(i), (LineLoad.ForceVector1.Y * KG2N * FEET2METERS) / FEET2METERS, (LineLoad.ForceVector2.Y * KG2N * FEET2METERS) / FEET2METERS)))
          LRecord.SetValue(5 - kOnEdge1, (ProportionalValue(offsAll, offs1(i), (LineLoad.ForceVector1.Z * KG2N * FEET2METERS) / FEET2METERS, (LineLoad.ForceVector2.Z * KG2N * FEET2METERS) / FEET2METERS)))

          If (setInverseCos) Then
            LRecord.SetValue(13, 1)
            LRecord.SetValue(6 + kOnEdge2, vpread2)
            LRecord.SetValue(7 - kOnEdge2, vpread1)
          Else
            LRecord.SetValue(6 + kOnEdge2, tmpOffs2)
            LRecord.SetValue(7 - kOnEdge2, tmpOffs1)
          End If

          If loadOrientationX Then
            LRecord.SetValue(11, 1)
          End If
        End If

      Next

    End If

    ' Moment records are written only when at least one end moment is non-zero, one per covered
    ' bar piece.
    If (LineLoad.MomentVector1.GetLength() + LineLoad.MomentVector2.GetLength()) > 0 Then

      For i = 0 To kElem - 1

        loadNum = SimpleCase.Records.[New](4)

        Dim LRecord As RobotLoadRecord = SimpleCase.Records.Get(loadNum)
        Revit2Robot.TheRevitLoads.Add(LRecord.UniqueId)
        Revit2Robot.TheLoadRUIDs.Add(LRecord.UniqueId)


        LRecord.Objects.FromText(Format(irm(i)))


        Dim i1 As Integer = ielem(i)

        geom.InitPoint(tstart, vElemStartX(i1), vElemStartY(i1), vElemStartZ(i1))
        geom.InitPoint(tend, vElemEndX(i1), vElemEndY(i1), vElemEndZ(i1))
        Dim elemLen As Double = geom.PointsDistance(tstart, tend)
        Dim dstart As Double = geom.PointsDistance(vpp1, tstart)
        Dim dend As Double = geom.PointsDistance(vpp2, tstart)

        If (dstart < dend) And dend >= offsAll Then
          dstart = -dstart
        End If

        tmpOffs1 = Math.Abs(offs1(i) - dstart)
        tmpOffs2 = Math.Abs(offs2(i) - dstart)

        If (LRecord IsNot Nothing) Then
          'coefficiento invertito
          LRecord.SetValue(0, ((ProportionalValue(offsAll, offs2(i), (((LineLoad.MomentVector1.X * KG2N * FEET2METERS) * FEET2METERS) / FEET2METERS), (((LineLoad.MomentVector2.X * KG2N * FEET2METERS) * FEET2METERS) / FEET2METERS)) + ProportionalValue(offsAll, offs1(i), (((LineLoad.MomentVector1.X * KG2N * FEET2METERS) * FEET2METERS) / FEET2METERS), (((LineLoad.MomentVector2.X * KG2N * FEET2METERS) * FEET2METERS) / FEET2METERS))) / 2))
          LRecord.SetValue(1, ((ProportionalValue(offsAll, offs2(i), (((LineLoad.MomentVector1.Y * KG2N * FEET2METERS) * FEET2METERS) / FEET2METERS), (((LineLoad.MomentVector2.Y * KG2N * FEET2METERS) * FEET2METERS) / FEET2METERS)) + ProportionalValue(offsAll, offs1(i), (((LineLoad.MomentVector1.Y * KG2N * FEET2METERS) * FEET2METERS) / FEET2METERS), (((LineLoad.MomentVector2.Y * KG2N * FEET2METERS) * FEET2METERS) / FEET2METERS))) / 2))
          LRecord.SetValue(2, ((ProportionalValue(offsAll, offs2(i), (((LineLoad.MomentVector1.Z * KG2N * FEET2METERS) * FEET2METERS) / FEET2METERS), (((LineLoad.MomentVector2.Z * KG2N * FEET2METERS) * FEET2METERS) / FEET2METERS)) + ProportionalValue(offsAll, offs1(i), (((LineLoad.MomentVector1.Z * KG2N * FEET2METERS) * FEET2METERS) / FEET2METERS), (((LineLoad.MomentVector2.Z * KG2N * FEET2METERS) * FEET2METERS) / FEET2METERS))) / 2))


          If loadOrientationX Then
            LRecord.SetValue(11, 1)
          End If

        End If

      Next

    End If

  End Sub

  ''' <summary>
  ''' Deletes collected point loads whose built-in parameter holds a non-zero value, the same test
  ''' LoadsDefine uses to keep loads out of Robot.
  ''' </summary>
  Private Sub LoadsEraseReactions()

    Dim i As Integer
    Dim myElement As Element
    Dim pLoad As PointLoad
    For i = 0 To nLoadElem - 1
      myElement = RevitUtl.TheRevitDocument.GetElement(vLoadElemId(i))
      If (TypeOf myElement Is PointLoad) Then
        pLoad = DirectCast(myElement, PointLoad)
        Dim paramLoadOriginal As Parameter = TheRevitParameters.GetParameterByEnum(pLoad, CType(-1015005, BuiltInParameter))
        If (paramLoadOriginal IsNot Nothing) AndAlso (paramLoadOriginal.AsInteger() <> 0) Then
          RevitUtl.TheRevitDocument.Delete(pLoad.Id)
        End If
      End If
    Next i

  End Sub

  ''' <summary>
  ''' Lists collected LoadCase names in vLoadElemId order. LoadsDefine creates all cases before any
  ''' combination, in that same order, so combo item k (0-based) is the case created with nCas = k +
  ''' 1, the value AddLoadCase compares with DeadLoadCase.
  ''' </summary>
  Public Sub LoadsFillCasesCombo(ByVal ComboBoxCases As System.Windows.Forms.ComboBox)

    ComboBoxCases.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    ' Sorting stays off so positions keep matching case ordinals.
    ComboBoxCases.Sorted = False
    ComboBoxCases.Items.Clear()

    Dim i As Integer
    Dim myElement As Element
    Dim myLoadCase As LoadCase
    For i = 0 To nLoadElem - 1
      myElement = RevitUtl.TheRevitDocument.GetElement(vLoadElemId(i))
      If (TypeOf myElement Is LoadCase) Then
        myLoadCase = DirectCast(myElement, LoadCase)
        ComboBoxCases.Items.Add(myLoadCase.Name)
      End If
    Next i

  End Sub

  Private Sub GetRSTSettings()
    ' Reads the document categories once; later calls reuse the cached values until LoadsInit
    ' clears SettingsCategories.
    If SettingsCategories Is Nothing Then
      SettingsCategories = RevitUtl.TheRevitDocument.Settings.Categories
      OST_LoadCasesDeadIdValue = CInt(SettingsCategories.Item(BuiltInCategory.OST_LoadCasesDead).Id.Value)
      OST_LoadCasesLiveIdValue = CInt(SettingsCategories.Item(BuiltInCategory.OST_LoadCasesLive).Id.Value)
      OST_LoadCasesRoofLiveIdValue = CInt(SettingsCategories.Item(BuiltInCategory.OST_LoadCasesRoofLive).Id.Value)
      OST_LoadCasesSeismicIdValue = CInt(SettingsCategories.Item(BuiltInCategory.OST_LoadCasesSeismic).Id.Value)
      OST_LoadCasesSnowIdValue = CInt(SettingsCategories.Item(BuiltInCategory.OST_LoadCasesSnow).Id.Value)
      OST_LoadCasesTemperatureIdValue = CInt(SettingsCategories.Item(BuiltInCategory.OST_LoadCasesTemperature).Id.Value)
      OST_LoadCasesWindIdValue = CInt(SettingsCategories.Item(BuiltInCategory.OST_LoadCasesWind).Id.Value)
      OST_LoadCasesAccidentalIdValue = CInt(SettingsCategories.Item(BuiltInCategory.OST_LoadCasesAccidental).Id.Value)
    End If
  End Sub

  ''' <summary>
  ''' Capitalizes the first letter and lowercases the rest, so "WIND" becomes "Wind". Nothing or an
  ''' empty string returns an empty string.
  ''' </summary>
  Private Function NatureName2RST(ByVal NatureName1 As String) As String

    Dim NatureName As String = ""
    If NatureName1 IsNot Nothing Then NatureName = NatureName1
    NatureName2RST = NatureName
    Dim lenStr As Integer = NatureName.Length
    If lenStr <= 0 Then Return NatureName
    Dim sLeft As String = Left(NatureName, 1)
    Dim sRight As String = Right(NatureName, NatureName.Length - 1)

    Return sLeft.ToUpper() + sRight.ToLower()

  End Function

#End Region

#Region " Private "

  ''' <summary>
  ''' Rebuilds Revit load data from Robot. Every load element is deleted, the counters are reset,
  ''' and LoadsDefineFromRSA runs with redefinition set. Because nothing is collected afterwards,
  ''' the existing-id maps start empty and every Robot case and combination goes through creation.
  ''' </summary>
  Public Sub LoadsRedefineFromRSA(ByVal CasServ As RobotCaseServer,
                 ByRef OtherUpdate As Boolean)

    m_CasServ = CasServ

    'Delete RST load data
    DeleteRSTLoadData()
    LoadsReInit()

    LoadsDefineFromRSA(CasServ, OtherUpdate, True)

  End Sub

  ''' <summary>
  ''' Finds the Robot id of each collected case or combination: through
  ''' TheRobotParameters.RSTId2RMRuid on a partial send, otherwise from the retrieved mapping.
  ''' Positive ids go into the lookup map and the new dictionary, so already-mapped elements keep
  ''' their mapping when it is stored. isRobotCodeCombination reports whether any collected
  ''' combination carries the suffix.
  ''' </summary>
  Private Sub BuildExistingRuidsMap(ByVal mapLoadCaseRuids2Id As Dictionary(Of Integer, ElementId),
                                    ByVal mapLoadCombinationRuids2Id As Dictionary(Of Integer, ElementId),
                                    ByRef isRobotCodeCombination As Boolean)

    ' A duplicate Robot id makes Dictionary.Add throw. Resume Next skips it, so the first element
    ' keeps the key while the following line still runs.
    On Error Resume Next

    Dim ruid As Integer = 0
    Dim isPartialSend As Boolean = TheRobotParameters.IsPartialSendInfo()
    isRobotCodeCombination = False
    For i As Integer = 0 To nLoadElem - 1
      Dim myElement As Element = Nothing
      myElement = RevitUtl.TheRevitDocument.GetElement(vLoadElemId(i))
      If myElement IsNot Nothing Then
        If (TypeOf myElement Is LoadCase) Then
          If isPartialSend Then
            ruid = TheRobotParameters.RSTId2RMRuid(myElement)
          Else
            ruid = CInt(TheLoadCaseElemRUIDs.GetRUID(myElement))
          End If
          If ruid > 0 Then
            mapLoadCaseRuids2Id.Add(ruid, vLoadElemId(i))
            TheLoadCaseNewElemRUIDs.Add(myElement, ruid)
          End If
        ElseIf (TypeOf myElement Is LoadCombination) Then
          If RSA_CODE_COMBINATION_SUFFIX <> "" Then
            If (myElement.Name.EndsWith(RSA_CODE_COMBINATION_SUFFIX)) Then
              isRobotCodeCombination = True
            End If
          End If
          If isPartialSend Then
            ruid = TheRobotParameters.RSTId2RMRuid(myElement)
          Else
            ruid = CInt(TheLoadCombinationElemRUIDs.GetRUID(myElement))
          End If
          If ruid > 0 Then
            mapLoadCombinationRuids2Id.Add(ruid, vLoadElemId(i))
            TheLoadCombinationNewElemRUIDs.Add(myElement, ruid)
          End If
        End If
      End If
    Next

  End Sub

  ''' <summary>
  ''' On full sends only, deletes every collected combination that carries the suffix in a single
  ''' Delete call, before new ones are created from Robot.
  ''' </summary>
  Private Sub RemoveRobotCodeCombinations()

    On Error Resume Next

    Dim isPartialSend As Boolean = TheRobotParameters.IsPartialSendInfo()
    If Not isPartialSend Then
      Dim codeCombinationIds As New List(Of ElementId)
      For i As Integer = 0 To nLoadElem - 1
        Dim myElement As Element = Nothing
        myElement = RevitUtl.TheRevitDocument.GetElement(vLoadElemId(i))
        If myElement IsNot Nothing Then
          If (TypeOf myElement Is LoadCombination) Then
            If RSA_CODE_COMBINATION_SUFFIX <> "" Then
              If (myElement.Name.EndsWith(RSA_CODE_COMBINATION_SUFFIX)) Then
                codeCombinationIds.Add(myElement.Id)
              End If
            End If
          End If
        End If
      Next
      RevitUtl.TheRevitDocument.Delete(codeCombinationIds)
    End If

  End Sub


#End Region

#Region " Public "

  ''' <summary>
  ''' Receive pass. Cases are defined before combinations because combination components are
  ''' resolved by name among the Revit cases that exist by then. Loads come last because they need
  ''' their case.
  ''' </summary>
  Public Sub LoadsDefineFromRSA(ByVal CasServ As RobotCaseServer,
                 ByRef OtherUpdate As Boolean,
                 Optional ByVal isLoadsRedefinition As Boolean = False)

    m_CasServ = CasServ

    ' Same dictionary setup as LoadsDefine, but the stored mapping is retrieved with
    ' RetrieveRobotLoadElemRUIDs.
    If (TheFilter.NoFilter Or ((TheSendOptions.Selection = clSendOptions.SelectionEnum.EntireProject))) Then
      TheLoadCaseOldElemRUIDs = New clRobotElemRUIDs
      TheLoadCombinationOldElemRUIDs = New clRobotElemRUIDs
      TheLoadCaseNewElemRUIDs = New clRobotElemRUIDs
      TheLoadCombinationNewElemRUIDs = New clRobotElemRUIDs
      TheLoadCaseElemRUIDs = TheLoadCaseOldElemRUIDs
      TheLoadCombinationElemRUIDs = TheLoadCombinationOldElemRUIDs
      ProjectInfo.RetrieveRobotLoadElemRUIDs()
    End If

    'Create RST load cases and combination if necessary
    Dim isRobotCodeCombination As Boolean = True
    Dim mapExistingLoadCaseRuids2Id As New Dictionary(Of Integer, ElementId)
    Dim mapExistingLoadCombinationRuids2Id As New Dictionary(Of Integer, ElementId)
    BuildExistingRuidsMap(mapExistingLoadCaseRuids2Id, mapExistingLoadCombinationRuids2Id, isRobotCodeCombination)

    Dim CaseColl As IRobotCaseCollection = m_CasServ.GetAll()

    'Define load cases
    LoadsDefineLoadCasesFromRSA(CaseColl, mapExistingLoadCaseRuids2Id, OtherUpdate)

    'Define load combinations:
    ' - Simple Combination
    ' - Envelope Combination
    ' - RSA Code combination => on solutions compounded combination have the same Robot UID
    '                           (dimension reduction) => the first UID combination is only considered
    '   The previous RST combined cases combinations (from RSA) are removed
    LoadsDefineCombinationsFromRSA(CaseColl, mapExistingLoadCombinationRuids2Id, isLoadsRedefinition, isRobotCodeCombination, OtherUpdate)

    'Define load loads
    'Override existing load in the RST model data and
    'Add new load when mapping to RM is lost
    If Debug.IsDebugMode("OverrideRSTLoadsData") Then
      ' Loads are rebuilt from Robot records only in the OverrideRSTLoadsData debug mode.
      LoadsDefineLoadsFromRSA(CaseColl)
    End If


    ' Same teardown as LoadsDefine: the new mapping is stored and every reference is cleared.
    If (TheFilter.NoFilter Or ((TheSendOptions.Selection = clSendOptions.SelectionEnum.EntireProject))) Then
      TheLoadCaseElemRUIDs = TheLoadCaseNewElemRUIDs
      TheLoadCombinationElemRUIDs = TheLoadCombinationNewElemRUIDs
      ProjectInfo.StoreRobotLoadElemRUIDs()
      TheLoadCaseNewElemRUIDs = Nothing
      TheLoadCombinationNewElemRUIDs = Nothing
      TheLoadCaseOldElemRUIDs = Nothing
      TheLoadCombinationOldElemRUIDs = Nothing
      TheLoadCaseElemRUIDs = Nothing
      TheLoadCombinationElemRUIDs = Nothing
    End If

  End Sub

  ''' <summary>
  ''' Ids of every load, case, combination and nature element; DeleteRSTLoadData deletes exactly
  ''' this set.
  ''' </summary>
  Public Function GetAllLoadElementIds() As IList(Of ElementId)
    Dim CategoryTypes As List(Of Type) = New List(Of Type)()
    CategoryTypes.Add(GetType(LoadBase))
    CategoryTypes.Add(GetType(LoadCase))
    CategoryTypes.Add(GetType(LoadCombination))
    CategoryTypes.Add(GetType(LoadNature))
    Return GetAllElementIds(RevitUtl.TheRevitDocument, CategoryTypes)
  End Function

  ''' <summary>
  ''' Cases and combinations only, the set that is searched by name when combinations are built.
  ''' </summary>
  Public Function GetLoadCaseElementIds() As IList(Of ElementId)
    Dim CategoryTypes As List(Of Type) = New List(Of Type)()
    CategoryTypes.Add(GetType(LoadCase))
    CategoryTypes.Add(GetType(LoadCombination))
    Return GetAllElementIds(RevitUtl.TheRevitDocument, CategoryTypes)
  End Function

  Public Function GetAllLoadElements() As IList(Of Element)
    Dim CategoryTypes As List(Of Type) = New List(Of Type)()
    CategoryTypes.Add(GetType(LoadBase))
    CategoryTypes.Add(GetType(LoadCase))
    CategoryTypes.Add(GetType(LoadCombination))
    CategoryTypes.Add(GetType(LoadNature))
    Return GetAllElements(RevitUtl.TheRevitDocument, CategoryTypes)
  End Function

  Public Function GetLoadCaseElements() As IList(Of Element)
    Dim CategoryTypes As List(Of Type) = New List(Of Type)()
    CategoryTypes.Add(GetType(LoadCase))
    CategoryTypes.Add(GetType(LoadCombination))
    Return GetAllElements(RevitUtl.TheRevitDocument, CategoryTypes)
  End Function

  ''' <summary>
  ''' Returns the first element whose name equals caseName, or Nothing. Under Option Compare Text
  ''' the match ignores case.
  ''' </summary>
  Public Function FindLoadObjectByName(ByVal caseName As String, ByVal LoadCaseElements As IList(Of Element)) As Element
    For Each loadObject As Element In LoadCaseElements
      If loadObject.Name = caseName Then Return loadObject
    Next
    Return Nothing
  End Function

#End Region

#Region "Private routines for Sync"
  Private Sub DeleteRSTLoadData()
    ' The set includes load natures, so LoadsDefineLoadCasesFromRSA has to create them again.
    Dim allElementIds As IList(Of ElementId) = GetAllLoadElementIds()
    'DELETES EVERY ELEMENT IN THE LIST WITHOUT PROMPTING DIALOG
    RevitUtl.TheRevitDocument.Delete(allElementIds)
  End Sub

  ''' <summary>
  ''' Creates Revit cases for simple Robot cases that are not yet mapped. Each gets a load nature
  ''' named from the Robot nature name, a name from the Robot case (or its number when blank) and a
  ''' category from its nature. New cases are appended with LoadsAdd and their Robot unique id is
  ''' recorded; mapped cases are only looked up. Progress advances once per Robot case of any type.
  ''' </summary>
  Private Sub LoadsDefineLoadCasesFromRSA(ByVal CaseColl As IRobotCaseCollection,
              ByVal mapLoadCaseRuids2Id As Dictionary(Of Integer, ElementId),
              ByRef OtherUpdate As Boolean)


    Dim totalSteps As Integer = CaseColl.Count
    If totalSteps > 0 Then
      Progress.SetProgressStage(My.Resources.R2R_ProgUpdateLoadCases, 0, True)
    End If
    Progress.ProgressSteps = totalSteps

    Dim LoadCase As LoadCase
    For i As Integer = 1 To totalSteps
      Dim myCase As IRobotCase = DirectCast(CaseColl.Get(i), IRobotCase)

      If myCase.Type = IRobotCaseType.I_CT_SIMPLE Then
        Dim mySCase As RobotSimpleCase = CType(myCase, RobotSimpleCase)

        If mapLoadCaseRuids2Id.ContainsKey(mySCase.UniqueId) <> True Then
          Dim caseName As String = NatureName2RST(mySCase.NatureName)
          ' A blank nature name falls back to "Live".
          If (Trim(caseName) = "") Then
            caseName = "Live"
          End If
          Dim LoadNature As LoadNature = Nothing
          ' When creating the nature throws, the existing nature with the same name, compared
          ' ignoring case, is reused.
          Try
            LoadNature = LoadNature.Create(RevitUtl.TheRevitDocument, caseName)
          Catch ex As Exception
            Dim lst As System.Collections.Generic.IList(Of Element) = (New FilteredElementCollector(RevitUtl.TheRevitDocument)).OfClass(GetType(LoadNature)).ToList()
            For Each item As LoadNature In lst
              If item.Name = caseName Then
                LoadNature = item
                Exit For
              End If
            Next item
          End Try
          Dim robotCaseName As String = myCase.Name
          If (Trim(robotCaseName) = "") Then
            ' An unnamed Robot case with number 7 becomes the Revit case "7".
            robotCaseName = myCase.Number.ToString()
          End If
          LoadCase = LoadCase.Create(RevitUtl.TheRevitDocument, robotCaseName, LoadNature.Id, GetCategory4LoadCaseNature(myCase.Nature))
          If (LoadCase IsNot Nothing) Then
            LoadsAdd(LoadCase)        'For Delete
            If TheLoadCaseNewElemRUIDs IsNot Nothing Then
              TheLoadCaseNewElemRUIDs.Add(LoadCase, CInt(CObj(myCase).UniqueId))
            End If
            ' Tells the caller the document was changed.
            OtherUpdate = True
          End If
        Else
          LoadCase = DirectCast(RevitUtl.TheRevitDocument.GetElement(mapLoadCaseRuids2Id(mySCase.UniqueId)), LoadCase)
        End If
      End If

      Progress.ProgressStep()
    Next

    Progress.ProgressSteps = 0
  End Sub

  ''' <summary>
  ''' Creates Revit combinations from Robot ones. Plain combinations not yet mapped are built from
  ''' their factor manager. Code combinations are not checked against the map: the first one met
  ''' removes previously imported suffixed combinations, when there were any, and then each is
  ''' processed. A code combination with flag 3 becomes one Revit combination per component,
  ''' gathered in listLCombinations. The next code combination with another flag turns that list
  ''' into an envelope and ends the group.
  ''' </summary>
  Private Sub LoadsDefineCombinationsFromRSA(ByVal CaseColl As IRobotCaseCollection,
             ByVal mapLoadCombinationRuids2Id As Dictionary(Of Integer, ElementId),
             ByVal isLoadsRedefinition As Boolean,
             ByVal isRobotCodeCombination As Boolean,
             ByRef OtherUpdate As Boolean)


    Dim totalSteps As Integer = CaseColl.Count
    If totalSteps > 0 Then
      Progress.SetProgressStage(My.Resources.R2R_ProgUpdateLoadCombinations, 0, True)
    End If
    Progress.ProgressSteps = totalSteps


    Dim myCase As IRobotCase
    Dim iInner As Integer
    Dim myCodeCmb As RobotCodeCombination = Nothing
    Dim myCmb As LoadCombination = Nothing
    Dim listLCases As New List(Of LoadCase)
    Dim listLCombinations As New List(Of LoadCombination)

    For iMain As Integer = 1 To totalSteps

      myCase = CType(CaseColl.Get(iMain), IRobotCase)

      If myCase.Type = IRobotCaseType.I_CT_COMBINATION Then
        Dim myCaseComb As RobotCaseCombination = CType(myCase, RobotCaseCombination)
        If Not mapLoadCombinationRuids2Id.ContainsKey(myCaseComb.UniqueId) Then
          Dim CaseFactorsCmb As RobotCaseFactorMngr = myCaseComb.CaseFactors
          LoadsDefineCombinationFromRSA(myCaseComb.Name, myCaseComb.UniqueId, CaseFactorsCmb, myCaseComb.CombinationType, OtherUpdate)
        End If
      ElseIf myCase.Type = IRobotCaseType.I_CT_CODE_COMBINATION Then
        If isRobotCodeCombination Then
          RemoveRobotCodeCombinations()
          ' Clears only this call's ByVal copy, so removal happens once per pass; from here on
          ' every code combination is processed.
          isRobotCodeCombination = False
        End If

        'On load redefinition define always Robot Code Combinations 
        If (isLoadsRedefinition Or (Not isRobotCodeCombination)) Then
          Dim myCodeComb As RobotCodeCombination = CType(myCase, RobotCodeCombination)
          Dim flagCmb As IRobotCodeCmbFlag = myCodeComb.Flag
          Dim cmbName As String = ""
          If flagCmb = 3 Then
            myCodeCmb = myCodeComb
            listLCases.Clear()
            listLCombinations.Clear()

            Dim iteratorCodeCmb As RobotCodeCmbComponent
            ' Names get a component index when there is more than one: "ULS" with three components
            ' gives "ULS/1 [RobotCodeCombination]" through "ULS/3 [RobotCodeCombination]". Trim
            ' drops the leading space that Str adds.
            For iInner = 1 To myCodeComb.Components.Count
              iteratorCodeCmb = myCodeComb.Components.Get(iInner)
              If myCodeComb.Components.Count = 1 Then
                cmbName = myCodeComb.Name
              Else
                cmbName = myCodeComb.Name + "/" + Trim(Str(iInner))
              End If
              If RSA_CODE_COMBINATION_SUFFIX <> "" Then
                ' The suffix follows a space, so the names end with RSA_CODE_COMBINATION_SUFFIX
                ' and are recognized by the EndsWith checks on later passes.
                cmbName = cmbName + " [RobotCodeCombination]"
              End If
              ' The component object is passed where a factor manager is expected;
              ' LoadsDefineCombinationFromRSA reaches its Count and Get members late-bound.
              myCmb = LoadsDefineCombinationFromRSA(cmbName, myCodeComb.UniqueId, iteratorCodeCmb, myCodeComb.CombinationType, OtherUpdate)
              If (myCmb IsNot Nothing) Then listLCombinations.Add(myCmb)

            Next
          Else
            ' Runs only when a flag-3 group is pending; a code combination with another flag and
            ' no pending group is skipped.
            If myCodeCmb IsNot Nothing Then
              ' A trailing + or - is replaced by "+/-", so "ULS+" gives "ULS+/-
              ' [RobotCodeCombination]".
              If (myCodeComb.Name.EndsWith("+")) Or (myCodeComb.Name.EndsWith("-")) Then
                cmbName = Left(myCodeComb.Name, myCodeComb.Name.Length - 1) + "+/- [RobotCodeCombination]"
              Else
                cmbName = myCodeComb.Name + " [RobotCodeCombination]"
              End If
              ' Define the envelope in RST
              LoadsDefineCombinationEnvelopeFromRSA(cmbName, myCodeComb.UniqueId, listLCases, listLCombinations, myCodeComb.CombinationType, OtherUpdate)
              ' Ends the group, so a later envelope needs a new flag-3 combination.
              myCodeCmb = Nothing
            End If
          End If
        End If
      End If

      Progress.ProgressStep()
    Next

    Progress.ProgressSteps = 0
  End Sub

  ''' <summary>
  ''' Builds one Revit combination from a Robot factor list. The list is accessed late-bound, so
  ''' either a factor manager or a code combination component works. Each factor's Robot case number
  ''' gives a Robot name, which is matched by name to a Revit case or combination; unmatched factors
  ''' are dropped. The type is always Combination, and Nothing is returned when there are no
  ''' factors.
  ''' </summary>
  Private Function LoadsDefineCombinationFromRSA(ByVal combinationName As String,
                                                 ByVal combinationRuid As Integer,
                                                 ByVal CaseFactorsObject As Object,
                                                 ByVal combinationType As RobotOM.IRobotCombinationType,
                                                 ByRef OtherUpdate As Boolean) As LoadCombination

    Dim mySubElement As Element = Nothing
    Dim myLoadCase As LoadCase = Nothing
    Dim newLoadCombination As LoadCombination = Nothing
    Dim sType As Integer = CInt(LoadCombinationType.Combination)
    Dim sState As Integer = 0
    Dim loadUsages As New List(Of ElementId)

    Dim myLoadComponent As LoadComponent
    Dim myLoadCaseId As ElementId


    Dim caseNumber As Integer
    Dim factorsCount As Integer = CaseFactorsObject.Count '"Count" property of collection of combination components, i.e, Load Cases with factors
    Dim loadComponents As New List(Of LoadComponent)
    Dim loadCaseOrCombinationName As String

    If factorsCount > 0 Then
      ' Fetched on each call, so combinations created by earlier calls in the same pass are found
      ' as components.
      Dim loadCaseElements As IList(Of Element) = GetLoadCaseElements()

      Dim sumCase1 As Integer = 0
      Dim sumCase2 As Integer = 0
      ' Factor lists are 1-based.
      For iLoop As Integer = 1 To factorsCount
        caseNumber = CaseFactorsObject.Get(iLoop).CaseNumber
        loadCaseOrCombinationName = m_CasServ.[Get](caseNumber).Name
        mySubElement = FindLoadObjectByName(loadCaseOrCombinationName, loadCaseElements)
        If mySubElement IsNot Nothing Then
          If (TypeOf mySubElement Is LoadCase) Then
            myLoadCase = DirectCast(mySubElement, LoadCase)
            myLoadCaseId = myLoadCase.Id
            myLoadComponent = New LoadComponent(myLoadCaseId, CDbl(CaseFactorsObject.Get(iLoop).Factor))
            loadComponents.Add(myLoadComponent)
            sumCase1 = sumCase1 + 1
          ElseIf TypeOf mySubElement Is LoadCombination Then
            newLoadCombination = CType(mySubElement, LoadCombination)
            myLoadCaseId = newLoadCombination.Id
            myLoadComponent = New LoadComponent(myLoadCaseId, CDbl(CaseFactorsObject.Get(iLoop).Factor))
            loadComponents.Add(myLoadComponent)
            sumCase2 = sumCase2 + 1
          End If
        End If
      Next iLoop
      '*****************************************************************************************

      If (combinationType = IRobotCombinationType.I_CBT_SLS Or combinationType = 4 Or combinationType = 5 Or combinationType = 6) Then
        ' Serviceability for serviceability and combination types 4, 5 and 6, and Ultimate for
        ' everything else, cast to LoadCombinationState.
        sState = CInt(LoadCombinationState.Serviceability)
      Else
        sState = CInt(LoadCombinationState.Ultimate)
      End If
      newLoadCombination = LoadCombination.Create(RevitUtl.TheRevitDocument, combinationName, CType(sType, LoadCombinationType), CType(sState, LoadCombinationState))
      newLoadCombination.SetComponents(loadComponents)
      newLoadCombination.SetUsageIds(loadUsages)

      If (newLoadCombination IsNot Nothing) Then
        ' Appends the new combination to vLoadElemId, the list that BuildExistingRuidsMap and
        ' RemoveRobotCodeCombinations walk.
        LoadsAdd(newLoadCombination)  'For Delete
        If TheLoadCombinationNewElemRUIDs IsNot Nothing Then
          TheLoadCombinationNewElemRUIDs.Add(newLoadCombination, combinationRuid)
        End If
        OtherUpdate = True
      End If
    End If

    Return newLoadCombination

  End Function

  ''' <summary>
  ''' Builds an envelope combination containing every given case and combination at factor 1.0. Its
  ''' state follows the same rule as plain combinations, and Nothing is returned when both lists are
  ''' empty.
  ''' </summary>
  Private Function LoadsDefineCombinationEnvelopeFromRSA(ByVal combinationName As String,
                                                         ByVal combinationRuid As Integer,
                                                         ByVal cases As List(Of LoadCase),
                                                         ByVal combinations As List(Of LoadCombination),
                                                         ByVal combinationType As RobotOM.IRobotCombinationType,
                                                  ByRef OtherUpdate As Boolean) As LoadCombination


    Dim newLoadCombination As LoadCombination = Nothing
    Dim laodCmbType As Integer = CInt(LoadCombinationType.Envelope)
    Dim loadCmbState As Integer = CInt(LoadCombinationState.Serviceability)
    Dim loadUsages As New List(Of ElementId)

    Dim totalElems As Integer = cases.Count + combinations.Count

    If totalElems <= 0 Then
      Return Nothing
    End If

    Dim loadComponents As IList(Of LoadComponent) = New List(Of LoadComponent)

    Dim myLoadComponent As LoadComponent
    For Each rstCase As LoadCase In cases
      myLoadComponent = New LoadComponent(rstCase.Id, 1.0)
      loadComponents.Add(myLoadComponent)
    Next

    For Each rstCombination As LoadCombination In combinations
      myLoadComponent = New LoadComponent(rstCombination.Id, 1.0)
      loadComponents.Add(myLoadComponent)
    Next

    '******************************************************************************************
    'END CREATE THE COMPONENTS
    '******************************************************************************************

    If (combinationType = IRobotCombinationType.I_CBT_SLS Or combinationType = 4 Or combinationType = 5 Or combinationType = 6) Then
      loadCmbState = CInt(LoadCombinationState.Serviceability)
    Else
      loadCmbState = CInt(LoadCombinationState.Ultimate)
    End If

    newLoadCombination = LoadCombination.Create(RevitUtl.TheRevitDocument, combinationName, CType(laodCmbType, LoadCombinationType), CType(loadCmbState, LoadCombinationState))

    newLoadCombination.SetComponents(CType(loadComponents, System.Collections.Generic.IList(Of Autodesk.Revit.DB.Structure.LoadComponent)))
    newLoadCombination.SetUsageIds(loadUsages)

    If (newLoadCombination IsNot Nothing) Then
      LoadsAdd(newLoadCombination)  'For Delete Revit and BBXML
      If TheLoadCombinationNewElemRUIDs IsNot Nothing Then
        TheLoadCombinationNewElemRUIDs.Add(newLoadCombination, combinationRuid)
      End If
      OtherUpdate = True
    End If

    Return newLoadCombination
  End Function


  Private Sub LoadsDefineLoadsFromRSA(ByVal CaseColl As IRobotCaseCollection)

    ' A horizontal sketch plane through the origin, kept in LoadsSketchPlane.
    Dim oplane As Plane = Plane.CreateByNormalAndOrigin(New XYZ(0.0, 0.0, 1.0), New XYZ(0.0, 0.0, 0.0))
    LoadsSketchPlane = SketchPlane.Create(RevitUtl.TheRevitDocument, oplane)

    Dim loadCaseElements As IList(Of Element) = GetLoadCaseElements()

    For i As Integer = 1 To CaseColl.Count
      Dim myRobotCase As IRobotCase = TryCast(CaseColl.Get(i), IRobotCase)
      If myRobotCase Is Nothing Then Continue For
      Dim myCase As Element = FindLoadObjectByName(myRobotCase.Name, loadCaseElements)
      If myCase IsNot Nothing Then
        Dim mySimpleCase As IRobotSimpleCase
        ' Matched combinations are skipped; only simple cases carry load records.
        If myRobotCase.Type <> IRobotCaseType.I_CT_SIMPLE Then Continue For
        mySimpleCase = CType(myRobotCase, RobotSimpleCase)
        m_CurrentCase = CType(myCase, LoadCase)
        Dim LoadCRecord As RobotLoadRecordMngr = CType(mySimpleCase, RobotSimpleCase).Records
        For ii As Integer = 1 To LoadCRecord.Count
          'To evaluate load records added in RM by Merge Linked Project or Command File
          Dim isAutoGeneratedRecord As Boolean = False
          Dim loadRec As IRobotLoadRecord = Nothing
          Try
            loadRec = LoadCRecord.Get(ii)
            Dim loadRecordCommon As IRobotLoadRecordCommon = TryCast(loadRec, IRobotLoadRecordCommon)
            isAutoGeneratedRecord = loadRecordCommon.IsAutoGenerated
          Catch ex As Exception

          End Try

          If isAutoGeneratedRecord Then
            Continue For
          End If

          Dim rec As RobotLoadRecord = TryCast(loadRec, RobotLoadRecord)
          If rec IsNot Nothing Then

            If (rec.Type = IRobotLoadRecordType.I_LRT_BAR_FORCE_CONCENTRATED) Then
              AddPointLoadsFromRSAConcentratedLoad(rec)
            ElseIf (rec.Type = IRobotLoadRecordType.I_LRT_BAR_MOMENT_DISTRIBUTED) Then
              AddLineLoadsFromRSABars(rec)
            ElseIf (rec.Type = IRobotLoadRecordType.I_LRT_BAR_TRAPEZOIDALE) Then
              AddLineLoadsFromRSABars(rec)
            ElseIf (rec.Type = IRobotLoadRecordType.I_LRT_BAR_UNIFORM) Then
              AddLineLoadsFromRSABars(rec)
            ElseIf (rec.Type = IRobotLoadRecordType.I_LRT_NODE_FORCE) Then
              AddPointLoadsFromRSANodes(rec)
            ElseIf (rec.Type = 23) Then
              ' Numeric record type 23: position from slots 11 to 13, force from slots 0 to 2 and
              ' moment from slots 3 to 5, the same layout AddPointAuxLoad writes.
              AddPointLoad(rec.GetValue(11), rec.GetValue(12), rec.GetValue(13), rec.GetValue(0), rec.GetValue(1), rec.GetValue(2), rec.GetValue(3), rec.GetValue(4), rec.GetValue(5))
            ElseIf (rec.Type = 26) Then
              AddAreaLoadsFromRSAPanels(rec)
            End If
          Else
            Dim rec2 As RobotLoadRecordInContour = TryCast(loadRec, RobotLoadRecordInContour)
            If rec2 IsNot Nothing Then
              AddAreaInContourLoadsFromRSAPanels(rec2)
            Else
              Dim rec3 As RobotLoadRecordLinear3D = TryCast(loadRec, RobotLoadRecordLinear3D)
              If rec3 IsNot Nothing Then
                AddLinearLoadFromRSA(rec3)
              End If
            End If
          End If
        Next ii


      End If
    Next i

  End Sub

  ''' <summary>
  ''' Assigns m_CurrentCase to the load through the parameter with that built-in id. On Error Resume
  ''' Next skips any failure in the lookup or assignment.
  ''' </summary>
  Private Sub SetCurrentLoadCase(ByVal load As LoadBase)
    On Error Resume Next
    Dim param As Parameter = Nothing
    param = load.Parameter(CType(-1015000, BuiltInParameter))
    param.[Set](m_CurrentCase.Id)
  End Sub

  ''' <summary>
  ''' Converts a Robot point to Revit coordinates and scales the values back: forces are divided by
  ''' FEET2METERS and moments by its square, undoing the send scaling (3.048 returns to 10). When
  ''' both vectors are zero there is nothing to create, and the function returns the Boolean default
  ''' False unless the creation branch returns.
  ''' </summary>
  Private Function AddPointLoad(ByVal XRSA As Double,
                                ByVal YRSA As Double,
                                ByVal ZRSA As Double,
                                 ByVal FX As Double,
                                 ByVal FY As Double,
                                 ByVal FZ As Double,
                                 ByVal MX As Double,
                                 ByVal MY As Double,
                                 ByVal MZ As Double) As Boolean

    Dim ressul As Boolean = False

    Dim xt As Double   'Real point (LCS)
    Dim yt As Double   'Real point (LCS)
    Dim zt As Double   'Real point (LCS)


    clTransform.Instance.PointRSA2RST(XRSA, YRSA, ZRSA, xt, yt, zt)


    Dim vp As XYZ = New XYZ(xt, yt, zt)

    Dim vf As XYZ = New XYZ((FX / FEET2METERS), (FY / FEET2METERS), (FZ / FEET2METERS)) 'TO FEET
    Dim vm As XYZ = New XYZ((MX / (FEET2METERS * FEET2METERS)), (MY / (FEET2METERS * FEET2METERS)), (MZ / (FEET2METERS * FEET2METERS))) 'TO FEET
    If (vf.GetLength + vm.GetLength > 0) Then

      Dim myPointLoad As LoadBase = Nothing
      If myPointLoad IsNot Nothing Then
        SetCurrentLoadCase(myPointLoad)
        ressul = True
        LoadsAdd(myPointLoad)  'For Delete
        Return ressul

      End If

    End If


  End Function

  Private Function AddHostedUniformLineLoad(ByVal host As Element,
                                 ByVal FX As Double,
                                 ByVal FY As Double,
                                 ByVal FZ As Double,
                                 ByVal MX As Double,
                                 ByVal MY As Double,
                                 ByVal MZ As Double,
                                 ByVal projected As Boolean,
                                 ByVal local As Boolean) As Boolean

    Dim ressul As Boolean = False

    Dim vf As XYZ = New XYZ((FX / KG2N), (FY / KG2N), (FZ / KG2N)) 'TO FEET
    Dim vm As XYZ = New XYZ((MX / (FEET2METERS * FEET2METERS)), (MY / (FEET2METERS * FEET2METERS)), (MZ / (FEET2METERS * FEET2METERS))) 'TO FEET

    If (vf.GetLength + vm.GetLength > 0) Then

    End If

    Return ressul

  End Function

  Private Function AddHostedLineLoad(ByVal host As Element, _
                                   ByVal FX1 As Double, _
                                   ByVal FY1 As Double, _
                                   ByVal FZ1 As Double, _
                                    ByVal FX2 As Double, _
                                    ByVal FY2 As Double, _
                                    ByVal FZ2 As Double, _
                                   ByVal MX1 As Double, _
                                   ByVal MY1 As Double, _
                                   ByVal MZ1 As Double,
                                    ByVal MX2 As Double, _
                                    ByVal MY2 As Double, _
                                    ByVal MZ2 As Double, _
                                  ByVal projected As Boolean, _
                                  ByVal local As Boolean) As Boolean


    Dim ressul As Boolean = False


    Dim vf1 As XYZ = New XYZ((FX1 / KG2N), (FY1 / KG2N), (FZ1 / KG2N)) 'TO FEET
    Dim vf2 As XYZ = New XYZ((FX2 / KG2N), (FY2 / KG2N), (FZ2 / KG2N)) 'TO FEET
    Dim vm1 As XYZ = New XYZ((MX1 / (FEET2METERS)), (MY1 / (FEET2METERS)), (MZ1 / (FEET2METERS))) 'TO FEET
    Dim vm2 As XYZ = New XYZ((MX2 / (FEET2METERS)), (MY2 / (FEET2METERS)), (MZ2 / (FEET2METERS))) 'TO FEET

    If (vf1.GetLength + vm1.GetLength + vf2.GetLength + vm2.GetLength > 0) Then

      Dim pts As List(Of XYZ) = New List(Of XYZ)()
      pts.Add(vf1)
      pts.Add(vf2)

      Dim mpts As List(Of XYZ) = New List(Of XYZ)()
      mpts.Add(vm1)
      mpts.Add(vm2)

    End If

    Return ressul

  End Function

  ''' <summary>
  ''' Component-wise match within a local 1e-6 that hides the module's ABS_EPS, so (0,0,0) and
  ''' (0,0,5e-7) count as equal.
  ''' </summary>
  Private Function AreXYZEqual(ByVal xyz1 As XYZ, ByVal xyz2 As XYZ) As Boolean
    Dim ResultCheck As Boolean
    Dim ABS_EPS As Double = 0.000001
    If (Math.Abs(xyz1.X - xyz2.X) > ABS_EPS) Or (Math.Abs(xyz1.Y - xyz2.Y) > ABS_EPS) Or (Math.Abs(xyz1.Z - xyz2.Z) > ABS_EPS) Then
      ResultCheck = False
    Else
      ResultCheck = True
    End If
    Return ResultCheck
  End Function

  ''' <summary>
  ''' Converts Robot end values for a line load: forces are divided by KG2N, which leaves them
  ''' unchanged, and moments by FEET2METERS.
  ''' </summary>
  Private Function AddLineLoad(ByVal X1 As Double, _
                               ByVal Y1 As Double, _
                               ByVal Z1 As Double, _
                               ByVal X2 As Double, _
                               ByVal Y2 As Double, _
                               ByVal Z2 As Double, _
                               ByVal FX1 As Double, _
                               ByVal FY1 As Double, _
                               ByVal FZ1 As Double, _
                               ByVal FX2 As Double, _
                               ByVal FY2 As Double, _
                               ByVal FZ2 As Double, _
                               ByVal MX1 As Double, _
                               ByVal MY1 As Double, _
                               ByVal MZ1 As Double, _
                               ByVal MX2 As Double, _
                               ByVal MY2 As Double, _
                               ByVal MZ2 As Double, _
                               ByVal projected As Boolean) As Boolean

    Dim ressul As Boolean = False

    Dim p1 As XYZ = New XYZ(X1, Y1, Z1)
    clTransform.Instance.PointRSA2RST(p1)
    Dim p2 As XYZ = New XYZ(X2, Y2, Z2)

    clTransform.Instance.PointRSA2RST(p2)


    Dim vf1 As XYZ = New XYZ((FX1 / KG2N), (FY1 / KG2N), (FZ1 / KG2N)) 'TO FEET
    Dim vf2 As XYZ = New XYZ((FX2 / KG2N), (FY2 / KG2N), (FZ2 / KG2N)) 'TO FEET
    Dim vm1 As XYZ = New XYZ((MX1 / (FEET2METERS)), (MY1 / (FEET2METERS)), (MZ1 / (FEET2METERS))) 'TO FEET
    Dim vm2 As XYZ = New XYZ((MX2 / (FEET2METERS)), (MY2 / (FEET2METERS)), (MZ2 / (FEET2METERS))) 'TO FEET

    If (vf1.GetLength + vm1.GetLength + vf2.GetLength + vm2.GetLength > 0) Then

      Dim myLineLoad As LineLoad = Nothing
      If myLineLoad IsNot Nothing Then
        CType(myLineLoad, LoadBase).IsReaction = False
        myLineLoad.IsProjected = projected
        ' Second end vectors are written only when the ends differ, so a uniform load keeps a
        ' single force and moment.
        If Not (AreXYZEqual(vf1, vf2) And AreXYZEqual(vm1, vm2)) Then
          myLineLoad.ForceVector2 = vf2
          myLineLoad.MomentVector2 = vm2
        End If
        SetCurrentLoadCase(myLineLoad)
        ressul = True

        LoadsAdd(myLineLoad)  'For Delete
        Return ressul

      End If

    End If

  End Function

  Private Function AddHostedAreaLoad(ByVal host As Element, _
                                  ByVal FX As Double, _
                                  ByVal FY As Double, _
                                  ByVal FZ As Double) As Boolean


    Dim ressul As Boolean = False

    Dim vf As XYZ = New XYZ((FX / 3.280839895013123), (FY / 3.280839895013123), (FZ / 3.280839895013123)) 'TO FEET


    Return ressul

  End Function

  ''' <summary>
  ''' Builds one closed loop of straight lines through the points, with the last line joining back
  ''' to the first, so four corner points make four lines. The area load uses the registered
  ''' LoadsAreaLoadType and is assigned to m_CurrentCase.
  ''' </summary>
  Private Function AddInContourAreaLoad(ByVal points As IList(Of XYZ),
                ByVal FX As Double,
                ByVal FY As Double,
                ByVal FZ As Double) As Boolean

    Dim ressul As Boolean = False

    Dim vf As XYZ = New XYZ((FX / 3.280839895013123), (FY / 3.280839895013123), (FZ / 3.280839895013123)) 'TO FEET

    If (vf.GetLength() > 0) Then
      Dim curveLoops As IList(Of CurveLoop) = New List(Of CurveLoop)()
      Dim oLoop As New CurveLoop
      For iPoint As Integer = 0 To points.Count - 1
        Dim oLine As Line = Nothing
        If (iPoint < points.Count - 1) Then
          oLine = Line.CreateBound(points(iPoint), points(iPoint + 1))
        Else
          oLine = Line.CreateBound(points(iPoint), points(0))
        End If
        oLoop.Append(oLine)
      Next
      curveLoops.Add(oLoop)

      Dim myAreaLoad As AreaLoad = AreaLoad.Create(RevitUtl.TheRevitDocument, curveLoops, vf, LoadsAreaLoadType)
      If myAreaLoad IsNot Nothing Then
        SetCurrentLoadCase(myAreaLoad)
        ressul = True
        LoadsAdd(myAreaLoad)  'For Delete
        Return ressul

      End If

    End If

  End Function

  ''' <summary>
  ''' Puts the same force and moment on every node in the record's selection. Returns True only when
  ''' the selection has at least one node and every AddPointLoad call succeeded.
  ''' </summary>
  Private Function AddPointLoadsFromRSANodes(ByVal LCaseRecord As RobotLoadRecord) As Boolean

    Dim ressul As Boolean = False

    Dim mycmd As IRobotCollection = m_NodServ.GetMany(LCaseRecord.Objects)
    Dim mynode As RobotNode
    Dim ix As Integer


    For ix = 1 To mycmd.Count

      If (ix = 1) Then
        ressul = True
      End If

      mynode = CType(mycmd.Get(ix), RobotNode)

      If (Not AddPointLoad(mynode.X, mynode.Y, mynode.Z, LCaseRecord.GetValue(0), _
               LCaseRecord.GetValue(1), LCaseRecord.GetValue(2), LCaseRecord.GetValue(3), _
               LCaseRecord.GetValue(4), LCaseRecord.GetValue(5))) Then

        ressul = False

      End If

    Next

    Return ressul

  End Function

  ''' <summary>
  ''' Places one point load per bar in the selection, positioned by slot 6. When slot 13 is
  ''' non-zero, slot 6 is used directly as the fraction from the start node. Otherwise it is divided
  ''' by the bar length, so 2.5 on a bar of length 10 gives 0.25, a quarter of the way along.
  ''' </summary>
  Private Function AddPointLoadsFromRSAConcentratedLoad(ByVal LCaseRecord As RobotLoadRecord) As Boolean
    Dim ressul As Boolean = False

    Dim mycmd As IRobotCollection = m_BarServ.GetMany(LCaseRecord.Objects)
    Dim mybar As RobotBar
    Dim ix As Integer
    Dim itmax As Integer
    itmax = mycmd.Count
    Dim val6 As Double = LCaseRecord.GetValue(6)
    Dim absoluteLocation As Boolean = False
    If LCaseRecord.GetValue(13) <> 0 Then absoluteLocation = True
    Dim isLocalCoordinateSys As Boolean = False
    If LCaseRecord.GetValue(11) <> 0 Then isLocalCoordinateSys = True



    For ix = 1 To itmax

      If (ix = 1) Then
        ressul = True
      End If

      mybar = CType(mycmd.Get(ix), RobotBar)
      Dim firstNode As RobotNode = CType(m_NodServ.Get(mybar.Start.Node), RobotNode)
      Dim lastNode As RobotNode = CType(m_NodServ.Get(mybar.End.Node), RobotNode)

      Dim positionStart As New XYZ(firstNode.X, firstNode.Y, firstNode.Z)
      Dim positionEnd As New XYZ(lastNode.X, lastNode.Y, lastNode.Z)

      Dim val6Rev2Rsa As Double = val6
      If (Not absoluteLocation) Then
        Dim barLenght As Double = (positionEnd - positionStart).GetLength
        val6Rev2Rsa = val6 / barLenght
      End If

      Dim newX As Double = positionStart.X + val6Rev2Rsa * (positionEnd.X - positionStart.X)
      Dim newY As Double = positionStart.Y + val6Rev2Rsa * (positionEnd.Y - positionStart.Y)
      Dim newZ As Double = positionStart.Z + val6Rev2Rsa * (positionEnd.Z - positionStart.Z)

      If Not AddPointLoad(newX, newY, newZ, LCaseRecord.GetValue(0), LCaseRecord.GetValue(1), LCaseRecord.GetValue(2), LCaseRecord.GetValue(3), _
               LCaseRecord.GetValue(4), LCaseRecord.GetValue(5)) Then
        ressul = False
      End If

    Next

    Return ressul

  End Function

  ''' <summary>
  ''' Reads end values whose slots depend on the record type: slots 0 to 2 for uniform and
  ''' distributed-moment records, slots 3 to 5 for trapezoidal ones. Any other type returns False.
  ''' Each bar's Robot unique id is mapped to a Revit element through TheMapping, and the result is
  ''' True whenever the selection has at least one bar.
  ''' </summary>
  Private Function AddLineLoadsFromRSABars(ByVal LCaseRecord As RobotLoadRecord) As Boolean
    Dim ressul As Boolean = False

    Dim myLoadCmd As IRobotCollection = m_BarServ.GetMany(LCaseRecord.Objects)
    '***************************************************************************************************

    Dim myBar As RobotBar
    Dim ix As Integer
    Dim itmax As Integer
    itmax = myLoadCmd.Count
    Dim loadPositive As Boolean = True

    Dim testOffs As Boolean = True
    Dim testOffEnd As Boolean = True

    If Not LCaseRecord.GetValue(12) = 0 Then
    End If

    If Not LCaseRecord.GetValue(11) = 0 Then
    End If

    '***************************************************************************************************

    Dim valueST2RevitOr1 As Double
    Dim valueEND2RevitOr1 As Double
    Dim valueST2RevitOr2 As Double
    Dim valueEND2RevitOr2 As Double
    If (LCaseRecord.Type = RobotOM.IRobotLoadRecordType.I_LRT_BAR_UNIFORM) Then
      valueST2RevitOr1 = LCaseRecord.GetValue(0)
      valueEND2RevitOr1 = LCaseRecord.GetValue(1)
      valueEND2RevitOr2 = LCaseRecord.GetValue(2)
    ElseIf (LCaseRecord.Type = RobotOM.IRobotLoadRecordType.I_LRT_BAR_MOMENT_DISTRIBUTED) Then
      valueST2RevitOr1 = LCaseRecord.GetValue(0)
      valueEND2RevitOr1 = LCaseRecord.GetValue(1)
      valueEND2RevitOr2 = LCaseRecord.GetValue(2)
    ElseIf (LCaseRecord.Type = RobotOM.IRobotLoadRecordType.I_LRT_BAR_TRAPEZOIDALE) Then
      valueST2RevitOr1 = LCaseRecord.GetValue(3)
      valueEND2RevitOr1 = LCaseRecord.GetValue(4)
      valueEND2RevitOr2 = LCaseRecord.GetValue(5)
      loadPositive = False
    Else
      Return ressul
    End If


    ' Errors inside the loop are skipped, and the next bar is processed.
    On Error Resume Next
    For ix = 1 To itmax

      If (ix = 1) Then
        ressul = True
      End If

      myBar = CType(myLoadCmd.Get(ix), RobotBar)
      Dim elementIdValue As Int64 = TheMapping.RMId2RSId(myBar.UniqueId)
      Dim idx As ElementId = New ElementId(elementIdValue)
      Dim elementToApplyLoad As Element = RevitUtl.TheRevitDocument.GetElement(idx)

      If loadPositive Then
        If Not elementToApplyLoad Is Nothing Then
        End If
      Else
        valueST2RevitOr1 = LCaseRecord.GetValue(0)
        valueEND2RevitOr1 = LCaseRecord.GetValue(1)
        valueEND2RevitOr2 = LCaseRecord.GetValue(2)

      End If
    Next

    Return ressul

  End Function


  ''' <summary>
  ''' Maps each panel in the record's selection to its Revit element through TheMapping and reads
  ''' the force from slots 0 to 2. Returns True whenever the selection is non-empty.
  ''' </summary>
  Private Function AddAreaLoadsFromRSAPanels(ByVal LCaseRecord As RobotLoadRecord) As Boolean

    Dim ressul As Boolean = False

    Dim myLoadCmd As IRobotCollection = m_ObjServ.GetMany(LCaseRecord.Objects)
    '***************************************************************************************************
    Dim myLObj As RobotObjObject
    Dim ix As Integer
    Dim itmax As Integer
    itmax = myLoadCmd.Count

    If Not LCaseRecord.GetValue(11) = 0 Then
    End If


    Dim a1 As Double = LCaseRecord.GetValue(0)
    Dim a2 As Double = LCaseRecord.GetValue(1)
    Dim a3 As Double = LCaseRecord.GetValue(2)
    On Error Resume Next

    For ix = 1 To itmax

      If (ix = 1) Then
        ressul = True
      End If

      myLObj = CType(myLoadCmd.Get(ix), RobotObjObject)
      Dim elementIdValue As Int64 = TheMapping.RMId2RSId(myLObj.UniqueId)
      Dim idx As ElementId = New ElementId(elementIdValue)

      Dim e1 As Element = RevitUtl.TheRevitDocument.GetElement(idx)
    Next

    Return ressul

  End Function

  ''' <summary>
  ''' Reads back the layout FillRMLoad writes: the force from slots 0 to 2, the point count from
  ''' slot 13 and the contour points numbered from 1. Each point is converted to Revit coordinates
  ''' before the area load is built.
  ''' </summary>
  Private Function AddAreaInContourLoadsFromRSAPanels(ByVal LCaseRecordInContour As RobotLoadRecordInContour) As Boolean

    Dim ressul As Boolean = False

    If Not LCaseRecordInContour.GetValue(11) = 0 Then
    End If

    Dim outA, outB, outC As Double

    Dim a1 As Double = LCaseRecordInContour.GetValue(0)
    Dim a2 As Double = LCaseRecordInContour.GetValue(1)
    Dim a3 As Double = LCaseRecordInContour.GetValue(2)
    Dim pointsCount As Integer = CInt(LCaseRecordInContour.GetValue(13))
    Dim iLoop As Integer = 1
    Dim listPoints As New List(Of XYZ)
    For iLoop = 1 To pointsCount
      LCaseRecordInContour.GetContourPoint(iLoop, outA, outB, outC)
      listPoints.Add(clTransform.Instance.PointRSA2RST(New XYZ(outA, outB, outC)))
    Next
    If (Not AddInContourAreaLoad(listPoints, a1, a2, a3)) Then
      ressul = False
    End If

    Return ressul
  End Function


  ''' <summary>
  ''' Reads the layout ApplyLineLoad and AddLinear3DLoad write: start force in slots 0 to 2, start
  ''' moment in 3 to 5, end force in 6 to 8, end moment in 9 to 11, and points 1 and 2. AddLineLoad
  ''' takes both forces before both moments, so its argument order differs from the slot order.
  ''' </summary>
  Private Function AddLinearLoadFromRSA(ByVal LCaseRecordLinear3D As RobotLoadRecordLinear3D) As Boolean

    Dim ressul As Boolean = False

    If Not LCaseRecordLinear3D.GetValue(11) = 0 Then
    End If

    Dim OutStartX, OutStartY, OutStartZ As Double
    Dim OutEndX, OutEndY, OutEndZ As Double

    Dim linearForceX1 As Double = LCaseRecordLinear3D.GetValue(0)
    Dim linearForceY1 As Double = LCaseRecordLinear3D.GetValue(1)
    Dim linearForceZ1 As Double = LCaseRecordLinear3D.GetValue(2)
    Dim linearMomentX1 As Double = LCaseRecordLinear3D.GetValue(3)
    Dim linearMomentY1 As Double = LCaseRecordLinear3D.GetValue(4)
    Dim linearMomentZ1 As Double = LCaseRecordLinear3D.GetValue(5)

    Dim linearForceX2 As Double = LCaseRecordLinear3D.GetValue(6)
    Dim linearForceY2 As Double = LCaseRecordLinear3D.GetValue(7)
    Dim linearForceZ2 As Double = LCaseRecordLinear3D.GetValue(8)
    Dim linearMomentX2 As Double = LCaseRecordLinear3D.GetValue(9)
    Dim linearMomentY2 As Double = LCaseRecordLinear3D.GetValue(10)
    Dim linearMomentZ2 As Double = LCaseRecordLinear3D.GetValue(11)

    LCaseRecordLinear3D.GetPoint(1, OutStartX, OutStartY, OutStartZ)
    LCaseRecordLinear3D.GetPoint(2, OutEndX, OutEndY, OutEndZ)

    If Not AddLineLoad(OutStartX, OutStartY, OutStartZ, OutEndX, OutEndY, OutEndZ, linearForceX1, linearForceY1, linearForceZ1, linearForceX2, linearForceY2, linearForceZ2, linearMomentX1, linearMomentY1, linearMomentZ1, linearMomentX2, linearMomentY2, linearMomentZ2, False) Then
      ressul = False
    End If

    Return ressul
  End Function

  ''' <summary>
  ''' Maps a Robot nature to a Revit category; exploitation and any unlisted nature become Live.
  ''' </summary>
  Private Function GetCategory4LoadCaseNature(ByVal nature As IRobotCaseNature) As LoadCaseCategory
    On Error Resume Next
    GetRSTSettings()
    Dim processCategory As LoadCaseCategory
    If nature = IRobotCaseNature.I_CN_PERMANENT Then
      processCategory = LoadCaseCategory.Dead
    ElseIf nature = IRobotCaseNature.I_CN_EXPLOATATION Then
      processCategory = LoadCaseCategory.Live
    ElseIf nature = IRobotCaseNature.I_CN_SEISMIC Then
      processCategory = LoadCaseCategory.Seismic
    ElseIf nature = IRobotCaseNature.I_CN_SNOW Then
      processCategory = LoadCaseCategory.Snow
    ElseIf nature = IRobotCaseNature.I_CN_WIND Then
      processCategory = LoadCaseCategory.Wind
    ElseIf nature = IRobotCaseNature.I_CN_TEMPERATURE Then
      processCategory = LoadCaseCategory.Temperature
    ElseIf nature = IRobotCaseNature.I_CN_ACCIDENTAL Then
      processCategory = LoadCaseCategory.Accidental
    Else
      processCategory = LoadCaseCategory.Live
    End If

    Return processCategory

  End Function


#End Region

#Region "Register Structural Type for Point and Line Load"

  ''' <summary>
  ''' Keeps the first type registered; later calls are ignored until LoadsInit clears it.
  ''' </summary>
  Public Sub LoadsRegisterPointLoadType(ByVal PointLoadType As PointLoadType)
    If LoadsPointLoadType Is Nothing Then
      LoadsPointLoadType = PointLoadType
    End If
  End Sub

  Public Sub LoadsRegisterLineLoadType(ByVal LineLoadType As LineLoadType)
    If LoadsLineLoadType Is Nothing Then
      LoadsLineLoadType = LineLoadType
    End If
  End Sub

  Public Sub LoadsRegisterAreaLoadType(ByVal AreaLoadType As AreaLoadType)
    If LoadsAreaLoadType Is Nothing Then
      LoadsAreaLoadType = AreaLoadType
    End If
  End Sub

#End Region

#Region " Id Builders "

  ''' <summary>
  ''' Formats the Revit ids of the nCas created cases and combinations into sId, in creation order;
  ''' in a send, all cases come before the combinations.
  ''' </summary>
  Public Sub LoadIdsToString(ByRef sId As String)
    TheRobotParameters.SprintfIds(sId, nCas, vCasId)
  End Sub

  ''' <summary>
  ''' Same as LoadIdsToString, using the Robot unique ids stored for each created entry.
  ''' </summary>
  Public Sub LoadRuidsToString(ByRef sRuid As String)
    TheRobotParameters.SprintfIds(sRuid, nCas, vCasRuid)
  End Sub

#End Region

End Module 'Loads
