' Pulls a Robot analytical model back into the open Revit document. It resets module state and
' each helper subsystem, then attaches to Robot, opening a file when a path is given. One pass
' over the used Revit element types registers types, materials, levels, loads, footings and
' boundary conditions, and keeps the ids of floors, walls, beams, columns and braces. Those
' elements are compared with their Robot counterparts by stored unique id, updated, and stale ones
' are deleted. New Revit elements are then created for Robot objects and bars, columns first, then
' other bars, then super bars. Footings, loads, results, beam systems, curtain walls,
' reinforcement, connections and project info follow, and the run ends by reporting and either
' releasing or closing Robot.
Option Strict Off
Option Explicit On

Imports REX.DRevit2Robot.clStringUtl
Imports System.Text.RegularExpressions
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports REX.DRevit2Robot.Revit2RobotRSAOnly
Imports REX.DRevit2Robot.Revit2RobotRSTOnly
Imports REX.DRevit2Robot.Revit2RobotSMXOnly
Imports System.Diagnostics.Activity
Imports System.Threading.Thread
Imports REX.DRevit2Robot.clConnectionsQueries

Partial Module Revit2Robot
#Region "Revit2Robot"

#Region "Update from Robot"
    ''' <summary>
    ''' FilePath defaults to empty, which means the Robot instance already attached or started here
    ''' is used; a path makes the routine open that project itself.
    ''' </summary>
    Sub Robot2RevitUpdate(Optional ByVal FilePath As String = "")
        ' The Robot COM layer is initialised first, because every later Robot call, including
        ' RM_Initialise, goes through it.
        RobotCOMVersion.RM_COMInit()
        Debug.InitDebugModes()
        ' Statistics are recreated per run and written to the log once the element scan ends.
        TheRevitStatistics = New clRevitStatistics
        ' Module-level flags keep their values between commands, so each is reset before this run
        ' sets them again.
        m_Revit2Robot = False
        m_RMTriedToOpen = False
        m_ToFile = False
        ' A non-empty path switches to file mode. That mode decides whether super bars are stored,
        ' other state is ended, and Robot is closed at the end.
        If Len(FilePath) Then m_ToFile = True
        Progress.SetProgressStage(My.Resources.R2R_DRevit2RobotReadableShort & " - " & My.Resources.R2R_Update1, 0, True) '  "DRevit2Robot - Update"
        TheRobotParameters = New REX.DRevit2Robot.clRobotParameters
        ' Robot event tracing is paused for the whole update and is restarted at the end only when
        ' not working on a file.
        RobotEvents.RobotEvents_StopTracing()
        Dim oRevitEventScope As New RevitEventsScope
        Dim oStringUtl As New clStringUtl

        'Read Revit to RevitSet
        Dim TheRevitElement As Element
        Dim TheFloor As Floor
        Dim TheWall As Wall
        Dim TheFloorType As FloorType
        Dim TheFamilyInstance As FamilyInstance
        Dim TheLevel As Level
        Dim UidParameter As Parameter
        Dim TheRObject As RobotOM.RobotObjObject
        Dim IsBeam, IsColumn, IsBrace As Boolean

        ' nUpdatedElements gathers updates, deletions and creations and is what ErrorReport
        ' receives; nCreatedElements and nDeleted count the parts separately.
        Dim nRevitObjects As Integer = 0
        Dim nUpdatedElements As Integer = 0
        Dim nCreatedElements As Integer = 0
        Dim nDeleted As Integer = 0
        Dim I As Integer

        Dim MemberNumberStr As String 'For DEBUG only 
        ' NeedModelChangesSynchronization becomes True when changes applied from the dialog,
        ' supports, loads, results, reinforcement or connections report it, and it is passed to
        ' ErrorReport.
        Dim NeedModelChangesSynchronization As Boolean = False
        ' Neither flag is changed below, so mesh options and thickness are synchronised for every
        ' matched panel.
        Dim SynchronizeModified As Boolean = True
        Dim SynchronizeMoved As Boolean = True

        ClearError()

        ' Each subsystem is reset here, before the element scan feeds it through StoreysAdd,
        ' AddMaterial, LoadsAdd, BoundaryConditionsAdd and similar calls.
        GridsInit()
        MaterialsInit()
        SectionsInit()
        StoreysInit()
        RM_RDimLabelsInit()
        RevitUtlInit()
        BoundaryConditionsInit()
        RigidLinksInit()
        LoadsInit()
        BeamSystemsInit()
        CurtainWallsInit()
        RCInit()
        ConnectionsInit()

        TheREXEngineLoader = New REXEngineLoader()

        ' vElem and vPanels grow with ReDim Preserve and are kept one slot larger than their
        ' counts; after three elements nElem is 3, the upper bound is 3, and indices 0 to 2 hold
        ' ids.
        Dim vElem(0) As Autodesk.Revit.DB.ElementId
        Dim nElem As Integer = 0
        Dim vPanels(0) As Autodesk.Revit.DB.ElementId
        Dim nPanels2Update As Integer = 0

        ' vElem2Delete is module-level; later steps fill it, DeleteRevitElements consumes it, and
        ' it is shrunk again after the run.
        ReDim vElem2Delete(0)
        nElem2Delete = 0

        ' The footing arrays are filled by Revit_RegisterFooting during the scan; the existence
        ' flags are read after supports are created to find footings left without a Robot support.
        ReDim vRevitFootingX(0)
        ReDim vRevitFootingY(0)
        ReDim vRevitFootingZ(0)
        ReDim vRevitFootingRadius(0)
        ReDim vRevitFootingId(0)
        ReDim vRevitFootingExists(0)
        nRevitFootingAll = 0
        nRevitFooting = 0

        'Fetch data from Robot file in Revit file:

        TheRevitParameters.SetRMUserNumberInstanceBinding()

        ' Bindings are set up before the scan reads the unique-id parameter from boundary
        ' conditions, walls and floors.
        TheRevitParameters.SetGeneralInstanceBindings()

        ' The creation document of the active UI document is used for every storey, grid and
        ' element created later.
        Dim TheRevitCreator As Autodesk.Revit.Creation.Document = TheRevitCommandData.Application.ActiveUIDocument.Document.Create

        ' A late-bound COM dictionary holds the Robot ids already matched; IsNewObject checks
        ' object and bar ids against it before anything is created.
        RobotElemUsedSet = CreateObject("Scripting.Dictionary")

        RevitUtlCommon.CreateUpdatedElementsSet()

        ' Both refinement maps are cleared here; creation adds entries keyed by the Robot index
        ' into TheBars or TheRobotObjects, with the Revit element id as value.
        _NewBarsToRefineAfterAdd.Clear()

        _NewPanelsToRefineAfterAdd.Clear()

        Progress.SetProgressStageEmptyText(My.Resources.R2R_ProgEmptyStage)

        ' The flag is handed to RM_ValidateProject4Update and then chooses, during comparison,
        ' between RSTId2RMRuid and the stored unique-id parameter, and it also limits footing
        ' deletion and mesh storing.
        m_UpdateFromPartialSend = False 'partial update from RM. Just save from RM and update from Revit.
        ' Filled by Revit_UpdateElements and CreateNewBar with the elements they touched, keyed by
        ' an integer.
        Dim TheUpdatedElements As New Dictionary(Of Integer, Element)
        ' Set True only when the document has no comparable elements, so loads are fully redefined
        ' from Robot instead of merged.
        Dim RedefineLoads As Boolean = False

        EventHandlerStr = ""
        m_SectionNotReplaced = False 'Section could not be replaced because of the missing family.    
        m_RMParamNotFound = False
        m_RMParamZero = False
        m_protectionFailed = False
        m_ProjectNeverExported = False
        ' m_RMProjectValidated starts True so the path without comparable elements, which skips
        ' validation, can still proceed.
        m_RMProjectValidated = True
        m_RMProjectCreatedFromSelection = False
        m_CommandAborted = False

        'Activate RM41 application:
        If TheRobotApplication Is Nothing Then
            Progress.SetProgressStage(My.Resources.R2R_ProgRMLoad, 0, True)
            RM_Initialise()
            If Not TheRobotApplication Is Nothing Then
                If m_ToFile Then
                    TheRobotApplication.Project.Open(FilePath)
                End If
                ' A nonzero IsActive means a project is open, so the export structure is set;
                ' otherwise the structure is cleared so the check below closes Robot again.
                If TheRobotApplication.Project.IsActive <> 0 Then
                    RM_SetExportStructure()
                Else 'Robot project cannot be opened
                    TheRobotStructure = Nothing
                End If

                If TheRobotStructure Is Nothing Then 'new structure is not exported
                    ' Without a structure there is nothing to read, so the protection session is
                    ' closed and Robot shut down.
                    Prot.PROT_CloseSession(TheRobotApplication)
                    RM_Close()
                End If
            End If

            ' Focus goes back to Revit whether or not Robot could be loaded.
            RevitAppActivate()

            ' If no application is left, the report is written with a count of 0 and the routine
            ' stops before touching the document.
            If TheRobotApplication Is Nothing Then
                ErrorReport(nUpdatedElements, False)
                Exit Sub
            End If
        End If

        TheRevitProjectInfoElement = Nothing
        ' When this lookup returns Nothing, the scan takes the first element of the project
        ' information category instead.
        TheRevitProjectInfoElement = GetProjectInfoElement()

        ' Per-run containers: group backups, super bars, Revit elements mapped to several Robot
        ' objects, and loads.
        TheRevitGroupsScope = New clRevitGroupsScope
        TheRobotSuperBars = New clRobotSuperBars
        TheRevitSuperElements = New clRevitOneToManyElements
        TheRevitLoads = New clRevitLoads

        mSecRM2RS.Clear()

        mFamilySymbol2Representant.Clear()

        ' Separate RUID tables are kept for bars and for other objects.
        TheBarRUIDs = New clRobotRUIDs
        TheObjectRUIDs = New clRobotRUIDs

        ProjectInfo.SetRevitSuperElementsInProjectInfoInstanceBindings()
        ProjectInfo.SetRUIDsInProjectInfoInstanceBindings()

        TheRUIDSynchronizer = Nothing

        ' The mapping receives node-to-bar entries during the first bar pass; the changes
        ' collector gathers the differences shown in the synchronisation dialog.
        TheMapping = New clMapping

        TheChangesColector = New clChangesCollector


        ' Grid presence is reset here and set to 1 when the scan meets a grid.
        RevitGridsDefined(0)

        Dim TheLevelCollector = New FilteredElementCollector(TheRevitDocument)


        ' Paired with UpdateOriginOffsetAfterUpdate, which runs only when project info and mesh
        ' options are stored.
        UpdateOriginOffsetBeforeUpdate()

        Dim CreateProject As Boolean
        Dim RevitId As Long
        Dim CheckSession As CheckSessionIdResult
        Dim Rows As Integer
        Dim TheRes As Windows.Forms.DialogResult
        Dim TheDialog As clChangesSynchronizerDialog
        Dim TheGeneratorEpsilon As Double
        Dim TheBarCollection As RobotOM.RobotLabelCollection
        Dim TheRevitObjectCollection As RobotOM.RobotLabelCollection
        Dim TheBar As RobotOM.RobotBar
        Dim TheRobotObject As RobotOM.RobotObjObject
        Dim TheRobotNode As RobotOM.RobotNode
        Dim TheRobotObjects() As RobotOM.RobotObjObject
        Dim TheBars() As RobotOM.RobotBar
        Dim nNodes As Integer
        Dim nBars As Integer
        Dim IsNewRobotObject As Boolean
        Dim vFootings2Delete() As Autodesk.Revit.DB.ElementId
        Dim nFootings2Delete As Integer
        Dim n As Integer

        If Not TheRobotApplication Is Nothing Then

            CreateProject = True
            ' With result transfer enabled, the update goes ahead only if results can be set up;
            ' otherwise the command is marked aborted.
            If RES_UpdateWithResults Then
                If Not SetUpdateResults(True, Nothing) Then CreateProject = False
            End If

            If CreateProject Then
                'STEP 1:
                'Read all UsedRevitTypes and fill RevitSet with them

                Dim TheCollection As IList(Of Element) = GetAllElements(TheRevitDocument, TheListOfUsedRevitTypes)

                For Each TheRevitElement In TheCollection
                    nRevitObjects = nRevitObjects + 1
                    ' Progress text is refreshed every 100 elements to limit UI calls; the final
                    ' count is shown after the loop.
                    If nRevitObjects Mod 100 = 0 Then Progress.SetProgressStage(My.Resources.R2R_ProgReadElem & ": " & Format(nRevitObjects), 0) 'Reading Revit elements 

                    ' Per-element state is cleared so a previous element's type cannot make the
                    ' current one look like a floor, wall or framing member.
                    TheFloor = Nothing
                    TheWall = Nothing
                    TheFamilyInstance = Nothing
                    TheFloorType = Nothing
                    IsBeam = False
                    IsColumn = False
                    IsBrace = False

                    ' Fallback for a missing project info element: the first element of that
                    ' category met in the scan is used.
                    If TheRevitProjectInfoElement Is Nothing AndAlso
                        Not (TheRevitElement.Category Is Nothing) AndAlso
                        IsRevitCategory(TheRevitElement.Category, BuiltInCategory.OST_ProjectInformation) Then
                        TheRevitProjectInfoElement = TheRevitElement
                    End If

                    If TypeOf TheRevitElement Is Floor Then
                        TheFloor = CType(TheRevitElement, Floor)
                    ElseIf TypeOf TheRevitElement Is Wall Then
                        TheWall = CType(TheRevitElement, Wall)
                    ElseIf TypeOf TheRevitElement Is Autodesk.Revit.DB.Group Then
                        ' Group members are backed up before the groups are ungrouped ahead of the
                        ' comparison. They are restored at the end.
                        TheRevitGroupsScope.Backup(CType(TheRevitElement, Autodesk.Revit.DB.Group)) 'Backup of group members required
                    ElseIf TypeOf TheRevitElement Is FamilyInstance Then
                        TheFamilyInstance = CType(TheRevitElement, FamilyInstance)
                        ' The structural type is tested with separate Ifs, but only one value can
                        ' match, so at most one flag is set or the footing is registered.
                        If TheFamilyInstance.StructuralType = StructuralType.Beam Then
                            IsBeam = True
                        End If
                        If TheFamilyInstance.StructuralType = StructuralType.Column Then
                            IsColumn = True
                        End If
                        If TheFamilyInstance.StructuralType = StructuralType.Brace Then
                            IsBrace = True
                        End If
                        If TheFamilyInstance.StructuralType = StructuralType.Footing Then
                            Revit_RegisterFooting(TheFamilyInstance)
                        End If
                    ElseIf TypeOf TheRevitElement Is Autodesk.Revit.DB.Structure.BoundaryConditions Then
                        ' The boundary condition is registered with the stored Robot id, or 0 when
                        ' the element has no unique-id parameter.
                        RevitId = 0
                        UidParameter = TheRevitParameters.GetUniqueIDParameterByGUID(TheRevitElement)
                        If Not (UidParameter Is Nothing) Then
                            RevitId = UidParameter.AsInteger()
                        End If
                        BoundaryConditionsAdd(TheRevitElement, 0, RevitId)
                    ElseIf TypeOf TheRevitElement Is FamilySymbol Then
                        AddFamilySymbol(CType(TheRevitElement, FamilySymbol))
                    ElseIf TypeOf TheRevitElement Is Autodesk.Revit.DB.Material Then
                        AddMaterial(CType(TheRevitElement, Autodesk.Revit.DB.Material), True)
                    ElseIf TypeOf TheRevitElement Is WallType Then
                        AddWallType(CType(TheRevitElement, WallType))
                    ElseIf TypeOf TheRevitElement Is FloorType Then
                        TheFloorType = CType(TheRevitElement, FloorType)
                        ' Only floor types in the Floors category are registered.
                        If IsRevitCategory(TheFloorType.Category, BuiltInCategory.OST_Floors) Then
                            AddFloorType(TheFloorType)
                        End If
                    ElseIf TypeOf TheRevitElement Is Level Then
                        TheLevel = CType(TheRevitElement, Level)
                        ' Levels become storeys with their project elevation, keyed by name and
                        ' element id.
                        StoreysAdd(TheLevel.Name, TheRevitElement.Id, TheLevel.ProjectElevation, True)
                    ElseIf TypeOf TheRevitElement Is Autodesk.Revit.DB.BeamSystem Then
                        BeamSystemSet.Insert(TheRevitElement)
                    ElseIf TypeOf TheRevitElement Is LoadCase Or TypeOf TheRevitElement Is LoadCombination Then
                        LoadsAdd(TheRevitElement)
                    ElseIf TypeOf TheRevitElement Is LoadBase Then
                        LoadsAdd(TheRevitElement)
                    ElseIf TypeOf TheRevitElement Is Grid Then
                        RevitGridsDefined(1)
                        Dim TheSoughtGrid As Grid
                        TheSoughtGrid = CType(TheRevitElement, Grid)
                    ElseIf TypeOf TheRevitElement Is Autodesk.Revit.DB.Structure.LoadNature Then
                        TheRevitElement = CType(TheRevitElement, Autodesk.Revit.DB.Structure.LoadNature)
                    ElseIf TypeOf TheRevitElement Is ViewFamilyType Then
                        StoreyRegisterViewFamilyType(CType(TheRevitElement, ViewFamilyType))
                    ElseIf TypeOf TheRevitElement Is Autodesk.Revit.DB.Structure.PointLoadType Then
                        LoadsRegisterPointLoadType(CType(TheRevitElement, Autodesk.Revit.DB.Structure.PointLoadType))
                    End If
                    ' Floors, walls, beams, columns and braces are the elements compared below.
                    If TheFloor IsNot Nothing Or TheWall IsNot Nothing Or IsBeam Or IsColumn Or IsBrace Then
                        ' The id is appended and the array is kept one slot ahead of the count.
                        nElem = nElem + 1
                        ReDim Preserve vElem(nElem)
                        vElem(nElem - 1) = TheRevitElement.Id
                    End If

                Next TheRevitElement
                Progress.SetProgressStage(My.Resources.R2R_ProgReadElem & ": " & Format(nRevitObjects), 0) 'Reading Revit elements 

                TheRevitStatistics.WriteToLog()

                'STEP 3:
                'Read Robot to Revit

                If nElem > 0 Then
                    ' With elements present, the Robot project must pass validation before
                    ' anything is compared.
                    m_RMProjectValidated = RM_ValidateProject4Update(m_UpdateFromPartialSend)
                Else
                    ' With no comparable elements, the session ids of both sides are reconciled:
                    ' missing Robot ids are stored anew, or the Robot id is copied into the empty
                    ' Revit project.
                    CheckSession = CheckSessionIdsMatch()

                    If CheckSession = CheckSessionIdResult.NoIdInRSA Then
                        StoreNewSessionIds()
                    ElseIf CheckSession = CheckSessionIdResult.NoIdsInRST Then
                        AddRSAId2EmptyRST()
                    End If

                    ' The Revit project name is written into the Robot parameters, and loads are
                    ' marked for full redefinition since there is nothing in Revit to merge with.
                    UpdateRobotParametersWithRevitProjectName()
                    RedefineLoads = True
                End If

                If m_RMProjectValidated Then

                    ' As for the send, the current-selection scope needs elements selected; without any
                    ' the entire project is updated.
                    If TheFilter.NoFilter AndAlso TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRevitSelection Then TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.EntireProject
                    ' Each selection scope narrows vElem and nElem to its elements before
                    ' comparison.
                    If TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRevitSelection Then
                        PrepareRevitSelection(vElem, nElem)
                    ElseIf TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRobotSelection Then
                        PrepareRobotSelection(vElem, nElem)
                    End If


                    ' Regression-test hook, matched by AfterUpdateAction once Robot work ends.
                    TheRegressionTest.BeforeUpdateAction()


                    'STEP4:
                    TheRevitGroupsScope.Ungroup()


                    'STEP 5:
                    '================ HERE COMES COMPARISON CODE ======================
                    nRevitObjects = 0
                    Progress.SetProgressStage(My.Resources.R2R_ProgCompareElems, 0, True) 'Comparing elements 
                    ' One progress step is allowed per collected element.
                    Progress.ProgressSteps = nElem

                    For I = 0 To nElem - 1

                        ' Each stored id is looked up again in the document, after the groups have
                        ' been ungrouped.
                        TheRevitElement = TheRevitDocument.GetElement(vElem(I))
                        nRevitObjects = nRevitObjects + 1
                        Progress.SetProgressStage(My.Resources.R2R_ProgCompareElem & ": " & Format(nRevitObjects), CInt(TheRevitElement.Id.Value), True) 'Reading Revit elements 
                        MemberNumberStr = Str(nRevitObjects) & " - " & TheRevitElement.Name & "/" & Str(TheRevitElement.Id.Value) & "/" & TheRevitElement.ToString()

                        TheFloor = Nothing
                        TheWall = Nothing
                        TheFamilyInstance = Nothing
                        TheFloorType = Nothing
                        IsBeam = False
                        IsColumn = False
                        IsBrace = False

                        If TypeOf TheRevitElement Is Floor Then
                            TheFloor = CType(TheRevitElement, Floor)
                        ElseIf TypeOf TheRevitElement Is Wall Then 'Stores walls and curtain walls
                            TheWall = CType(TheRevitElement, Wall)
                        ElseIf TypeOf TheRevitElement Is FamilyInstance Then
                            TheFamilyInstance = CType(TheRevitElement, FamilyInstance)
                            If TheFamilyInstance.StructuralType = StructuralType.Beam Then
                                IsBeam = True
                            End If
                            If TheFamilyInstance.StructuralType = StructuralType.Column Then
                                IsColumn = True
                            End If
                            If TheFamilyInstance.StructuralType = StructuralType.Brace Then
                                IsBrace = True
                            End If
                        End If

                        ' Walls and floors are panels and are matched to Robot objects through
                        ' their stored unique id.
                        If TheWall IsNot Nothing Or TheFloor IsNot Nothing Then 'Vertical or horizontal wall

                            m_ObjNumber = 0
                            m_UniqueId = 0
                            UidParameter = Nothing
                            If m_UpdateFromPartialSend Then
                                ' In a partial update the Robot id comes from the Robot
                                ' parameters, not from the element.
                                m_UniqueId = TheRobotParameters.RSTId2RMRuid(TheRevitElement)
                            Else
                                ' A copied element is never read for a unique id, so its id stays
                                ' 0 and it is not matched with the object of its source.
                                If Not (TheRevitParameters.IsCopiedRevitElement(TheRevitElement)) Then

                                    UidParameter = TheRevitParameters.GetUniqueIDParameterByGUID(TheRevitElement)


                                End If
                                If Not UidParameter Is Nothing Then
                                    m_UniqueId = UidParameter.AsInteger()
                                    ' The id may be stored as a double; when the integer read
                                    ' gives 0 the double is rounded by CInt, so 42.0 becomes 42.
                                    If m_UniqueId = 0 Then
                                        m_UniqueId = CInt(UidParameter.AsDouble())
                                    End If
                                End If

                            End If

                            ' Only positive ids are looked up; 0 means the element has no Robot
                            ' counterpart.
                            If m_UniqueId > 0 Then
                                'Finding Panel with ObjNumber as it is stored in Revit

                                If RM_IsCOMWithCorrectRUIDs() Then
                                    m_ObjNumber = m_ObjServ.FindWithId(m_UniqueId)
                                Else
                                    m_ObjNumber = m_UniqueId
                                End If

                                'Check if object is in current RM selection
                                If TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRobotSelection AndAlso Not TheRobotObjectSelection.Contains(m_ObjNumber) Then
                                    m_ObjNumber = 0
                                End If

                                If Not (m_ObjServ.Exist(m_ObjNumber) = 0) Then

                                    TheRObject = m_ObjServ.Get(m_ObjNumber)

                                    If Not TheRObject Is Nothing Then
                                        ' Matched panels get their Robot mesh options stored on
                                        ' the element and their thickness updated from the Robot
                                        ' object.
                                        If SynchronizeMoved Then
                                            ProjectInfo.StoreRobotObjectMeshOptions(TheRObject, TheRevitElement)
                                        End If
                                        If SynchronizeModified Then
                                            ChangeThickness(TheRObject, TheFloor, TheWall)
                                        End If
                                    End If

                                End If

                            End If

                            ' Only elements with a valid analytical representation are passed on
                            ' to Revit_UpdateElements.
                            If IsValidAnalyticalElement(TheRevitElement) Then
                                nPanels2Update = nPanels2Update + 1
                                ReDim Preserve vPanels(nPanels2Update)
                                vPanels(nPanels2Update - 1) = TheRevitElement.Id
                            End If
                        ElseIf IsBeam Or IsColumn Or IsBrace Or
                                TheWall IsNot Nothing Or TheFloor IsNot Nothing Then

                            If IsValidAnalyticalElement(TheRevitElement) Then
                                nPanels2Update = nPanels2Update + 1
                                ReDim Preserve vPanels(nPanels2Update)
                                vPanels(nPanels2Update - 1) = TheRevitElement.Id
                            End If
                        End If
                    Next I

                    Progress.SetProgressStageEmpty()


                    StoreysRMObjectsInfo() 'Robot objects info
                    ' Applies Robot data to the collected elements, adding to nUpdatedElements and
                    ' TheUpdatedElements.
                    Revit_UpdateElements(nUpdatedElements, nPanels2Update, vPanels, TheUpdatedElements, m_UpdateFromPartialSend)

                    'Synchronization of changes Revit<=> Robot
                    StoreysSynchronizeWithRevitLevels(TheRevitCreator)

                    Grids_RM2RS(TheRevitCreator)

                    ' In silent mode TheRes stays OK, so collected model changes are applied
                    ' without a dialog.
                    If TheChangesColector.dChanges.Count > 0 Then
                        TheRes = DialogResult.OK
                        If Not TheCommonOptions.SilentMode Then
                            TheDialog = New clChangesSynchronizerDialog()
                            ' The Robot model-generation tolerance is passed to the collector only
                            ' when positive.
                            TheGeneratorEpsilon = TheRobotApplication.Project.CalcEngine.GenerationParams.ToleranceValue

                            If TheGeneratorEpsilon > 0 Then
                                TheChangesColector.RSA_ModelGenerationEpsilon = TheGeneratorEpsilon
                            Else
                                TheGeneratorEpsilon = 0.001
                            End If

                            ' Epsilons are refreshed and actions auto-assigned before the dialog
                            ' opens, so it starts with defaults.
                            TheChangesColector.UpdateEpsilons()
                            TheChangesColector.AutoAssignActions()
                            TheRes = TheDialog.ShowDialog(RevitUtl.TheRevitI32Window)
                        End If
                        ' Changes are applied only when confirmed and when at least one model
                        ' change exists.
                        If TheRes = DialogResult.OK Then
                            If TheChangesColector.AnyModelChanges() Then
                                TheChangesColector.ApplyModelChanges()
                                NeedModelChangesSynchronization = True
                            End If
                        End If
                    End If

                    '=============================================
                    PreserveRevitSuperElements(vElem2Delete, nElem2Delete)

                    ' Curtain walls are retrieved before deletion and object creation, which
                    ' checks bars against them.
                    CurtainWalls.RetrieveCurtainWalls()


                    'Prevent deletion if Robot selection

                    If TheUpdateOptions.Selection <> clUpdateOptions.SelectionEnum.CurrentRobotSelection Then
                        Progress.SetProgressStage(My.Resources.R2R_ProgDelElems, 0, True) 'Deleting elements
                        Progress.ProgressSteps = nElem2Delete
                        ' DeleteRevitElements returns how many it removed; that count adds to the
                        ' update total.
                        nDeleted = DeleteRevitElements(vElem2Delete, nElem2Delete)
                        Progress.ProgressSteps = 0
                        nUpdatedElements = nUpdatedElements + nDeleted
                        ' A nonzero count is treated as True, so the message appears only when
                        ' something was deleted.
                        If nDeleted Then
                            Progress.SetProgressStage(My.Resources.R2R_ProgDelElems & ": " &
                                                         String.Format(My.Resources.R2R_ProgElemsDel, Format(nDeleted)), 0, True) 'Elements are deleted from Revit
                        End If
                    End If
                    Progress.SetProgressStageEmpty()


                    'Creating new objects in ROBOT

                    If TheUpdateOptions.Selection <> clUpdateOptions.SelectionEnum.CurrentRevitSelection Then
                        ' Under the Revit-selection scope no new elements are created from Robot.
                        Progress.SetProgressStage(My.Resources.R2R_ProgCreateElems, 0, True) 'Create Robot elements 

                        If Not TheRevitCreator Is Nothing Then
                            Dim TheNodesToBar1 As New Collection
                            Progress.SetProgressStageEmpty()


                            ' Robot collections are 1-based, so ReDim with the count gives slots 0
                            ' to nNodes with slot 0 unused.
                            TheRevitObjectCollection = m_ObjServ.GetAll()
                            nNodes = TheRevitObjectCollection.Count
                            Progress.ProgressSteps = nNodes

                            ReDim TheRobotObjects(nNodes)

                            For I = 1 To nNodes

                                TheRobotObject = RM_ObjAllGet(I, TheRevitObjectCollection)
                                If Not TheRobotObject Is Nothing Then
                                    TheRobotObjects(I) = TheRobotObject
                                    If RM_IsCOMWithCorrectRUIDs() Then
                                        ' The key checked must match how RobotElemUsedSet was
                                        ' keyed: unique id with correct RUIDs, object number
                                        ' otherwise.
                                        IsNewRobotObject = IsNewObject(RobotElemUsedSet, TheRobotObject.UniqueId)                      'Realy New
                                    Else
                                        IsNewRobotObject = IsNewObject(RobotElemUsedSet, TheRobotObject.Number)                      'Realy New
                                    End If
                                    'This is needed if Group is presented by only one node
                                    If IsNewRobotObject AndAlso TheRevitSuperElements.Item4RobotObject(TheRobotObject.UniqueId) IsNot Nothing Then IsNewRobotObject = False

                                    ' Objects already used during comparison, or owned by a super
                                    ' element, only advance progress; the rest are created.
                                    If IsNewRobotObject Then
                                        CreateNewObj(TheRevitCreator, m_UpdateFromPartialSend, TheRobotObject, nUpdatedElements, nCreatedElements, I, nNodes, 0)
                                    Else
                                        Progress.ProgressStep()
                                    End If
                                Else
                                    Progress.ProgressStep()
                                End If
                            Next I 'nodes


                            'DEALING WITH SUPERBARS TheRevitSuperElements
                            For Each TheRobotObject In TheNodesToBar1 'New (nodes creating superbar)
                                'When creating superBar
                                CreateNewObj(TheRevitCreator, m_UpdateFromPartialSend, TheRobotObject, nUpdatedElements, nCreatedElements, I, nNodes, -1)
                            Next TheRobotObject

                            TheNodesToBar1.Clear()
                            TheNodesToBar1 = Nothing

                            Progress.SetProgressStageEmpty()
                            ' If Robot gave no storeys, one unnamed Revit level at elevation 0 is
                            ' added.
                            If StoreysCount() = 0 Then
                                StoreysAddToRevitLevels("", 0, TheRevitCreator)
                            End If
                            Progress.SetProgressStageEmpty()

                            Dim IsBarColumn As Boolean
                            Dim AreColumnBars As Integer

                            ' Bars are handled in three passes: pass 1 creates columns, pass 2
                            ' other bars, pass 3 super bars. Processed stops a bar being handled
                            ' twice; a horizontal bar fails the column test in pass 1, stays
                            ' unprocessed, and is created in pass 2.
                            TheBarCollection = m_BarServ.GetAll()
                            nBars = TheBarCollection.Count
                            Progress.ProgressSteps = nBars

                            ReDim TheBars(nBars)

                            Dim Processed(nBars) As Boolean

                            For AreColumnBars = 1 To 3
                                For I = 1 To nBars
                                    If Not Processed(I) Then
                                        If AreColumnBars = 1 Then
                                            ' Bars are read from Robot only in the first pass and
                                            ' cached in TheBars for later passes and for the
                                            ' refinement loops.
                                            TheBar = RM_BarAllGet(I, TheBarCollection)
                                            TheBars(I) = TheBar
                                        Else
                                            TheBar = TheBars(I)
                                        End If
                                        If Not TheBar Is Nothing Then
                                            If AreColumnBars = 1 Then
                                                ' Both end nodes are mapped to the bar once, in the
                                                ' first pass.
                                                TheMapping.InsertNode2BarEntry(TheBar.StartNode, TheBar.UniqueId)
                                                TheMapping.InsertNode2BarEntry(TheBar.EndNode, TheBar.UniqueId)
                                            End If
                                            If RM_IsCOMWithCorrectRUIDs() Then
                                                IsNewRobotObject = IsNewObject(RobotElemUsedSet, TheBar.UniqueId)                      'Realy New
                                            Else
                                                IsNewRobotObject = IsNewObject(RobotElemUsedSet, TheBar.Number)                      'Realy New
                                            End If

                                            If IsNewRobotObject Then

                                                ' In pass 3 only super bars are created; any other
                                                ' bar still unprocessed is left alone.
                                                If AreColumnBars = 3 Then
                                                    If TheBar.IsSuperBar Then
                                                        CreateNewSuperBar(TheRevitCreator, TheBar, nUpdatedElements, nCreatedElements, I, nBars)
                                                        Processed(I) = True
                                                    End If
                                                Else
                                                    IsBarColumn = False
                                                    ' The column test runs only in pass 1; in pass 2
                                                    ' IsBarColumn stays False so every remaining bar
                                                    ' qualifies.
                                                    If AreColumnBars = 1 Then
                                                        IsBarColumn = IsRobotBarColumn(TheBar)
                                                    End If
                                                    If (AreColumnBars = 1 And IsBarColumn) Or
                                                    (AreColumnBars = 2 And Not IsBarColumn) Then   'First the vertical then horizontal bars
                                                        'TheBar is member of curtain wall or beam part of SuperElement will not be generated here

                                                        If IsNewRobotObject Then
                                                            ' Bars that belong to a super element or a curtain
                                                            ' wall are marked processed without creating
                                                            ' framing.
                                                            If TheRevitSuperElements.Item4RobotObject(TheBar.UniqueId) IsNot Nothing Then
                                                                IsNewRobotObject = False
                                                                Processed(I) = True
                                                            ElseIf IsCurtainWallRobotBar(TheBar.UniqueId) Then
                                                                IsNewRobotObject = False
                                                                Processed(I) = True
                                                            End If
                                                        End If

                                                        If IsNewRobotObject Then
                                                            CreateNewBar(TheRevitCreator, m_UpdateFromPartialSend, TheBar, nUpdatedElements, nCreatedElements, I, nBars, TheUpdatedElements, Nothing)
                                                            Processed(I) = True

                                                        End If

                                                    End If
                                                End If
                                            Else
                                                ' Bars already used during comparison only advance
                                                ' progress.
                                                Processed(I) = True
                                                Progress.ProgressStep()
                                            End If
                                        Else
                                            Processed(I) = True
                                            Progress.ProgressStep()
                                        End If

                                    End If
                                Next I 'bars
                                'Update Gamma of bars after adding of supports

                                If AreColumnBars = 1 Then
                                    ' After the column pass the document is regenerated so the new
                                    ' columns exist before their rotation is set; progress display
                                    ' is saved and restored around it.
                                    Progress.ProgressBackup()  'DISPLAY
                                    TheRevitDocument.Regenerate()
                                    Gamma.SetGammaOfCreatedNewColumns(_NewBarsToRefineAfterAdd, TheBars)
                                    Progress.ProgressRestore()
                                End If
                            Next AreColumnBars

                            Progress.ProgressSteps = 0

                        End If 'Create New
                        Progress.SetProgressStageEmpty()
                        'Update panels

                        TheRevitDocument.Regenerate()
                        'update colected panels

                        Dim ContinuousLoop As Boolean

                        I = 0
                        nBars = _NewPanelsToRefineAfterAdd.Keys.Count

                        Progress.ProgressSteps = nBars

                        For Each TheKey As Integer In _NewPanelsToRefineAfterAdd.Keys
                            Dim TheRobotPanel = TheRobotObjects(TheKey)
                            Dim TheRevitPanel = TheRevitDocument.GetElement(_NewPanelsToRefineAfterAdd.Item(TheKey))

                            I = I + 1
                            Progress.SetProgressStage(My.Resources.R2R_ProgUpdateCreatedElem & ": " & My.Resources.R2R_Item & " " & Trim(Format(I)) & "/" & Trim(Format(nBars)), 0) 'Create Robot elements
                        Next TheKey
                        Progress.SetProgressStageEmpty()

                        Dim loop_counter As Integer
                        ' Up to three placement rounds: rounds 1 and 3 call EnsureAMLinePlacement
                        ' and round 2 calls HandleEnsureAMLinePlacementFailure. If no call in a
                        ' round returns True the loop ends, so a first round with all False runs
                        ' once.
                        For loop_counter = 1 To 3
                            TheRevitDocument.Regenerate()
                            ContinuousLoop = False
                            I = 0
                            nBars = _NewBarsToRefineAfterAdd.Keys.Count

                            Progress.ProgressSteps = nBars

                            For Each TheKey As Integer In _NewBarsToRefineAfterAdd.Keys
                                ' The key indexes TheBars, and the value is the Revit id of the
                                ' framing created for that bar.
                                Dim TheRobotBar = TheBars(TheKey)
                                Dim TheRevitFamilyInstance As FamilyInstance = CType(TheRevitDocument.GetElement(_NewBarsToRefineAfterAdd.Item(TheKey)), Autodesk.Revit.DB.FamilyInstance)

                                I = I + 1
                                Progress.SetProgressStage(My.Resources.R2R_ProgUpdateCreatedElem & ": " & My.Resources.R2R_Item & " " & Trim(Format(I)) & "/" & Trim(Format(nBars)), 0) 'Create Robot elements
                                If loop_counter = 2 Then
                                    If TheChangesColector.HandleEnsureAMLinePlacementFailure(TheRevitFamilyInstance, TheRobotBar) Then
                                        ContinuousLoop = True
                                    End If
                                Else
                                    If TheChangesColector.EnsureAMLinePlacement(TheRevitFamilyInstance, TheRobotBar, False) Then
                                        ContinuousLoop = True
                                    End If
                                End If
                            Next TheKey
                            Progress.SetProgressStageEmpty()

                            If Not ContinuousLoop Then
                                Exit For
                            End If
                        Next 'loop_counter

                        ' A final regeneration lets the rotation of all new framing be set on
                        ' settled geometry.
                        TheRevitDocument.Regenerate()

                        Gamma.SetGammaOfCreatedNewFraming(_NewBarsToRefineAfterAdd, TheBars)


                        ' Every registered footing is considered in the deletion check below.
                        nRevitFooting = nRevitFootingAll

                        Progress.SetProgressStage(My.Resources.R2R_ProgUpdateFootings, 0, True) 'Update footings
                        ' Each supported Robot node is sent to CreateNewSupport, which may also
                        ' report model changes.
                        Dim TheNodeCollector As RobotOM.RobotSelection = TheRobotStructure.Selections.CreatePredefined(RobotOM.IRobotPredefinedSelection.I_PS_NODE_SUPPORTED)
                        Rows = TheNodeCollector.Count

                        Progress.ProgressSteps = Rows
                        Dim AnySelection As Boolean = False
                        ' Under the Robot selection, nodes outside it are skipped without a
                        ' progress step.
                        If TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRobotSelection Then AnySelection = True
                        For I = 1 To Rows
                            Dim ContinueFootingCreation As Boolean = True
                            If AnySelection AndAlso Not TheRobotNodeSelection.Contains(TheNodeCollector.Get(I)) Then
                                ContinueFootingCreation = False
                            End If
                            If ContinueFootingCreation Then
                                TheRobotNode = m_NodServ.Get(TheNodeCollector.Get(I))
                                CreateNewSupport(TheRevitCreator, TheRobotNode, NeedModelChangesSynchronization)
                                Progress.ProgressStep()
                            End If
                        Next
                        Progress.SetProgressStageEmpty()

                        nFootings2Delete = 0

                        ' Stale footings are deleted only in a full, non-partial update: those
                        ' whose existence flag is still False and which are not new Revit
                        ' elements.
                        If Not m_UpdateFromPartialSend AndAlso (TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.EntireProject) Then
                            For I = 0 To nRevitFooting - 1
                                If Not vRevitFootingExists(I) Then
                                    TheRevitElement = TheRevitDocument.GetElement(vRevitFootingId(I))
                                    If Not TheRevitElement Is Nothing Then
                                        If Not TheRevitParameters.IsNewRevitElement(TheRevitElement) Then
                                            nFootings2Delete = nFootings2Delete + 1
                                            ReDim Preserve vFootings2Delete(nFootings2Delete)
                                            vFootings2Delete(nFootings2Delete - 1) = vRevitFootingId(I)
                                        End If
                                    End If
                                End If
                            Next I
                        End If
                        ' Deleted footings count both as deletions and as updates.
                        Dim nDeleted2 As Integer = DeleteRevitElements(vFootings2Delete, nFootings2Delete)
                        nDeleted = nDeleted + nDeleted2
                        nUpdatedElements = nUpdatedElements + nDeleted2

                        ' Elements are auto-joined and regenerated before loads are read.
                        TheRevitDocument.AutoJoinElements()
                        TheRevitDocument.Regenerate()

                        Progress.SetProgressStage(My.Resources.R2R_ProgUpdateLoadCases, 0, True) 'Update load cases

                        ' Loads are fully redefined after the empty-project path or when a debug
                        ' mode forces it; otherwise they are merged.
                        If RedefineLoads Or Debug.IsDebugMode("OverrideRSTLoadsData") Then
                            LoadsRedefineFromRSA(m_CasServ, NeedModelChangesSynchronization)
                        Else
                            LoadsDefineFromRSA(m_CasServ, NeedModelChangesSynchronization, False)
                        End If

                        Progress.SetProgressStageEmpty()

                        ' The cached bar array is released once all bar steps are done.
                        ReDim TheBars(0)
                        TheBars = Nothing
                    End If 'End Revit2Robot section
                    ' A failed result transfer becomes warnings so the remaining steps still run.
                    If RES_UpdateWithResults Then
                        Try
                            If RES_RM2RS() Then NeedModelChangesSynchronization = True
                        Catch ex As Exception
                            If Not String.IsNullOrWhiteSpace(ex.Message) Then TransferEpilog.AddWarning(My.Resources.R2R_WarnResultsTransferError & " " & ex.Message, -1)
                            TransferEpilog.AddWarning(My.Resources.R2R_WarnResultsNotTransferred, -1)
                        End Try
                    End If
                    Progress.SetProgressStage(My.Resources.R2R_ProgBeamSystem, 0, True) 'Updating beam systems
                    BeamSystems_RM2RS()

                    CurtainWalls_RM2RS()

                    ' Reinforcement and connections are transferred only when their options are
                    ' on.
                    If TheCommonOptions.Reinforcement Then
                        Progress.SetProgressStage(My.Resources.R2R_ProgRC, 0, True) 'Updating reinforcement
                        RC_RM2RS(NeedModelChangesSynchronization)
                    End If

                    If TheCommonOptions.Connections Then
                        Progress.SetProgressStage(My.Resources.R2R_ProgConnections, 0, True) 'Updating connections
                        Connections_RM2RS(NeedModelChangesSynchronization)
                    End If

                    'Store project info only If it does not contain mesh options. 
                    'If More that one time exported from same REVIT MESH options should stay not changed.
                    Progress.SetProgressStage(My.Resources.R2R_ProgStorePrjInfo, 0, True) 'Storing project info
                    ' Mesh options are stored when none exist yet, or when they exist and this is
                    ' a full, non-partial update; a partial or selection update keeps the stored
                    ' ones.
                    Dim StoreMeshOptions As Boolean = True
                    If ProjectInfo.MeshOptionsStored(TheRevitProjectInfoElement) Then
                        StoreMeshOptions = False
                        If Not m_UpdateFromPartialSend AndAlso (TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.EntireProject) Then
                            StoreMeshOptions = True
                        End If
                    End If
                    If StoreMeshOptions Then
                        ProjectInfo.StoreRobotProjectInfo(TheRevitProjectInfoElement)
                        UpdateOriginOffsetAfterUpdate()

                    End If
                Else
                    ' A project that fails validation aborts the command; the report below still
                    ' runs.
                    m_CommandAborted = True
                End If

            Else
                ' Reached when results could not be set up.
                m_CommandAborted = True
            End If
        End If


        ' The report runs on every path that reached here, aborted or not.
        ErrorReport(nUpdatedElements, NeedModelChangesSynchronization)


        If Not TheRobotApplication Is Nothing Then
            If m_ToFile Then
                ' In file mode, super bars are stored, the linked file is updated after a full
                ' update, and modified elements are selected when asked.
                ProjectInfo.StoreRobotSuperBars()
                If Not m_UpdateFromPartialSend AndAlso (TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.EntireProject) Then
                    UpdateLinkedRtdFile()
                End If
                If TheUpdateOptions.ShowModified Then
                    SetRevitSelection()
                End If
            End If

            TheRegressionTest.AfterUpdateAction()

            ' The protection session is closed before Robot is released or shut down.
            Prot.PROT_CloseSession(TheRobotApplication)

            ' Robot is handed back to the user unless a file was processed in an instance not
            ' already open; for example a file update with m_RobotWasOpened False closes Robot.
            If Not m_ToFile Or (m_ToFile And m_RobotWasOpened) Then
                TheRobotApplication.UserControl = True
            Else
                RM_Close()
            End If
            If Not m_ToFile Then
                RobotEvents.RobotEvents_RestartTracing()
            End If
        End If

        ' The deletion list is shrunk back to one slot so its ids are not kept after the run.
        ReDim vElem2Delete(0)

        ' Groups are restored here in both modes, inside the caller's transaction. Storeys, grids,
        ' loads, beam systems, curtain walls and labels are ended here only in file mode.
        TheRevitGroupsScope.Restore()
        If m_ToFile Then
            StoreysEnd()
            GridsEnd()
            LoadsEnd()
            BeamSystemsEnd()
            CurtainWallsEnd()
            RM_RDimLabelsEnd()
        End If

        n = EventHandlerStr.Length

    End Sub

#End Region 'Update from Robot
#End Region 'Revit2Robot
End Module
