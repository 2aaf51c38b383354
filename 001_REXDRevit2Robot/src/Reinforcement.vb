' Moves reinforcement-design data between Revit beams, columns and footings and the matching
' concrete design projects (beams, columns, footings, slabs) in the Robot project, through one REX
' reinforcement designer per element kind. RCInit must run first: it resets the element arrays and
' creates the four designer creators that every other routine dereferences, and RCEnd frees their
' extensions. FindRevitRCElements fills the module arrays with qualifying Revit elements and their
' Robot user numbers, which RC_RS2RM then exports into Robot projects. It reuses a project whose
' user-number set matches, or creates one. RC_RM2RS goes the other way: it lists Robot projects
' per level and imports each into the Revit elements its user numbers map to. Both directions
' rebuild four parallel collections through CollectRMProjects, and a project is addressed by the
' same 1-based index in all four.
Option Compare Text

Imports System.Windows.Forms

Imports RobotOM

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI

Module Reinforcement

#Region "Helper types definitions"

    ''' <summary>
    ''' Selects which designer creator, Robot component type, project-name resource and user-number
    ''' kind (bar, node or object) a routine works with.
    ''' </summary>
    Enum RCRexTypeEnum
        RCRexTypeColumns
        RCRexTypeBeams
        RCRexTypeFootings
        RCRexTypeSlabs
    End Enum

#End Region

#Region "Variable definitions"

    ''' <summary>
    ''' Parallel 1-based collections: item i of each describes the same Robot project. They hold the
    ''' project data, its level name, its space-separated user numbers and the count of those
    ''' numbers. CollectRMProjects and CreateRMProject each add to all four together, which keeps
    ''' the indexes aligned.
    ''' </summary>
    Dim RMRCProjects As New Collection
    Dim RMRCProjectLevels As New Collection
    Dim RMRCProjectUserNumbers As New Collection
    Dim RMRCProjectUserNumbersCount As New Collection
    ''' <summary>
    ''' Holds the name of the project most recently matched, imported or about to be created.
    ''' </summary>
    Dim m_RCProjectName As String = ""

    ''' <summary>
    ''' Each array is grown with ReDim Preserve to its count plus one, so it keeps one spare slot
    ''' past the last entry. Entry k here and entry k of the matching TheRMUserNumber array describe
    ''' the same element for k below the count.
    ''' </summary>
    Public TheRevitRCColumns() As ElementId  'Columns which were processed and transfered
    Public TheRevitRCBeams() As ElementId  'Beams which were processed and transfered
    Public TheRevitRCFootings() As ElementId  'Footings which were processed and transfered
    Public TheRevitRCSlabs() As ElementId  'Slabs which were processed and transfered

    ''' <summary>
    ''' Robot user number recorded for the Revit element at the same index of the matching
    ''' TheRevitRC array. A value of zero or less makes DoRC_RS2RM skip the element.
    ''' </summary>
    Public TheRMUserNumberRCColumns() As Integer  'Columns which were processed and transfered
    Public TheRMUserNumberRCBeams() As Integer  'Beams which were processed and transfered
    Public TheRMUserNumberRCFootings() As Integer  'Footings which were processed and transfered
    Public TheRMUserNumberRCSlabs() As Integer  'Slabs which were processed and transfered

    ''' <summary>
    ''' These counts are not reset by FindRevitRCElements, so a second scan without RCInit appends
    ''' to the earlier results.
    ''' </summary>
    Public TheNRevitRCColumns As Integer = 0  'Number of columns in TheRevitRCColumns
    Public TheNRevitRCBeams As Integer = 0  'Number of beams in TheRevitRCBeams
    Public TheNRevitRCFootings As Integer = 0  'Number of footings in TheRevitRCFootings
    Public TheNRevitRCSlabs As Integer = 0  'Number of slabs in TheRevitRCSlabs

    ''' <summary>
    ''' One creator per element kind. RCInit creates each one, InitREXReinforcementDesignerCreator
    ''' creates its extension on first use, and RCEnd frees it.
    ''' </summary>
    Dim TheREXBeamReinforcementDesignerCreator As REXReinforcementDesignerCreator
    Dim TheREXColumnReinforcementDesignerCreator As REXReinforcementDesignerCreator
    Dim TheREXFootingReinforcementDesignerCreator As REXReinforcementDesignerCreator
    Dim TheREXSlabReinforcementDesignerCreator As REXReinforcementDesignerCreator
#End Region

