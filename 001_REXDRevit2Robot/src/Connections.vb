' Transfers steel connections between a Revit document and a Robot project in both directions,
' handing the actual conversion to a REX steel connection manager. ConnectionsInit must run before
' FindRevitConnections, which fills the shared TheRevitConnections list that DoConnections_RS2RM
' later reads; ConnectionsEnd empties it. DoConnections_RM2RS walks Robot connection numbers,
' filters them by the current selection option, and exports only joint-only bolted/welded knee and
' fixed/pinned column types, turning everything else into warnings. DoConnections_RS2RM first
' deletes those same Robot connection types, then exports each collected Revit connection.
' ConnectionsElementMapper translates element ids between the two models, both for the manager and
' for the selection check.
Imports REX.Common

Imports RS = RobotOM
Imports RSA = RobotOM
Imports RevitAPI = Autodesk.Revit.DB
Module Connections


#Region "Declarations"
    Public Const RevitDefaultConnectionName As String = "RevitConnection"
    Public Const RevitDefaultDSteelConnColumnBSupportName As String = "RevitConnectionSupport"

    ''' <summary>
    ''' Shared list of Revit structural-connection family instances: Nothing until ConnectionsInit
    ''' runs, filled by FindRevitConnections and iterated by DoConnections_RS2RM.
    ''' </summary>
    Public TheRevitConnections As List(Of RevitAPI.Element)


    'Variable qui permet de savoir dans quel module de connection on intervient (cf. REXSteelConnectionManager)
    Public CurrentConnectionModule As String

#End Region

#Region "Initialisation"
    ''' <summary>
    ''' Replaces any previous list with a fresh, empty one, so a later FindRevitConnections starts
    ''' from zero entries.
    ''' </summary>
    Public Sub ConnectionsInit()
        TheRevitConnections = New List(Of RevitAPI.Element)
        TheRevitConnections.Clear()

    End Sub

    Public Sub ConnectionsEnd()
        ' Guarded so ConnectionsEnd can run even when ConnectionsInit never did; the list object
        ' is kept and only emptied.
        If TheRevitConnections IsNot Nothing Then TheRevitConnections.Clear()
    End Sub

    ''' <summary>
    ''' Requires ConnectionsInit first, because it appends to TheRevitConnections without creating
    ''' or clearing it; a second call without reinitialising adds each connection again.
    ''' </summary>
    Public Sub FindRevitConnections()

        Dim classTypes = New List(Of Type)() From {GetType(RevitAPI.FamilyInstance)}
        Dim elements = RevitUtl.GetAllElements(RevitUtl.TheRevitDocument, classTypes)

        For Each Element As RevitAPI.Element In elements
            ' Only family instances in the structural-connections category are kept; every other
            ' family instance is skipped.
            If RevitCategories.IsRevitCategory(Element.Category, CategoryIdStructuralConnections) Then
                TheRevitConnections.Add(Element)
            End If
        Next

    End Sub

    ''' <summary>
    ''' OtherUpdate is ByRef so the caller learns whether any connection was exported; this path
    ''' only ever sets it to True and never resets it.
    ''' </summary>
    Public Sub Connections_RM2RS(ByRef OtherUpdate As Boolean)
        DoConnections_RM2RS(OtherUpdate)
    End Sub

    Public Sub Connections_RS2RM()
        DoConnections_RS2RM()
    End Sub



#End Region

