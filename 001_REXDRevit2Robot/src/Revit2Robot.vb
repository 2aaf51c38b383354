' Connects a Revit external command to the Robot structural analysis application through its COM
' object model and prepares a Robot project for export. It holds that work's shared state as
' module-level globals: converters, Robot servers, identifier maps and counters. The usual order
' is InitRevitContext once, then SetRevitDocument for each command, then RM_Initialize4Export.
' That call starts Robot through RM_Initialise when no application is held, then creates or
' rebinds the project structure. RM_Close releases the COM objects and clears the references, so a
' later export starts Robot again.
Imports System.Runtime.InteropServices
Imports Autodesk.Revit.DB
Imports System.IO
Imports REX.DRevit2Robot.REX.Geometry
Imports REX.DRevit2Robot.REX.Geometry.Revit
Imports REX.DRevit2Robot.REX.Geometry.Structure
Imports REX.Reinforcement
Imports REX.Common
Imports REX.DRevit2Robot.REX.Framework
Imports REX.SteelConnection
Imports REX.Foundation
Imports REX.ContentGenerator.Common
Imports REX.ContentGenerator.Converters
Imports Scripting

Partial Module Revit2Robot
    ''' <summary>
    ''' Win32 call that returns the id of the running process; NAV_CreateRobotApplication passes it
    ''' to the navigator server when embedding.
    ''' </summary>
    Public Declare Function GetCurrentProcessId Lib "kernel32" () As Long

#Region "Revit version"
    ''' <summary>
    ''' Major and minor numbers that RevitToRobotVersion joins with the date constant into one
    ''' version string.
    ''' </summary>
    Public Const RevitToRobotVersionMajor As Integer = 23
    Public Const RevitToRobotVersionMinor As Integer = 0
    Public Const RevitToRobotVersionDate As String = "20100330"
