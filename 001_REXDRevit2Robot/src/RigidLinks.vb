' Records Revit analytical links as pairs of Robot node numbers, groups every chain of linked
' nodes into one connected set, and writes each set to Robot as a single rigid link around a
' chosen master node. RigidLinksInit must run first, then RigidLinksAdd for the links, then
' RigidLinks_RS2RM, which only acts when the Robot COM version exceeds 21.8. The stages share
' module-level collections: RSTAnalyticalLinks and RSANodesXYZ feed BuildRSARigidLinks, whose
' groups FindRigidLinkMasterNodes completes before the export loop reads them.
Option Compare Text

#Region " references " '------------------------------------------------------------------------------------------------

Imports Autodesk.Revit.Creation
Imports Autodesk.Revit.DB.Structure

#End Region '-------------------------------------------------------------------------------------------------------------------


''' <summary>
''' One recorded Revit link, already expressed in Robot node numbers, plus the link type it came
''' from.
''' </summary>
Friend Class RSTRigidLinkItem 'RST
    Public StartNode As Integer
    Public EndNode As Integer

    Public LinkTypeId As Autodesk.Revit.DB.ElementId

    Public Sub New(StartNode_ As Integer, EndNode_ As Integer, LinkTypeId_ As Autodesk.Revit.DB.ElementId)
        StartNode = StartNode_
        EndNode = EndNode_
        LinkTypeId = LinkTypeId_
    End Sub
End Class

''' <summary>
''' One connected group of Robot nodes; Nodes is kept sorted, and Master stays 0 until
''' FindRigidLinkMasterNodes fills it.
''' </summary>
Friend Class RSARigidLinkItem 'RSA
    Public Master As Integer
    Public Nodes As New SortedSet(Of Integer)
End Class