#Region "Public procedures and functions"

    ''' <summary>
    ''' Shrinks every array to a single slot and zeroes the counts, so a new FindRevitRCElements
    ''' pass starts empty. It then replaces all four creators; any extensions held by the old
    ''' creators are not freed here.
    ''' </summary>
    Public Sub RCInit()
        ReDim TheRevitRCColumns(0)
        ReDim TheRevitRCBeams(0)
        ReDim TheRevitRCFootings(0)
        ReDim TheRevitRCSlabs(0)

        ReDim TheRMUserNumberRCColumns(0)
        ReDim TheRMUserNumberRCBeams(0)
        ReDim TheRMUserNumberRCFootings(0)
        ReDim TheRMUserNumberRCSlabs(0)

        TheNRevitRCColumns = 0
        TheNRevitRCBeams = 0
        TheNRevitRCFootings = 0
        TheNRevitRCSlabs = 0

        TheREXBeamReinforcementDesignerCreator = New REXReinforcementDesignerCreator
        TheREXColumnReinforcementDesignerCreator = New REXReinforcementDesignerCreator
        TheREXFootingReinforcementDesignerCreator = New REXReinforcementDesignerCreator
        TheREXSlabReinforcementDesignerCreator = New REXReinforcementDesignerCreator
    End Sub

    ''' <summary>
    ''' The null checks let this run even when RCInit was never called. FreeExtension is called on
    ''' each creator that exists, whether or not its extension was ever created.
    ''' </summary>
    Public Sub RCEnd()
        If Not (TheREXBeamReinforcementDesignerCreator Is Nothing) Then
            TheREXBeamReinforcementDesignerCreator.FreeExtension()
        End If
        If Not (TheREXColumnReinforcementDesignerCreator Is Nothing) Then
            TheREXColumnReinforcementDesignerCreator.FreeExtension()
        End If
        If Not (TheREXFootingReinforcementDesignerCreator Is Nothing) Then
            TheREXFootingReinforcementDesignerCreator.FreeExtension()
        End If
        If Not (TheREXSlabReinforcementDesignerCreator Is Nothing) Then
            TheREXSlabReinforcementDesignerCreator.FreeExtension()
        End If
    End Sub

    ''' <summary>
    ''' Runs the Robot-to-Revit import for footings, then columns, then beams; slabs are not
    ''' processed. The whole step is skipped unless RobotCOMVersion.RM_COMVersion exceeds 22.0.
    ''' OtherUpdate is only ever set to True, so the caller's earlier value survives when no import
    ''' succeeds.
    ''' </summary>
    Public Sub RC_RM2RS(ByRef OtherUpdate As Boolean)
        If (RobotCOMVersion.RM_COMVersion > 22.0#) Then
            DoRC_RM2RS(RCRexTypeEnum.RCRexTypeFootings, OtherUpdate)
            DoRC_RM2RS(RCRexTypeEnum.RCRexTypeColumns, OtherUpdate)
            DoRC_RM2RS(RCRexTypeEnum.RCRexTypeBeams, OtherUpdate)
        End If
    End Sub

    ''' <summary>
    ''' Exports the elements gathered by FindRevitRCElements, one kind at a time, using the same
    ''' version gate as RC_RM2RS. The slab arrays are not passed.
    ''' </summary>
    Public Sub RC_RS2RM()
        If (RobotCOMVersion.RM_COMVersion > 22.0#) Then
            DoRC_RS2RM(RCRexTypeEnum.RCRexTypeFootings, TheRevitRCFootings, TheRMUserNumberRCFootings, TheNRevitRCFootings)
            DoRC_RS2RM(RCRexTypeEnum.RCRexTypeColumns, TheRevitRCColumns, TheRMUserNumberRCColumns, TheNRevitRCColumns)
            DoRC_RS2RM(RCRexTypeEnum.RCRexTypeBeams, TheRevitRCBeams, TheRMUserNumberRCBeams, TheNRevitRCBeams)
        End If
    End Sub

#End Region

#Region "Private procedures and functions"

    ''' <summary>
    ''' Returns the module creator for the given kind, or Nothing for a value outside the four enum
    ''' members.
    ''' </summary>
    Private Function GetREXReinforcementDesignerCreator(ByVal RCRexType As RCRexTypeEnum) As REXReinforcementDesignerCreator
        Dim retval As REXReinforcementDesignerCreator = Nothing
        If (RCRexType = RCRexTypeEnum.RCRexTypeBeams) Then
            retval = TheREXBeamReinforcementDesignerCreator
        ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeColumns) Then
            retval = TheREXColumnReinforcementDesignerCreator
        ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeFootings) Then
            retval = TheREXFootingReinforcementDesignerCreator
        ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeSlabs) Then
            retval = TheREXSlabReinforcementDesignerCreator
        End If
        Return retval
    End Function

    ''' <summary>
    ''' Stores a creator into the field for the given kind; any other kind value leaves all four
    ''' fields unchanged.
    ''' </summary>
    Private Sub SetREXReinforcementDesignerCreator(ByVal REXReinforcementDesignerCreator As REXReinforcementDesignerCreator, ByVal RCRexType As RCRexTypeEnum)
        If (RCRexType = RCRexTypeEnum.RCRexTypeBeams) Then
            TheREXBeamReinforcementDesignerCreator = REXReinforcementDesignerCreator
        ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeColumns) Then
            TheREXColumnReinforcementDesignerCreator = REXReinforcementDesignerCreator
        ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeFootings) Then
            TheREXFootingReinforcementDesignerCreator = REXReinforcementDesignerCreator
        ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeSlabs) Then
            TheREXSlabReinforcementDesignerCreator = REXReinforcementDesignerCreator
        End If
    End Sub

    ''' <summary>
    ''' Creates the REX extension lazily, only while iRnfDesign is still Nothing, so repeated calls
    ''' cost nothing once creation has worked. The creator itself must already exist, which means
    ''' RCInit must have run. Outside the epilog RSA context, the progress state is backed up before
    ''' the creation and restored after it.
    ''' </summary>
    Private Sub InitREXReinforcementDesignerCreator(ByVal RCRexType As RCRexTypeEnum)
        Dim REXReinforcementDesignerCreator As REXReinforcementDesignerCreator = GetREXReinforcementDesignerCreator(RCRexType)
        If (REXReinforcementDesignerCreator.ExtensionCreator.iRnfDesign Is Nothing) Then
            If Not (TransferEpilog.IsEpilog4RSAContext()) Then
                ProgressBackup()
            End If
            REXReinforcementDesignerCreator.CreateExtension()
            If Not (TransferEpilog.IsEpilog4RSAContext()) Then
                ProgressRestore()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the reinforcement option is on, the element carries REX parameters,
    ''' the extension for the kind is available, and the designer reports success after checking the
    ''' element. Any exception during the check yields False instead of stopping the scan.
    ''' </summary>
    Private Function isRCElement(ByVal Element As Element, ByVal RCRexType As RCRexTypeEnum) As Boolean
        Dim retval As Boolean = False
        If (TheCommonOptions.Reinforcement AndAlso RevitUtl_ElementHasRexParameters(Element)) Then
            Dim REXReinforcementDesignerCreator As REXReinforcementDesignerCreator = GetREXReinforcementDesignerCreator(RCRexType)
            If (REXReinforcementDesignerCreator.ExtensionCreator.iRnfDesign Is Nothing) Then
                InitREXReinforcementDesignerCreator(RCRexType)
            End If
            If Not (REXReinforcementDesignerCreator.ExtensionCreator.iRnfDesign Is Nothing) Then
                If Not (TransferEpilog.IsEpilog4RSAContext()) Then
                    ProgressBackup()
                End If
                Try
                    ' The element id is handed to the designer first. CommandRun then executes the
                    ' extension, and GetOperationStatus reads the result of that run, so these
                    ' three calls must stay in this order.
                    REXReinforcementDesignerCreator.ExtensionCreator.iRnfDesign.IsElementWithRexReinf(Element.Id.Value)
                    Global.REX.Common.REXController.CommandRun(REXReinforcementDesignerCreator.AppInst.Extension)
                    If (REXReinforcementDesignerCreator.ExtensionCreator.iRnfDesign.GetOperationStatus()) Then
                        retval = True
                    End If
                Catch ex As Exception
                    retval = False
                End Try
                If Not (TransferEpilog.IsEpilog4RSAContext()) Then
                    ProgressRestore()
                End If
            End If
        End If
        isRCElement = retval
    End Function

    ''' <summary>
    ''' Without the version gate the result is always False, so no beam is collected.
    ''' </summary>
    Public Function isRCBeam(ByVal Beam As Element) As Boolean
        Dim retval As Boolean = False
        If (RobotCOMVersion.RM_COMVersion > 22.0#) Then
            retval = isRCElement(Beam, RCRexTypeEnum.RCRexTypeBeams)
        End If
        isRCBeam = retval
    End Function

    ''' <summary>
    ''' Same gate and lookup as isRCBeam, using the column designer.
    ''' </summary>
    Public Function isRCColumn(ByVal Column As Element) As Boolean
        Dim retval As Boolean = False
        If (RobotCOMVersion.RM_COMVersion > 22.0#) Then
            retval = isRCElement(Column, RCRexTypeEnum.RCRexTypeColumns)
        End If
        isRCColumn = retval
    End Function

    ''' <summary>
    ''' Same gate and lookup as isRCBeam, using the footing designer.
    ''' </summary>
    Public Function isRCFooting(ByVal Footing As FamilyInstance) As Boolean
        Dim retval As Boolean = False
        If (RobotCOMVersion.RM_COMVersion > 22.0#) Then
            retval = isRCElement(Footing, RCRexTypeEnum.RCRexTypeFootings)
        End If
        isRCFooting = retval
    End Function

    ''' <summary>
    ''' Always returns False, so FindRevitRCElements never records a slab.
    ''' </summary>
    Public Function isRCSlab(ByVal Slab As Floor) As Boolean
        Dim retval As Boolean = False
        isRCSlab = retval
    End Function

    ''' <summary>
    ''' Scans the document for family instances, floors and analytical members, and appends each
    ''' qualifying element to the arrays of its kind. Elements already present in RSId2RMId are
    ''' classified as beams or columns and take their user number from MapBarRS2RM. Elements not in
    ''' that map are tested only as footings. Example for the first beam found: the count goes from
    ''' 0 to 1, the array is resized to indices 0..1, and the id is stored at index 0.
    ''' </summary>
    Public Sub FindRevitRCElements()
        Dim filterList As New List(Of Type)()
        filterList.Add(GetType(FamilyInstance))
        filterList.Add(GetType(Floor))
        ' The transfer maps the analytical members of beams and columns.
        filterList.Add(GetType(AnalyticalMember))
        Dim elements As IList(Of Element) = RevitUtl.GetAllElements(TheRevitDocument, filterList)
        For Each element As Element In elements
            REM ===== Beams/columns/footings
            If (TypeOf (element) Is FamilyInstance OrElse TypeOf (element) Is AnalyticalMember) Then
                Dim bstBeam As Element = element
                ' The map is keyed by the Revit id cast to Integer; the same cast is used for the
                ' user-number lookups below.
                If (Revit2Robot.TheMapping.RSId2RMId.ContainsKey(CInt(element.Id.Value()))) Then
                    If RCStructuralType(bstBeam) = StructuralType.Beam Then
                        If (isRCBeam(bstBeam)) Then
                            TheNRevitRCBeams = TheNRevitRCBeams + 1
                            ' Resizing to the new count keeps one spare slot while the new entry
                            ' goes at count minus one. Both arrays are resized with the same count
                            ' so their indexes stay paired.
                            ReDim Preserve TheRevitRCBeams(TheNRevitRCBeams)
                            TheRevitRCBeams(TheNRevitRCBeams - 1) = element.Id
                            ReDim Preserve TheRMUserNumberRCBeams(TheNRevitRCBeams)
                            TheRMUserNumberRCBeams(TheNRevitRCBeams - 1) = MapBarRS2RM(CInt(element.Id.Value()), 0)
                        End If
                    ElseIf RCStructuralType(bstBeam) = StructuralType.Column Then
                        If (isRCColumn(bstBeam)) Then
                            TheNRevitRCColumns = TheNRevitRCColumns + 1
                            ReDim Preserve TheRevitRCColumns(TheNRevitRCColumns)
                            TheRevitRCColumns(TheNRevitRCColumns - 1) = element.Id
                            ReDim Preserve TheRMUserNumberRCColumns(TheNRevitRCColumns)
                            TheRMUserNumberRCColumns(TheNRevitRCColumns - 1) = MapBarRS2RM(CInt(element.Id.Value()), 0)
                        End If
                    End If
                Else
                    ' Only family instances can reach a footing here: for an AnalyticalMember,
                    ' RCStructuralType returns Beam, Column or NonStructural, never Footing.
                    If RCStructuralType(bstBeam) = StructuralType.Footing Then
                        If (isRCFooting(bstBeam)) Then
                            TheNRevitRCFootings = TheNRevitRCFootings + 1
                            ReDim Preserve TheRevitRCFootings(TheNRevitRCFootings)
                            TheRevitRCFootings(TheNRevitRCFootings - 1) = element.Id
                            ReDim Preserve TheRMUserNumberRCFootings(TheNRevitRCFootings)
                            ' The footing's user number comes from
                            ' TransferEpilog.MapFootingRS2RMUNum rather than from the id map,
                            ' since footings in this branch are absent from RSId2RMId.
                            TheRMUserNumberRCFootings(TheNRevitRCFootings - 1) = TransferEpilog.MapFootingRS2RMUNum(bstBeam)
                        End If
                    End If
                End If

                REM ===== Slabs
            ElseIf (TypeOf (element) Is Floor) Then
                If (Revit2Robot.TheMapping.RSId2RMId.ContainsKey(CInt(element.Id.Value()))) Then
                    ' The TypeOf test on the enclosing branch guarantees this assignment holds a
                    ' Floor.
                    Dim bstSlab As Floor = element
                    If (isRCSlab(bstSlab)) Then
                        TheNRevitRCSlabs = TheNRevitRCSlabs + 1
                        ReDim Preserve TheRevitRCSlabs(TheNRevitRCSlabs)
                        TheRevitRCSlabs(TheNRevitRCSlabs - 1) = element.Id
                        ReDim Preserve TheRMUserNumberRCSlabs(TheNRevitRCSlabs)
                        ' Slabs take their user number from MapObjRS2RM, whereas beams and columns
                        ' use MapBarRS2RM.
                        TheRMUserNumberRCSlabs(TheNRevitRCSlabs - 1) = MapObjRS2RM(CInt(element.Id.Value()), 0)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The structural kind of a family instance, or of an analytical member by its role.
    ''' </summary>
    Private Function RCStructuralType(ByVal element As Element) As StructuralType
        ' Callers must pass a FamilyInstance or an AnalyticalMember; any other element type fails
        ' the CType cast below.
        If TypeOf element Is FamilyInstance Then Return CType(element, FamilyInstance).StructuralType
        ' An analytical member with any role other than beam or column maps to NonStructural,
        ' which FindRevitRCElements ignores.
        Select Case CType(element, AnalyticalMember).StructuralRole
            Case AnalyticalStructuralRole.StructuralRoleBeam : Return StructuralType.Beam
            Case AnalyticalStructuralRole.StructuralRoleColumn : Return StructuralType.Column
        End Select
        Return StructuralType.NonStructural
    End Function

    ''' <summary>
    ''' Rebuilds the Robot project list for the kind, then walks each project's user numbers. For
    ''' each number it finds the Robot bar, node or object, maps it to a Revit element, and imports
    ''' the project's design into that element. A project listing several user numbers is imported
    ''' once for each number that maps to a Revit element. Robot or Revit selection filters can drop
    ''' individual numbers. OtherUpdate turns True when any import run reports success.
    ''' </summary>
    Private Sub DoRC_RM2RS(ByVal RCRexType As RCRexTypeEnum, ByRef OtherUpdate As Boolean)
        Dim UserNumbersStr As String
        Dim i As Integer, j As Integer

        CollectRMProjects(RCRexType)

        Dim RMBeam As RobotOM.IRConcrBeam = Nothing
        Dim RMColumn As RobotOM.IRConcrColumn = Nothing
        Dim RMFooting As RobotOM.IRConcrFooting = Nothing
        Dim RMSlab As RobotOM.IRConcrSlab = Nothing
        Dim RMUserNumbers As IEnumerable(Of Integer)

        Dim bstBar As RobotBar
        Dim bstNode As RobotNode
        Dim bstObject As RobotObjObject
        Dim OK As Boolean
        Dim Revit2RobotElement As Element

        ' One progress step per project, counted before projects without user numbers are skipped.
        ' Unlike DoRC_RS2RM, this routine does not reset ProgressSteps at the end.
        ProgressSteps = RMRCProjects.Count()
        Dim iCount As Integer
        iCount = RMRCProjects.Count()
        For i = 1 To iCount
            ' Skipping projects with a zero count also avoids splitting an empty string, which
            ' Convert.ToInt32 would reject.
            If (CInt(RMRCProjectUserNumbersCount(i)) > 0) Then
                UserNumbersStr = RMRCProjectUserNumbers(i)
                ' Splits on single spaces, matching the format built by Add2UserNumberStr. For
                ' example, "12 15 20" yields 12, 15 and 20. The conversion runs lazily as the For
                ' Each below enumerates the numbers.
                RMUserNumbers = UserNumbersStr.Split(New Char() {" "c}).[Select](Function(str As String, idx As Integer) Convert.ToInt32(str))
                For Each j In RMUserNumbers
                    bstBar = Nothing
                    bstNode = Nothing
                    bstObject = Nothing
                    OK = True
                    ' For beams and columns the user number is a bar number. The Robot-selection
                    ' option filters these numbers against the object selection.
                    If (RCRexType = RCRexTypeEnum.RCRexTypeBeams) Or _
                       (RCRexType = RCRexTypeEnum.RCRexTypeColumns) Then
                        If (TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRobotSelection) Then
                            If (TheRobotObjectSelection.Contains(j) = False) Then
                                OK = False
                            End If
                        End If
                        If (OK) Then
                            If (m_BarServ.Exist(j) <> 0) Then
                                bstBar = m_BarServ.Get(j)
                            End If
                        End If
                    End If
                    ' For footings the user number is a node number, filtered against the Robot
                    ' node selection.
                    If (RCRexType = RCRexTypeEnum.RCRexTypeFootings) Then
                        If (TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRobotSelection) Then
                            If (TheRobotNodeSelection.Contains(j) = False) Then
                                OK = False
                            End If
                        End If
                        If (OK) Then
                            If (m_NodServ.Exist(j) <> 0) Then
                                bstNode = m_NodServ.Get(j)
                            End If
                        End If
                    End If
                    ' For slabs the user number is an object number, checked through the object
                    ' server.
                    If (RCRexType = RCRexTypeEnum.RCRexTypeSlabs) Then
                        If (TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRobotSelection) Then
                            If (TheRobotObjectSelection.Contains(j) = False) Then
                                OK = False
                            End If
                        End If
                        If (OK) Then
                            If (m_ObjServ.Exist(j) <> 0) Then
                                bstObject = m_ObjServ.Get(j)
                            End If
                        End If
                    End If

                    ' The kind allows at most one of the three to be set. A number that does not
                    ' exist in Robot, or that the selection drops, leaves all three as Nothing and
                    ' is skipped.
                    If (bstBar IsNot Nothing Or bstNode IsNot Nothing Or bstObject IsNot Nothing) Then
                        Dim uid As Integer = 0
                        If (bstBar IsNot Nothing) Then
                            uid = bstBar.UniqueId()
                        ElseIf (bstNode IsNot Nothing) Then
                            uid = bstNode.UniqueId()
                        Else
                            uid = bstObject.UniqueId()
                        End If

                        REM === only two Revit/Robot transfers are enabled
                        REM === Columns, beams, Columns/beams, footings and slabs
                        Revit2RobotElement = Nothing
                        ' Bars and objects are traced back to Revit through the unique-id map.
                        ' Footings are located from their Robot node by GetFooting instead.
                        If (RCRexType = RCRexTypeEnum.RCRexTypeBeams) Or _
                           (RCRexType = RCRexTypeEnum.RCRexTypeColumns) Then
                            Revit2RobotElement = GetRSElement4Ruid(uid)
                        End If

                        If (RCRexType = RCRexTypeEnum.RCRexTypeFootings) Then
                            Revit2RobotElement = GetFooting(TheRevitDocument.Create, bstNode, True)
                        End If
                        If (RCRexType = RCRexTypeEnum.RCRexTypeSlabs) Then
                            Revit2RobotElement = GetRSElement4Ruid(uid)
                        End If

                        ' Under the Revit-selection option, an element outside TheFilter.Selection
                        ' is discarded even though it was mapped.
                        If (TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRevitSelection) Then
                            If (Revit2RobotElement IsNot Nothing AndAlso TheFilter.Selection.Contains(Revit2RobotElement.Id) = False) Then
                                Revit2RobotElement = Nothing
                            End If
                        End If

                        ' Set even when the element is Nothing. RCServiceOperationStatus and
                        ' CreateRMProject attach their warnings to this element.
                        m_RevitElement = Revit2RobotElement
                        If (Revit2RobotElement IsNot Nothing) Then
                            ' The stage text shows the project position and total, for example ":
                            ' 3/10 - " followed by the element's category name.
                            SetProgressStage(My.Resources.R2R_ProgRCElem + ": " + Format(i, "") + "/" + Format(RMRCProjects.Count(), "") + " - " + Revit2RobotElement.Category.Name, CInt(Revit2RobotElement.Id.Value()), True)

                            RMBeam = Nothing
                            RMColumn = Nothing
                            RMFooting = Nothing
                            ' OK is reset here and set to True again only when the project item
                            ' for this kind is not Nothing. This gates the command run below, so
                            ' no stale status is read.
                            OK = False
                            If (RCRexType = RCRexTypeEnum.RCRexTypeBeams) Then
                                RMBeam = RMRCProjects(i)
                                If Not RMBeam Is Nothing Then
                                    InitREXReinforcementDesignerCreator(RCRexTypeEnum.RCRexTypeBeams)
                                    TheREXBeamReinforcementDesignerCreator.ExtensionCreator.iRnfDesign.ImportFromRSA2RST(Revit2RobotElement.Id.Value, RMBeam)

                                    OK = True
                                    m_RCProjectName = RMBeam.Name
                                End If
                            ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeColumns) Then
                                RMColumn = RMRCProjects(i)
                                If Not RMColumn Is Nothing Then
                                    InitREXReinforcementDesignerCreator(RCRexTypeEnum.RCRexTypeColumns)
                                    TheREXColumnReinforcementDesignerCreator.ExtensionCreator.iRnfDesign.ImportFromRSA2RST(Revit2RobotElement.Id.Value, RMColumn)

                                    OK = True
                                    m_RCProjectName = RMColumn.Name
                                End If
                            ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeSlabs) Then
                                RMSlab = RMRCProjects(i)
                                If Not RMSlab Is Nothing Then
                                    InitREXReinforcementDesignerCreator(RCRexTypeEnum.RCRexTypeSlabs)
                                    TheREXColumnReinforcementDesignerCreator.ExtensionCreator.iRnfDesign.ImportFromRSA2RST(Revit2RobotElement.Id.Value, RMSlab)

                                    OK = True
                                    m_RCProjectName = RMSlab.Name
                                End If
                            ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeFootings) Then
                                RMFooting = RMRCProjects(i)
                                If Not RMFooting Is Nothing Then
                                    InitREXReinforcementDesignerCreator(RCRexTypeEnum.RCRexTypeFootings)
                                    TheREXFootingReinforcementDesignerCreator.ExtensionCreator.iRnfDesign.ImportFromRSA2RST(Revit2RobotElement.Id.Value, RMFooting)

                                    OK = True
                                    m_RCProjectName = RMFooting.Name
                                End If
                            End If
                            If OK Then
                                If Not (TransferEpilog.IsEpilog4RSAContext()) Then
                                    ProgressBackup()
                                End If
                                ' The creator is fetched again by kind, so this block serves all
                                ' four branches above. After the run, any failure messages are
                                ' turned into warnings on m_RevitElement.
                                Global.REX.Common.REXController.CommandRun(GetREXReinforcementDesignerCreator(RCRexType).AppInst.Extension)
                                If (GetREXReinforcementDesignerCreator(RCRexType).ExtensionCreator.iRnfDesign.GetOperationStatus()) Then
                                    OtherUpdate = True
                                End If
                                If Not (TransferEpilog.IsEpilog4RSAContext()) Then
                                    ProgressRestore()
                                End If
                                RCServiceOperationStatus(RCRexType)
                            End If
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns at once when no elements were collected, before any Robot query. For each element
    ''' with a positive user number, it looks for a Robot project whose user-number set is exactly
    ''' that one number. If none exists, it creates one named after the kind and the number. The
    ''' element is then exported into the project, the command is run, the project is saved, and any
    ''' designer errors become warnings.
    ''' </summary>
    Private Sub DoRC_RS2RM(ByVal RCRexType As RCRexTypeEnum, ByVal vRSRCProjectElem As ElementId(), ByVal vRMUserNumbers As Integer(), ByVal nRSRCProjectElem As Integer)
        Dim RMRCProjectRSTRCProjectRMUserNumbers As New Collection
        Dim RMRCProjectRSTRCProjectRMUserNumbersCount As New Collection

        Dim i As Integer
        Dim RevitElement As Element
        If (nRSRCProjectElem = 0) Then
            Return
        End If

        CollectRMProjects(RCRexType)
        Dim Index As Integer

        ProgressSteps = nRSRCProjectElem
        For i = 0 To nRSRCProjectElem - 1
            ' A user number of zero or less means no Robot counterpart was found during
            ' collection, so the element is skipped.
            If (vRMUserNumbers(i) > 0) Then
                RevitElement = TheRevitDocument.GetElement(vRSRCProjectElem(i))
                m_RevitElement = RevitElement
                SetProgressStage(My.Resources.R2R_ProgRCElem + ": " + Format(i + 1, "") + "/" + Format(nRSRCProjectElem, "") + " - " + RevitElement.Category.Name, CInt(RevitElement.Id.Value()), True)

                ' Both collections are rebuilt for each element, so every lookup compares against
                ' a one-number set.
                RMRCProjectRSTRCProjectRMUserNumbers.Clear()
                RMRCProjectRSTRCProjectRMUserNumbersCount.Clear()
                RMRCProjectRSTRCProjectRMUserNumbers.Add(RevitElement)
                ' Keying the value by its string form lets FindRMRCProject test membership with
                ' Contains(CStr(number)).
                RMRCProjectRSTRCProjectRMUserNumbersCount.Add(vRMUserNumbers(i), CStr(vRMUserNumbers(i)))
                Index = FindRMRCProject(RMRCProjectRSTRCProjectRMUserNumbersCount, RMRCProjectUserNumbers, RMRCProjectUserNumbersCount)
                If (Index <= 0) Then
                    ' Worked example: user number 17 gives the kind's resource name followed by "
                    ' 17".
                    Dim prjName As String = RCProjectName(RCRexType)
                    If (RMRCProjectRSTRCProjectRMUserNumbersCount.Count > 0) Then
                        prjName = prjName + " " + RMRCProjectRSTRCProjectRMUserNumbersCount.Item(1).ToString()
                    End If
                    ' The level defaults to Robot's standard level name. An element with a Revit
                    ' level uses that level's name, but structural columns then try their
                    ' reference or top level parameter instead. Elements without a level fall back
                    ' to those parameters, and the default stays when neither parameter yields a
                    ' level.
                    Dim levName As String = TheRobotApplication.Project.ComponentMngr.StdLevelName
                    If Not (GetElementLevel(RevitElement) Is Nothing) Then
                        levName = GetElementLevel(RevitElement).Name
                        If (TypeOf (RevitElement) Is FamilyInstance) Then
                            Dim fi As FamilyInstance = CType(RevitElement, FamilyInstance)
                            If (fi.StructuralType = StructuralType.Column) Then
                                GetLevelNameFromParams(RevitElement, levName)
                            End If
                        End If
                    Else
                        GetLevelNameFromParams(RevitElement, levName)
                    End If
                    m_RCProjectName = prjName
                    Index = CreateRMProject(RCRexType, prjName, levName, RMRCProjectRSTRCProjectRMUserNumbersCount)
                End If

                ' A positive index comes either from an existing match or from the project just
                ' appended by CreateRMProject, which returns the new collection count.
                If (Index > 0) Then
                    If Not (TransferEpilog.IsEpilog4RSAContext()) Then
                        ProgressBackup()
                    End If

                    Dim RCProject As Object = RMRCProjects.Item(Index)
                    ' The export is queued here and performed by CommandRun on the next line,
                    ' before the project is saved.
                    GetREXReinforcementDesignerCreator(RCRexType).ExtensionCreator.iRnfDesign.ExportFromRST2RSA(RevitElement.Id.Value, RCProject, False)
                    Global.REX.Common.REXController.CommandRun(GetREXReinforcementDesignerCreator(RCRexType).AppInst.Extension)

                    ' The project is saved after the command runs, so whatever the run wrote into
                    ' the project data is kept.
                    If (RCRexType = RCRexTypeEnum.RCRexTypeBeams) Then
                        Dim RMBeam As RobotOM.IRConcrBeam = RCProject
                        If (RMBeam IsNot Nothing) Then
                            RMBeam.Save()
                        End If
                    ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeColumns) Then
                        Dim RMColumn As RobotOM.IRConcrColumn = RCProject
                        If (RMColumn IsNot Nothing) Then
                            RMColumn.Save()
                        End If
                    ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeFootings) Then
                        Dim RMFooting As RobotOM.IRConcrFooting = RCProject
                        If (RMFooting IsNot Nothing) Then
                            RMFooting.Save()
                        End If
                    ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeSlabs) Then
                        Dim RMSlab As RobotOM.IRConcrSlab = RCProject
                        If (RMSlab IsNot Nothing) Then
                            RMSlab.Save()
                        End If
                    End If
                    If Not (TransferEpilog.IsEpilog4RSAContext()) Then
                        ProgressRestore()
                    End If

                    RCServiceOperationStatus(RCRexType)
                End If
            End If
        Next
        ' Clears the step count so later progress reporting does not reuse this total.
        ProgressSteps = 0
    End Sub

    ''' <summary>
    ''' Creates a Robot concrete component of the kind on the given level, fills it from the user
    ''' numbers (bars, nodes or objects), and saves it. On success the project is appended to all
    ''' four parallel collections and its new 1-based index is returned. Otherwise the function
    ''' returns 0 and adds a warning. One message covers a component that was created but could not
    ''' be filled; the other covers a component that could not be created at all. m_RevitElement
    ''' must be set before the call because the warning uses it.
    ''' </summary>
    Private Function CreateRMProject(ByVal RCRexType As RCRexTypeEnum, ByVal ProjectName As String, ByVal LevelName As String, ByVal RMUserNumbers As Collection) As Integer
        Dim retval As Integer = 0

        Dim RCProject As Object = Nothing
        If (RCRexType = RCRexTypeEnum.RCRexTypeBeams) Then
            RCProject = TheRobotApplication.Project.ComponentMngr.Create(IRobotProjectComponentType.I_PCT_CBEAM, ProjectName, LevelName).Data
        ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeColumns) Then
            RCProject = TheRobotApplication.Project.ComponentMngr.Create(IRobotProjectComponentType.I_PCT_CCOLUMN, ProjectName, LevelName).Data
        ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeFootings) Then
            RCProject = TheRobotApplication.Project.ComponentMngr.Create(IRobotProjectComponentType.I_PCT_CFOOTING, ProjectName, LevelName).Data
        ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeSlabs) Then
            RCProject = TheRobotApplication.Project.ComponentMngr.Create(IRobotProjectComponentType.I_PCT_CSLAB, ProjectName, LevelName).Data
        Else
            RCProject = Nothing
        End If

        Dim NewProjectSucceed As Boolean = False
        If Not RCProject Is Nothing Then
            NewProjectSucceed = True
            Dim count As Integer = RMUserNumbers.Count
            Dim i As Integer
            Dim UserNumbers As String
            ' Joins the collection values into one space-separated string, for example 5 and 9
            ' become "5 9". The same count is stored alongside the string.
            For i = 1 To count
                Add2UserNumberStr(UserNumbers, CInt(RMUserNumbers.Item(i)))
            Next i
            Dim OK As Boolean
            If (RCRexType = RCRexTypeEnum.RCRexTypeBeams) Then
                Dim RCBeam As RobotOM.IRConcrBeam = RCProject
                ' Save runs whether or not CreateFromBars succeeded. Only a successful fill adds
                ' the project to the lists below.
                OK = RCBeam.CreateFromBars(UserNumbers)
                RCBeam.Save()
            ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeColumns) Then
                Dim RCColumn As RobotOM.IRConcrColumn = RCProject
                OK = RCColumn.CreateFromBars(UserNumbers)
                RCColumn.Save()
            ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeFootings) Then
                Dim RCFooting As RobotOM.IRConcrFooting = RCProject
                OK = RCFooting.CreateFromNodes(UserNumbers)
                RCFooting.Save()
            ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeSlabs) Then
                Dim RCSlab As RobotOM.IRConcrSlab = RCProject
                OK = RCSlab.CreateFromObjects(UserNumbers)
                RCSlab.Save()
            Else
                OK = False
            End If
            If (OK = False) Then
                RCProject = Nothing
            End If
            If Not (RCProject Is Nothing) Then
                RMRCProjects.Add(RCProject)
                RMRCProjectLevels.Add(LevelName)
                RMRCProjectUserNumbersCount.Add(count)
                RMRCProjectUserNumbers.Add(UserNumbers)
                ' The project was just appended, so the collection count is its 1-based index.
                retval = RMRCProjects.Count()
            End If
        End If

        If (RCProject Is Nothing) Then
            If (NewProjectSucceed) Then
                TransferEpilog.AddWarning(String.Format(My.Resources.R2R_WarnRCProjectdNotCreated1, ProjectName), CInt(m_RevitElement.Id.Value()))
            Else
                TransferEpilog.AddWarning(String.Format(My.Resources.R2R_WarnRCProjectdNotCreated, ProjectName), CInt(m_RevitElement.Id.Value()))
            End If
        End If
        Return retval
    End Function

    ''' <summary>
    ''' Rebuilds the four parallel collections from the Robot project for one kind. It first gathers
    ''' every component on every level, then reads each project's structure user numbers into a
    ''' space-separated string and a count. The second loop adds exactly one count and one string
    ''' per project, so the indexes stay aligned with RMRCProjects.
    ''' </summary>
    Private Sub CollectRMProjects(ByVal RCRexType As RCRexTypeEnum)
        RMRCProjects.Clear()
        RMRCProjectLevels.Clear()
        RMRCProjectUserNumbers.Clear()
        RMRCProjectUserNumbersCount.Clear()

        ' Failing Robot calls are skipped rather than aborting. If the Get for a level fails,
        ' Collection keeps its Nothing value and that level adds nothing. If a count read fails,
        ' the count stays 0 and that project is later skipped by DoRC_RM2RS.
        On Error Resume Next
        Dim i As Integer, j As Integer
        Dim LevelName As String, LevelInd As Integer
        For LevelInd = 1 To TheRobotApplication.Project.ComponentMngr.LevelCount()
            LevelName = TheRobotApplication.Project.ComponentMngr.GetLevelName(LevelInd)
            Dim Collection As IRobotCollection = Nothing
            If (RCRexType = RCRexTypeEnum.RCRexTypeBeams) Then
                Collection = TheRobotApplication.Project.ComponentMngr.Get(IRobotProjectComponentType.I_PCT_CBEAM, LevelName)
            ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeColumns) Then
                Collection = TheRobotApplication.Project.ComponentMngr.Get(IRobotProjectComponentType.I_PCT_CCOLUMN, LevelName)
            ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeFootings) Then
                Collection = TheRobotApplication.Project.ComponentMngr.Get(IRobotProjectComponentType.I_PCT_CFOOTING, LevelName)
            ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeSlabs) Then
                Collection = TheRobotApplication.Project.ComponentMngr.Get(IRobotProjectComponentType.I_PCT_CSLAB, LevelName)
            End If
            If (Collection IsNot Nothing) Then
                Dim projCntr As IRobotCollection = Collection
                Dim cntr As Integer = projCntr.Count()
                For i = 1 To cntr
                    Dim projComp As IRobotProjectComponent = projCntr.[Get](i)
                    RMRCProjects.Add(projComp.Data)
                    RMRCProjectLevels.Add(LevelName)
                Next
            End If
        Next

        Dim RCBeam As RobotOM.IRConcrBeam = Nothing
        Dim RCColumn As RobotOM.IRConcrColumn = Nothing
        Dim RCFooting As RobotOM.IRConcrFooting = Nothing
        Dim RCSlab As RobotOM.IRConcrSlab = Nothing

        ' Each branch below reads the same two members from its own interface. A project that is
        ' Nothing keeps count 0 and an empty string.
        Dim cnt As Integer = RMRCProjects.Count()
        For i = 1 To cnt
            Dim count As Integer = 0
            RCBeam = Nothing
            RCColumn = Nothing
            RCFooting = Nothing
            RCSlab = Nothing
            Dim UserNumbers As String = ""
            If (RCRexType = RCRexTypeEnum.RCRexTypeBeams) Then
                RCBeam = RMRCProjects.Item(i)
                If (RCBeam IsNot Nothing) Then
                    count = RCBeam.StructureUserNoCount()
                    Dim UserNumber As Integer = count
                    For j = 1 To UserNumber
                        Add2UserNumberStr(UserNumbers, RCBeam.StructureUserNo(j))
                    Next
                End If
            ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeColumns) Then
                RCColumn = RMRCProjects.Item(i)
                If (RCColumn IsNot Nothing) Then
                    count = RCColumn.StructureUserNoCount()
                    Dim UserNumber As Integer = count
                    For j = 1 To UserNumber
                        Add2UserNumberStr(UserNumbers, RCColumn.StructureUserNo(j))
                    Next
                End If
            ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeFootings) Then
                RCFooting = RMRCProjects.Item(i)
                If (RCFooting IsNot Nothing) Then
                    count = RCFooting.StructureUserNoCount()
                    Dim UserNumber As Integer = count
                    For j = 1 To UserNumber
                        Add2UserNumberStr(UserNumbers, RCFooting.StructureUserNo(j))
                    Next
                End If
            ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeSlabs) Then
                RCSlab = RMRCProjects.Item(i)
                If (RCSlab IsNot Nothing) Then
                    count = RCSlab.StructureUserNoCount()
                    Dim UserNumber As Integer = count
                    For j = 1 To UserNumber
                        Add2UserNumberStr(UserNumbers, RCSlab.StructureUserNo(j))
                    Next
                End If
            End If
            RMRCProjectUserNumbersCount.Add(count)
            RMRCProjectUserNumbers.Add(UserNumbers)
        Next
    End Sub

    ''' <summary>
    ''' Returns the 1-based index of the first project whose user-number count equals the size of
    ''' the wanted set and whose every number is a key in that set, or 0 when none matches. On a
    ''' match it also records the project name, read from RMRCProjects by the same index. Example
    ''' with wanted {"17"}: a project "12" fails the key test and is skipped, while "17" matches and
    ''' its index is returned.
    ''' </summary>
    Private Function FindRMRCProject(ByVal RSTRCProjectRMUserNumbers As Collection, ByVal RMRCProjectUserNumbers As Collection, ByVal RMRCProjectUserNumbersCount As Collection) As Integer
        Dim retval As Integer = 0

        Dim i As Integer
        Dim FoundNumber As Integer, StrPos As Integer, StartPos As Integer
        Dim RMRCProjectUserNumbers1 As New Collection
        Dim RSTRCProjectRMUserNumbersCount As Integer = RSTRCProjectRMUserNumbers.Count()
        For i = 1 To RMRCProjectUserNumbers.Count()
            ' Comparing the counts first means that, together with the membership test, a project
            ' listing distinct numbers matches only the exact same set.
            If (RMRCProjectUserNumbersCount(i) = RSTRCProjectRMUserNumbersCount) Then
                RMRCProjectUserNumbers1.Clear()
                Dim UserNumbers As String = RMRCProjectUserNumbers.Item(i)
                Dim StrLen As Integer = Len(UserNumbers)
                StartPos = 1
                ' Walks the string one number at a time. InStr finds the next space, and past the
                ' last number StrPos is set to the string length plus one. Trace for "17": StrLen
                ' 2, StrPos becomes 3, the number read is 17; 3 + 1 exceeds 2, so the loop ends
                ' with StrPos 3, which counts as a match.
                Do
                    StrPos = InStr(StartPos, UserNumbers, " ", CompareMethod.Text)
                    If (StrPos <= 0) Then
                        StrPos = StrLen + 1
                    End If
                    FoundNumber = CInt(Val(Mid(UserNumbers, StartPos, StrPos - StartPos)))
                    If (RSTRCProjectRMUserNumbers.Contains(CStr(FoundNumber)) = False) Then
                        ' A zero StrPos signals a number outside the wanted set, so the check
                        ' below rejects this project.
                        StrPos = 0
                        Exit Do
                    End If
                    If (StrPos + 1 > StrLen) Then
                        Exit Do
                    End If
                    StartPos = StrPos + 1
                Loop

                If (StrPos > 0) Then
                    m_RCProjectName = RMRCProjects.Item(i).Name
                    retval = i
                    Exit For
                End If
            End If
        Next
        Return retval
    End Function

    ''' <summary>
    ''' Str puts a leading space before non-negative numbers, and Trim removes it. In Visual Basic,
    ''' Nothing compares equal to "", so an unassigned string gets no separator before its first
    ''' number. Example: "" plus 5 gives "5", and "5" plus 9 gives "5 9".
    ''' </summary>
    Private Sub Add2UserNumberStr(ByRef UserNumberStr As String, ByVal value As Integer)
        If (UserNumberStr <> "") Then
            UserNumberStr = UserNumberStr + " "
        End If
        UserNumberStr = UserNumberStr + Trim(Str(value))
    End Sub

    ''' <summary>
    ''' Maps a Robot unique id to its Revit element through RMId2RSId, returning Nothing when the id
    ''' is not in the map. Because of On Error Resume Next, a failing GetElement also leaves the
    ''' result as Nothing.
    ''' </summary>
    Private Function GetRSElement4Ruid(ByVal ruid As Integer) As Element
        On Error Resume Next
        Dim retval As Element = Nothing
        If (Revit2Robot.TheMapping.RMId2RSId.ContainsKey(ruid) = True) Then
            Dim RSId As Long = Revit2Robot.TheMapping.RMId2RSId(ruid)
            Dim intId As New ElementId(RSId)
            retval = TheRevitDocument.GetElement(intId)
        End If
        GetRSElement4Ruid = retval
    End Function

    ''' <summary>
    ''' Tries the reference level parameter first and the top level parameter second. Only a
    ''' parameter stored as an ElementId replaces LevelName, with the name of the referenced
    ''' element. If that element cannot be read, the error is skipped and LevelName keeps the value
    ''' the caller passed in.
    ''' </summary>
    Private Sub GetLevelNameFromParams(ByVal Element As Element, ByRef LevelName As String)
        On Error Resume Next
        Dim rcParam As Parameter
        rcParam = TheRevitParameters.GetParameterByEnum(Element, BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM, "Reference Level")
        If (rcParam Is Nothing) Then
            rcParam = TheRevitParameters.GetParameterByEnum(Element, BuiltInParameter.FAMILY_TOP_LEVEL_PARAM, "Top Level")
        End If
        If (rcParam IsNot Nothing) Then
            If (rcParam.StorageType = StorageType.ElementId) Then
                Dim rcLevelElem As Element = TheRevitDocument.GetElement(rcParam.AsElementId())
                LevelName = rcLevelElem.Name
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the resource name for the kind, or "" for a value outside the four kinds.
    ''' </summary>
    Private Function RCProjectName(ByVal RCRexType As RCRexTypeEnum) As String
        Dim strProjectName As String = ""
        If (RCRexType = RCRexTypeEnum.RCRexTypeColumns) Then
            strProjectName = My.Resources.R2R_RCColumnProjectName
        ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeBeams) Then
            strProjectName = My.Resources.R2R_RCBeamProjectName
        ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeFootings) Then
            strProjectName = My.Resources.R2R_RCFootProjectName
        ElseIf (RCRexType = RCRexTypeEnum.RCRexTypeSlabs) Then
            strProjectName = My.Resources.R2R_RCSlabProjectName
        End If
        Return strProjectName
    End Function

    ''' <summary>
    ''' Reads the status of the last command run for the kind. When the run failed, each non-blank
    ''' error message becomes a warning on m_RevitElement, so callers must set that element to the
    ''' one just processed.
    ''' </summary>
    Private Sub RCServiceOperationStatus(ByVal RCRexType As RCRexTypeEnum)
        If (GetREXReinforcementDesignerCreator(RCRexType).ExtensionCreator.iRnfDesign.GetOperationStatus() = False) Then
            Dim errmsg As List(Of String) = GetREXReinforcementDesignerCreator(RCRexType).ExtensionCreator.iRnfDesign.GetErrorMessages()
            If (errmsg.Count() > 0) Then
                For Each msg As String In errmsg
                    If (Trim(msg) <> "") Then
                        TransferEpilog.AddWarning(msg, CInt(m_RevitElement.Id.Value()))
                    End If
                Next
            End If
        End If
    End Sub
#End Region
End Module