#End Region
#Region "Application wide globals"

    Public m_result As Autodesk.Revit.UI.Result
    Public m_resultMessage As String

    Public m_protectionFailed As Boolean
    Public m_RobotWasOpened As Boolean
    Public m_Revit2Robot As Boolean
    Public m_ToFile As Boolean
    Public m_ProjectNeverExported As Boolean
    Public m_SectionNotReplaced As Boolean

    ''' <summary>
    ''' Update switches start as True, so every category is included unless other code turns it off.
    ''' </summary>
    Public UpdateWalls As Boolean = True
    Public UpdateFloors As Boolean = True
    Public UpdateSlopedSlabs As Boolean = True
    Public UpdateHorizontalFloors As Boolean = True
    ''' <summary>
    ''' These m_RM flags record how the Robot side ended up; RM_Initialise sets m_RMTriedToOpen as
    ''' soon as it starts.
    ''' </summary>
    Public m_RMParamNotFound As Boolean
    Public m_RMParamZero As Boolean
    Public m_RMTriedToOpen As Boolean
    Public m_RMProjectValidated As Boolean
    Public m_RMProjectCreatedFromSelection As Boolean
    Public m_UpdateFromPartialSend As Boolean
    Public m_CommandAborted As Boolean
    Public EventHandlerStr As String = ""
    ' project file path
    Public TheFilePath As String = ""

    ''' <summary>
    ''' Journal and regression-test helpers are recreated by InitRevitContext, not by
    ''' SetRevitDocument.
    ''' </summary>
    Public TheRevitJournal As clRevitJournal
    Public TheRegressionTest As clRegressionTest
#End Region
#Region "RM globals"
    ''' <summary>
    ''' Shared option and export objects are module-wide, so every routine of the module sees the
    ''' same instance once it has been assigned.
    ''' </summary>
    Public TheFilter As clFilter
    Public TheLog As clLog
    'Constants
    Public Const DEFAULT_KZ As Double = 10000
    'User options
    Public TheLogger As REXLogger
    Public TheRevitStatistics As clRevitStatistics
    Public TheUpdateOptions As clUpdateOptions
    Public TheCommonOptions As clCommonOptions
    Public TheRevitParameters As clRevitParameters
    Public TheRevitGroupsScope As clRevitGroupsScope
    'Export data
    Public TheRobotParameters As clRobotParameters
    Public TheRobotSuperBars As clRobotSuperBars
    Public TheRevitSuperElements As clRevitOneToManyElements
    Public TheRevitLoads As clRevitLoads
    Public StructuralTypeBeam As Autodesk.Revit.DB.Structure.StructuralType
    Public StructuralTypeBrace As Autodesk.Revit.DB.Structure.StructuralType
    Public StructuralTypeColumn As Autodesk.Revit.DB.Structure.StructuralType
    Public StructuralTypeFooting As Autodesk.Revit.DB.Structure.StructuralType
    Public StructuralTypeNonStuctural As Autodesk.Revit.DB.Structure.StructuralType
    ''' <summary>
    ''' Revit parameter spec ids, filled by InitRevitContext; they stay Nothing until it runs.
    ''' </summary>
    Public ParTypeInteger As ForgeTypeId
    Public ParTypeNumber As ForgeTypeId
    Public ParTypeText As ForgeTypeId
    ''' <summary>
    ''' Each family converter has a flag that InitCGConverters sets after configuring it;
    ''' SetRevitDocument creates new converters and clears both flags.
    ''' </summary>
    Public TheREXFamilyConverter As REXFamilyConverter
    Public TheREXFamilyConverterInit As Boolean
    Public TheRVTFamilyConverter As RVTFamilyConverter
    Public TheRVTFamilyConverterInit As Boolean
    ''' <summary>
    ''' Maps of Robot identifiers for bars, objects, load cases, combinations, loads, openings and
    ''' curtain walls, kept as separate instances per kind.
    ''' </summary>
    Public TheBarRUIDs As clRobotRUIDs
    Public TheObjectRUIDs As clRobotRUIDs
    Public TheLoadCaseRUIDs As clRobotRUIDs
    Public TheLoadCombinationRUIDs As clRobotRUIDs
    Public TheLoadRUIDs As clRobotRUIDs
    ''' <summary>
    ''' The element maps come in current, old and new sets for cases and combinations.
    ''' </summary>
    Public TheLoadCaseElemRUIDs As clRobotElemRUIDs
    Public TheLoadCombinationElemRUIDs As clRobotElemRUIDs
    Public TheLoadCaseOldElemRUIDs As clRobotElemRUIDs
    Public TheLoadCombinationOldElemRUIDs As clRobotElemRUIDs
    Public TheLoadCaseNewElemRUIDs As clRobotElemRUIDs
    Public TheLoadCombinationNewElemRUIDs As clRobotElemRUIDs
    Public TheOpeningRUIDs As clRobotRUIDs
    Public TheCurtainWallRUIDs As clRobotRUIDs
    Public TheRUIDSynchronizer As clRobotRUIDSynchronizer
    Public TheMapping As clMapping
    Public TheChangesColector As clChangesCollector
    Public TheREXEngineLoader As REXEngineLoader
    Public TheNavigatorApplication As Object
    Public TheRobotProjectPreferences As RobotOM.RobotProjectPreferences
    Public RSA360EntitlementsFailed As Boolean
    Public RSA360NotSignedIn As Boolean
    ''' <summary>
    ''' Robot selections for objects and nodes, taken from the structure in RM_SetExportStructure.
    ''' </summary>
    Public TheRobotObjectSelection As RobotOM.RobotSelection 'RM interface
    Public TheRobotNodeSelection As RobotOM.RobotSelection 'RM interface
    Public m_ObjServ As RobotOM.RobotObjObjectServer ' struktúra objektumok 
    Public m_NodServ As RobotOM.RobotNodeServer ' szerkezeti csomópontok 
    Public m_BarServ As RobotOM.RobotBarServer ' rúd elemek 
    Public m_LabServ As RobotOM.RobotLabelServer ' címkék 
    ''' <summary>
    ''' Robot servers cached from the current structure; RM_PrepareNewStructure and
    ''' RM_SetExportStructure bind them, and RM_Close clears them.
    ''' </summary>
    Public m_CasServ As RobotOM.RobotCaseServer
    ''' <summary>
    ''' Two reusable point arrays, created by RM_Initialise through the Robot component factory and
    ''' released in RM_Close.
    ''' </summary>
    Public m_PointsArray As RobotOM.RobotPointsArray
    Public m_PointsArrayExt As RobotOM.RobotPointsArray
    Public m_NodNumber As Integer ' struktúra csomópontok száma 
    Public m_NodFreeNumber As Integer ' első szabad csomópontszám 
    Public m_ObjNumber As Integer ' struktúra objektumok száma 
    ''' <summary>
    ''' RM_PrepareNewStructure and RM_SetExportStructure reset this id to 0 for each new structure.
    ''' </summary>
    Public m_UniqueId As Integer ' Revit element UNIQUEID required for Site objects manipulation (delete) 
    Public m_ThicknessName As String
    Public m_ThicknessMaterName As String
    Public m_Thickness As Double
    Public m_zOffset As Double
    Public m_RevitElement As Element ' Referencia az aktuálisan feldolgozott REVIT elemre 
    Public m_IsStrExtentsSet As Boolean ' True if structural extents set 
    Public m_xMinStrExtents As Double
    Public m_yMinStrExtents As Double
    Public m_zMinStrExtents As Double
    Public m_xMaxStrExtents As Double
    Public m_yMaxStrExtents As Double
    Public m_zMaxStrExtents As Double
    Public nElem As Integer
    Public vElemId() As ElementId
    Public vElemRMNumber() As Integer
    Public vElemStartX() As Double
    Public vElemStartY() As Double
    Public vElemStartZ() As Double
    Public vElemEndX() As Double
    Public vElemEndY() As Double
    Public vElemEndZ() As Double
    Private vElem2Delete() As ElementId
    Private nElem2Delete As Integer
    Private vUndefinedSuperbars() As Integer
    Private nUndefinedSuperbars As Integer
    ''' <summary>
    ''' COM dictionary from the Scripting runtime, imported above.
    ''' </summary>
    Private RobotElemUsedSet As Scripting.Dictionary