Friend Module RigidLinks
    Public Const RevitDefaultRigidLinkName As String = "RevitRigidLink"

    Public RSTAnalyticalLinks As List(Of RSTRigidLinkItem)
    Public RSARigidLinks As List(Of RSARigidLinkItem)
    ''' <summary>
    ''' Robot-space coordinates keyed by Robot node number; the first link that mentions a node
    ''' fixes its point.
    ''' </summary>
    Public RSANodesXYZ As SortedDictionary(Of Integer, Autodesk.Revit.DB.XYZ)

    ''' <summary>
    ''' Undirected adjacency built from the links: each node maps to the set of nodes it is directly
    ''' linked to, with no duplicates.
    ''' </summary>
    Private NodesConnections As SortedDictionary(Of Integer, SortedSet(Of Integer))
    ''' <summary>
    ''' Maps every grouped node to the group that claimed it, so later nodes of an already built
    ''' group are skipped.
    ''' </summary>
    Private NodesAssignment As SortedDictionary(Of Integer, RSARigidLinkItem)

    ''' <summary>
    ''' The group currently being filled, shared between BuildRSARigidLinks and the recursive
    ''' BuildRSARigidLink.
    ''' </summary>
    Private RSARigidLinkItem As RSARigidLinkItem = Nothing

    ''' <summary>
    ''' Reuses the Robot rigid link label with the fixed name if it exists; otherwise creates and
    ''' stores it, and returns Nothing when creation fails.
    ''' </summary>
    Public Function GetRevitRigidLinkLabel(LabServ As RobotOM.RobotLabelServer, LinkType As AnalyticalLinkType) As RobotOM.RobotLabel

        Dim RobotRigidLinkLabelName As String
        Dim RoLab As RobotOM.RobotLabel

        GetRevitRigidLinkLabel = Nothing

        RobotRigidLinkLabelName = RevitDefaultRigidLinkName

        RoLab = Nothing
        If LabServ.IsAvailable(RobotOM.IRobotLabelType.I_LT_RIGID_LINK_PARAMETERS, RobotRigidLinkLabelName) Then
            RoLab = LabServ.Get(RobotOM.IRobotLabelType.I_LT_RIGID_LINK_PARAMETERS, RobotRigidLinkLabelName)
        End If

        If RoLab Is Nothing Then
            RoLab = LabServ.Create(RobotOM.IRobotLabelType.I_LT_RIGID_LINK_PARAMETERS, RobotRigidLinkLabelName)
            If RoLab IsNot Nothing Then
                LabServ.Store(RoLab)
            End If
        End If

        Return RoLab

    End Function


    Public Sub RigidLinksInit()
        RSTAnalyticalLinks = New List(Of RSTRigidLinkItem)
        RSANodesXYZ = New SortedDictionary(Of Integer, Autodesk.Revit.DB.XYZ)
    End Sub

    ''' <summary>
    ''' Requires RigidLinksInit to have run, since both collections start as Nothing.
    ''' </summary>
    Public Sub RigidLinksAdd(AnalyticalLink As AnalyticalLink, RSAStartNode As Integer, RSAEndNode As Integer)
        RSTAnalyticalLinks.Add(New RSTRigidLinkItem(RSAStartNode, RSAEndNode, AnalyticalLink.GetTypeId))
        If Not RSANodesXYZ.ContainsKey(RSAStartNode) Then
            RSANodesXYZ.Add(RSAStartNode, clTransform.Instance.PointRST2RSA(AnalyticalLink.Start))
        End If
        If Not RSANodesXYZ.ContainsKey(RSAEndNode) Then
            RSANodesXYZ.Add(RSAEndNode, clTransform.Instance.PointRST2RSA(AnalyticalLink.End))
        End If
    End Sub


    Public Sub RigidLinks_RM2RS(CreationDocument As Document) 'RM2RS
        DoRigidLinks_RM2RS(CreationDocument)
    End Sub


    Public Sub RigidLinks_RS2RM() 'RS2RM
        DoRigidLinks_RS2RM()
    End Sub


    Private Sub DoRigidLinks_RM2RS(CreationDocument As Document) 'RM2RS
    End Sub

    Private Sub DoRigidLinks_RS2RM() 'RS2RM

        Dim NodesRS As RobotOM.RobotNodeRigidLinkServer
        Dim NN As Integer
        Dim NN_master As Integer
        Dim LabServ As RobotOM.RobotLabelServer
        Dim NodesString As String
        Dim RoLab As RobotOM.RobotLabel

        Dim ATypeId As Autodesk.Revit.DB.ElementId
        Dim LinkType As Autodesk.Revit.DB.Structure.AnalyticalLinkType

        'Function works with new API: from version 22.0.3 only -----------------------------------
        If RobotCOMVersion.RM_COMVersion > 21.8 Then

            'Retrieve rigid links from Sructural Analysis
            NodesRS = TheRobotStructure.Nodes.RigidLinks
            ' Builds the groups and their masters before any label or server call, because the
            ' loop below reads Master and Nodes.
            If NodesRS Is Nothing Then Exit Sub

            BuildRSARigidLinks() 'basic IRobotNodeRigidLinkServer data (all normal nodes with with referred connected nodes)
            FindRigidLinkMasterNodes() 'setup of IRobotNodeRigidLinkServer master nodes 

            LabServ = TheRobotStructure.Labels
            RoLab = Nothing
            ' The label is fetched once and reused for every group; if it cannot be obtained, no
            ' group is sent.
            For Each RSALink In RSARigidLinks
                NN_master = RSALink.Master
                NodesString = ""
                For Each NN In RSALink.Nodes
                    ' The master is left out of its own list, and non-positive numbers are skipped
                    ' as well.
                    If NN_master = NN Then Continue For
                    If NN > 0 Then
                        If NodesString <> "" Then
                            NodesString &= " "
                        End If
                        ' Str puts a leading space before positive numbers, so Trim is needed to
                        ' get e.g. "1 3" for nodes 1 and 3 around master 2.
                        NodesString &= Trim(Str(NN))
                    End If
                Next 'NN

                ' A group of one node, e.g. from a link whose start and end are the same node,
                ' leaves the string empty and is not sent.
                If NodesString <> "" Then '"NodesString" discription ExcludedNodes (all other nodes to be used as "normal nodes")
                    ATypeId = GetAnalyticalLinkTypeId(NN_master)
                    LinkType = Nothing
                    If ATypeId.Value <> Autodesk.Revit.DB.ElementId.InvalidElementId.Value Then
                        LinkType = TryCast(RevitUtl.TheRevitDocument.GetElement(ATypeId), Autodesk.Revit.DB.Structure.AnalyticalLinkType)
                    End If
                    If RoLab Is Nothing Then
                        RoLab = GetRevitRigidLinkLabel(LabServ, LinkType)
                    End If
                    If RoLab IsNot Nothing Then
                        ' The Robot server receives the master number, the space-separated list of
                        ' the other nodes and the label name.
                        NodesRS.Set(NN_master, NodesString, RoLab.Name)
                    End If
                End If
            Next 'Master

        End If
    End Sub 'DoRigidLinks_RS2RM

    Private Sub BuildRSARigidLinks()
        Dim StartNode As Integer
        Dim EndNode As Integer
        Dim NodesList As SortedSet(Of Integer)

        RSARigidLinks = New List(Of RSARigidLinkItem)
        NodesConnections = New SortedDictionary(Of Integer, SortedSet(Of Integer))
        ' For links (1,2),(2,3),(5,6) this yields 1:{2}, 2:{1,3}, 3:{2}, 5:{6}, 6:{5}.
        For Each TheRSTLink In RSTAnalyticalLinks
            StartNode = TheRSTLink.StartNode
            EndNode = TheRSTLink.EndNode
            NodesList = Nothing
            If Not NodesConnections.ContainsKey(StartNode) Then
                NodesList = New SortedSet(Of Integer)
                NodesConnections.Add(StartNode, NodesList)
            End If
            If NodesList Is Nothing Then
                NodesList = NodesConnections.Item(StartNode)
            End If
            If Not NodesList.Contains(EndNode) Then
                NodesList.Add(EndNode)
            End If
            NodesList = Nothing
            If Not NodesConnections.ContainsKey(EndNode) Then
                NodesList = New SortedSet(Of Integer)
                NodesConnections.Add(EndNode, NodesList)
            End If
            If NodesList Is Nothing Then
                NodesList = NodesConnections.Item(EndNode)
            End If
            If Not NodesList.Contains(StartNode) Then
                NodesList.Add(StartNode)
            End If
        Next

        NodesAssignment = New SortedDictionary(Of Integer, RSARigidLinkItem)
        ' Walks nodes in ascending order and starts a group only at a node no earlier group
        ' claimed; the example above gives {1,2,3} and {5,6}.
        For Each NodeKey In NodesConnections
            Dim keyNode = NodeKey.Key 'connected node key indicator
            RSARigidLinkItem = Nothing
            If Not NodesAssignment.ContainsKey(keyNode) Then
                RSARigidLinkItem = New RSARigidLinkItem
                ' The temporary master is the starting node, which the recursion compares against
                ' to detect nodes already in this group.
                RSARigidLinkItem.Master = keyNode

                BuildRSARigidLink(keyNode, NodeKey.Value)

                ' Reset to 0 so that no group keeps a master until the geometric choice is made.
                RSARigidLinkItem.Master = 0 'indication of wrong Master
                RSARigidLinks.Add(RSARigidLinkItem)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Depth-first walk: adds the node to the current group and registers it, then recurses into
    ''' its neighbours; recursion depth grows with the length of a node chain.
    ''' </summary>
    Private Sub BuildRSARigidLink(keyNode As Integer, connectedNodes As SortedSet(Of Integer))

        Dim BreakConnection As Boolean
        BreakConnection = True

        If Not RSARigidLinkItem.Nodes.Contains(keyNode) Then
            RSARigidLinkItem.Nodes.Add(keyNode)
            NodesAssignment.Add(keyNode, RSARigidLinkItem)
        Else
            ' A node already in the current group is assigned to this same group, so the walk
            ' stops there instead of looping around cycles.
            If NodesAssignment.Item(keyNode).Master = RSARigidLinkItem.Master Then
                BreakConnection = False
            End If
        End If

        If BreakConnection Then
            For Each ConnectedNode In connectedNodes
                If NodesConnections.ContainsKey(ConnectedNode) Then
                    BuildRSARigidLink(ConnectedNode, NodesConnections.Item(ConnectedNode))
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Picks as master the node nearest to the group's centroid; for nodes 1, 2, 3 at x = 0, 1, 2
    ''' the centroid is x = 1, so node 2 becomes master.
    ''' </summary>
    Private Sub FindRigidLinkMasterNodes()
        For Each TheRSARigidLinkItem In RSARigidLinks
            Dim NodesXYZ As New Autodesk.Revit.DB.XYZ(0, 0, 0)
            Dim NodeCount As Integer = 0
            For Each Node In TheRSARigidLinkItem.Nodes
                NodeCount += 1
                ' Every grouped node came from a recorded link, so RigidLinksAdd has stored its
                ' point.
                NodesXYZ += RSANodesXYZ.Item(Node)
            Next
            If NodeCount > 0 Then
                NodesXYZ /= NodeCount
                Dim Dist As Double = -1
                Dim NodeMaxDist As Integer
                For Each Node In TheRSARigidLinkItem.Nodes
                    ' The comparison is strict, so on equal distances the lower node number wins;
                    ' for two nodes the first (e.g. 5 of {5,6}) becomes master.
                    If Dist < 0 Or Dist > (NodesXYZ - RSANodesXYZ.Item(Node)).GetLength Then
                        Dist = (NodesXYZ - RSANodesXYZ.Item(Node)).GetLength
                        NodeMaxDist = Node
                    End If
                Next
                TheRSARigidLinkItem.Master = NodeMaxDist
            End If

        Next

    End Sub

    ''' <summary>
    ''' Returns the type of the first recorded link touching the given node, or an id built from
    ''' BuiltInCategory.INVALID when none does; the caller skips the element lookup when the id
    ''' matches InvalidElementId.
    ''' </summary>
    Public Function GetAnalyticalLinkTypeId(master As Integer) As Autodesk.Revit.DB.ElementId
        GetAnalyticalLinkTypeId = New Autodesk.Revit.DB.ElementId(Autodesk.Revit.DB.BuiltInCategory.INVALID)
        For Each TheRSTLink In RSTAnalyticalLinks
            If TheRSTLink.StartNode = master Or TheRSTLink.EndNode = master Then
                GetAnalyticalLinkTypeId = TheRSTLink.LinkTypeId
                Exit Function
            End If
        Next
    End Function

End Module