#Region "Update RM to RS"


    ''' <summary>
    ''' Reads every Robot connection, applies the selection option and the supported-type rule, and
    ''' exports each accepted connection through the REX manager, logging a warning for each one
    ''' that is rejected or fails.
    ''' </summary>
    Private Sub DoConnections_RM2RS(ByRef OtherUpdate As Boolean)
        Dim TheRobotConnectionServer As RSA.IRJointConnectionServer = Revit2RobotRSAOnly.TheRobotApplication.Project.Connections
        Dim RMConnectionsCount As Integer
        Dim RMConnIdx As Integer
        Dim RMConnectionsArray As RSA.IRobotNumbersArray
        Dim RMSConnectionInfo As RSA.IRJointConnectionInfo

        'Initialize
        RMConnectionsCount = TheRobotConnectionServer.Count
        ' A project with no Robot connections returns before the REX engine is loaded or the
        ' progress bar is touched.
        If RMConnectionsCount <= 0 Then Exit Sub


        'Init REX Engine
        If TheREXEngineLoader.EngineLoaded = False Then TheREXEngineLoader.LoadEngine(RevitUtl.TheRevitDocument.Application)

        'Create the Element mapper
        Dim RSConnectionElementMapper = New REX.DRevit2Robot.ConnectionsElementMapper()

        'Create the ContentConverter
        Dim RSConnectionContentConverter = New REX.DRevit2Robot.ConnectionsContentMapper()

        'Create the REXD engine
        Dim RSConnectionManager = New REX.Common.Steel.Connections.REXSteelConnectionManager(TheREXEngineLoader.RevitContext, RSConnectionContentConverter, RSConnectionElementMapper)

        'Set the context
        RSConnectionManager.SetDestContext(REX.API.Steel.ESteelConnectionContext.REX_Revit_Source, RevitUtl.TheRevitDocument)
        ' The source is the Robot application and the destination the Revit document, which
        ' matches the second branch of ConnectionsElementMapper.MapElements.
        RSConnectionManager.SetSourceContext(REX.API.Steel.ESteelConnectionContext.REX_Robot_Dest, Revit2RobotRSAOnly.TheRobotApplication)

        'Set progress bar
        Progress.ProgressSteps = RMConnectionsCount

        'Go through each connection set
        Dim ExportResult As REX.Common.Steel.Connections.EConnectionExportResult

        ' Connection numbers are taken from GetAllNumbers and the count is re-read from that
        ' array; the array is 1-based, hence the loop starting at 1.
        RMConnectionsArray = TheRobotConnectionServer.GetAllNumbers
        RMConnectionsCount = RMConnectionsArray.Count

        For RMConnIdx = 1 To RMConnectionsCount
            Dim ConnectionNumber = RMConnectionsArray.Get(RMConnIdx)

            'Get the RS connection set data
            RMSConnectionInfo = TheRobotConnectionServer.GetInfo(ConnectionNumber)


            ' Shows for example ": 3/10" for the third of ten connections; the counter also
            ' advances for connections that the selection filter skips.
            TransferEpilog.SetProgressStage(My.Resources.R2R_ProgCreateConnection & ": " & Format$(RMConnIdx) & "/" & Format$(RMConnectionsCount), 0, True)

            Dim doExport As Boolean

            doExport = True
            ' With the Robot selection option the check uses Robot node and object selections;
            ' with the Revit selection option it maps the connection's elements to Revit; any
            ' other option exports every connection.
            If TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRobotSelection Then
                If Not ConnectionElementsSelected(RMSConnectionInfo) Then doExport = False
            Else
                If TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRevitSelection Then
                    If Not ConnectionElementsSelected(RMSConnectionInfo, RSConnectionElementMapper) Then doExport = False
                End If
            End If


            If doExport Then

                'Standalone connections are not supported
                If RMSConnectionInfo.DefType = RSA.IRJointConnectionDefType.I_JCDT_JOINTONLY Then
                    'Only pin knee, fixed knee booted/welded columns supported
                    If RMSConnectionInfo.Type = RSA.IRJointConnectionType.I_JCT_KNEE_BOLTED Or RMSConnectionInfo.Type = RSA.IRJointConnectionType.I_JCT_KNEE_WELDED Or RMSConnectionInfo.Type = RSA.IRJointConnectionType.I_JCT_COL_FIXED Or RMSConnectionInfo.Type = RSA.IRJointConnectionType.I_JCT_COL_PINNED Then
                        'Delegate connection generation to REXD engine
                        RSConnectionManager.Export(ConnectionNumber, ExportResult)
                        ' Only a successful export raises OtherUpdate; a failure is logged with
                        ' the result code and the loop continues.
                        If ExportResult = REX.Common.Steel.Connections.EConnectionExportResult.eces_Success Then
                          OtherUpdate = True
                        Else
                            TransferEpilog.AddWarning(My.Resources.R2R_ProgCreateConnection & ": " & Trim$(Str$(ConnectionNumber)) & " - " & RMSConnectionInfo.Name & " - " & My.Resources.R2R_ProgConnectionNode & " " & Trim$(Str$(RMSConnectionInfo.Node)) & " - " & My.Resources.R2R_ProgWarnConnectionTransferError & " " & ExportResult.ToString, 0)
                        End If
                    Else
                        ' Joint-only connections of any other type are reported with their
                        ' localized type name from RSAConnectionTypeName.
                        TransferEpilog.AddWarning(My.Resources.R2R_ProgCreateConnection & ": " & Trim$(Str$(ConnectionNumber)) & " - " & RMSConnectionInfo.Name & " - " & My.Resources.R2R_ProgConnectionNode & " " & Trim$(Str$(RMSConnectionInfo.Node)) & " - " & RSAConnectionTypeName(RMSConnectionInfo) & " - " & My.Resources.R2R_ProgWarnConnectionTypeNotSupported, 0)
                    End If
                Else
                    ' Connections whose definition is not joint-only are never exported, only
                    ' reported.
                    TransferEpilog.AddWarning(My.Resources.R2R_ProgCreateConnection & ": " & Trim$(Str$(ConnectionNumber)) & " - " & My.Resources.R2R_ProgWarnConnectionStandAlone & " " & My.Resources.R2R_ProgWarnConnectionNotTransferred, 0)
                End If

            End If


        Next RMConnIdx

        'Reset progress bar
        Progress.ProgressSteps = 0
    End Sub

    ''' <summary>
    ''' Returns True when the connection's node (number above 0) is in TheRobotNodeSelection, and
    ''' otherwise only when every connected element is in TheRobotObjectSelection. Exit Function
    ''' leaves the implicit return value at its default False, so one unselected element rejects the
    ''' connection; no node match with zero elements also gives False.
    ''' </summary>
    Private Function ConnectionElementsSelected(ConnectionInfo As RSA.IRJointConnectionInfo) As Boolean
        Dim ElementsSelected As Boolean = False

        Dim ConnIdx As Integer
        Dim ElementNumber As Integer

        'Check if the connection node is selected
        If (ConnectionInfo.Node > 0) AndAlso (TheRobotNodeSelection.Contains(ConnectionInfo.Node)) Then
            ElementsSelected = True
        Else
            'Check if the connected elements are selected
            Dim NrElements As Integer = ConnectionInfo.Elements.Count
            If NrElements > 0 Then
                For ConnIdx = 1 To NrElements
                    ElementNumber = ConnectionInfo.Elements.Get(ConnIdx)
                    If Not TheRobotObjectSelection.Contains(ElementNumber) Then Exit Function
                Next ConnIdx
                ElementsSelected = True
            End If
        End If

        '- Doesn't check cut members:  Too complicated (Delexport wouldn't work).
        '- Doesn't allow member connections to base plates:  If the member is selected, the baseplate is always selected.
        ConnectionElementsSelected = ElementsSelected
    End Function

    ''' <summary>
    ''' Maps each connected Robot element to a Revit id; elements that map to 0 are ignored, and
    ''' every mapped one must be in TheFilter.Selection. Any miss exits with the default False,
    ''' while no elements, or none mapped, gives True.
    ''' </summary>
    Private Function ConnectionElementsSelected(ConnectionInfo As RSA.IRJointConnectionInfo, ConnectionsElementMapper As ConnectionsElementMapper) As Boolean
        Dim ElementsSelected As Boolean = False

        Dim ElementIdx As Integer
        Dim ElementNumber As Integer
        Dim RevitElementNumber As Long
        Dim RevitElementIdx As RevitAPI.ElementId
        Dim RevitElement As RevitAPI.Element

        Dim NrElements As Integer = ConnectionInfo.Elements.Count
        For ElementIdx = 1 To NrElements
            ElementNumber = ConnectionInfo.Elements.Get(ElementIdx)

            'Map the RS element to RM
            RevitElementNumber = ConnectionsElementMapper.MapElementRM2RS(ElementNumber, 0)

            If RevitElementNumber > 0 Then
                RevitElementIdx = New RevitAPI.ElementId(RevitElementNumber)
                RevitElement = RevitUtl.TheRevitDocument.GetElement(RevitElementIdx)
                If Not TheFilter.Selection.Contains(RevitElement.Id) Then Exit Function
            End If
        Next ElementIdx
        ElementsSelected = True

        '- Doesn't check cut members:  Too complicated (Delexport wouldn't work).
        '- Doesn't allow member connections to base plates:  If the member is selected, the baseplate is always selected.
        ConnectionElementsSelected = ElementsSelected
    End Function

    ''' <summary>
    ''' Deletes from the Robot project each joint-only connection whose type is one of the four that
    ''' DoConnections_RM2RS exports; other connections are kept. Any exception ends the pass
    ''' silently, leaving the remaining connections in place.
    ''' </summary>
    Private Sub RemoveExistingRMConnections()
        Try
            Dim TheRobotConnectionServer As RSA.IRJointConnectionServer = Revit2RobotRSAOnly.TheRobotApplication.Project.Connections
            Dim RMConnectionsCount As Integer
            Dim i As Integer
            Dim RMConnIdx As Integer
            Dim RMConnectionsArray As RSA.IRobotNumbersArray
            Dim RMSConnectionInfo As RSA.IRJointConnectionInfo

            'Initialize
            RMConnectionsCount = TheRobotConnectionServer.Count
            If RMConnectionsCount <= 0 Then Exit Sub


            'Go through each connection set
            RMConnectionsArray = TheRobotConnectionServer.GetAllNumbers
            i = RMConnectionsArray.Count

            For RMConnIdx = 1 To i
                Dim ConnectionNumber = RMConnectionsArray.Get(RMConnIdx)

                'Get the RS connection set data
                RMSConnectionInfo = TheRobotConnectionServer.GetInfo(ConnectionNumber)

                'Notes:
                'REX connections count as USER connections.  Delete them also.

                If (RMSConnectionInfo.DefType = RSA.IRJointConnectionDefType.I_JCDT_JOINTONLY) AndAlso _
                        (RMSConnectionInfo.Type = RSA.IRJointConnectionType.I_JCT_KNEE_BOLTED Or _
                         RMSConnectionInfo.Type = RSA.IRJointConnectionType.I_JCT_KNEE_WELDED Or _
                         RMSConnectionInfo.Type = RSA.IRJointConnectionType.I_JCT_COL_FIXED Or _
                         RMSConnectionInfo.Type = RSA.IRJointConnectionType.I_JCT_COL_PINNED) Then

                    TheRobotConnectionServer.Delete(ConnectionNumber)

                End If

            Next RMConnIdx

            'Reset progress bar
            Progress.ProgressSteps = 0
        Catch ex As Exception
            'Continue
        End Try
    End Sub

#End Region
#Region "Update RS to RM"
    ''' <summary>
    ''' Calls RemoveExistingRMConnections before the Try, so those Robot connections are cleared
    ''' even when no Revit connections were collected. The source is the Revit document and the
    ''' destination Robot, matching the first branch of ConnectionsElementMapper.MapElements, and
    ''' only elements the manager accepts through IsRexSourceConnection with CurrentConnectionModule
    ''' are exported.
    ''' </summary>
    Private Sub DoConnections_RS2RM()
        Dim RevitConnectionsCount As Integer
        Dim RevitConnection As RevitAPI.Element
        Dim RevitConnectionIdx As Integer

        RemoveExistingRMConnections()
        Try

            RevitConnectionsCount = TheRevitConnections.Count
            If RevitConnectionsCount <= 0 Then Exit Sub


            'Init REX Engine
            If TheREXEngineLoader.EngineLoaded = False Then TheREXEngineLoader.LoadEngine(RevitUtl.TheRevitDocument.Application)

            'Create the Element mapper
            Dim RSConnectionElementMapper = New REX.DRevit2Robot.ConnectionsElementMapper()

            'Create the ContentConverter
            Dim RSConnectionContentConverter = New REX.DRevit2Robot.ConnectionsContentMapper()

            'Create the REXD engine
            Dim RSConnectionManager = New REX.Common.Steel.Connections.REXSteelConnectionManager(TheREXEngineLoader.RevitContext, RSConnectionContentConverter, RSConnectionElementMapper)

            'Set the context
            RSConnectionManager.SetDestContext(REX.API.Steel.ESteelConnectionContext.REX_Robot_Dest, Revit2RobotRSAOnly.TheRobotApplication)
            RSConnectionManager.SetSourceContext(REX.API.Steel.ESteelConnectionContext.REX_Revit_Source, RevitUtl.TheRevitDocument)

            'Set progress bar
            Progress.ProgressSteps = TheRevitConnections.Count

            Dim ExportResult As REX.Common.Steel.Connections.EConnectionExportResult

            For Each RevitConnection In TheRevitConnections
                ' The counter starts at 0, so the progress text reads 1/N for the first element.
                RevitConnectionIdx = RevitConnectionIdx + 1
                TransferEpilog.SetProgressStage(My.Resources.R2R_ProgCreateConnection & ": " & Format$(RevitConnectionIdx) & "/" & Format$(RevitConnectionsCount), 0, True)

                ' Per-element Try: an exception from one connection becomes a warning tagged with
                ' that element's id and the loop moves on; the outer Try silently swallows
                ' failures in setup.
                Try
                    If RSConnectionManager.IsRexSourceConnection(RevitConnection, CurrentConnectionModule) Then
                        'Export
                        RSConnectionManager.Export(RevitConnection, ExportResult)

                        If ExportResult <> REX.Common.Steel.Connections.EConnectionExportResult.eces_Success Then
                            TransferEpilog.AddWarning(My.Resources.R2R_ProgCreateConnectionElement & ": " & Trim$(Str$(RevitConnection.Id.Value)) & " - " & My.Resources.R2R_ProgWarnConnectionTransferError & " " & ExportResult.ToString, RevitConnection.Id.Value)
                        End If
                    Else
                        'Connection not supported
                        TransferEpilog.AddWarning(My.Resources.R2R_ProgCreateConnectionElement & ": " & Trim$(Str$(RevitConnection.Id.Value)) & " - " & My.Resources.R2R_ProgWarnConnectionNotTransferred, RevitConnection.Id.Value)

                    End If
                Catch ex As Exception
                    TransferEpilog.AddWarning(My.Resources.R2R_ProgCreateConnectionElement & ": " & Trim$(Str$(RevitConnection.Id.Value)) & " - " & My.Resources.R2R_ProgWarnConnectionTransferError & " " & ex.Message, RevitConnection.Id.Value)
                End Try

            Next RevitConnection

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Utilities"


    ''' <summary>
    ''' Turns the Robot connection type into a localized label for the unsupported-type warning; any
    ''' type not listed gets R2R_JCT_UNKNOWN.
    ''' </summary>
    Private Function RSAConnectionTypeName(ConnectionInfo As RSA.IRJointConnectionInfo) As String
        RSAConnectionTypeName = ""
        Select Case (ConnectionInfo.Type)
            Case RSA.IRJointConnectionType.I_JCT_ANGLE
                RSAConnectionTypeName = My.Resources.R2R_JCT_ANGLE
            Case RSA.IRJointConnectionType.I_JCT_BEAM_COLUMN
                RSAConnectionTypeName = My.Resources.R2R_JCT_BEAM_COLUMN
            Case RSA.IRJointConnectionType.I_JCT_BEAM_GIRDER
                RSAConnectionTypeName = My.Resources.R2R_JCT_BEAM_GIRDER
            Case RSA.IRJointConnectionType.I_JCT_COL_CONCR
                RSAConnectionTypeName = My.Resources.R2R_JCT_COL_CONCR
            Case RSA.IRJointConnectionType.I_JCT_COL_FIXED
                RSAConnectionTypeName = My.Resources.R2R_JCT_COL_FIXED
            Case RSA.IRJointConnectionType.I_JCT_COL_PINNED
                RSAConnectionTypeName = My.Resources.R2R_JCT_COL_PINNED
            Case RSA.IRJointConnectionType.I_JCT_GUSSET_CROSS
                RSAConnectionTypeName = My.Resources.R2R_JCT_GUSSET_CROSS
            Case RSA.IRJointConnectionType.I_JCT_GUSSET_FLANGE
                RSAConnectionTypeName = My.Resources.R2R_JCT_GUSSET_FLANGE
            Case RSA.IRJointConnectionType.I_JCT_GUSSET_SIMPLE
                RSAConnectionTypeName = My.Resources.R2R_JCT_GUSSET_SIMPLE
            Case RSA.IRJointConnectionType.I_JCT_KNEE_BOLTED
                RSAConnectionTypeName = My.Resources.R2R_JCT_KNEE_BOLTED
            Case RSA.IRJointConnectionType.I_JCT_KNEE_WELDED
                RSAConnectionTypeName = My.Resources.R2R_JCT_KNEE_WELDED
            Case RSA.IRJointConnectionType.I_JCT_TUBE
                RSAConnectionTypeName = My.Resources.R2R_JCT_TUBE
            Case Else
                RSAConnectionTypeName = My.Resources.R2R_JCT_UNKNOWN
        End Select
    End Function

#End Region

End Module

''' <summary>
''' Implements IElementMapper for the REX manager and is also called directly by the Revit-side
''' selection check; it has no fields and reads m_BarServ and TheMapping instead.
''' </summary>
Class ConnectionsElementMapper
    Implements REX.Common.Steel.Connections.IElementMapper

    ' Mappers array
    ' Input values are:
    '   source	    - from connection RevitElementIds to Robot structural objects
    '   elements	- Robot elements handles for the connection nodes/members
    ' return:	    - RevitElementIDs paired with respective nodes/members
    '                   If an element can't be mapped, the mapper should return NULL. 
    '                   Only the first invalid element of an element collection should be tested for null.
    Public Function MapElements(source As REX.API.Steel.ESteelConnectionContext, dest As REX.API.Steel.ESteelConnectionContext, elements() As Object) As Object() Implements REX.Common.Steel.Connections.IElementMapper.MapElements
        Dim MappedElements As Object() = Nothing
        ' The result has one slot per input, in the same order; an empty input returns an empty
        ' array rather than Nothing.
        Dim CurMappedElements As Object() = New Object(elements.Length - 1) {}
        Dim MappedElement As Integer = Nothing
        Dim ElIdx As Integer


        ' The context pair chooses the direction on each iteration: Revit source to Robot
        ' destination maps Revit element ids through MapBarRS2RM, and the reverse pair maps Robot
        ' numbers through MapElementRM2RS.
        For ElIdx = 0 To elements.Length - 1
            If source = REX.API.Steel.ESteelConnectionContext.REX_Revit_Source And dest = REX.API.Steel.ESteelConnectionContext.REX_Robot_Dest Then
                'Map Bar RS2RM
                MappedElement = CType(elements(ElIdx), RevitAPI.Element).Id.Value
                ' An element without a mapping becomes 0, so the call returns Nothing.
                MappedElement = MapBarRS2RM(MappedElement, 0)

            ElseIf source = REX.API.Steel.ESteelConnectionContext.REX_Robot_Dest And dest = REX.API.Steel.ESteelConnectionContext.REX_Revit_Source Then
                'Map Bar RM2RS
                MappedElement = CType(elements(ElIdx), Integer)
                ' A bar without a mapping becomes 0, so the call returns Nothing.
                MappedElement = MapElementRM2RS(MappedElement, 0)

            End If

            ' For an Integer, Nothing equals 0, so this is the unmapped test; the first unmapped
            ' element ends the call and returns Nothing for the whole set, as the header comment
            ' requires.
            If MappedElement = Nothing Then
                Exit Function
            Else
                CurMappedElements(ElIdx) = MappedElement
            End If
        Next

        MappedElements = CurMappedElements
        Return MappedElements
    End Function

    ''' <summary>
    ''' Resolves a Robot bar number through the bar's UniqueId key in TheMapping.RMId2RSId, and
    ''' returns defaultMapping when the bar does not exist, comes back Nothing, or has no entry. For
    ''' example, bar 12 with UniqueId 340 mapped to 9051 returns 9051, while an unknown bar 99
    ''' returns the default 0.
    ''' </summary>
    Public Function MapElementRM2RS(Element As Integer, Optional defaultMapping As Integer = 0) As Integer
        MapElementRM2RS = defaultMapping

        'Note:  Don't create mapping on the fly, because the
        'RM2RS mapping "owns" the propagated RM element Ids;
        'if we merely assume them, we corrupt the mapping.

        Dim RMIdBar As Integer = Element
        If m_BarServ.Exist(RMIdBar) Then
            Dim RMRobotBar As RSA.RobotBar = m_BarServ.Get(RMIdBar)
            If RMRobotBar IsNot Nothing Then
                Dim RMBarUniqueId As Integer = RMRobotBar.UniqueId
                If TheMapping.RMId2RSId.ContainsKey(RMBarUniqueId) Then
                    MapElementRM2RS = TheMapping.RMId2RSId(RMBarUniqueId)
                End If

            End If
        End If
    End Function

End Class