#End Region
    ''' <summary>
    ''' Panel label accessors start as Nothing until other code assigns them.
    ''' </summary>
    Public GlobalRMSetPanelReinfLabelAcc As clRMSetObjLabelAcc = Nothing
    Public GlobalRMSetPanelCalcLabelAcc As clRMSetObjLabelAcc = Nothing
#Region "REX constants"
    ''' <summary>
    ''' Absolute tolerance of one millionth, used for near-zero comparisons.
    ''' </summary>
    Public Const ABS_EPS As Double = 0.000001
    Public Const REVIT_FOOTING As String = "Revit footing"
    Public Const REVIT_THICKNESS As String = "Revit TH_"
#End Region

#Region "units translation constants, default param values and related RM settings"
    ''' <summary>
    ''' Exact foot length in metres (12 × 0.0254), so 10 ft converts to 3.048 m.
    ''' </summary>
    Public Const FEET2METERS As Double = 0.3048
    ''' <summary>
    ''' Inch in metres; the trailing digits are the binary double form of 0.0254.
    ''' </summary>
    Public Const INCH2METERS As Double = 0.025400000000000002
    Public Const Pi As Double = 3.14159265358979
    Public m_IsRMBuildingTemplate As Boolean = False
    Public Const MESH_SIZE_DIV As Double = 40.0
    ''' <summary>
    ''' Declared as variables, not constants, so these coefficients can be changed at run time.
    ''' </summary>
    Public FAT_EPS_COEFF As Double = 100
    Public VERY_FAT_EPS_COEFF As Double = 10000
    ''' <summary>
    ''' Dictionaries keyed by an integer number, each holding a Revit element id; InitRevitContext
    ''' creates them empty.
    ''' </summary>
    Private _NewBarsToRefineAfterAdd As Dictionary(Of Integer, ElementId)
    Private _NewPanelsToRefineAfterAdd As Dictionary(Of Integer, ElementId)
#End Region

#Region "Footing"
    ''' <summary>
    ''' Footing data is kept in parallel arrays that share one index, with counters beside them.
    ''' </summary>
    Private vRevitFootingX() As Double
    Private vRevitFootingY() As Double
    Private vRevitFootingZ() As Double
    Private vRevitFootingRadius() As Double
    Private vRevitFootingId() As ElementId
    Private vRevitFootingExists() As Boolean
    Private nRevitFooting As Integer
    Private nRevitFootingAll As Integer
