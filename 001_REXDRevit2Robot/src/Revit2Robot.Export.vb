Option Explicit On

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports REX.DRevit2Robot.REX.Common

Partial Module Revit2Robot

#Region " Global variables to handle RM Application "

    ' is Robot opened
    ' is export mode activated
    ' export to file
    ' Is robot open tried?
    ' send has been performed from the Revit elements selection
    ' the command has been aborted

#End Region

#Region " Global options and classes used for communication "

    ' regression test handler
    ' filter for selection of Revit elements
    ' REX Logger
    ' statistics
    ' functional options
    ' global options common to both modes of Revit2Robot module

#End Region

#Region " Global variables for the Robot application "

    ' Robot super bars

    ' Revit elements one to many mapping

    ' Loads

    ' Robot bar RUIDs
    ' Robot object RUIDs
    ' robot load case RUIDs
    ' robot load combination RUIDs
    ' robot load RUIDs
    ' Robot opening RUIDs
    ' Robot curtain wall RUIDs
    ' Robot RUID Synchronizer

    ' mapping
    ' changes collector

    ' REX Engine Loader

    ' Robot project preferences
    ' Robot object server
    ' Robot bar server
    ' Robot label server
    ' Robot case server

#Region " Objects extraction conditions "

    ' condition: number of the selected objects

    ' condition: array of the Revit selected elements: Revit Id

    ' condition: array of the Revit selected elements: 
    ' Revit OM member the user number (RM number) or 0 if RMNumber doesn't exist

    ' condition: array of the Revit selected elements: X coordinate of the first point
    ' condition: array of the Revit selected elements: Y coordinate of the first point
    ' condition: array of the Revit selected elements: Z coordinate of the first point

    ' condition: array of the Revit selected elements: X coordinate of the second point
    ' condition: array of the Revit selected elements: Y coordinate of the second point
    ' condition: array of the Revit selected elements: Z coordinate of the second point

#End Region

    ' Revit types used for the collection of the elements

    ' event handler string

#End Region

