' Moves structural data between a Revit document and Robot Structural Analysis, using SMX models
' that are stored inside each application's own data. OptionsRSA2RST first turns serialized
' transfer settings into the shared option objects. RST2RSA or RSA2RST then call EpilogInit to
' open a Robot session and reset the shared state, read the embedded SMX model and set the
' coordinate offset. They map SMX bars, panels and load cases to Revit element ids and run the
' grid, view, reinforcement, connection and result stages; EpilogEnd then releases everything.
' During a run, shared flags decide whether progress, warnings and log lines go to the SMX
' observer or to the Revit-side progress and log; Option Compare Text makes string comparisons
' such as the "lca:" prefix test case-insensitive.
Option Compare Text

Imports System.Reflection
Imports System.Xml.Serialization
Imports Autodesk.Revit.DB

''' <summary>
''' All members are shared, so the state kept in the shared fields belongs to the process; two
''' overlapping transfers would overwrite each other's mapping, observer and context flags.
''' </summary>
Public Class TransferEpilog

    ''' <summary>
    ''' Reads one transfer-settings XML string and fills the global common, send and update option
    ''' objects that the transfer routines and EpilogInit read later.
    ''' </summary>
    Public Shared Sub OptionsRSA2RST(ByVal strTransferSettings As String)
        Dim theReaderTransferSettings As New RobotTransferSettings

        ' The serializer is built from the type of a fresh instance, so the XML must match the
        ' RobotTransferSettings schema or Deserialize throws before any option object is replaced.
        Dim rReader As New XmlSerializer(theReaderTransferSettings.GetType)
        Dim sReader As New System.IO.StringReader(strTransferSettings)

        theReaderTransferSettings = rReader.Deserialize(sReader)
        sReader.Close()

        ' New option objects replace any earlier ones, so every option not set below keeps the
        ' default of its class rather than a value from a previous run.
        TheCommonOptions = New clCommonOptions
        TheSendOptions = New clSendOptions
        TheUpdateOptions = New clUpdateOptions

        If theReaderTransferSettings.Direction = 0 Then 'user oppted for updating the original model with design data
            ' In this branch the update settings go into TheCommonOptions and TheSendOptions;
            ' TheUpdateOptions keeps its fresh defaults.
            TheCommonOptions.Connections = theReaderTransferSettings.UpdateSettings.UpdateConnections
            TheCommonOptions.Reinforcement = theReaderTransferSettings.UpdateSettings.UpdateReinforcement
            TheSendOptions.Views = theReaderTransferSettings.UpdateSettings.UpdateBackgrounds
            If theReaderTransferSettings.UpdateSettings.UpdateScope = RobotUpdateSettings.EUpdateScope.Selection Then
                TheSendOptions.Selection = clSendOptions.SelectionEnum.CurrentSelection
            Else
                TheSendOptions.Selection = clSendOptions.SelectionEnum.EntireProject
            End If
            Dim theCaseSelfWeigthId As Object = theReaderTransferSettings.UpdateSettings.SelfWeightCase
            TheSendOptions.DeadLoadCase = 0
        Else
            ' In this branch the send settings go into TheCommonOptions and TheUpdateOptions, and
            ' the result flags below are set only for the with-results direction.
            TheCommonOptions.Connections = theReaderTransferSettings.SendSettings.SendConnections
            TheCommonOptions.Reinforcement = theReaderTransferSettings.SendSettings.SendReinforcement
            If theReaderTransferSettings.SendSettings.SendScope = RobotSendSettings.ESendScope.Selection Then
                TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRobotSelection
            Else
                TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.EntireProject
            End If
            If theReaderTransferSettings.Direction = RobotTransferSettings.EDirection.SendWithResults Then 'data was sent together with the analysis results
                ' RES_UpdateWithResults later makes RSA2RST map load cases, prepare boundary
                ' conditions and run the result transfer.
                Results.RES_UpdateWithResults = True
                TheUpdateOptions.Reactions = theReaderTransferSettings.SendSettings.SendAnalysisResults
                RES_AnalysisResultsModel = theReaderTransferSettings.SendSettings.SendAnalysisResultsModel
                RES_AnalysisResultsAnalysis = theReaderTransferSettings.SendSettings.SendAnalysisResultsAnalysis
                RES_AnalysisResultsDescription = theReaderTransferSettings.SendSettings.SendAnalysisResultsDescription
                TheUpdateOptions.TheoreticalReinforcement = theReaderTransferSettings.SendSettings.SendRequiredReinforcement
                RES_RequiredReinforcementModel = theReaderTransferSettings.SendSettings.SendRequiredReinforcementModel
                RES_RequiredReinforcementAnalysis = theReaderTransferSettings.SendSettings.SendRequiredReinforcementAnalysis
                RES_RequiredReinforcementDescription = theReaderTransferSettings.SendSettings.SendRequiredReinforcementDescription
            Else
                Results.RES_UpdateWithResults = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Transfer run that sets the send-to-Robot flag, reads the SMX model embedded in Robot and
    ''' applies grids, background views, reinforcement and connections. Every stage is wrapped so
    ''' that a failure only skips that stage; the function returns False on every path.
    ''' </summary>
    Public Shared Function RST2RSA(ByVal isRobotContext As Boolean, ByVal doc As Document, ByVal Optional observer As Autodesk.SMX.Core.IObserver = Nothing) As Boolean
        EpilogInit(isRobotContext, doc, observer)
        m_bIsSend2Robot = True

        Dim bCreateStructure As Boolean = False
        ' Touching the axis manager acts as a probe: if reaching it throws, bCreateStructure stays
        ' False and only the option flags can start the main block.
        Try
            Dim theAxis = TheRobotApplication.Project.AxisMngr
            bCreateStructure = True

        Catch ex As Exception
        End Try

        Dim theCase As Object = Nothing
        ' Loads_CanCreateDeadLoad can hand back a case object by reference, which is then passed
        ' to Loads_CreateDeadLoad.
        If Loads_CanCreateDeadLoad(theCase) = True Then
            Loads_CreateDeadLoad(theCase)
        End If

        ' Nothing below runs unless Robot answered the probe or at least one of reinforcement,
        ' connections or views was requested; EpilogEnd still runs either way.
        If bCreateStructure Or TheCommonOptions.Reinforcement Or TheCommonOptions.Connections Or TheSendOptions.Views Then
            embededSMX = GetRSAEmbededSMX()

            'set input parameters and get offset distance between RSA and RST
            If SetTransform(embededSMX) Then
                'RSA model ->  REVIT:

                'model initialization
                StoreysInit()
                ' The storey and grid init calls are paired with GridsEnd and StoreysEnd after all
                ' stages, and the existing comment there says that pairing clears the Keep flags.
                GridsInit()

                'mapping initialization  for Levels, Gridlines
                FindRevitLevelElements()
                FindRevitGridElements()
                FindRevitViewElements()

                'orientation and extent for Levels, Gridlines
                Try
                    ' Grid failures are swallowed so that views, reinforcement and connections are
                    ' still attempted.
                    Grids_RS2RM()
                Catch ex As Exception
                End Try

                'Background Views
                Try
                    If TheSendOptions.Views Then
                        SetProgressStage(My.Resources.R2R_ProgAttrViews)
                        Backgrounds_RS2RM()
                    End If
                Catch ex As Exception
                End Try

                'Connections are transferred only together with reinforcement
                If TheCommonOptions.Reinforcement Or TheCommonOptions.Connections Then
                    'mapping initialization for Frame and plates elements, rc materials 
                    BuildMaps(embededSMX)
                    ' These flags let the connection stage reuse work done by the reinforcement
                    ' stage instead of generating the Robot model a second time.
                    Try
                        Dim bModelGenerated As Boolean = False
                        Dim bAnalyzed As Boolean = False
                        Dim bReinforced As Boolean = False
                        Dim bModelDone As Boolean = False
                        'supports, linear and panel elements placement
                        If TheCommonOptions.Reinforcement Then
                            SetProgressStage(My.Resources.R2R_ProgRC)
                            If bModelDone = False Then
                                ' A successful project calculation counts as generated, analysed
                                ' and reinforced; if it fails, bAnalyzed stays False and the RC
                                ' mapping calls are skipped.
                                If RobotUtl_ProjectCalculate() Then
                                    bReinforced = True
                                    bModelGenerated = True
                                    bAnalyzed = True
                                End If
                                bModelDone = True
                            End If
                            If bAnalyzed Then
                                Try
                                    'materials, spring supports for plates
                                    RCInit()
                                    'orientation of panels, springs, linear rc elements 
                                    FindRevitRCElements()
                                    RC_RS2RM()
                                    'rc materials 
                                    RCEnd()
                                Catch ex As Exception
                                End Try
                            End If
                        End If

                        If TheCommonOptions.Connections Then
                            SetProgressStage(My.Resources.R2R_ProgConnections)
                            ' bReinforced is True only after a successful calculation; otherwise
                            ' model generation runs here, so connections need either a calculated
                            ' or a freshly generated model.
                            If bReinforced = False Then
                                If RobotUtl_ModelGeneration() Then
                                    bModelGenerated = True
                                End If
                                bReinforced = True
                            End If
                            If bModelGenerated Then
                                Try
                                    'materials
                                    MaterialsInit()
                                    ' Materials are opened first and closed last around the
                                    ' connection calls, so connection handling can use the
                                    ' material maps built by FindRevitMaterials.
                                    FindRevitMaterials()
                                    ConnectionsInit()
                                    FindRevitConnections()
                                    Connections_RS2RM()
                                    ConnectionsEnd()
                                    MaterialsEnd()
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                        SetProgressStage(My.Resources.R2R_ProgEnd)
                    Catch ex As Exception
                    End Try
                End If
                'Grids/levels initialization (clear .Keep  flags) -> for earlier levels/grids in ROBOT 
                GridsEnd()
                StoreysEnd()
            End If
        End If

        EpilogEnd()

        ' The result does not report success; callers get False whether or not any stage ran.
        Return False
    End Function

    ''' <summary>
    ''' Transfer run in the other direction, with the send-to-Robot flag cleared: it reads the SMX
    ''' model embedded in the Revit document, updates grids through the document's creation API and,
    ''' if requested, transfers results, reinforcement and connections. It returns False on every
    ''' path.
    ''' </summary>
    Public Shared Function RSA2RST(ByVal isRobotContext As Boolean, ByVal doc As Document, ByVal Optional observer As Autodesk.SMX.Core.IObserver = Nothing) As Boolean
        EpilogInit(isRobotContext, doc, observer)
        m_bIsSend2Robot = False

        ' Only the major assembly version is kept, for the missing Results Builder warning.
        Dim thisVersion As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major.ToString()

        embededSMX = GetRSTEmbededSMX()

        'set input parameters and get offset distance between RSA and RST
        If SetTransform(embededSMX) Then
            'REVIT ->  RSA
            StoreysInit()
            GridsInit()

            'mapping initialization for Levels, Gridlines
            FindRevitLevelElements()
            FindRevitGridElements()
            FindRevitViewElements()

            'orientation and extent for Levels, Gridlines
            Grids_RM2RS(TheRevitDocument.Create)

            'Frame and plates mapping initialization, rc materials 
            If TheCommonOptions.Reinforcement Or TheCommonOptions.Connections Or RES_UpdateWithResults Then
                ' Load cases are mapped only when results are transferred, because the result step
                ' needs Robot cases paired with Revit load cases.
                Dim bMapLoadCases As Boolean = False 'No load case creation for calculation results 
                If RES_UpdateWithResults Then
                    bMapLoadCases = True
                End If
                ' BuildMaps is called outside the Try below, so an exception it lets through
                ' leaves this method before GridsEnd, StoreysEnd and EpilogEnd.
                BuildMaps(embededSMX, bMapLoadCases)
                Try
                    Dim bResultModified = False

                    'Support conditions
                    If RES_UpdateWithResults Or TheCommonOptions.Reinforcement Then
                        BoundaryConditionsInit()
                        FindRevitBCElements()
                        FindRevitFootingElements()
                    End If

                    'Update results 
                    If RES_UpdateWithResults Then
                        ' RES_RM2RS reports whether it changed anything; that flag is passed on to
                        ' the reinforcement and connection stages.
                        Try
                            If RES_RM2RS() Then
                                bResultModified = True
                            End If
                        Catch ex As Exception
                            ' A FileNotFoundException whose message names ResultsBuilder gets a
                            ' specific warning; any other non-blank message is added to the
                            ' generic transfer-error text.
                            If Not String.IsNullOrWhiteSpace(ex.Message) Then
                                Dim fileException = TryCast(ex, System.IO.FileNotFoundException)
                                If ex.Message.Contains("ResultsBuilder") And fileException IsNot Nothing Then
                                    AddWarning("Cannot find Results Builder (a component of Structural Analysis Toolkit " & thisVersion & ").", -1)
                                Else
                                    AddWarning(My.Resources.R2R_WarnResultsTransferError & " " & ex.Message, -1)
                                End If
                            End If
                            ' This warning is added for every failure of the result step,
                            ' including one whose message is blank.
                            AddWarning(My.Resources.R2R_WarnResultsNotTransferred, -1)
                        End Try
                    End If
                    'Loading the Structural analysis toolkit via REXEngineLoader is not successfull => ResultsBuilder.dll is not loaded in Revit context

                    'Panels (surfaces) , Linear elements(bars) detailing 
                    If TheCommonOptions.Reinforcement Then
                        SetProgressStage(My.Resources.R2R_ProgRC)
                        Try
                            RCInit()
                            RC_RM2RS(bResultModified)
                            RCEnd()
                        Catch ex As Exception
                        End Try
                    End If

                    'springs in case of calculation results
                    If RES_UpdateWithResults Or TheCommonOptions.Reinforcement Then
                        ' Runs under the same condition as BoundaryConditionsInit, so each init is
                        ' matched by exactly one end.
                        BoundaryConditionsEnd()
                    End If

                    'connection, material models
                    If TheCommonOptions.Connections Then
                        SetProgressStage(My.Resources.R2R_ProgConnections)
                        Try
                            MaterialsInit()
                            FindRevitMaterials()
                            ConnectionsInit()
                            ' bResultModified is False unless the result step ran and returned
                            ' True.
                            Connections_RM2RS(bResultModified)
                            ConnectionsEnd()
                            MaterialsEnd()
                        Catch ex As Exception
                        End Try
                    End If

                Catch ex As Exception
                End Try
            End If
            'Grids/levels initialization (clear .Keep  flags) -> for earlier levels/grids in ROBOT 
            GridsEnd()
            StoreysEnd()
        End If

        EpilogEnd()

        Return False
    End Function

    ''' <summary>
    ''' True only between EpilogInit and EpilogEnd; every other IsEpilog4 check requires it.
    ''' </summary>
    Public Shared Function IsEpilog4SMX() As Boolean
        Return Epilog4SMX
    End Function

    ''' <summary>
    ''' Robot-side context: a transfer is active and the caller passed isRobotContext = True.
    ''' </summary>
    Public Shared Function IsEpilog4RSAContext() As Boolean
        If Epilog4SMX AndAlso m_bIsRobotContext Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Revit-side context: a transfer is active and the Robot-context flag is off, so it is the
    ''' complement of IsEpilog4RSAContext while Epilog4SMX is set.
    ''' </summary>
    Public Shared Function IsEpilog4RSTContext() As Boolean
        If Epilog4SMX AndAlso IsEpilog4RSAContext() = False Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' True only during RST2RSA, which sets m_bIsSend2Robot after EpilogInit clears it.
    ''' </summary>
    Public Shared Function IsEpilog4Send2Robot() As Boolean
        If Epilog4SMX AndAlso m_bIsSend2Robot Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' True during RSA2RST, and during any active run that has not set the send flag.
    ''' </summary>
    Public Shared Function IsEpilog4Send2Revit() As Boolean
        If Epilog4SMX AndAlso m_bIsSend2Robot = False Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' In Robot context the stage text goes to the observer as an Info message, and nItemId and
    ''' addToLog are ignored; otherwise it goes to the Progress module. nItemId defaults to 0, and
    ''' all exceptions are swallowed so reporting never stops a transfer.
    ''' </summary>
    Public Shared Sub SetProgressStage(stage As String, Optional nItemId As Integer = Nothing, Optional addToLog As Boolean = True)
        Try
            If IsEpilog4RSAContext() Then
                If observer IsNot Nothing Then
                    Dim msg As Autodesk.SMX.Core.Message = New Autodesk.SMX.Core.Message
                    msg.Type = Autodesk.SMX.Core.Message.MessageType.Info
                    msg.Data = stage
                    observer.Message(msg)
                End If
            Else
                Progress.SetProgressStage(stage, nItemId, addToLog)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same routing as SetProgressStage; the observer gets the resource text for the empty stage
    ''' because a message needs some text.
    ''' </summary>
    Public Shared Sub SetProgressStageEmpty()
        Try
            If IsEpilog4RSAContext() Then
                If observer IsNot Nothing Then
                    Dim msg As Autodesk.SMX.Core.Message = New Autodesk.SMX.Core.Message
                    msg.Type = Autodesk.SMX.Core.Message.MessageType.Info
                    msg.Data = My.Resources.R2R_ProgEmptyStage
                    observer.Message(msg)
                End If
            Else
                Progress.SetProgressStageEmpty()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Progress steps have no observer equivalent, so in Robot context this does nothing.
    ''' </summary>
    Public Shared Sub ProgressStep()
        If IsEpilog4RSAContext() Then
            'empty body
        Else
            Progress.ProgressStep()
        End If
    End Sub

    ''' <summary>
    ''' Warnings go to the observer as Warning messages in Robot context, otherwise to the
    ''' Revit-side log with the item id; with no observer in Robot context the warning is dropped.
    ''' </summary>
    Public Shared Sub AddWarning(sMsg As String, Optional nItemId As Integer = Nothing)
        Try
            If IsEpilog4RSAContext() Then
                If observer IsNot Nothing Then
                    Dim msg As Autodesk.SMX.Core.Message = New Autodesk.SMX.Core.Message
                    msg.Type = Autodesk.SMX.Core.Message.MessageType.Warning
                    msg.Data = sMsg
                    observer.Message(msg)
                End If
            Else
                Revit2Robot.TheLog.AddWarning(sMsg, nItemId)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Converts logger levels to observer message types: critical and error become Error, warning
    ''' becomes Warning, notice and log become Info.
    ''' </summary>
    Public Shared Sub Log(l As REX.Common.REXLogger.Level, msg As String)
        Try
            If IsEpilog4RSAContext() Then
                If observer IsNot Nothing Then
                    Dim msgType As Autodesk.SMX.Core.Message.MessageType = Autodesk.SMX.Core.Message.MessageType.Unknown
                    ' Any other level stays Unknown and is not sent to the observer; outside Robot
                    ' context every level reaches TheLogger.
                    If l = REX.Common.REXLogger.Level.lvCRITICAL Or l = REX.Common.REXLogger.Level.lvERROR Then
                        msgType = Autodesk.SMX.Core.Message.MessageType.Error
                    ElseIf l = REX.Common.REXLogger.Level.lvWARNING Then
                        msgType = Autodesk.SMX.Core.Message.MessageType.Warning
                    ElseIf l = REX.Common.REXLogger.Level.lvNOTICE Or l = REX.Common.REXLogger.Level.lvLOG Then
                        msgType = Autodesk.SMX.Core.Message.MessageType.Info
                    End If
                    If msgType <> Autodesk.SMX.Core.Message.MessageType.Unknown Then
                        Dim msgObs As Autodesk.SMX.Core.Message = New Autodesk.SMX.Core.Message
                        msgObs.Type = msgType
                        msgObs.Data = msg
                        observer.Message(msgObs)
                    End If
                End If
            Else
                Revit2Robot.TheLogger.Log(l, msg)
            End If
        Catch ex As Exception
        End Try
    End Sub

    '---------------- mapping routines ----------------
    Private Shared Function GetRSTEmbededSMX() As Autodesk.SMX.Core.Model
        ' A dummy observer is used so that exporter messages while the embedded model is read are
        ' not passed to the transfer's own observer.
        Dim observer As New Autodesk.SMX.Core.DummyObserver
        ' Using disposes the exporter after the returned model reference has been taken.
        Using exporter As New Autodesk.SMX.RvtNewAM.SMXExporter(TheRevitDocument, observer)
            Return exporter.EmbededModelSMX
        End Using
    End Function

    ''' <summary>
    ''' Same pattern as GetRSTEmbededSMX, but reads the model stored in Robot's parameters through
    ''' the shared Robot application.
    ''' </summary>
    Private Shared Function GetRSAEmbededSMX() As Autodesk.SMX.Core.Model
        Dim observer As New Autodesk.SMX.Core.DummyObserver
        Using exporter As New Autodesk.SMX.RSA.SMXExporter(TheRobotApplication, observer)
            Return exporter.GetEmbededSmxFromParams
        End Using
    End Function

    ''' <summary>
    ''' Sets the Revit-to-Robot offset from the Revit vector stored in the SMX data and returns
    ''' whether the transfer may go on.
    ''' </summary>
    Private Shared Function SetTransform(embededSmx As Autodesk.SMX.Core.Model) As Boolean
        Dim bApplyTransform As Boolean = False

        ' Starts at zero so a throwing read leaves a zero vector; that path still returns True
        ' with a zero offset.
        Dim xyz As List(Of Double) = New List(Of Double) From {0, 0, 0}
        Try
            xyz = Autodesk.SMX.RvtNewAM.RevitExternalSmxParams.GetSmxRevitVector(embededSmx.Data)
        Catch ex As Exception
        End Try
        ' Only a Nothing vector returns False, which makes both transfer routines skip all stages
        ' except EpilogEnd.
        If xyz Is Nothing Then
            Dim offset As New XYZ(0, 0, 0)
            clTransform.Instance.SetRST2RSAOffset(offset)
        Else
            ' The offset is the negated stored vector: a stored (10, -2, 3) gives an offset of
            ' (-10, 2, -3).
            Dim offset As New XYZ(-xyz(0), -xyz(1), -xyz(2))
            clTransform.Instance.SetRST2RSAOffset(offset)
            bApplyTransform = True
        End If

        Return bApplyTransform
    End Function

    ''' <summary>
    ''' Fills TheMapping with Robot unique ids for SMX bars and panels that have a Revit id and pass
    ''' the selection filter, and optionally maps load cases. An element whose ids cannot be read is
    ''' skipped.
    ''' </summary>
    Private Shared Sub BuildMaps(embededSmx As Autodesk.SMX.Core.Model, Optional mapLoadCases As Boolean = False)
        For Each smxBar As Autodesk.SMX.Core.Schema.Bar In embededSmx.Data.Bars
            ' Bars marked with RobotSuperBar = "1" are skipped, so only their member bars are
            ' mapped.
            If smxBar.GetSmxAttribute("RobotSuperBar") = "1" Then Continue For
            Dim rstId As Integer
            Try
                rstId = Autodesk.SMX.RvtNewAM.RevitExternalSmxParams.GetSmxRevitId(smxBar)
                ' The SMX element carries both ids: the Revit id is the map key, and the Robot id
                ' string is expanded into one or more Robot elements.
                If RSTIdSelected(rstId) Then
                    InsertBar2Mapping(Autodesk.SMX.RSA.ExternalSmxParams.GetSmxRobotId(smxBar), rstId)
                End If
            Catch ex As Exception
                Continue For
            End Try
        Next

        For Each smxPanel As Autodesk.SMX.Core.Schema.Panel In embededSmx.Data.Panels
            Dim rstId As Integer
            Try
                rstId = Autodesk.SMX.RvtNewAM.RevitExternalSmxParams.GetSmxRevitId(smxPanel)
                If RSTIdSelected(rstId) Then
                    InsertPanel2Mapping(Autodesk.SMX.RSA.ExternalSmxParams.GetSmxRobotId(smxPanel), rstId)
                End If
            Catch ex As Exception
                Continue For
            End Try
        Next

        ' All Robot cases are listed once and reused for every SMX load case; this loop has no
        ' Try, so a failing id read here is not caught inside BuildMaps.
        If mapLoadCases Then
            'Load Case mapping: 
            Dim coll As RobotOM.RobotCaseCollection = m_CasServ.GetAll
            Dim lCaseList As List(Of Object) = New List(Of Object)
            GetRobotLCases(coll, lCaseList)

            For Each c In embededSmx.Data.LoadCases
                Dim rsaId As String = Autodesk.SMX.RSA.ExternalSmxParams.GetSmxRobotId(c)
                Dim rstId As Integer = Autodesk.SMX.RvtNewAM.RevitExternalSmxParams.GetSmxRevitId(c)
                InsertLoadCase2Mapping(lCaseList, rsaId, rstId)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Decides whether a Revit element takes part; everything passes unless the run is on the Revit
    ''' side, a filter is set and the relevant option asks for the current selection.
    ''' </summary>
    Private Shared Function RSTIdSelected(ByVal rstId As Long) As Boolean
        'by default, all objects are send
        'in case of SEND2ROBOT (check selection filter, if it is set) 
        Dim bResult As Boolean = True
        ' In Robot context the function always returns True, so no selection filtering happens
        ' there.
        If IsEpilog4RSTContext() Then
            'sending from Revit 
            If IsEpilog4Send2Robot() Then
                If TheFilter.NoFilter = False And TheSendOptions.Selection = clSendOptions.SelectionEnum.CurrentSelection Then
                    Try
                        ' If the id does not resolve to an element, reading its Id throws and the
                        ' element counts as not selected.
                        Dim element As Element = TheRevitDocument.GetElement(New ElementId(rstId))
                        If TheFilter.Selection.Contains(element.Id) = False Then
                            bResult = False
                        End If
                    Catch ex As Exception
                        bResult = False
                    End Try
                End If
                'UPDATE RESULTS MODEL in REVIT
            ElseIf IsEpilog4Send2Revit Then
                ' Update runs filter only with the Revit-selection option; the Robot-selection
                ' option is handled in EpilogInit.
                If TheFilter.NoFilter = False And TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRevitSelection Then
                    Try
                        Dim element As Element = TheRevitDocument.GetElement(New ElementId(rstId))
                        If TheFilter.Selection.Contains(element.Id) = False Then
                            bResult = False
                        End If
                    Catch ex As Exception
                        bResult = False
                    End Try
                End If
            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Parses Robot numbers from an id string into rsaIds, clearing the list first.
    ''' </summary>
    Private Shared Sub IdsString2List(ByVal rsaIdString As String, ByVal rsaIds As List(Of Integer))
        Dim SepArray As Char() = New Char() {" "c, ":"c}
        Dim rsaId As Integer
        ' Splitting on spaces and colons turns "bar: 12 15" into "bar", "", "12" and "15".
        Dim IdArray = rsaIdString.Split(SepArray)

        rsaIds.Clear()

        For Each sId In IdArray
            ' Len returns a nonzero Integer for non-blank parts, which converts to True, so empty
            ' parts from repeated separators are skipped.
            If Len(Trim(sId)) Then
                ' Val reads only the leading number, so "bar" gives 0 and is dropped by the > 0
                ' test, "12" and "15" are kept, and CInt rounds a decimal such as "1.7" to 2.
                rsaId = CInt(Val(sId))
                If rsaId > 0 Then
                    rsaIds.Add(rsaId)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies every case in the Robot collection into CaseList after clearing it; Robot collections
    ''' are indexed from 1 to Count.
    ''' </summary>
    Private Shared Sub GetRobotLCases(ByVal CaseCol As RobotOM.RobotCaseCollection, ByVal CaseList As List(Of Object))
        Dim I As Integer
        Dim theCase As Object
        CaseList.Clear()
        For I = 1 To CaseCol.Count
            theCase = CaseCol.Get(I)
            CaseList.Add(theCase)
        Next I
    End Sub

    ''' <summary>
    ''' Converts an SMX load-case id such as "lca:3" into the UniqueId of the Robot simple case
    ''' numbered 3.
    ''' </summary>
    Private Shared Sub IdsLoadCaseNamesString2List(ByVal rsaIdString As String, ByVal rsaIds As List(Of Integer), ByVal CaseList As List(Of Object))
        Dim rsaCaseId As Integer
        ' With Option Compare Text this prefix test also matches "LCA:"; without the prefix the
        ' whole string is parsed as the number.
        If Left(rsaIdString, 4) = "lca:" Then
            rsaIdString = Right(rsaIdString, Len(rsaIdString) - 4)
        End If
        rsaCaseId = CInt(Val(rsaIdString))
        rsaIds.Clear()

        For Each theCase As Object In CaseList
            If TypeOf theCase Is RobotOM.RobotSimpleCase Then
                Dim theSimpleCase As RobotOM.RobotSimpleCase = theCase
                ' Only simple cases are compared, and the first one whose Number matches is taken;
                ' if none matches, rsaIds stays empty and no mapping is added.
                If theSimpleCase.Number = rsaCaseId Then
                    rsaIds.Add(theSimpleCase.UniqueId)
                    Exit For
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resolves each parsed bar number to a Robot bar and collects its UniqueId, because TheMapping
    ''' is set to UNUM ids in EpilogInit.
    ''' </summary>
    Private Shared Sub InsertBar2Mapping(ByVal rsaIdString As String, ByVal rstId As Integer)
        Dim rsaBarIds As List(Of Integer) = New List(Of Integer)
        Dim rsaRUBarIds As List(Of Integer) = New List(Of Integer)
        IdsString2List(rsaIdString, rsaBarIds)

        Dim rsaBarItem As RobotOM.RobotBar
        For Each rsaBarId In rsaBarIds
            rsaBarItem = Nothing
            Try
                ' A number with no matching bar leaves rsaBarItem Nothing, so that number is
                ' skipped instead of ending the mapping.
                rsaBarItem = m_BarServ.Get(rsaBarId)
            Catch ex As Exception
            End Try
            If rsaBarItem Is Nothing Then Continue For
            rsaRUBarIds.Add(rsaBarItem.UniqueId)
        Next

        Insert2Mapping(rsaRUBarIds, rstId)
    End Sub

    ''' <summary>
    ''' Same resolution as InsertBar2Mapping, for numbers of Robot objects (panels).
    ''' </summary>
    Private Shared Sub InsertPanel2Mapping(ByVal rsaIdString As String, ByVal rstId As Integer)
        Dim rsaPanelIds As List(Of Integer) = New List(Of Integer)
        Dim rsaRUPanelIds As List(Of Integer) = New List(Of Integer)
        IdsString2List(rsaIdString, rsaPanelIds)

        Dim rsaPanelItem As RobotOM.RobotObjObject
        For Each rsaPanelId In rsaPanelIds
            rsaPanelItem = Nothing
            Try
                rsaPanelItem = m_ObjServ.Get(rsaPanelId)
            Catch ex As Exception
            End Try
            If rsaPanelItem Is Nothing Then Continue For
            rsaRUPanelIds.Add(rsaPanelItem.UniqueId)
        Next

        Insert2Mapping(rsaRUPanelIds, rstId)
    End Sub

    ''' <summary>
    ''' Links a Robot simple case with the Revit load-case id.
    ''' </summary>
    Private Shared Sub InsertLoadCase2Mapping(ByVal CaseList As List(Of Object), ByVal rsaIdString As String, ByVal rstId As Integer)
        Dim rsaCaseIds As List(Of Integer) = New List(Of Integer)
        IdsLoadCaseNamesString2List(rsaIdString, rsaCaseIds, CaseList)
        Insert2Mapping(rsaCaseIds, rstId)
    End Sub

    ''' <summary>
    ''' With no ids nothing is mapped, with one id a one-to-one entry is added, and with several ids
    ''' a many-to-one entry is added.
    ''' </summary>
    Private Shared Sub Insert2Mapping(ByVal rsaRUIds As List(Of Integer), ByVal rstId As Integer)
        Dim nCount As Integer = rsaRUIds.Count
        If nCount = 1 Then
            TheMapping.InsertRMRSEntries(rsaRUIds(0), rstId)
        ElseIf nCount > 1 Then
            TheMapping.InsertManyRMToOneRSEntry(rsaRUIds, rstId)
            ' For the many-to-one case a Revit super element keyed by rstId is also recorded, with
            ' empty labels and ElementIds reset to exactly the given Robot unique ids.
            Dim superBarItem As clSuperBarItem = TheRevitSuperElements.Add(rstId, rstId)
            superBarItem.Labels = ""
            superBarItem.ElementIds.Clear()
            For Each item In rsaRUIds
                superBarItem.ElementIds.Add(item)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the Robot node number matched to a footing, or 0 when no match is found or the
    ''' footing is not selected.
    ''' </summary>
    Public Shared Function MapFootingRS2RMUNum(ByVal footing As FamilyInstance) As Integer
        Dim unumRM As Integer = 0
        If IsEpilog4SMX() Then
            If RSTIdSelected(footing.Id.Value) Then
                Dim bIsFoundingNode As Boolean = False
                If bIsFoundingNode Then
                    Dim footingGeom As New clRBCT_Geom
                    Dim nodeVect() As Double = New Double(3) {}
                    Dim foundGeom(3) As Double
                    footingGeom.InitPoint(foundGeom, 0, 0, 0)
                    ' Supported nodes are read from Robot once and cached in SupportedNodeList,
                    ' which EpilogInit and EpilogEnd clear, so later calls in the same run reuse
                    ' the list.
                    If SupportedNodeList.Count = 0 Then
                        'Support interaction: selects supported nodes
                        Dim nodeSelection As RobotOM.RobotSelection = TheRobotStructure.Selections.CreatePredefined(RobotOM.IRobotPredefinedSelection.I_PS_SUPPORTS)
                        Dim selCount As Integer = nodeSelection.Count
                        If selCount > 0 Then
                            For cnt As Integer = 1 To selCount
                                Dim existedNodeRS = CType(m_NodServ.Get(nodeSelection.Get(cnt)), RobotOM.RobotNode)
                                ' Nodes with a number that is not positive are left out of the
                                ' cache.
                                If existedNodeRS.Number > 0 Then
                                    SupportedNodeList.Add(existedNodeRS)
                                End If
                            Next
                        End If
                    End If

                    'Map FootingRS2RMUNum: Assume the RM2RS mapping is the closest node to the face centroid. Footing has no Calculation Point, so SetFaceCalcPointOnNode cannot be used.
                    For Each nModel In SupportedNodeList
                        Dim nodeGeomRS(3) As Double
                        ' Each node's Robot coordinates are converted into Revit coordinates with
                        ' the offset set by SetTransform before the distance is measured.
                        clTransform.Instance.PointRSA2RST(nModel.X, nModel.Y, nModel.Z, nodeGeomRS(0), nodeGeomRS(1), nodeGeomRS(2))
                        footingGeom.InitVect(nodeVect, foundGeom(0) - nodeGeomRS(0), foundGeom(1) - nodeGeomRS(1), foundGeom(2) - nodeGeomRS(2))
                        ' The first node within 0.000001 of the footing point wins, and the loop
                        ' stops there.
                        If footingGeom.VectorLength(nodeVect) <= 0.000001 Then
                            unumRM = nModel.Number
                            Exit For
                        End If
                    Next
                End If
            End If
        End If
        Return unumRM
    End Function

    ''' <summary>
    ''' Resets the shared run state and opens a Robot session; both transfer routines call it first
    ''' and pair it with EpilogEnd. Epilog4SMX is set first, so the context checks report an active
    ''' transfer from here on.
    ''' </summary>
    Private Shared Sub EpilogInit(ByVal isRobotContext As Boolean, ByVal doc As Document, ByVal observer_ As Autodesk.SMX.Core.IObserver)
        Epilog4SMX = True
        m_bIsSend2Robot = False
        observer = observer_
        m_bIsRobotContext = isRobotContext

        TheMapping = New clMapping
        ' Mappings store Robot unique ids, which is why the insert helpers convert Robot numbers
        ' to UniqueId.
        TheMapping.RobotIdType = clMapping.RMIdType.UNUM

        TheREXEngineLoader = New REXEngineLoader()
        TheRevitSuperElements = New clRevitOneToManyElements

        ' A new Robot application object is created each run, and all structure services below
        ' come from it.
        TheRobotApplication = New RobotOM.RobotApplicationClass
        TheRobotProjectPreferences = TheRobotApplication.Project.Preferences
        TheRobotStructure = TheRobotApplication.Project.Structure
        m_ObjServ = TheRobotStructure.Objects
        m_NodServ = TheRobotStructure.Nodes
        m_BarServ = TheRobotStructure.Bars
        m_LabServ = TheRobotStructure.Labels
        m_CasServ = TheRobotStructure.Cases
        RM_RDimSetLabelServer(m_LabServ)

        SupportedNodeList.Clear()

        PROT_OpenSession(TheRobotApplication)
        ' Reads TheUpdateOptions, which OptionsRSA2RST replaces, and takes the current Robot
        ' object and node selections only for the Robot-selection option.
        If TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRobotSelection Then
            TheRobotObjectSelection = TheRobotStructure.Selections.Get(RobotOM.IRobotObjectType.I_OT_OBJECT)
            TheRobotNodeSelection = TheRobotStructure.Selections.Get(RobotOM.IRobotObjectType.I_OT_NODE)
        End If

        m_bSavedRobotInteractive = False
        ' Robot is made non-interactive during the transfer; the flag records that it was
        ' interactive so EpilogEnd turns interactivity back on only in that case.
        If TheRobotApplication.Interactive <> 0 Then
            m_bSavedRobotInteractive = True
            TheRobotApplication.Interactive = 0
        End If

        TheRevitDocument = doc
        TheRevitApplication = TheRevitDocument.Application
        TheRevitParameters = New clRevitParameters
        TheRevitParameters.RevitParametersInit()

        TheREXFamilyConverter = New Global.REX.ContentGenerator.Converters.REXFamilyConverter
        TheRVTFamilyConverter = New Global.REX.ContentGenerator.Converters.RVTFamilyConverter(TheRevitDocument, False)
        ' Both converter init flags start False, so any lazy setup that depends on them runs again
        ' in each transfer.
        TheRVTFamilyConverterInit = False
        TheREXFamilyConverterInit = False
    End Sub

    ''' <summary>
    ''' Undoes EpilogInit: closes the Robot session, restores interactivity if it was switched off
    ''' and drops the mapping, converters and cached nodes.
    ''' </summary>
    Private Shared Sub EpilogEnd()
        m_bIsSend2Robot = False
        observer = Nothing

        PROT_CloseSession(TheRobotApplication)
        If m_bSavedRobotInteractive Then
            ' Interactivity is set back to -1 rather than to the value saved before the run.
            TheRobotApplication.Interactive = -1
        End If

        TheMapping = Nothing

        TheREXEngineLoader = Nothing
        TheRevitSuperElements = Nothing

        TheREXFamilyConverter = Nothing
        TheRVTFamilyConverter = Nothing
        TheRVTFamilyConverterInit = False
        TheREXFamilyConverterInit = False

        SupportedNodeList.Clear()

        ' Cleared last, so IsEpilog4 checks made by the calls above still see an active run, and
        ' reporting falls back to Progress and TheLog afterwards.
        Epilog4SMX = False
    End Sub

    ''' <summary>
    ''' Marks an active transfer, set by EpilogInit and cleared by EpilogEnd.
    ''' </summary>
    Private Shared Epilog4SMX As Boolean = False

    Private Shared m_bIsRobotContext As Boolean
    Private Shared m_bIsSend2Robot As Boolean
    Private Shared m_bSavedRobotInteractive As Boolean = False
    ''' <summary>
    ''' Target for messages in Robot context; it is replaced on each EpilogInit and set back to
    ''' Nothing in EpilogEnd.
    ''' </summary>
    Private Shared observer As Autodesk.SMX.Core.IObserver = Nothing
    ''' <summary>
    ''' Embedded model of the current run, read from Robot in RST2RSA and from Revit in RSA2RST.
    ''' </summary>
    Private Shared embededSMX As Autodesk.SMX.Core.Model = Nothing

    'support conditions
    Private Shared SupportedNodeList As List(Of RobotOM.RobotNode) = New List(Of RobotOM.RobotNode)
End Class