#End Region
    ''' <summary>
    ''' Revit API types this module works with; InitRevitContext fills the list.
    ''' </summary>
    Private TheListOfUsedRevitTypes As List(Of System.Type)
    'Revit context version
    Public ReadOnly RevitToRobotVersion As String = Trim(Str(RevitToRobotVersionMajor)) & "." & Trim(Str(RevitToRobotVersionMinor)) & "." & RevitToRobotVersionDate
    ''' <summary>
    ''' One-time setup that copies Revit enumeration and spec values into globals and creates the
    ''' helper objects that SetRevitDocument does not touch.
    ''' </summary>
    Public Sub InitRevitContext()
        StructuralTypeBeam = Autodesk.Revit.DB.Structure.StructuralType.Beam
        StructuralTypeBrace = Autodesk.Revit.DB.Structure.StructuralType.Brace
        StructuralTypeColumn = Autodesk.Revit.DB.Structure.StructuralType.Column
        StructuralTypeFooting = Autodesk.Revit.DB.Structure.StructuralType.Footing
        StructuralTypeNonStuctural = Autodesk.Revit.DB.Structure.StructuralType.NonStructural
        ParTypeInteger = SpecTypeId.Int.Integer
        ParTypeNumber = SpecTypeId.Number
        ParTypeText = SpecTypeId.String.Text
        TheRevitParameters = New clRevitParameters
        TheRevitJournal = New clRevitJournal
        TheRegressionTest = New clRegressionTest
        _NewBarsToRefineAfterAdd = New Dictionary(Of Integer, ElementId)
        _NewPanelsToRefineAfterAdd = New Dictionary(Of Integer, ElementId)
        ' The list is rebuilt on every call, so calling this again replaces it instead of adding
        ' duplicates.
        TheListOfUsedRevitTypes = New List(Of System.Type) From {
            GetType(Autodesk.Revit.DB.FamilyInstance),
            GetType(Autodesk.Revit.DB.FamilySymbol),
            GetType(Autodesk.Revit.DB.Wall),
            GetType(Autodesk.Revit.DB.Floor),
            GetType(Autodesk.Revit.DB.Level),
            GetType(Autodesk.Revit.DB.Material),
            GetType(Autodesk.Revit.DB.Opening),
            GetType(Autodesk.Revit.DB.WallFoundation),
            GetType(Autodesk.Revit.DB.Structure.BoundaryConditions),
            GetType(Autodesk.Revit.DB.View),
            GetType(Autodesk.Revit.DB.ViewFamilyType),
            GetType(Autodesk.Revit.DB.Group),
            GetType(Autodesk.Revit.DB.BeamSystem),
            GetType(Autodesk.Revit.DB.Grid),
            GetType(Autodesk.Revit.DB.MultiSegmentGrid),
            GetType(Autodesk.Revit.DB.WallType),
            GetType(Autodesk.Revit.DB.FloorType),
            GetType(Autodesk.Revit.DB.Structure.LoadBase),
            GetType(Autodesk.Revit.DB.Structure.LoadCase),
            GetType(Autodesk.Revit.DB.Structure.LoadCombination),
            GetType(Autodesk.Revit.DB.Structure.LoadNature),
            GetType(Autodesk.Revit.DB.Structure.PointLoadType)}
    End Sub
    ''' <summary>
    ''' Drops the navigator object so that NAV_CreateRobotApplication skips the embedding branch
    ''' until a navigator is assigned again.
    ''' </summary>
    Private Sub ClearNavigatorObject()
        TheNavigatorApplication = Nothing
    End Sub
    ''' <summary>
    ''' Binds the module to the document of the current command and resets everything tied to an
    ''' earlier command. That includes the Robot application and preferences, the library file
    ''' caches and both family converters. Because of this, RM_Initialize4Export and
    ''' InitCGConverters set them up again.
    ''' </summary>
    Public Sub SetRevitDocument(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData)

        RevitUtl.TheRevitCommandData = commandData
        RevitUtl.TheRevitApplication = RevitUtl.TheRevitCommandData.Application.Application
        RevitUtl.TheRevitDocument = RevitUtl.TheRevitCommandData.Application.ActiveUIDocument.Document

        ' With the application cleared, the next RM_Initialize4Export call goes through
        ' RM_Initialise and connects again.
        Revit2RobotRSAOnly.TheRobotApplication = Nothing
        TheRobotProjectPreferences = Nothing

        ' Both caches are cleared and the Nothing values are passed to modFileUtl, so it holds no
        ' lists from an earlier document.
        RevitUtl.TheLibraryFileNamesCache = Nothing
        RevitUtl.TheLibraryTxtFileNamesCache = Nothing
        modFileUtl.SetLibraryFileNamesCaches(RevitUtl.TheLibraryFileNamesCache, RevitUtl.TheLibraryTxtFileNamesCache)

        ' New converter instances with their init flags set to False make InitCGConverters
        ' configure them again for this command.
        TheREXFamilyConverter = New REXFamilyConverter
        TheRVTFamilyConverter = New RVTFamilyConverter(RevitUtl.TheRevitCommandData, False)
        TheRVTFamilyConverterInit = False
        TheREXFamilyConverterInit = False
        ' From here on, errors are skipped: a failure in clearing the navigator or checking the
        ' Revit application does not stop the command.
        On Error Resume Next
        ClearNavigatorObject()
        RevitUtl.CheckRevitApplication()

    End Sub

    ''' <summary>
    ''' Configures the converters lazily, once per SetRevitDocument call. The REX converter is set
    ''' up first and then handed to the content mapper of the RVT converter, so the mapper works
    ''' with the configured instance.
    ''' </summary>
    Public Sub InitCGConverters()
        If Not TheRVTFamilyConverterInit Then
            TheRVTFamilyConverter.InitGlobal()
            TheRVTFamilyConverterInit = True
        End If
        If Not TheREXFamilyConverterInit Then
            'Neni mozne pouzit MSAccess, protoze Access pouziva objekt Revit2RobotApp, 
            'ktery muze byt pouzit ve vice threadech, COM addin je spousten v multithread contextu a prace s listem souboru pres Journaling 
            'je nejspolehlivnejsi...
            TheREXFamilyConverter.Settings.DatabaseAccess = Global.REX.ContentGenerator.Converters.EDBAccess.JournalBinary
            ' One search at a time, multithreaded, with the database released after each action;
            ' these settings go with the journal-based access chosen above.
            TheREXFamilyConverter.Settings.MultiSearch = False
            TheREXFamilyConverter.Settings.MultiThread = True
            TheREXFamilyConverter.Settings.ReleaseDBAfterEachAction = True
            TheREXFamilyConverterInit = True
            TheRVTFamilyConverter.ContentMapper.SetREXConverter(TheREXFamilyConverter)
        End If
    End Sub
    ''' <summary>
    ''' Shows the mapping dialog and returns True only when it reports success. An exception, for
    ''' example when a converter or the engine loader is not set, gives False instead of reaching
    ''' the caller.
    ''' </summary>
    Public Function SafeLaunchMapDialog() As Boolean
        Dim ret As Boolean = False
        'Spuštení dialogu "Interconectivity map"
        Try
            ' The empty Then branch leaves ret False when the dialog returns False.
            If (Not TheRVTFamilyConverter.ContentMapper.LaunchMapDialog(TheREXEngineLoader.RevitContext)) Then
            Else
                ret = True
            End If
        Catch ex As Exception
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' GetRevitMessage and GetRevitResult return the message and result stored in module fields by
    ''' other routines.
    ''' </summary>
    Public Function GetRevitMessage() As String
        GetRevitMessage = m_resultMessage
    End Function

    Public Function GetRevitResult() As Autodesk.Revit.UI.Result
        GetRevitResult = m_result
    End Function

    ''' <summary>
    ''' Starts each connection without a navigator object, so RM_GetRobotApplication goes on to the
    ''' branches that do not use one.
    ''' </summary>
    Private Sub NAV_GetNavigatorApplication()
        ' A Robot applikáció megkeresése 
        On Error Resume Next
        TheNavigatorApplication = Nothing
    End Sub

    ''' <summary>
    ''' Tries to get Robot through the navigator's server and embeds Robot into the current process
    ''' by id. Errors are skipped under On Error Resume Next, so a failing call does not raise.
    ''' </summary>
    Private Function NAV_CreateRobotApplication() As RobotOM.RobotApplication
        ' A Robot elindítása automatizálási módban 
        On Error Resume Next
        Dim ProcessId As Integer
        Dim robApp As Object = Nothing
        ProcessId = GetCurrentProcessId()
        ' The navigator branch runs only when a navigator object exists and its UserControl is
        ' true.
        If TheNavigatorApplication IsNot Nothing Then
            If TheNavigatorApplication.UserControl Then
                NAV_CreateRobotApplication = TheNavigatorApplication.Server.Connect("Robot")
                TheNavigatorApplication.Server.EmbedProcessId("Revit", ProcessId, "Revit")
            End If
        End If
        NAV_CreateRobotApplication = robApp
    End Function

    ''' <summary>
    ''' Gets the Robot application. When NAV_CreateRobotApplication returns Nothing, a new
    ''' RobotApplicationClass instance is created directly, and the project preferences are then
    ''' read from whichever instance was used.
    ''' </summary>
    Private Sub RM_GetRobotApplication()
        ' A Robot application interface lekérdezése a Robot-tól 
        On Error Resume Next
        Revit2RobotRSAOnly.TheRobotApplication = Nothing
        Dim robApp As Object = NAV_CreateRobotApplication()
        If robApp Is Nothing Then
            robApp = New RobotOM.RobotApplicationClass()
        End If
        Revit2RobotRSAOnly.TheRobotApplication = robApp
        ' Under Resume Next, if creating the instance fails, this line also fails quietly and the
        ' preferences stay unset.
        TheRobotProjectPreferences = Revit2RobotRSAOnly.TheRobotApplication.Project.Preferences
    End Sub

    ''' <summary>
    ''' Registers the Robot application with RobotEvents when RM_IsCOMWithProjectOnCloseEvent
    ''' returns True. With no application, or when it returns False, the application is unregistered
    ''' instead.
    ''' </summary>
    Private Sub InitializeRobotEvents()
        Dim preVersion26 As Boolean : preVersion26 = False
        If Not (Revit2RobotRSAOnly.TheRobotApplication Is Nothing) Then
            preVersion26 = RM_IsCOMWithProjectOnCloseEvent()
        End If
        If (preVersion26) Then
            RobotEvents.RobotEvents_SetRobotApplication(Revit2RobotRSAOnly.TheRobotApplication)
        Else
            RobotEvents.RobotEvents_UnSetRobotApplication()
        End If

    End Sub

    ''' <summary>
    ''' Checks the license entitlement for this link, but only for a Robot instance that reports
    ''' Is360; any other instance counts as entitled. Both flags are cleared first, so they describe
    ''' only the last call.
    ''' </summary>
    Public Function RSA360Entitled() As Boolean
        Dim ret As Boolean = True
        RSA360EntitlementsFailed = False
        RSA360NotSignedIn = False
        If Revit2RobotRSAOnly.TheRobotApplication.Is360 Then
            Dim status As RobotOM.IRobotLicenseEntitlementStatus
            status = Revit2RobotRSAOnly.TheRobotApplication.LicenseCheckEntitlement(RobotOM.IRobotLicenseEntitlement.I_RLE_LT_REVIT2RSA)
            ' Any status other than IRLES_UNCKECKED counts as a failure; the not-signed-in status
            ' also sets RSA360NotSignedIn so callers can tell the two cases apart.
            If status <> RobotOM.IRobotLicenseEntitlementStatus.IRLES_UNCKECKED Then
                ret = False
                RSA360EntitlementsFailed = True
                If status = RobotOM.IRobotLicenseEntitlementStatus.IRLES_NOTSIGNEDINTO360 Then
                    RSA360NotSignedIn = True
                End If
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Gives True when the Return is reached; a trapped error jumps to L0 and the function ends
    ''' with its default value, False.
    ''' </summary>
    Public Function RM_ProtActive() As Boolean
        'Control of protection active
        On Error GoTo L0
        Return True