#Region "Revit2RobotExport"

    '''<summary>Export from the Revit to the Autodesk Robot program</summary>
    Sub Revit2RobotExport(Optional FilePath As String = "")

        ' RM view
        Dim RMView As RobotOM.RobotView
        ' view frame settings
        Dim GlobalView_DrawPicFrame As Boolean
        Dim GlobalView_ScalePictureFrame As Boolean

        ' start the process of COM registration
        ' (has to be do once)
        RM_COMInit()

        ' initialize debug modes
        InitDebugModes()
        ' initialize statistics
        TheRevitStatistics = New clRevitStatistics

        ' set the export to robot
        m_Revit2Robot = True
        ' The open-attempt flag is reset for each send.
        m_RMTriedToOpen = False

        m_ToFile = False
        ' Any non-empty FilePath switches to file mode, in which the project is saved and no view
        ' is shown. The empty default keeps interactive mode.
        If Len(FilePath) Then m_ToFile = True

        SetProgressStage(My.Resources.R2R_DRevit2RobotReadableShort & " - " & My.Resources.R2R_Send1, 0, True)

        TheRevitParameters.SetGeneralInstanceBindings()

        ' intialize of the classes with revit parameters
        TheRobotParameters = New clRobotParameters

        ' Robot event tracing is stopped for the whole send and resumed at the end only in
        ' interactive mode.
        RobotEvents_StopTracing()
        Dim TheRevitEventsScope As New RevitEventsScope

        If TheRevitParameters.PAR_Debug Then
            RevitUtl_Test()
        End If

        ' no update from partial send
        m_UpdateFromPartialSend = False

        SetProgressStage(My.Resources.R2R_ProgSharedParameterFile, 0, True)

#Region "Variable initialization"

        ' update of the frame data of the view
        Dim UpdateRobotView As Boolean = False

        ' revit element to export
        Dim TheRevitElement As Element
        ' Revit level
        Dim TheLevel As Level

        ' counter for displaying of the process
        Dim DoCount As Integer = 0

        ' numbers of Revit elements
        Dim RevitNumber As Integer = 0

        ' Errors are cleared before collection and reported after creation.
        ClearError()

        ' not used robot environment in the Robot
        Dim FirstRobotToImportRM As Boolean = True

        ' high cost parameter: export only region
        Dim UseExportScope As Boolean = False

        TheRevitParameters.SetRMUserNumberInstanceBinding()
        SetProgressStageEmptyText(My.Resources.R2R_ProgEmptyStage)

        ' initialize the definitions
        GridsInit()
        MaterialsInit()
        LoadsInit()
        BeamSystemsInit()
        CurtainWallsInit()
        StoreysInit()
        RM_RDimLabelsInit()
        RigidLinksInit()
        RCInit()
        ConnectionsInit()

        ' REX Engine Loader
        TheREXEngineLoader = New REXEngineLoader

        ' material names for codes
        Dim RobotConcreteNameCode As String = "CONCR"
        ' These codes are passed to SetRMMaterialNames and to element and object creation.
        Dim RobotSteelNameCode As String = "STEEL"
        Dim RobotTimberNameCode As String = "WOOD"

        ' elements to send: Revit Id and RM number
        Dim vElemIdToSend() As ElementId
        Dim vElemRMNumberToSend() As Integer

        ' the analysis-side numbers of each element sent as several analysis elements
        Dim vElemOneToManyRobotUNums As New Dictionary(Of Integer, List(Of Integer))

        ' ReDim x(0) gives one slot at index 0, so these arrays are never empty before
        ' registration.
        ReDim vElemIdToSend(0)
        ReDim vElemRMNumberToSend(0)
        Dim lNumber(0) As Integer

        ' clear the lists
        vElemOneToManyRobotUNums.Clear()

        ' number of elements to send
        Dim nElemToSend As Integer = 0
        ' number of Revit grids
        Dim NumberRevitGrids As Integer = 0
        ' number of Revit plan views
        Dim NumberRevitPlanViews As Integer = 0

        ' initializaition of the number of elements
        nElem = 0
        ' With nElem = 0 each condition array holds a single slot at index 0.
        ReDim vElemId(nElem)
        ReDim vElemRMNumber(nElem)

        ' initialization of the coordinates
        ReDim vElemStartX(nElem)
        ReDim vElemStartY(nElem)
        ReDim vElemStartZ(nElem)

        ReDim vElemEndX(nElem)
        ReDim vElemEndY(nElem)
        ReDim vElemEndZ(nElem)

        'initialization of the boundary and loading conditions
        'conditions in RM
        BoundaryConditionsInit()

        ' local variables
        Dim vRobotNodeSupport2Process(0) As Long
        Dim nRobotNodeSupport2Process As Integer
        Dim vRevitSupportFootingId(0) As ElementId
        Dim vRevitSupportName(0) As String
        Dim vRevitSupportX(), vRevitSupportY(), vRevitSupportZ() As Double
        Dim vRobotNodeSupportRadius(0) As Double
        ReDim vRevitSupportX(0)
        ReDim vRevitSupportY(0)
        ReDim vRevitSupportZ(0)
        nRobotNodeSupport2Process = 0

        ' special cases
        Dim SpecialCase(0) As ElementId
        Dim SpecialCaseRMNumber(0) As Integer
        Dim SpecialCaseCounter As Integer = 0

        ' default event handler string
        EventHandlerStr = ""

        ' group elements
        Dim ElementGroup(0) As Element
        Dim nElemGroup As Integer = 0

#End Region

#Region " Intitialize system variables and common scope objects "

        ' set the global variables of the module directly from the Revit document
        TheRevitProjectInfoElement = Nothing
        ' If no project info element is found here, the element loop below takes the first element
        ' of the project information category.
        TheRevitProjectInfoElement = GetProjectInfoElement()

        ' group scope
        TheRevitGroupsScope = New clRevitGroupsScope

        ' init robot super bars
        TheRobotSuperBars = New clRobotSuperBars

        ' init dicitionary for one to many 1 entity - k Robot objects
        TheRevitSuperElements = New clRevitOneToManyElements

        ' init revit loads
        TheRevitLoads = New clRevitLoads

        ' init RUIDs of Robot objects
        TheBarRUIDs = New clRobotRUIDs
        TheObjectRUIDs = New clRobotRUIDs
        TheLoadCaseRUIDs = New clRobotRUIDs
        TheLoadCombinationRUIDs = New clRobotRUIDs
        ' Loads, openings and curtain walls each have an Update and a Current store, and the
        ' global variable points at one of them. Retrieval and merge temporarily point the global
        ' at the Update store and then set it back to Current. The code that writes through the
        ' global therefore fills whichever store is selected at that moment.
        Dim TheLoadRUIDs_Update As New clRobotRUIDs
        Dim TheLoadRUIDs_Current As New clRobotRUIDs
        TheLoadRUIDs = TheLoadRUIDs_Current
        Dim TheOpeningRUIDs_Update As New clRobotRUIDs
        Dim TheOpeningRUIDs_Current As New clRobotRUIDs
        TheOpeningRUIDs = TheOpeningRUIDs_Current
        Dim TheCurtainWallRUIDs_Update As New clRobotRUIDs
        Dim TheCurtainWallRUIDs_Current As New clRobotRUIDs
        TheCurtainWallRUIDs = TheCurtainWallRUIDs_Current

        ' initialize the import RUID page layout
        ProjectInfo.SetRevitSuperElementsInProjectInfoInstanceBindings()
        ProjectInfo.SetRUIDsInProjectInfoInstanceBindings()

        ' init synchronizer or projectinfo for All objects except loads
        TheRUIDSynchronizer = New clRobotRUIDSynchronizer()

        ' init mapping table
        TheMapping = New clMapping

        ' init changes collector
        ' (only in REFRESH opertion)
        TheChangesColector = Nothing

        ' initialize the counter
        m_ObjNumber = 0

#End Region

#Region " Collect only needed Revit entities for performance "

        SetProgressStage(My.Resources.R2R_ProgReadElems, 0, True)

        ' get elements from the Revit
        Dim TheSelection As FilteredElementCollector = New FilteredElementCollector(TheRevitDocument)

        ' Only elements of the types in TheListOfUsedRevitTypes are collected.
        Dim TheRevitElements As IList(Of Element) = GetAllElements(TheRevitDocument, TheListOfUsedRevitTypes)

        ' update the offset before each send
        UpdateOriginOffsetBeforeSend(TheRevitElements)

#End Region

        ' readable name of the element
        Dim tmpStringTitile As String

        ' Progress is refreshed every 100 elements. With 250 elements the stage shows 100 and 200,
        ' and the line after the loop shows 250.
        For Each TheRevitElement In TheRevitElements

            ' increase the object counter
            DoCount += 1
            ' check index
            CheckAnalyticalModel(TheRevitElement)
            tmpStringTitile = TheRevitElement.ToString
            ' visualization of the progress/stage step
            If DoCount Mod 100 = 0 Then
                SetProgressStage(My.Resources.R2R_ProgReadElem & ": " & Format(DoCount, ""), 0, False)
            End If

            ' if no project info element is found try with the next element
            If TheRevitProjectInfoElement Is Nothing Then
                If TheRevitElement.Category IsNot Nothing AndAlso IsRevitCategory(TheRevitElement.Category, BuiltInCategory.OST_ProjectInformation) Then
                    TheRevitProjectInfoElement = TheRevitElement
                End If
            End If

            ' register if is structural or MEP and collect all basic data
            RegisterRevitElement4Process(TheRevitElement, SpecialCaseCounter, SpecialCase, nElemToSend, vElemIdToSend, vElemRMNumberToSend, nElemGroup, ElementGroup, UseExportScope, False)

            ' LOAD CASE or LOAD COMBINATION
            If TypeOf TheRevitElement Is LoadCase Or TypeOf TheRevitElement Is LoadCombination Then
                LoadsAdd(TheRevitElement)
                ' LEVEL
            ElseIf TypeOf TheRevitElement Is Level Then
                TheLevel = TheRevitElement
                StoreysAdd(TheLevel.Name, TheRevitElement.Id, TheLevel.ProjectElevation, True)
                ' BEAM SYSTEM
            ElseIf TypeOf TheRevitElement Is BeamSystem Then
                BeamSystemSet.Insert(TheRevitElement)
                ' GROUP
            ElseIf TypeOf TheRevitElement Is Group Then
                ' Groups are backed up so that ungrouping can be undone after the send.
                TheRevitGroupsScope.Backup(TheRevitElement)
                ' GRID
            ElseIf TypeOf TheRevitElement Is Grid Then
                Grids_AddRevitGrid(TheRevitElement)
                ' Plain grids are counted here. The multi-segment grid routine receives the
                ' counter itself.
                NumberRevitGrids = NumberRevitGrids + 1
                ' MULTI-SEGMENT GRID
            ElseIf TypeOf TheRevitElement Is MultiSegmentGrid Then
                Grids_AddRevitMultiSegmentGrid(TheRevitElement, NumberRevitGrids)
                ' VIEW
            ElseIf TypeOf TheRevitElement Is Autodesk.Revit.DB.View Then
                Grids_AddRevitView(TheRevitElement)
                Dim TheView As Autodesk.Revit.DB.View = TheRevitElement
                ' Only engineering plans and floor plans count as plan views for the send check.
                If TheView.ViewType = ViewType.EngineeringPlan Or TheView.ViewType = ViewType.FloorPlan Then
                    NumberRevitPlanViews = NumberRevitPlanViews + 1
                End If
            ElseIf TypeOf TheRevitElement Is Material Then
                AddMaterial(TheRevitElement, True)
            ElseIf TypeOf TheRevitElement Is ViewFamilyType Then
                StoreyRegisterViewFamilyType(TheRevitElement)
            End If

        Next

        ' This shows the final element count, which the every-100 update may have missed.
        SetProgressStage(My.Resources.R2R_ProgReadElem & ": " & Format(DoCount, ""), 0, False)

        ' store statistics
        TheRevitStatistics.WriteToLog()

        ' if there is at least one element to send
        If nElemToSend > 0 Or SpecialCaseCounter > 0 Or NumberRevitGrids > 0 Or NumberRevitPlanViews > 0 Then

            ' we can send
            Dim IsSend As Boolean = True

            ' if there is at least one structural element: send questions will not be asked
            If nElemToSend Or SpecialCaseCounter Then
                ' any structural element is selected: standard procedure
                IsSend = True
            ElseIf TheCommonOptions.SilentMode Then
                ' silent mode: grids and views only are not sent
                IsSend = False
                ' Zeroing these counts removes grids and views from the send check below and from
                ' the count given to ErrorReport.
                NumberRevitGrids = 0
                NumberRevitPlanViews = 0
            Else
                If MsgBox(My.Resources.R2R_GridsAndViewsOnly, MsgBoxStyle.YesNo, My.Resources.R2R_TITLE) = MsgBoxResult.Yes Then
                    IsSend = True
                    ' A yes here forces Views on, so backgrounds are created later even if the
                    ' option was off.
                    TheSendOptions.Views = True
                Else
                    IsSend = False
                    NumberRevitGrids = 0
                    NumberRevitPlanViews = 0
                End If
            End If

            ' is the send performed
            If IsSend = False Then
                ' no, do not send
                m_CommandAborted = True
            Else

                ' unconditional synchronizations will be blocked in filter of the elements for changes
                If (TheFilter.NoFilter Or TheSendOptions.Selection = clSendOptions.SelectionEnum.EntireProject) = False Then
                    TheRUIDSynchronizer = Nothing
                End If

                ' in the case if the export is performed for the selected elements
                If TheFilter.NoFilter = False AndAlso TheSendOptions.Selection = clSendOptions.SelectionEnum.CurrentSelection Then

                    ' initialize the Revit elements selection
                    SpecialCaseCounter = 0
                    ' These arrays are reset to their single initial slot before re-registration.
                    ReDim SpecialCase(SpecialCaseCounter)

                    nElemToSend = 0
                    ReDim vElemIdToSend(nElemToSend)
                    ReDim vElemRMNumberToSend(nElemToSend)

                    ' initialization of the row
                    nElemGroup = 0
                    ReDim ElementGroup(nElemGroup)

                    TheRevitConnections.Clear()

                    ' no export region
                    UseExportScope = False

                    ' initialize the counter
                    m_ObjNumber = 0

                    For Each TheElementId As ElementId In TheFilter.Selection

                        ' get the element
                        TheRevitElement = TheRevitDocument.GetElement(TheElementId)

                        DEBUG_ExamineParameters(TheRevitElement)
                        DEBUG_ExamineElement(TheRevitElement)

                        ' register if is structural or MEP and collect all basic data
                        RegisterRevitElement4Process(TheRevitElement, SpecialCaseCounter, SpecialCase, nElemToSend, vElemIdToSend, vElemRMNumberToSend, nElemGroup, ElementGroup, UseExportScope, True)
                    Next

                End If

                ' send any element? 
                If nElemToSend > 0 Or SpecialCaseCounter > 0 Or NumberRevitGrids > 0 Or NumberRevitPlanViews > 0 Then

                    ' ungroup the groups
                    If (nElemToSend > 0 Or SpecialCaseCounter > 0) Then
                        ' Groups are ungrouped only when structural elements are sent. The Restore
                        ' below uses the same condition, so the two must stay paired.
                        TheRevitGroupsScope.Ungroup()
                    End If

                    ' initialize loads
                    SetProgressStage(My.Resources.R2R_ProgLoads, 0, True)
                    ' Loads are collected after ungrouping, from the group elements registered
                    ' above.
                    LoadsAdd(nElemGroup, ElementGroup)

                    ' RM initialization for export process
                    If RM_Initialize4Export(RMView, FirstRobotToImportRM, UpdateRobotView, GlobalView_DrawPicFrame, GlobalView_ScalePictureFrame) = False Then
                        If (nElemToSend > 0 Or SpecialCaseCounter > 0) Then TheRevitGroupsScope.Restore()
                        If m_ToFile = False Then RobotEvents_StartTracing()
                        Return
                    End If
                    ' fire handler before the send
                    TheRegressionTest.BeforeSendAction()

                    ' if any structural element exists, if no then do nothing
                    If nElemToSend > 0 Or SpecialCaseCounter > 0 Then

                        ' update project info
                        ProjectInfo.SynchronizeSettings(TheRobotProjectPreferences, Revit2RobotRSAOnly.TheRobotApplication.Preferences)

                        ' set the meshing options  
                        If ProjectInfo.MeshOptionsStored(TheRevitProjectInfoElement) Then
                            ' Meshing options are read back from project info only when they were
                            ' stored there.
                            ProjectInfo.RetrieveRobotProjectInfo(TheRevitProjectInfoElement)
                        End If

                        ' set the material names
                        SetRMMaterialNames(RobotSteelNameCode, RobotConcreteNameCode, RobotTimberNameCode)

                        ' retrieve all robot object RUIDs to local storage
                        ProjectInfo.RetrieveRobotObjRUIDs()

                        ' creation of the Robot bars from Revit elements
                        SetProgressStage(My.Resources.R2R_ProgCreateElems, 0, True)

                        ' The load and support arrays passed here are passed again to
                        ' RM_PrepareSupports and RM_StructureCorrection.
                        RM_CreateElements(RevitNumber, nElemToSend, vElemIdToSend, vElemRMNumberToSend, vElemOneToManyRobotUNums,
                                          nRobotNodeSupport2Process, vRobotNodeSupport2Process, vRevitSupportX, vRevitSupportY, vRevitSupportZ,
                                          vRevitSupportFootingId, vRevitSupportName, vRobotNodeSupportRadius,
                                          RobotSteelNameCode, RobotConcreteNameCode, RobotTimberNameCode)

                        ' attribution of the elements: set cross-section
                        SetProgressStage(My.Resources.R2R_ProgAttrElems, 0, True)
                        ' The table of analysis-side numbers and lNumber filled at this step are used again by
                        ' SetComplexSendParameters for partial sends.
                        RM_AttributeElements(nElemToSend, vElemIdToSend, vElemRMNumberToSend, vElemOneToManyRobotUNums, lNumber)

                        ' repeat it!
                        If RobotCOMVersion.RM_IsCOMV20() = False Then
                            RM_AttributeElements(nElemToSend, vElemIdToSend, vElemRMNumberToSend, vElemOneToManyRobotUNums, lNumber)
                        End If

                        ' refresh robot display
                        If SpecialCaseCounter > 5 Then
                            RefreshRobotDisplay(RMView)
                        End If

                        ' creation of the Robot objects from Revit faces
                        SetProgressStage(My.Resources.R2R_ProgCreateObjs, 0, True)

                        ' Only a full send (no filter or entire project) reads Robot's existing
                        ' opening RUIDs, into the Update store. The global is then pointed back at
                        ' Current, so RM_CreateObjects records the new openings separately.
                        If TheFilter.NoFilter = True Or TheSendOptions.Selection = clSendOptions.SelectionEnum.EntireProject Then
                            TheOpeningRUIDs = TheOpeningRUIDs_Update
                            ProjectInfo.RetrieveRobotUpdateOpeningRUIDs()
                            TheOpeningRUIDs = TheOpeningRUIDs_Current
                        End If

                        RM_CreateObjects(RevitNumber, SpecialCaseCounter, SpecialCase, SpecialCaseRMNumber, RobotConcreteNameCode)

                        ProjectInfo.StoreRevitSuperElements()

                        ' Super bars are created only for a current-selection send that cannot
                        ' merge with the linked RTD file.
                        If TheFilter.NoFilter = False AndAlso TheSendOptions.Selection = clSendOptions.SelectionEnum.CurrentSelection Then
                            ' we orient on Robot linked rtd file
                            If CanMergeLinkedRTDFile() = False Then
                                TheLogger.Trace("RM_CreateSuperBars")
                                RM_CreateSuperBars()
                            End If
                        End If

                        ' retrieve the project info if the mesh options can't be retrieved
                        If ProjectInfo.CanRetrieveMeshOptions(TheRevitProjectInfoElement) = False Then
                            TheLogger.Trace("RetrieveRobotProjectInfo")
                            ProjectInfo.RetrieveRobotProjectInfo(TheRevitProjectInfoElement)
                        End If

                    End If
                End If
            End If
        End If

#Region " Report informations / errors "

        ' The reported total counts the created Revit elements plus grids and plan views. Counts
        ' zeroed above are not included.
        ErrorReport(RevitNumber + NumberRevitGrids + NumberRevitPlanViews, False)

#End Region

        ' check if the Application was initialized
        If Revit2RobotRSAOnly.TheRobotApplication Is Nothing = False Then

            ' orientation of the cross-sections
            SetProgressStage(My.Resources.R2R_ProgAttrSec, 0, True)
            SectionsDefine(m_BarServ, m_LabServ)
            ' set the rigid link 
            RigidLinks_RS2RM()

#Region " Create the loads from the Revit entities "

            ' the loads
            SetProgressStage(My.Resources.R2R_ProgAttrLoad, 0, True)

            If TheFilter.NoFilter = True Or TheSendOptions.Selection = clSendOptions.SelectionEnum.EntireProject Then
                TheLoadRUIDs = TheLoadRUIDs_Update
                ProjectInfo.RetrieveRobotUpdateLoadRUIDs()
                TheLoadRUIDs = TheLoadRUIDs_Current
            End If

            LoadsDefine(m_CasServ)

            ' set level masses
            SetProgressStage(My.Resources.R2R_ProgAttrStor, 0, True)
            StoreysDefine()

            ' create grids
            SetProgressStage(My.Resources.R2R_ProgAttrGrids, 0, True)
            Grids_RS2RM()

            ' beam system
            SetProgressStage(My.Resources.R2R_ProgBeamSystem, 0, True)
            BeamSystems_RS2RM()

            ' Unlike openings and loads, curtain wall RUIDs are retrieved for partial sends too.
            TheCurtainWallRUIDs = TheCurtainWallRUIDs_Update
            ProjectInfo.RetrieveRobotUpdateCurtainWallRUIDs()
            TheCurtainWallRUIDs = TheCurtainWallRUIDs_Current

            CurtainWalls_RS2RM()

#End Region

#Region " Prepare supports "

            ' A full send merges through the Update stores. Openings, curtain walls and loads are
            ' stored, the globals are switched to Update for MergeLinkedRTDFile, then restored to
            ' Current. A partial send passes only the registered elements and their numbers to the
            ' Robot parameters instead.
            If TheFilter.NoFilter = True Or TheSendOptions.Selection = clSendOptions.SelectionEnum.EntireProject Then
                SetProgressStage(My.Resources.R2R_ProgMerge, 0, True)

                ' add the Revit openings to the stack for the robot updated openings
                ProjectInfo.StoreRobotOpeningRUIDs()

                ' change to updated stack the openings
                TheOpeningRUIDs = TheOpeningRUIDs_Update

                ' add the Revit curtain walls to the stack for the robot updated curtain walls
                ProjectInfo.StoreRobotCurtainWallRUIDs()

                ' change to updated stack the curtain walls
                TheCurtainWallRUIDs = TheCurtainWallRUIDs_Update

                ' add the Revit loads to the stack for the robot updated loads
                ProjectInfo.StoreRobotLoadRUIDs()

                ' change to updated stack the loads
                TheLoadRUIDs = TheLoadRUIDs_Update

                ' merge is mandatory
                MergeLinkedRTDFile()

                TheOpeningRUIDs = TheOpeningRUIDs_Current
                TheCurtainWallRUIDs = TheCurtainWallRUIDs_Current
                TheLoadRUIDs = TheLoadRUIDs_Current

                ' initialize RM export parameters for all things
                TheRobotParameters.SetSendParameters(False)
            Else
                ' send by parts
                TheRobotParameters.SetComplexSendParameters(True, nElemToSend, vElemIdToSend, lNumber, SpecialCaseCounter, SpecialCase, SpecialCaseRMNumber)
            End If

            TheLogger.Trace("RM_PrepareSupports")
            ' UseExportScope is reset to False for current-selection sends, before it reaches the
            ' support preparation.
            RM_PrepareSupports(nRobotNodeSupport2Process, vRobotNodeSupport2Process, vRobotNodeSupportRadius, vRevitSupportFootingId, vRevitSupportName, vRevitSupportX, vRevitSupportY, vRevitSupportZ, UseExportScope)

#End Region

#Region " Create backgrounds "

            If TheSendOptions.Views Then
                SetProgressStage(My.Resources.R2R_ProgAttrViews, 0, True)
                Backgrounds_RS2RM()
            End If

#End Region

            ' conclude definition
            m_ObjServ.AutoRecalcHoles = True
            ' Clearing the storey filter leaves no storey filter set in Robot.
            Revit2RobotRSAOnly.TheRobotStructure.Storeys.FilterStorey = vbNullString

            ' structure correction
            If TheSendOptions.Correction Then
                SetProgressStage(My.Resources.R2R_ProgCorrect, 0, True)
                RM_StructureCorrection(nRobotNodeSupport2Process, vRobotNodeSupport2Process, vRobotNodeSupportRadius)
            End If

#Region " Perform calculation and import from Robot application "

            ' Each step keeps two flags: "Done" means the step was attempted, and the plain flag
            ' means it succeeded. A successful project calculation also counts as model
            ' generation, so the connections step below skips RobotUtl_ModelGeneration. For
            ' example, with Reinforcement and Connections both on and the calculation succeeding,
            ' Connections_RS2RM runs without a second generation. If the calculation fails,
            ' ModelGenerateNodeDone stays False and connections still try to generate the model.
            Dim ModelGenerateNode As Boolean = False
            Dim ProjectCalculatedNode As Boolean = False
            Dim ModelGenerateNodeDone As Boolean = False
            Dim ProjectCalculatedNodeDone As Boolean = False

            ' calculate reinforcement
            If TheCommonOptions.Reinforcement Then
                SetProgressStage(My.Resources.R2R_ProgRC, 0, True)
                If ProjectCalculatedNodeDone = False Then
                    If RobotUtl_ProjectCalculate() Then ModelGenerateNodeDone = True : ModelGenerateNode = True : ProjectCalculatedNode = True
                    ProjectCalculatedNodeDone = True
                End If
                If ProjectCalculatedNode Then RC_RS2RM()
            End If
            ' generate model connections only
            If TheCommonOptions.Connections Then
                SetProgressStage(My.Resources.R2R_ProgConnections, 0, True)
                If ModelGenerateNodeDone = False Then
                    If RobotUtl_ModelGeneration() Then ModelGenerateNode = True
                    ModelGenerateNodeDone = True
                End If
                If ModelGenerateNode Then Connections_RS2RM()
            End If

#End Region

            ' store Revit RUI to the Projectinfo entity parameter 
            If TheRevitProjectInfoElement Is Nothing = False Then
                ' Session ids are stored only when a project info element exists to hold them.
                StoreNewSessionIds()
            End If

            ' update the offset after each send
            UpdateOriginOffsetAfterSend()

            ' reset that project info RUID stack
            ProjectInfo.ClearRobotLoadRUIDs()
            ' The RUID stacks are cleared only after the merge and the session ids have used them.
            ProjectInfo.ClearRobotOpeningRUIDs()
            ProjectInfo.ClearRobotCurtainWallRUIDs()

            ' close defines for geometrical description and loads
            SectionsEnd()
            ' These End calls mirror the Init calls made before collection.
            LoadsEnd()
            BeamSystemsEnd()
            CurtainWallsEnd()
            MaterialsEnd()
            StoreysEnd()
            GridsEnd()
            RM_RDimLabelsEnd()
            BoundaryConditionsEnd()
            RCEnd()
            ConnectionsEnd()

            ' restore scope
            If (nElemToSend > 0 Or SpecialCaseCounter > 0) Then
                ' This matches the Ungroup condition above.
                TheRevitGroupsScope.Restore()
            End If

#Region " Set the view of the calculated data "

            ' the project is not saved into file: the available view is expected
            If m_ToFile = False Then
                ' get RM view
                RMView = Revit2RobotRSAOnly.TheRobotApplication.Project.ViewMngr.GetView(RM_ViewIndex())
            Else
                ' to file no graphical visualization
                RMView = Nothing
            End If

            ' RMView is Nothing in file mode, so no view is shown or redrawn.
            If RMView Is Nothing = False Then

                RMView.Visible = True
                RMView.Projection = RobotOM.IRobotViewProjection.I_VP_ISOMETRIC_Z

                ' update the frame data if needed
                If UpdateRobotView Then
                    ' The frame settings captured during initialization are written back only when
                    ' UpdateRobotView was set.
                    RMView.ParamsDisplay.Set(RobotOM.IRobotViewDisplayAttributes.I_VDA_DRAW_PICFRAME, GlobalView_DrawPicFrame)
                    RMView.ParamsDisplay.Set(RobotOM.IRobotViewDisplayAttributes.I_VDA_PICFRAME_SCALE, GlobalView_ScalePictureFrame)
                End If
                SetProgressStage(My.Resources.R2R_ProgRedraw, 0, True)
                Revit2RobotRSAOnly.TheRobotApplication.Interactive = True
                Revit2RobotRSAOnly.TheRobotStructure.Storeys.FilterStorey = vbNullString
                RMView.Redraw(1)
            End If

#End Region

            SetProgressStage(My.Resources.R2R_ProgEnd, 0, True)

            ' fire handler after the send
            TheRegressionTest.AfterSendAction()

            ' save the project if the export performed to the file
            If m_ToFile Then
                Revit2RobotRSAOnly.TheRobotApplication.Project.SaveAs(FilePath)
            Else
                Revit2RobotRSAOnly.TheRobotApplication.Interactive = True
            End If

#Region " Close the connection to the Autodesk Robot program "

            ' In interactive mode, or in file mode when Robot was already running, the session
            ' stays open and control is given back to the user. Only a file-mode send that started
            ' Robot closes both the project and Robot, keeping Robot in the state it had before
            ' the operation.
            If (m_ToFile = False) Or (m_ToFile And m_RobotWasOpened) Then
                ' in the file-mode: keep the same state of RSA as before the operation
                PROT_CloseSession(Revit2RobotRSAOnly.TheRobotApplication)
                ' de-strict
                Revit2RobotRSAOnly.TheRobotApplication.UserControl = True
            Else
                ' close the project file
                Revit2RobotRSAOnly.TheRobotApplication.Project.Close()
                PROT_CloseSession(Revit2RobotRSAOnly.TheRobotApplication)
                RM_Close()
            End If

#End Region

            ' set focus to Revit
            RevitAppActivate()

        End If

        ' Event tracing resumes only in interactive mode, matching the stop at the start.
        If m_ToFile = False Then
            ' resume event
            RobotEvents_StartTracing()
        End If

        ' debug section: get content of the Event handler str 
        Dim tmpLengRevit2Robot As Integer = EventHandlerStr.Length

    End Sub

#End Region

End Module
