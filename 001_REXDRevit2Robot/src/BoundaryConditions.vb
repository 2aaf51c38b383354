' Collects Revit boundary conditions into three module-level lists (point, linear and surface),
' each an array paired with a count, and turns them into Robot support labels. Point entries come
' from FindRevitBCElements or BoundaryConditionsAdd. BoundaryConditionsDefineInRM later labels
' them in Robot, grouping matching supports so that each label is created once. Linear and surface
' entries are added as edges or hosts are labelled, reusing a label when an equal condition was
' recorded before. Lookups by position or by Robot unique id search only the point list, and
' SynchronizeWithRMSupport copies a Robot support label's degrees of freedom back onto a
' condition.
Option Compare Text
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.DB
Imports REX.Geometry
Imports RobotOM
Imports REX.RevitApp

Module BoundaryConditions
    ''' <summary>
    ''' Entries 0 to the matching count minus 1 are filled. After any add, the array's upper bound
    ''' equals the count, which leaves one unused slot at the end.
    ''' </summary>
    Public vBoundaryConditionPnt() As clBoundaryCondition
    Public nBoundaryConditionPnt As Integer
    Public vBoundaryConditionLin() As clBoundaryCondition
    Public nBoundaryConditionLin As Integer
    Public vBoundaryConditionSur() As clBoundaryCondition
    Public nBoundaryConditionSur As Integer

    ''' <summary>
    ''' Only the counts are reset, so later adds overwrite old entries in place;
    ''' BoundaryConditionsEnd also shrinks the arrays.
    ''' </summary>
    Sub BoundaryConditionsInit()
        nBoundaryConditionPnt = 0
        nBoundaryConditionLin = 0
        nBoundaryConditionSur = 0
    End Sub
    ''' <summary>
    ''' Grows the array by one and stores a new clBoundaryCondition built from elem at index count
    ''' minus 1. For example, with a count of 2, the count becomes 3, ReDim Preserve gives an upper
    ''' bound of 3, and the entry lands at index 2.
    ''' </summary>
    Private Sub BoundaryConditionsAddAny(ByRef vBoundaryConditionAny() As clBoundaryCondition, ByRef nBoundaryConditionAny As Integer, _
                                         ByVal elem As Autodesk.Revit.DB.Element, ByVal RM_UserNumber As Long, ByVal RM_UniqueId As Long)
        nBoundaryConditionAny = nBoundaryConditionAny + 1
        ReDim Preserve vBoundaryConditionAny(nBoundaryConditionAny)
        Dim NewBoundaryCondition As New clBoundaryCondition(elem, RM_UserNumber, RM_UniqueId)
        vBoundaryConditionAny(nBoundaryConditionAny - 1) = NewBoundaryCondition
    End Sub
    ''' <summary>
    ''' Always adds to the point list, whatever kind of condition elem is.
    ''' </summary>
    Public Sub BoundaryConditionsAdd(ByVal elem As Autodesk.Revit.DB.Element, ByVal RM_UserNumber As Long, ByVal RM_UniqueId As Long)
        Call BoundaryConditionsAddAny(vBoundaryConditionPnt, nBoundaryConditionPnt, elem, RM_UserNumber, RM_UniqueId)
    End Sub
    Public Sub FindRevitBCElements()
        Dim bcFilter As New List(Of Type)
        bcFilter.Add(GetType(Autodesk.Revit.DB.Structure.BoundaryConditions))
        Dim aElements As IList(Of Autodesk.Revit.DB.Element)
        Dim bcElem As Autodesk.Revit.DB.Element
        ' Each BoundaryConditions element returned here is added to the point list with Robot user
        ' number 0 and unique id 0.
        aElements = RevitUtl.GetAllElements(RevitUtl.TheRevitDocument, bcFilter)
        For Each bcElem In aElements
            If TypeOf (bcElem) Is Autodesk.Revit.DB.Structure.BoundaryConditions Then
                Dim bcBC As Autodesk.Revit.DB.Structure.BoundaryConditions
                bcBC = DirectCast(bcElem, Autodesk.Revit.DB.Structure.BoundaryConditions)
                Call BoundaryConditionsAdd(bcElem, 0, 0)
            End If
        Next bcElem
    End Sub
    ''' <summary>
    ''' Labels the edge with a Robot support. If an equal condition (by SameAs) is already in the
    ''' linear list, its label name is reused; otherwise a new support label is created and set, and
    ''' the condition is recorded, so each distinct condition creates its label once. The scan does
    ''' not stop at a match, so the last equal entry sets the label. A missing elem gives the edge
    ''' the fixed label name "Revit footing".
    ''' </summary>
    Public Sub BoundaryConditionsDefineLinearInRM(ByVal elem As Autodesk.Revit.DB.Element, ByVal RM_UserNumber As Long, _
                                                 ByVal RM_UniqueId As Long, ByVal edge As RobotObjEdge)
        Dim SupportLabelDefined As Boolean = False
        If Not elem Is Nothing Then
            Dim NewBoundaryCondition As New clBoundaryCondition(elem, RM_UserNumber, RM_UniqueId)
            Dim vi As Integer
            Dim ExistingBoundaryCondition As clBoundaryCondition
            For vi = 0 To nBoundaryConditionLin - 1
                ExistingBoundaryCondition = vBoundaryConditionLin(vi)
                If Not ExistingBoundaryCondition Is Nothing Then
                    If ExistingBoundaryCondition.SameAs(NewBoundaryCondition) Then
                        edge.SetLabel(IRobotLabelType.I_LT_SUPPORT, ExistingBoundaryCondition.GetLabelName())
                        SupportLabelDefined = True
                    End If 'SameAs
                End If 'Not ExistingBoundaryCondition Is Nothing 
            Next vi
            If Not SupportLabelDefined Then
                Dim LabName As String = NewBoundaryCondition.GetLabelName()
                Call RM_CreateSupport(LabName, NewBoundaryCondition, IRobotLabelType.I_LT_SUPPORT)
                edge.SetLabel(IRobotLabelType.I_LT_SUPPORT, LabName)
                ' The stored entry is a new clBoundaryCondition built from the same arguments, not
                ' the NewBoundaryCondition object used above.
                Call BoundaryConditionsAddAny(vBoundaryConditionLin, nBoundaryConditionLin, elem, RM_UserNumber, RM_UniqueId)
            End If 'SupportLabelDefined
        Else 'elem Is Nothing 
            edge.SetLabel(IRobotLabelType.I_LT_SUPPORT, "Revit footing")
        End If 'Not elem Is Nothing 
    End Sub
    ''' <summary>
    ''' Uses the same reuse-or-create scheme as the linear case, but against the surface list and
    ''' with the host's Robot number as the user number.
    ''' </summary>
    Public Sub BoundaryConditionsDefineSurfaceInRM(ByVal elem As Autodesk.Revit.DB.Element, ByVal RMHost As RobotObjObject, ByVal RM_UniqueId As Long)
        Dim SupportLabelDefined As Boolean = False
        If Not elem Is Nothing Then
            Dim NewBoundaryCondition As New clBoundaryCondition(elem, RMHost.Number, RM_UniqueId)
            Dim vi As Integer
            Dim ExistingBoundaryCondition As clBoundaryCondition
            For vi = 0 To nBoundaryConditionSur - 1
                ExistingBoundaryCondition = vBoundaryConditionSur(vi)
                If Not ExistingBoundaryCondition Is Nothing Then
                    If ExistingBoundaryCondition.SameAs(NewBoundaryCondition) Then
                        RMHost.SetLabel(IRobotLabelType.I_LT_SUPPORT, ExistingBoundaryCondition.GetLabelName())
                        SupportLabelDefined = True
                    End If 'SameAs
                End If 'Not ExistingBoundaryCondition Is Nothing 
            Next vi
            If Not SupportLabelDefined Then
                Dim LabName As String = NewBoundaryCondition.GetLabelName()
                Call RM_CreateSupport(LabName, NewBoundaryCondition, IRobotLabelType.I_LT_SUPPORT)
                RMHost.SetLabel(IRobotLabelType.I_LT_SUPPORT, LabName)
                Call BoundaryConditionsAddAny(vBoundaryConditionSur, nBoundaryConditionSur, elem, RMHost.Number, RM_UniqueId)
            End If 'SupportLabelDefined
        Else 'elem Is Nothing 
            RMHost.SetLabel(IRobotLabelType.I_LT_SUPPORT, "Revit footing")
        End If 'Not elem Is Nothing 
    End Sub
    ''' <summary>
    ''' Reports whether the Robot node with the condition's user number carries a support label
    ''' after RetrieveRobotNodeLabels has run on it. SupportDefined stays False when the Revit
    ''' element cannot be found or the node does not exist.
    ''' </summary>
    Private Sub RetrieveNodeLabels(ByVal BoundaryCondition As clBoundaryCondition, ByRef SupportDefined As Boolean)
        Dim rnd As RobotOM.RobotNode = Nothing
        Dim elem As Autodesk.Revit.DB.Element = RevitUtl.SafeGetElementById(BoundaryCondition.RevitElemId)
        SupportDefined = False
        If Not elem Is Nothing Then
            rnd = m_NodServ.Get(BoundaryCondition.RobotUserNumber)
            If Not rnd Is Nothing Then
                Call RetrieveRobotNodeLabels(rnd, elem)
                If rnd.HasLabel(IRobotLabelType.I_LT_SUPPORT) <> 0 Then
                    SupportDefined = True
                End If 'rnd.HasLabel       
            End If
        End If 'Not elem Is Nothing
    End Sub
    ''' <summary>
    ''' Two passes over the point list share SupportProcessed, which is sized one larger than the
    ''' count. The first pass marks entries whose Robot node already has a support label, so they
    ''' are left alone. The second pass takes each remaining entry in order, creates its support
    ''' label, and collects its user number together with those of later unmarked SameAs entries
    ''' into one set for RM_SetFootingSupport. For example, entries on nodes 3, 7 and 9, where 3 and
    ''' 9 match, give the set "3  9", and node 7 then gets its own label.
    ''' </summary>
    Public Sub BoundaryConditionsDefineInRM(ByVal NodServ As RobotOM.RobotNodeServer, ByVal LabServ As RobotOM.RobotLabelServer)
        Dim vi, Vj As Integer
        Dim SupportProcessed(nBoundaryConditionPnt) As Boolean
        For vi = 0 To nBoundaryConditionPnt - 1
            If Not SupportProcessed(vi) Then
                Dim FirstBoundaryCondition As clBoundaryCondition
                FirstBoundaryCondition = vBoundaryConditionPnt(vi)
                If FirstBoundaryCondition.RevitElemId.Value <> 0 Then
                    Dim FirstLabName As String
                    FirstLabName = FirstBoundaryCondition.GetLabelName
                    Dim SupportLabelDefined As Boolean = False
                    Call RetrieveNodeLabels(FirstBoundaryCondition, SupportLabelDefined)
                    If SupportLabelDefined Then
                        SupportProcessed(vi) = True
                    End If 'SupportLabelDefined  
                End If 'RevitElemId
            End If 'Not SupportProcessed
        Next vi
        For vi = 0 To nBoundaryConditionPnt - 1
            If Not SupportProcessed(vi) Then
                ' The entry is marked before the checks, so one with RevitElemId 0 or a blank
                ' label name is passed over without creating a support.
                SupportProcessed(vi) = True
                Dim FirstBoundaryCondition As clBoundaryCondition
                FirstBoundaryCondition = vBoundaryConditionPnt(vi)
                Dim FirstLabName As String
                If FirstBoundaryCondition.RevitElemId.Value <> 0 Then
                    FirstLabName = FirstBoundaryCondition.GetLabelName()
                    If Trim(FirstLabName) <> "" Then
                        Call RM_CreateSupport(FirstLabName, FirstBoundaryCondition, IRobotLabelType.I_LT_SUPPORT)
                        ' Format with an empty format string gives the plain number, so user
                        ' number 3 becomes "3".
                        Dim SupportSetString As String = Format(FirstBoundaryCondition.RobotUserNumber, "")
                        ' Check for coincident FirstBoundaryConditions
                        For Vj = vi + 1 To nBoundaryConditionPnt - 1
                            Dim SecondBoundaryCondition As clBoundaryCondition = vBoundaryConditionPnt(Vj)
                            ' Only later entries are compared; entries already grouped, or whose
                            ' node kept its stored support label in the first pass, are skipped.
                            If Not SupportProcessed(Vj) AndAlso SecondBoundaryCondition.SameAs(FirstBoundaryCondition) Then
                                SupportProcessed(Vj) = True
                                SupportSetString = SupportSetString & " " & Format(SecondBoundaryCondition.RobotUserNumber, "")
                            End If
                        Next Vj
                        Call RM_SetFootingSupport(FirstLabName, SupportSetString)
                    End If 'Trim(FirstLabName) <> ""  
                End If 'RevitElemId.Value <> 0  
            End If 'Not SupportProcessed
        Next vi
    End Sub 'BoundaryConditionsDefineInRM
    ''' <summary>
    ''' Returns the first point-list entry, in list order, whose stored X, Y, Z lies within radius
    ''' of Point (inclusive) as measured by PointsDistance. Entries with RevitElemId 0 are ignored,
    ''' and Nothing is returned when no entry qualifies. The fourth slot of the test array stays 0.
    ''' </summary>
    Public Function GetBoundaryConditionWithinRange(ByRef Point As Object, ByVal radius As Double) As clBoundaryCondition
        Dim vi As Integer ' nBoundaryConditionPnt - 1
        Dim MySelfDefinedBoundaryCondition As clBoundaryCondition = Nothing
        Dim Utl As New REX.Geometry.clRBCT_Geom
        Dim TestPntCoordinates(3) As Double
        For vi = 0 To nBoundaryConditionPnt - 1
            Dim BaseBoundaryCondition As clBoundaryCondition = vBoundaryConditionPnt(vi)
            If BaseBoundaryCondition.RevitElemId.Value <> 0 Then
                TestPntCoordinates(0) = BaseBoundaryCondition.X
                TestPntCoordinates(1) = BaseBoundaryCondition.Y
                TestPntCoordinates(2) = BaseBoundaryCondition.Z
                Dim Distance As Double = Utl.PointsDistance(Point, TestPntCoordinates)
                If Distance <= radius Then
                    MySelfDefinedBoundaryCondition = BaseBoundaryCondition
                    Exit For
                End If 'Distance <= Radius
            End If 'BaseBoundaryCondition.RevitElemId.Value <> 0  
        Next vi
        Utl = Nothing
        Return MySelfDefinedBoundaryCondition
    End Function
    ''' <summary>
    ''' The loop does not stop on a match, so when several entries share the unique id the last one
    ''' is returned. Entries with RevitElemId 0 never match, and Nothing is returned when there is
    ''' no match.
    ''' </summary>
    Public Function GetBoundaryConditionsByRMUniqueId(ByVal RMUniqueId As Long) As clBoundaryCondition
        Dim vi As Integer ' nBoundaryConditionPnt - 1
        Dim MySelfDefinedBoundaryCondition As clBoundaryCondition = Nothing
        For vi = 0 To nBoundaryConditionPnt - 1
            Dim BaseBoundaryCondition As clBoundaryCondition = vBoundaryConditionPnt(vi)
            If BaseBoundaryCondition.RevitElemId.Value <> 0 Then
                If BaseBoundaryCondition.RobotUniqueId = RMUniqueId Then
                    MySelfDefinedBoundaryCondition = BaseBoundaryCondition
                End If 'RobotUniqueId = RMUniqueId
            End If 'BaseBoundaryCondition.RevitElemId.Value <> 0  
        Next vi
        Return MySelfDefinedBoundaryCondition
    End Function
    ''' <summary>
    ''' Wraps the coordinates in a four-slot array whose fourth value is 0 and searches with a fixed
    ''' radius of 0.1.
    ''' </summary>
    Public Function GetBoundaryConditionsByPosition(ByVal x As Double, _
                                                    ByVal y As Double, ByVal z As Double) As clBoundaryCondition
        Dim vi As Integer ' nBoundaryConditionPnt - 1
        Dim MySelfDefinedBoundaryCondition As clBoundaryCondition = Nothing
        Dim TestPntCoordinates(3) As Double
        TestPntCoordinates(0) = x
        TestPntCoordinates(1) = y
        TestPntCoordinates(2) = z
        TestPntCoordinates(3) = 0.0
        MySelfDefinedBoundaryCondition = GetBoundaryConditionWithinRange(TestPntCoordinates, 0.1)
        Return MySelfDefinedBoundaryCondition
    End Function 'GetBoundaryConditionsByPosition 
    ''' <summary>
    ''' All six support values nonzero counts as fixed. With the pinned and roller tests below, at
    ''' most one of the three holds for any given data.
    ''' </summary>
    Public Function SupportIsFixed(ByVal labData As RobotOM.RobotNodeSupportData) As Boolean
        If labData.UX <> 0 _
            And labData.UY <> 0 _
            And labData.UZ <> 0 _
            And labData.RX <> 0 _
            And labData.RY <> 0 _
            And labData.RZ <> 0 Then
            Return True
        Else
            Return False
        End If 'Not labData.UX
    End Function 'SupportIsFixed
    ''' <summary>
    ''' The three translations are nonzero and the three rotations are zero.
    ''' </summary>
    Public Function SupportIsPinned(ByVal labData As RobotOM.RobotNodeSupportData) As Boolean
        If labData.UX <> 0 _
            And labData.UY <> 0 _
            And labData.UZ <> 0 _
            And labData.RX = 0 _
            And labData.RY = 0 _
            And labData.RZ = 0 Then
            Return True
        Else
            Return False
        End If 'Not labData.UX ...
    End Function 'SupportIsPinned
    ''' <summary>
    ''' Only UZ is nonzero; the other five are zero.
    ''' </summary>
    Public Function SupportIsRoller(ByVal labData As RobotOM.RobotNodeSupportData) As Boolean
        If labData.UX = 0 _
            And labData.UY = 0 _
            And labData.UZ <> 0 _
            And labData.RX = 0 _
            And labData.RY = 0 _
            And labData.RZ = 0 Then
            Return True
        Else
            Return False
        End If 'Not labData.UX ...
    End Function 'SupportIsRoller 
    ''' <summary>
    ''' Acts only on a support label that has data. If any of the six Robot values, converted by
    ''' SupportRobot2RevitState, needs synchronizing according to Need2SynchronizeOneParameter,
    ''' OtherUpdate is set to True; it is never reset here. The condition's state parameter then
    ''' gets 0, 1 or 2 for fixed, pinned or roller data, or 3, in which case each of the six
    ''' parameters is synchronized one by one.
    ''' </summary>
    Public Sub SynchronizeWithRMSupport( _
                            ByVal BoundaryCondition As clBoundaryCondition, _
                            ByVal SupportLabel As IRobotLabel, ByRef OtherUpdate As Boolean)
        If SupportLabel.Type = IRobotLabelType.I_LT_SUPPORT Then
            Dim LabData As RobotOM.RobotNodeSupportData
            LabData = SupportLabel.Data
            If Not LabData Is Nothing Then
                ' Or does not short-circuit, so all six Need2SynchronizeOneParameter calls run;
                ' the leading False only starts the chain.
                If False _
                     Or BoundaryCondition.Need2SynchronizeOneParameter(SupportRobot2RevitState(LabData.UX), BoundaryCondition.UXState, CType(-1140502, BuiltInParameter)) _
                     Or BoundaryCondition.Need2SynchronizeOneParameter(SupportRobot2RevitState(LabData.UY), BoundaryCondition.UYState, CType(-1140503, BuiltInParameter)) _
                     Or BoundaryCondition.Need2SynchronizeOneParameter(SupportRobot2RevitState(LabData.UZ), BoundaryCondition.UZState, CType(-1140504, BuiltInParameter)) _
                     Or BoundaryCondition.Need2SynchronizeOneParameter(SupportRobot2RevitState(LabData.RX), BoundaryCondition.RXState, CType(-1140505, BuiltInParameter)) _
                     Or BoundaryCondition.Need2SynchronizeOneParameter(SupportRobot2RevitState(LabData.RY), BoundaryCondition.RYState, CType(-1140506, BuiltInParameter)) _
                     Or BoundaryCondition.Need2SynchronizeOneParameter(SupportRobot2RevitState(LabData.RZ), BoundaryCondition.RZState, CType(-1140507, BuiltInParameter)) Then
                    OtherUpdate = True
                    If SupportIsFixed(LabData) Then
                        BoundaryCondition.SetStateParameter(CType(-1140633, BuiltInParameter), 0)
                    ElseIf SupportIsPinned(LabData) Then
                        BoundaryCondition.SetStateParameter(CType(-1140633, BuiltInParameter), 1)
                    ElseIf SupportIsRoller(LabData) Then
                        BoundaryCondition.SetStateParameter(CType(-1140633, BuiltInParameter), 2)
                    Else
                        BoundaryCondition.SetStateParameter(CType(-1140633, BuiltInParameter), 3)
                        BoundaryCondition.SynchronizeOneParameter(SupportRobot2RevitState(LabData.UX), BoundaryCondition.UXState, CType(-1140502, BuiltInParameter))
                        BoundaryCondition.SynchronizeOneParameter(SupportRobot2RevitState(LabData.UY), BoundaryCondition.UYState, CType(-1140503, BuiltInParameter))
                        BoundaryCondition.SynchronizeOneParameter(SupportRobot2RevitState(LabData.UZ), BoundaryCondition.UZState, CType(-1140504, BuiltInParameter))
                        BoundaryCondition.SynchronizeOneParameter(SupportRobot2RevitState(LabData.RX), BoundaryCondition.RXState, CType(-1140505, BuiltInParameter))
                        BoundaryCondition.SynchronizeOneParameter(SupportRobot2RevitState(LabData.RY), BoundaryCondition.RYState, CType(-1140506, BuiltInParameter))
                        BoundaryCondition.SynchronizeOneParameter(SupportRobot2RevitState(LabData.RZ), BoundaryCondition.RZState, CType(-1140507, BuiltInParameter))
                    End If
                End If 'BoundaryCondition....
            End If 'Not LabData Is Nothing
        End If 'SupportLabel.Type = I_LT_SUPPORT
    End Sub 'SynchronizeWithRMSupport
    ''' <summary>
    ''' A Revit state above 0 maps to Robot 0, and any other value maps to 1; for example, 1 gives
    ''' 0, while 0 or -1 gives 1.
    ''' </summary>
    Public Function SupportRevit2RobotState(ByVal state As Integer) As Integer
        Dim RM_state As Integer = 1
        If state > 0 Then
            RM_state = 0
        End If
        Return RM_state
    End Function 'SupportRevit2RobotState
    ''' <summary>
    ''' In the reverse direction, any nonzero Robot value gives 0 and 0 gives 1, so UX = 1 becomes
    ''' 0.
    ''' </summary>
    Public Function SupportRobot2RevitState(ByVal state As Integer) As Integer
        Dim RM_state As Integer = 1
        If state <> 0 Then
            RM_state = 0
        End If
        Return RM_state
    End Function 'SupportRobot2RevitState
    ''' <summary>
    ''' Leaves each array with a single empty slot and a count of zero, dropping the references the
    ''' lists held.
    ''' </summary>
    Public Sub BoundaryConditionsEnd()
        ReDim vBoundaryConditionPnt(0)
        nBoundaryConditionPnt = 0
        ReDim vBoundaryConditionLin(0)
        nBoundaryConditionLin = 0
        ReDim vBoundaryConditionSur(0)
        nBoundaryConditionSur = 0
    End Sub 'BoundaryConditionsEnd 
End Module