L0:
    End Function


    ''' <summary>
    ''' Starts Robot and sets it up for the session. On entitlement or protection failure, the
    ''' application reference ends up as Nothing, and RM_Initialize4Export checks for that.
    ''' </summary>
    Public Sub RM_Initialise()
        m_RMTriedToOpen = True
        NAV_GetNavigatorApplication()
        RM_GetRobotApplication()
        If Not m_ToFile Then
            InitializeRobotEvents()
        End If
        ' Robot protection
        If Not Revit2RobotRSAOnly.TheRobotApplication Is Nothing Then
            ' From COM version 26.7 on, entitlement is checked before the protection session; a
            ' failed check clears the application without calling RM_Close.
            If RM_COMVersion() >= 26.7 Then
                If Not RSA360Entitled() Then
                    Revit2RobotRSAOnly.TheRobotApplication = Nothing
                    Exit Sub
                End If
            End If
            ' In file mode the protection session is opened but not checked, and
            ' m_protectionFailed is set to False directly.
            PROT_OpenSession(Revit2RobotRSAOnly.TheRobotApplication)
            If (Not m_ToFile) Then
                m_protectionFailed = True
                m_protectionFailed = Not RM_ProtActive()
                If m_protectionFailed = True Then
                    PROT_CloseSession(Revit2RobotRSAOnly.TheRobotApplication)
                    RM_Close()
                    Exit Sub
                End If
            Else

                m_protectionFailed = False
            End If
            ' In direct mode, a hidden Robot is closed unless m_Revit2Robot is set. In file mode,
            ' m_RobotWasOpened only records whether Robot was already visible.
            m_RobotWasOpened = False
            If Not m_ToFile Then
                If Not Revit2RobotRSAOnly.TheRobotApplication.Visible And Not m_Revit2Robot Then
                    PROT_CloseSession(Revit2RobotRSAOnly.TheRobotApplication)
                    RM_Close()
                    Exit Sub
                End If
            Else
                If Revit2RobotRSAOnly.TheRobotApplication.Visible Then
                    m_RobotWasOpened = True
                End If
            End If
            ' Interactive mode-ban, és Robot OLE draw mód-ban indítás
            Revit2RobotRSAOnly.TheRobotApplication.Interactive = 0
            'UserControl =0 esetén visible értéke nem módosítható
            If Not m_ToFile Then
                ' CBool(-1) is True; in file mode visibility is not changed.
                Revit2RobotRSAOnly.TheRobotApplication.Visible = CBool(-1)
            End If
            ' Two point arrays are created from the component factory for later geometry work;
            ' RM_Close releases them.
            m_PointsArray = Revit2RobotRSAOnly.TheRobotApplication.CmpntFactory.Create(RobotOM.IRobotComponentType.I_CT_POINTS_ARRAY)
            m_PointsArrayExt = Revit2RobotRSAOnly.TheRobotApplication.CmpntFactory.Create(RobotOM.IRobotComponentType.I_CT_POINTS_ARRAY)
        End If

    End Sub

    ''' <summary>
    ''' Clears the cached servers, structure and preferences before releasing the application's COM
    ''' object. The label-server helper receives m_LabServ after it has been cleared, so it is given
    ''' Nothing.
    ''' </summary>
    Public Sub RM_Close()
        'A Robot szerver fölszabadítása 
        m_ObjServ = Nothing
        m_NodServ = Nothing
        m_BarServ = Nothing
        m_LabServ = Nothing
        m_CasServ = Nothing
        m_PointsArray = Nothing
        m_PointsArrayExt = Nothing
        Revit2RobotRSAOnly.TheRobotStructure = Nothing
        TheRobotProjectPreferences = Nothing
        RM_RDimSetLabelServer(m_LabServ)
        ' ReleaseComObject is called only for a real COM object; the reference is set to Nothing
        ' in either case.
        If Not Revit2RobotRSAOnly.TheRobotApplication Is Nothing AndAlso Marshal.IsComObject(Revit2RobotRSAOnly.TheRobotApplication) Then
            Marshal.ReleaseComObject(Revit2RobotRSAOnly.TheRobotApplication)
        End If
        Revit2RobotRSAOnly.TheRobotApplication = Nothing
    End Sub

    ''' <summary>
    ''' Creates a new Robot project and binds the module servers to its structure. The project comes
    ''' from the building template when that file exists and the COM version is above 22.2, and is a
    ''' shell project otherwise.
    ''' </summary>
    Public Sub RM_PrepareNewStructure()
        Dim RevitProjName As String = RevitUtl.TheRevitDocument.Title
        Dim RevitProjDir As String = RevitUtl.TheRevitDocument.PathName
        m_IsRMBuildingTemplate = False
        Dim BUILDINGTEMPLATE As String = "building.rtt"
        ' The template path joins the Robot binary directory with the file name, with no separator
        ' added. Only the file's existence is checked against this full path; NewFromTemplate is
        ' given the file name alone.
        Dim BUILDINGTEMPLATEFILE As String = Revit2RobotRSAOnly.TheRobotApplication.Preferences.GetDirectory(RobotOM.IRobotDirectory.I_DIRECTORY_BINARY) +
        BUILDINGTEMPLATE
        If RM_COMVersion() > 22.2 Then
            Try
                If modFileUtl.TheFileSystemObject().FileExists(BUILDINGTEMPLATEFILE) Then
                    Revit2RobotRSAOnly.TheRobotApplication.Project.NewFromTemplate(BUILDINGTEMPLATE)
                    m_IsRMBuildingTemplate = True
                End If
            Catch ex As System.Exception
            End Try
        End If
        ' m_IsRMBuildingTemplate stays False if the template is missing or NewFromTemplate throws,
        ' so the shell project serves as a fallback.
        If Not m_IsRMBuildingTemplate Then
            Try
                Revit2RobotRSAOnly.TheRobotApplication.Project.New(RobotOM.IRobotProjectType.I_PT_SHELL)
            Catch ex As System.Exception
            End Try
        End If
        ' Errors in binding the servers are swallowed, so the servers can be left as Nothing if no
        ' project was created.
        Try
            Revit2RobotRSAOnly.TheRobotStructure = Revit2RobotRSAOnly.TheRobotApplication.Project.Structure
            m_ObjServ = Revit2RobotRSAOnly.TheRobotStructure.Objects
            m_NodServ = Revit2RobotRSAOnly.TheRobotStructure.Nodes
            m_BarServ = Revit2RobotRSAOnly.TheRobotStructure.Bars
            m_LabServ = Revit2RobotRSAOnly.TheRobotStructure.Labels()
            m_CasServ = Revit2RobotRSAOnly.TheRobotStructure.Cases()
            RM_RDimSetLabelServer(m_LabServ)
        Catch ex As System.Exception
        End Try
        ' Node counters restart with 0 nodes and first free number 1; unlike
        ' RM_SetExportStructure, m_ObjNumber is left unchanged here.
        m_NodNumber = 0
        m_NodFreeNumber = 1
        m_UniqueId = 0
        m_IsStrExtentsSet = False

        ' Events are registered again because a new project was created; file mode skips this, as
        ' it does in RM_Initialise.
        If Not m_ToFile Then
            InitializeRobotEvents()
        End If
    End Sub

    ''' <summary>
    ''' Rebinds the servers and the object and node selections to the current Robot project without
    ''' creating a new one, then resets the counters, extents flag and m_UniqueId.
    ''' </summary>
    Public Sub RM_SetExportStructure()
        'Set Robot Main Objects for export
        'New Robot structure
        Revit2RobotRSAOnly.TheRobotStructure = Revit2RobotRSAOnly.TheRobotApplication.Project.Structure
        ' If the project has no structure, the servers keep their previous values, but the
        ' counters below are still reset.
        If Not Revit2RobotRSAOnly.TheRobotStructure Is Nothing Then
            m_ObjServ = Revit2RobotRSAOnly.TheRobotStructure.Objects
            m_NodServ = Revit2RobotRSAOnly.TheRobotStructure.Nodes
            m_BarServ = Revit2RobotRSAOnly.TheRobotStructure.Bars
            m_LabServ = Revit2RobotRSAOnly.TheRobotStructure.Labels()
            m_CasServ = Revit2RobotRSAOnly.TheRobotStructure.Cases()
            RM_RDimSetLabelServer(m_LabServ)
            TheRobotObjectSelection = Revit2RobotRSAOnly.TheRobotStructure.Selections.Get(RobotOM.IRobotObjectType.I_OT_OBJECT)
            TheRobotNodeSelection = Revit2RobotRSAOnly.TheRobotStructure.Selections.Get(RobotOM.IRobotObjectType.I_OT_NODE)
        End If

        m_NodNumber = 0
        m_NodFreeNumber = 1
        m_ObjNumber = 0
        m_UniqueId = 0
        m_IsStrExtentsSet = False
    End Sub

    ''' <summary>
    ''' Checks the license by switching Interactive to 0 and then to -1; if either assignment
    ''' throws, the result is False. If Interactive was 0, it is set back to 0. A nonzero start
    ''' value converts to True and leaves Interactive at -1.
    ''' </summary>
    Public Function RSA_ActiveLicenseVer26()
        RSA_ActiveLicenseVer26 = False
        Try
            Dim currentInteracivity As Boolean = Revit2RobotRSAOnly.TheRobotApplication.Interactive
            Revit2RobotRSAOnly.TheRobotApplication.Interactive = 0
            Revit2RobotRSAOnly.TheRobotApplication.Interactive = -1
            If Not currentInteracivity Then
                Revit2RobotRSAOnly.TheRobotApplication.Interactive = CInt(currentInteracivity)
            End If
            RSA_ActiveLicenseVer26 = True
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' A Robot instance that reports Is360 counts as licensed here, since RM_Initialise already
    ''' checked its entitlement at the same version threshold; other instances use the version 26
    ''' probe.
    ''' </summary>
    Public Function RSA_ActiveLicenseVer27()
        RSA_ActiveLicenseVer27 = False
        If Revit2RobotRSAOnly.TheRobotApplication.Is360 Then
            RSA_ActiveLicenseVer27 = True
        Else
            RSA_ActiveLicenseVer27 = RSA_ActiveLicenseVer26()
        End If
    End Function

    ''' <summary>
    ''' Chooses the probe by COM version: 26.7 or later uses RSA_ActiveLicenseVer27, earlier
    ''' versions use RSA_ActiveLicenseVer26.
    ''' </summary>
    Public Function RSA_ActiveLicense()
        RSA_ActiveLicense = False
        If RM_COMVersion() >= 26.7 Then
            RSA_ActiveLicense = RSA_ActiveLicenseVer27()
        Else
            RSA_ActiveLicense = RSA_ActiveLicenseVer26()
        End If
    End Function

    ''' <summary>
    ''' Gets Robot ready for export and returns True only when execution reaches the final Return.
    ''' Every jump to QuitInit leaves the False result. The ByRef arguments return the view and its
    ''' saved panel display settings, so the caller can restore them afterwards.
    ''' </summary>
    Public Function RM_Initialize4Export(ByRef View As RobotOM.RobotView, _
                                     ByRef isNewStructure As Boolean, _
                                     ByRef RestoreParamsDisplay As Boolean, _
                                     ByRef PanelInterior As Boolean, _
                                     ByRef PanelThickness As Boolean) As Boolean
        ' Inicializálás Robot-ban
        ' Export-nál és célbavételnél használatos
        ' *********************************************************************
        RM_Initialize4Export = False
        ' Robot is started only when no application is held; a start that still leaves Nothing is
        ' reported and ends the call.
        If Revit2RobotRSAOnly.TheRobotApplication Is Nothing Then
            SetProgressStage(My.Resources.R2R_ProgRMLoad, 0, True)
            RM_Initialise()
            If Revit2RobotRSAOnly.TheRobotApplication Is Nothing Then
                ErrorReport(0, False)
                GoTo QuitInit
            End If
        End If
        ' Robot structure
        If isNewStructure Then
            ' A new structure in direct mode needs an active license first; file mode skips this
            ' check.
            SetProgressStage(My.Resources.R2R_ProgRMCreateProject, 0, True)
            If (Not m_ToFile) AndAlso (Not RSA_ActiveLicense()) Then
                If Not TheCommonOptions.SilentMode Then
                    MsgBox(My.Resources.R2R_NoLicenseViaFileOnly, vbOKOnly + vbApplicationModal, My.Resources.R2R_TITLE)
                End If
                GoTo QuitInit
            End If
            ' The project is created before the IsActive check, so a failure still leaves a new
            ' project open in Robot.
            RM_PrepareNewStructure()
            ' Aktív view  
            If Not Revit2RobotRSAOnly.TheRobotApplication.Project.IsActive Then
                ' Interactive is set back to 1 before the error box so that the user can work with
                ' Robot.
                Revit2RobotRSAOnly.TheRobotApplication.Interactive = 1
                If Not TheCommonOptions.SilentMode Then
                    MsgBox(My.Resources.R2R_CannotActivateRSAProject, vbOKOnly + vbCritical, My.Resources.R2R_TITLE)
                End If
                GoTo QuitInit
            End If
            ' Zoom
            If Not m_ToFile Then
                'Robot is no longer exported after Revit calculation in Revit2Robot version, requirement on licence testing (0839)
                If Not RSA_ActiveLicense() Then
                    If Not TheCommonOptions.SilentMode Then
                        MsgBox(My.Resources.R2R_NoLicenseViaFileOnly, vbOKOnly + vbApplicationModal, My.Resources.R2R_TITLE)
                    End If
                    GoTo QuitInit
                End If
                ' RM_ViewIndex gives 1, so the view is taken at index 1; in file mode no view is
                ' used.
                View = Revit2RobotRSAOnly.TheRobotApplication.Project.ViewMngr.GetView(RM_ViewIndex)
            Else
                View = Nothing
            End If
            ' The current interior and thickness display states are saved into the ByRef flags
            ' before four display attributes are switched off.
            If Not View Is Nothing Then
                RestoreParamsDisplay = True
                PanelInterior = View.ParamsDisplay.IsOn(RobotOM.IRobotViewDisplayAttributes.I_VDA_PANEL_INTERIOR)
                PanelThickness = View.ParamsDisplay.IsOn(RobotOM.IRobotViewDisplayAttributes.I_VDA_PANEL_THICKNESS)
                View.ParamsDisplay.Set(RobotOM.IRobotViewDisplayAttributes.I_VDA_PANEL_INTERIOR, 0)
                View.ParamsDisplay.Set(RobotOM.IRobotViewDisplayAttributes.I_VDA_PANEL_THICKNESS, 0)
                View.ParamsDisplay.Set(RobotOM.IRobotViewDisplayAttributes.I_VDA_BAR_SPECIALNODES, 0)
                View.ParamsDisplay.Set(RobotOM.IRobotViewDisplayAttributes.I_VDA_BAR_FRAME, 0)
            End If
            ' Structure finalization - Set nodes, Bars, plates and objects
            isNewStructure = False
            ' InitExportParam
            SectionsInit()
            'Halócsomópontok figyelmeztetésének kikapcsolása
            m_ObjServ.AutoRecalcHoles = False
        End If
        ' Activate Revit
        RevitUtl.RevitAppActivate()
        ' Reached only when all checks passed; for an existing structure (isNewStructure False),
        ' this follows directly after the Robot start.
        Return True
QuitInit:
        'Nothing to do 
    End Function

    ''' <summary>
    ''' Gives view index 1 in every case, with no input.
    ''' </summary>
    Public Function RM_ViewIndex() As Integer
        'Set default ViewIndex to 1 for all cases 
        Dim viewIndex As Integer = 1
        RM_ViewIndex = viewIndex
    End Function

End Module
