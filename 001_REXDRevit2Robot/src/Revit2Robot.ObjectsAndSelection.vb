' Turns Robot model objects and support nodes into Revit walls, floors, slabs, boundary conditions
' and footings, and gathers Revit selections for a transfer. CreateNewObj sorts each single-part
' Robot object into wall, floor or opening and creates the Revit element. It then records the
' element in the Robot-to-Revit mapping and the project info, and logs any failure. Support nodes
' go through CreateNewSupport, FindFooting4RSANode and GetFooting, which share the module-level
' footing arrays that AddFootingInstance extends and whose indices CollisionWithRevitFootings
' returns. The counter m_ObjNumber is shared by CreateNewObj, UpdateRMStartUserNumber and
' GetElementUserNumber. Option Compare Text makes string comparisons in the module
' case-insensitive.
Option Compare Text

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI

Imports RobotOM

Imports REX.Geometry
Imports REX.Geometry.Revit
Imports REX.Geometry.Structure
Imports REX.Common.IO.File
Imports REX.Common.IO.Log

Imports REX.DRevit2Robot.RevitUtl
Imports REX.DRevit2Robot.RevitUtlCommon
Imports REX.DRevit2Robot.RevitFamily
Imports REX.DRevit2Robot.RevitFamilyCommon
Imports REX.DRevit2Robot.RobotCOMVersion
Imports REX.DRevit2Robot.Revit2RobotRSAOnly
Imports REX.DRevit2Robot.RobotUtl
Imports REX.DRevit2Robot.MaterialsConversion
Imports REX.DRevit2Robot.BoundaryConditions

Imports REX.DRevit2Robot.My.Resources

Partial Module Revit2Robot

    ''' <summary>
    ''' Only objects with exactly one part are handled; any other object just steps the progress
    ''' bar. Meshed parts become walls or floors, tried in that order, and need a non-blank panel
    ''' thickness name. Non-meshed parts are checked as openings only when OpeningsAllowed is
    ''' nonzero. When a Revit element results, both counters grow by one. Otherwise a failure is
    ''' logged, unless ProcessOK was cleared.
    ''' </summary>
    Public Sub CreateNewObj(CreationDocument As Autodesk.Revit.Creation.Document, UpdateFromPartialSend As Boolean, RobotObj As RobotObjObject, ByRef nUpdatedElements As Integer, ByRef nCreatedElements As Integer, iObj As Integer, nObj As Integer, Optional OpeningsAllowed As Integer = 0)
        Dim RStatus As Boolean
        RStatus = False
        If RobotObj.PartsCount = 1 Then
            Dim RObjPart As RobotObjPartMain = RobotObj.Main
            If RObjPart IsNot Nothing Then
                Dim REl As Autodesk.Revit.DB.Element = Nothing
                Dim ProcessOK As Boolean = True
                Dim bIsWall As Boolean = False
                Dim bIsFloor As Boolean = False
                Dim IsOpeningAllowed As Boolean = False
                ' Metodo NOSTRO per sapere se si tratta di una mesh:
                Dim FlagMesh As Boolean
                FlagMesh = RObjPart.Attribs.Meshed <> 0
                If FlagMesh Then
                    Dim PanelThicknessName As String
                    PanelThicknessName = RM_GetPanelThicknessName(RObjPart.Attribs)
                    ' The thickness name is passed on to the wall and floor creation calls; when
                    ' it is blank, ProcessOK is cleared and the object is skipped with no log
                    ' entry.
                    If Trim(PanelThicknessName) <> "" Then
                        Dim ComponentControl As String = ""
                        Dim PanelThickness As Double
                        PanelThickness = RM_GetPanelThickness(PanelThicknessName)
                        Dim vVerticesRobotContour As CurveArray
                        ' When the contour cannot be converted, neither wall nor floor is tried
                        ' and only the progress text is set; with ProcessOK still true, the object
                        ' ends with the not-floor-not-wall warning.
                        If RobotContour2CurveArray(RobotObj, RObjPart, vVerticesRobotContour) Then
                            TryToCorrectVerticalProfile(vVerticesRobotContour)
                            Dim vVerticesWall As CurveArray
                            Dim ElevationWall As Double
                            Dim HeightWall As Double
                            Dim dFirstCurveLength As Double
                            Dim ZAxisAngle As Double
                            ' IsWall also returns the base elevation, height, first curve length
                            ' and Z-axis angle that AddRevitWall needs. If it rejects the contour,
                            ' IsFloor gets the same contour and reuses vVerticesWall for its
                            ' output.
                            If IsWall(RobotObj, RObjPart, vVerticesRobotContour, vVerticesWall, ElevationWall, HeightWall, dFirstCurveLength, ZAxisAngle) Then
                                bIsWall = True
                                ' When wall updates are off, bIsWall stays true with no element,
                                ' so the object is later logged as a failed wall creation.
                                If UpdateWalls Then
                                    ' Both the bottom and the top of the wall become levels. For
                                    ' example, an elevation of 10 ft and a height of 12 ft give
                                    ' 3.048 m and 6.7056 m. The contour is already in model
                                    ' coordinates, so no offset is applied.
                                    Storeys.StoreysAddToRevitLevels("", ElevationWall * FEET2METERS, CreationDocument)
                                    Storeys.StoreysAddToRevitLevels("", (ElevationWall + HeightWall) * FEET2METERS, CreationDocument)
                                    ComponentControl = R2R_ProgCreateElem & ": " & Format(nCreatedElements + 1) & " (" & R2R_RMObjectNumber & " " & Trim(Format(RobotObj.Number)) & "). " & R2R_Item & " " & Trim(Format(iObj)) & "/" & Trim(Format(nObj)) & " - " & R2R_Wall & " - " & PanelThicknessName
                                    Progress.SetProgressStage(ComponentControl, 0, False)
                                    TheLog.AddPreInfo(ComponentControl, -1)
                                    RStatus = True
                                    Dim RWall As Wall = AddRevitWall(vVerticesWall, ElevationWall, HeightWall, dFirstCurveLength, ZAxisAngle, PanelThickness, PanelThicknessName)
                                    ' REl takes the result even when creation fails, so the later
                                    ' check on REl decides between mapping and error logging.
                                    REl = RWall
                                    If RWall IsNot Nothing Then
                                        InsertUpdatedElement(RWall)
                                        If UpdateFromPartialSend = False Then
                                            ' ID parameters carrying the Robot number and unique
                                            ' id are written only on a full send, while the
                                            ' mapping entry further down is added in both cases.
                                            TheRevitParameters.SetIDParameters(REl, RobotObj.Number, RobotObj.UniqueId)
                                        End If
                                        TheLog.AddPreInfo(ComponentControl, REl.Id.Value)
                                    End If
                                Else
                                    REl = Nothing
                                End If
                            ElseIf IsFloor(RobotObj, RObjPart, vVerticesRobotContour, vVerticesWall) Then
                                bIsFloor = True
                                If UpdateFloors Then
                                    ' The floor's level is the Z of the start point of the first
                                    ' curve, converted from feet to metres.
                                    Storeys.StoreysAddToRevitLevels("", vVerticesWall(0).GetEndPoint(0).Z * FEET2METERS, CreationDocument)
                                    ComponentControl = R2R_ProgCreateElem & ": " & Format(nCreatedElements + 1) & " (" & R2R_RMObjectNumber & " " & Trim(Format(RobotObj.Number)) & "). " & R2R_Item & " " & Trim(Format(iObj)) & "/" & Trim(Format(nObj)) & " - " & R2R_Floor & " - " & PanelThicknessName
                                    Progress.SetProgressStage(ComponentControl, 0, False)
                                    TheLog.AddPreInfo(ComponentControl, -1)
                                    RStatus = True
                                    ' 2021.0.0.1867
                                    Dim RFloor As Autodesk.Revit.DB.Floor
                                    Dim zFlag As Autodesk.Revit.DB.Line
                                    Dim dSinus As Double
                                    Dim PointFlag As XYZ
                                    ' 2021.0.0.4549
                                    ' We create here pre-manipulated slabs
                                    If IsSlopedSlab(vVerticesWall, zFlag, dSinus, PointFlag) Then
                                        ' A sloped contour with two curves or fewer gives no slab;
                                        ' bIsFloor is cleared so the object gets the
                                        ' not-floor-not-wall warning instead of a floor error.
                                        If vVerticesWall.Size > 2 Then
                                            ' With UpdateSlopedSlabs off, RFloor stays Nothing and
                                            ' the object is logged as a failed floor.
                                            If UpdateSlopedSlabs Then
                                                RFloor = AddRevitSlab(CreationDocument, vVerticesWall, PanelThickness, PanelThicknessName, Storeys.FindStorey4Point(PointFlag), zFlag, dSinus)
                                            End If
                                            ' Only sloped slabs are recorded in
                                            ' _NewPanelsToRefineAfterAdd, keyed by iObj;
                                            ' horizontal floors are not.
                                            If RFloor IsNot Nothing Then _NewPanelsToRefineAfterAdd.Add(iObj, RFloor.Id)
                                        Else
                                            RFloor = Nothing
                                            bIsFloor = False
                                        End If
                                    Else
                                        ' Likewise, with UpdateHorizontalFloors off no floor is
                                        ' made and a floor error is logged.
                                        If UpdateHorizontalFloors Then
                                            RFloor = AddRevitFloor(CreationDocument, vVerticesWall, PanelThickness, PanelThicknessName)
                                        End If
                                    End If
                                    REl = RFloor
                                    If RFloor IsNot Nothing Then
                                        InsertUpdatedElement(RFloor)
                                        If UpdateFromPartialSend = False Then
                                            TheRevitParameters.SetIDParameters(REl, RobotObj.Number, RobotObj.UniqueId)
                                        End If
                                        TheLog.AddPreInfo(ComponentControl, REl.Id.Value)
                                    End If
                                Else
                                    REl = Nothing
                                End If
                            End If
                        Else
                            ComponentControl = R2R_ProgCreateElem & ": " & Format(nCreatedElements + 1) & " (" & R2R_RMObjectNumber & " " & Trim(Format(RobotObj.Number)) & "). " & R2R_Item & " " & Trim(Format(iObj)) & "/" & Trim(Format(nObj)) & " - " & PanelThicknessName
                            Progress.SetProgressStage(ComponentControl, 0, False)
                            TheLog.AddPreInfo(ComponentControl, -1)
                        End If
                    Else
                        ProcessOK = False
                    End If
                Else
                    ' OpeningsAllowed is an Integer tested as a Boolean, so any nonzero value
                    ' enables the opening check.
                    If OpeningsAllowed Then
                        Dim vVertCoord As CurveArray = Nothing
                        Dim OpeningThickness As Double
                        Dim OpeningDepth As Double
                        ' An accepted opening sets RStatus for the progress bar but creates no
                        ' element here, so REl stays Nothing and neither counter changes.
                        If IsOpening(RobotObj, RObjPart, vVertCoord, OpeningThickness, OpeningDepth) Then
                            Progress.SetProgressStage(R2R_ProgCreateElem & ": " & Format(nCreatedElements + 1) & " (" & R2R_RMObjectNumber & " " & Trim(Format(RobotObj.Number)) & "). " & R2R_Item & " " & Trim(Format(iObj)) & "/" & Trim(Format(nObj)) & " - " & R2R_Opening, 0, False)
                            RStatus = True
                            REl = Nothing
                            IsOpeningAllowed = True
                        End If
                    Else
                        ProcessOK = False
                    End If
                End If
                ' 2021.0.0.2927 - to avoid an exception
                If REl IsNot Nothing Then
                    ' m_ObjNumber takes the Robot object number here. GetElementUserNumber counts
                    ' up from the same field, so its next drawn number follows the last created
                    ' object. Mesh options and labels are stored only for positive numbers.
                    m_ObjNumber = RobotObj.Number
                    TheMapping.InsertRMRSEntries(RobotObj.UniqueId, REl.Id.Value)
                    If Not IsOpeningAllowed Then
                        If m_ObjNumber > 0 Then
                            ProjectInfo.StoreRobotObjectMeshOptions(RobotObj, REl)
                            ProjectInfo.StoreRobotObjectLabels(RobotObj, REl)
                        End If
                    End If
                    nUpdatedElements += 1
                    nCreatedElements += 1
                ElseIf ProcessOK Then
                    If bIsFloor Then
                        TheLog.AddError(R2R_RMObjectNumber & " " & Trim(Str(RobotObj.Number)) & ": " & R2R_WarnCreateFloor1, -1)
                    ElseIf bIsWall Then
                        TheLog.AddError(R2R_RMObjectNumber & " " & Trim(Str(RobotObj.Number)) & ": " & R2R_WarnCreateWall1, -1)
                    Else
                        TheLog.AddWarning(String.Format(R2R_NotFloorNotWall, Trim(Str(RobotObj.Number))), -1)
                    End If
                End If
            End If
        End If
        ' Objects that set RStatus already reported a progress stage. All others, including
        ' multi-part objects, take one progress step here, provided a step count was set.
        If Not RStatus And (Progress.ProgressSteps > 0) Then
            Progress.ProgressStep()
        End If
    End Sub

    ''' <summary>
    ''' Appends one footing to the parallel arrays. The count grows first and each array is
    ''' re-dimensioned with its upper bound equal to the new count, so the new entry lands at count
    ''' - 1. For example, the first call turns nRevitFootingAll from 0 to 1 and writes index 0.
    ''' Coordinates are stored as given, the radius is converted from feet to metres, and the exists
    ''' flag starts False.
    ''' </summary>
    Public Sub AddFootingInstance(ByVal xStart As Double, ByVal yStart As Double, ByVal zStart As Double,
                                ByVal FamilyInstance As FamilyInstance)
        nRevitFootingAll += 1
        ReDim Preserve vRevitFootingX(nRevitFootingAll), vRevitFootingY(nRevitFootingAll), vRevitFootingZ(nRevitFootingAll), vRevitFootingRadius(nRevitFootingAll), vRevitFootingId(nRevitFootingAll), vRevitFootingExists(nRevitFootingAll)
        vRevitFootingX(nRevitFootingAll - 1) = xStart
        vRevitFootingY(nRevitFootingAll - 1) = yStart
        vRevitFootingZ(nRevitFootingAll - 1) = zStart
        vRevitFootingRadius(nRevitFootingAll - 1) = TheRevitParameters.GetFootingRadius(FamilyInstance) * FEET2METERS
        vRevitFootingId(nRevitFootingAll - 1) = FamilyInstance.Id
        vRevitFootingExists(nRevitFootingAll - 1) = False
    End Sub

    ''' <summary>
    ''' The property read sits in its own function with On Error Resume Next, so a node that cannot
    ''' answer yields False instead of raising.
    ''' </summary>
    Public Function RobotNodeHasCalcSupport1(RobotNode As RobotOM.RobotNode) As Boolean
        On Error Resume Next
        RobotNodeHasCalcSupport1 = RobotNode.HasCalcSupport
    End Function

    ''' <summary>
    ''' Returns True only when RM_IsCOMV20 passes and the node reports a calculated support; in
    ''' every other case, including an error, the result is False.
    ''' </summary>
    Public Function RobotNodeHasCalcSupport(RobotNode As RobotOM.RobotNode) As Boolean
        RobotNodeHasCalcSupport = False
        On Error Resume Next
        If RM_IsCOMV20() Then
            RobotNodeHasCalcSupport = RobotNodeHasCalcSupport1(RobotNode)
        End If
    End Function

    ''' <summary>
    ''' Handles a node that carries a support label and no calculated support. An existing boundary
    ''' condition, found by unique id or else by position, that has a live Revit element gets its
    ''' labels and support data refreshed. With no boundary condition, a new one is added at the
    ''' converted point unless a footing is already there, and a footing is the fallback when the
    ''' boundary condition cannot be created.
    ''' </summary>
    Public Sub CreateNewSupport(CreationDocument As Autodesk.Revit.Creation.Document, RobotNode As RobotNode, ByRef OtherUpdate As Boolean)
        If RobotNode.HasLabel(IRobotLabelType.I_LT_SUPPORT) AndAlso Not RobotNodeHasCalcSupport(RobotNode) Then
            Dim BoundaryConditions As clBoundaryCondition = GetBoundaryConditionsByRMUniqueId(RobotNode.UniqueId)
            If BoundaryConditions Is Nothing Then BoundaryConditions = GetBoundaryConditionsByPosition(RobotNode.X, RobotNode.Y, RobotNode.Z)
            ' vCoord has four slots, but only the first three are filled: the point's X, Y and Z
            ' in Revit coordinates.
            Dim vCoord(3) As Double
            clTransform.Instance.PointRSA2RST(RobotNode.X, RobotNode.Y, RobotNode.Z, vCoord(0), vCoord(1), vCoord(2))
            If BoundaryConditions IsNot Nothing Then
                Dim RElem As Autodesk.Revit.DB.Element = SafeGetElementById(BoundaryConditions.RevitElemId)
                ' When the stored boundary condition refers to an element that no longer exists,
                ' nothing is created or updated for this node.
                If RElem IsNot Nothing Then
                    ' we update NEW DATA
                    ProjectInfo.StoreRobotNodeLabels(RobotNode, RElem)
                    'additional data set
                    SynchronizeWithRMSupport(BoundaryConditions, RobotNode.GetLabel(IRobotLabelType.I_LT_SUPPORT), OtherUpdate)
                    CollisionWithRevitFootings(vCoord)
                    Exit Sub
                End If
            Else
                Dim Footing_Id As Integer = CollisionWithRevitFootings(vCoord)
                ' 2021.0.0.3197
                ' Bug fix: "<" instead of "<="
                If Footing_Id < 0 Then
                    ' OtherUpdate becomes True whenever creation is attempted, even if both
                    ' attempts fail; SynchronizeWithRMSupport also receives it in the update
                    ' branch.
                    OtherUpdate = True
                    Dim RObjBoundaryConditions As Autodesk.Revit.DB.Structure.BoundaryConditions = AddRevitBoundaryCondition(CreationDocument, RobotNode, vCoord)
                    If RObjBoundaryConditions Is Nothing Then
                        ' A fallback footing is registered through AddFootingInstance, so the
                        ' footing arrays include it for later collision checks.
                        Dim FamilyInstance As FamilyInstance = AddRevitFooting(CreationDocument, RobotNode, vCoord)
                        If FamilyInstance IsNot Nothing Then
                            InsertUpdatedElement(FamilyInstance)
                            AddFootingInstance(vCoord(0), vCoord(1), vCoord(2), FamilyInstance)
                        End If
                    Else
                        InsertUpdatedElement(RObjBoundaryConditions)
                        BoundaryConditionsAdd(RObjBoundaryConditions, RobotNode.Number, RobotNode.UniqueId)
                        ' The entry is fetched back after BoundaryConditionsAdd so its X, Y and Z
                        ' can hold the Robot node's own coordinates, which are the values passed
                        ' to GetBoundaryConditionsByPosition, not the converted ones.
                        BoundaryConditions = GetBoundaryConditionsByRMUniqueId(RobotNode.UniqueId)
                        If BoundaryConditions IsNot Nothing Then
                            BoundaryConditions.X = RobotNode.X
                            BoundaryConditions.Y = RobotNode.Y
                            BoundaryConditions.Z = RobotNode.Z
                        End If
                    End If
                ElseIf Footing_Id < nRevitFooting Then
                    'Footing exists yet
                    Dim Elemento = TheRevitDocument.GetElement(vRevitFootingId(Footing_Id))
                    ' we write NEW DATA
                    ProjectInfo.StoreRobotNodeLabels(RobotNode, Elemento)
                    TheRevitParameters.ResetIDParameters(Elemento)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks up without creating anything. It tries the boundary condition's Revit element id
    ''' first, then a registered footing at the converted point. It returns InvalidElementId when
    ''' neither matches or when the node has a calculated support.
    ''' </summary>
    Public Function FindFooting4RSANode(RobotNode As RobotOM.RobotNode) As ElementId
        FindFooting4RSANode = ElementId.InvalidElementId
        If Not RobotNodeHasCalcSupport(RobotNode) Then
            Dim BoundaryConditions As clBoundaryCondition = GetBoundaryConditionsByRMUniqueId(RobotNode.UniqueId)
            If BoundaryConditions Is Nothing Then BoundaryConditions = GetBoundaryConditionsByPosition(RobotNode.X, RobotNode.Y, RobotNode.Z)
            If BoundaryConditions IsNot Nothing Then
                FindFooting4RSANode = BoundaryConditions.RevitElemId
            Else
                Dim vCoord(3) As Double
                clTransform.Instance.PointRSA2RST(RobotNode.X, RobotNode.Y, RobotNode.Z, vCoord(0), vCoord(1), vCoord(2))
                Dim Footing_Id As Integer = CollisionWithRevitFootings(vCoord)
                If Footing_Id >= 0 Then
                    FindFooting4RSANode = vRevitFootingId(Footing_Id)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the registered footing at the node's converted position, or creates and registers a
    ''' new one; it returns Nothing when creation fails. Unlike CreateNewSupport, it checks no
    ''' support label and no boundary condition. Regeneration, when requested, runs only after a new
    ''' footing is added.
    ''' </summary>
    Public Function GetFooting(CreationDocument As Autodesk.Revit.Creation.Document, RobotNode As RobotNode, Optional doRegenerateAfterAddingNewFooting As Boolean = False) As Autodesk.Revit.DB.Element
        GetFooting = Nothing
        Dim vCoord(3) As Double
        clTransform.Instance.PointRSA2RST(RobotNode.X, RobotNode.Y, RobotNode.Z, vCoord(0), vCoord(1), vCoord(2))
        Dim Footing_Id As Integer = CollisionWithRevitFootings(vCoord)
        If Footing_Id < 0 Then
            Dim FamilyInstance As FamilyInstance = AddRevitFooting(CreationDocument, RobotNode, vCoord)
            If FamilyInstance IsNot Nothing Then
                InsertUpdatedElement(FamilyInstance)
                AddFootingInstance(vCoord(0), vCoord(1), vCoord(2), FamilyInstance)
                If doRegenerateAfterAddingNewFooting Then
                    TheRevitDocument.Regenerate()
                End If
            End If
            GetFooting = FamilyInstance
        Else
            GetFooting = TheRevitDocument.GetElement(vRevitFootingId(Footing_Id))
        End If
    End Function

    Public Sub RefreshRobotDisplay(View As RobotView)
        ' Nothing is redrawn when output goes to a file or when no view is given.
        If Not m_ToFile Then
            If View IsNot Nothing Then
                RobotAppActivate()
                View.Projection = CType(3, IRobotViewProjection)
                ' Interactive stays -1 unless Robot was not interactive; in that case it records 0
                ' and Robot is made interactive for the redraw. Because Not -1 is 0 in Visual
                ' Basic, the restore at the end runs only in that case and sets Robot back to
                ' non-interactive.
                Dim Interactive As Integer = -1
                If Not TheRobotApplication.Interactive Then
                    Interactive = 0
                    TheRobotApplication.Interactive = -1
                End If
                ' Any storey filter is cleared before the redraw.
                TheRobotStructure.Storeys.FilterStorey = Nothing
                View.Redraw(1)
                Threading.Thread.Sleep(500)
                If Not Interactive Then TheRobotApplication.Interactive = Interactive
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces TheFilter with a new clFilter(False) on every call. The current Revit selection is
    ''' copied in only when it is not empty; otherwise the new filter's Selection is left as
    ''' constructed.
    ''' </summary>
    Public Sub PrepareRevitSelectionFilter()
        Dim IdSelection = TheRevitCommandData.Application.ActiveUIDocument.Selection.GetElementIds()
        TheFilter = New clFilter(False)
        If IdSelection.Count > 0 Then
            Dim NewSelection = New List(Of ElementId)()
            For Each Id In IdSelection
                NewSelection.Add(Id)
            Next
            TheFilter.Selection = NewSelection
        End If
    End Sub

    ''' <summary>
    ''' Collects the ids of floors, walls and family instances from TheFilter.Selection, so
    ''' TheFilter must be prepared first. vElem's upper bound follows nElem, which leaves one spare
    ''' slot at the end. nElem holds the real count: three matches give nElem = 3 with vElem(0) to
    ''' vElem(2) filled. Ids that resolve to no element or to other types are skipped.
    ''' </summary>
    Private Sub PrepareRevitSelection(ByRef vElem() As ElementId, ByRef nElem As Integer)
        nElem = 0
        ReDim vElem(1)
        Dim REl As Autodesk.Revit.DB.Element
        Dim RFloor As Autodesk.Revit.DB.Floor
        Dim RWall As Autodesk.Revit.DB.Wall
        Dim RFamilyInstance As Autodesk.Revit.DB.FamilyInstance
        Dim Iter As IEnumerator = TheFilter.Selection.GetEnumerator()
        Iter.Reset()
        Dim iCheck As Integer = 0
        Do While Iter.MoveNext()
            REl = TheRevitDocument.GetElement(CType(Iter.Current, ElementId))
            iCheck += 1
            ' The progress text changes only on every 100th element read: after 100, 200 and so
            ' on.
            If (iCheck Mod 100) = 0 Then
                Progress.SetProgressStage(R2R_ProgReadElem & ": " & Format(iCheck), 0, False)
            End If
            RFloor = Nothing
            RWall = Nothing
            RFamilyInstance = Nothing

            If TypeOf REl Is Autodesk.Revit.DB.Floor Then
                RFloor = DirectCast(REl, Autodesk.Revit.DB.Floor)
            ElseIf TypeOf REl Is Autodesk.Revit.DB.Wall Then
                RWall = DirectCast(REl, Autodesk.Revit.DB.Wall)
            ElseIf TypeOf REl Is Autodesk.Revit.DB.FamilyInstance Then
                RFamilyInstance = DirectCast(REl, Autodesk.Revit.DB.FamilyInstance)
            End If
            If RWall IsNot Nothing Or RFloor IsNot Nothing Or RFamilyInstance IsNot Nothing Then
                nElem = nElem + 1
                ReDim Preserve vElem(nElem)
                vElem(nElem - 1) = REl.Id
            End If
        Loop
    End Sub

    Private Sub PrepareRobotSelection(ByRef vElem() As ElementId, ByRef nElements As Integer)

    End Sub

    ''' <summary>
    ''' Handler of the dialogs the host shows while a transfer runs: they are answered as in
    ''' RevitDialogBoxEventHandlerObsolete.
    ''' </summary>
    Public Sub RevitDialogBoxEventHandler(ByVal sender As Object, ByVal e As Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs)
        RevitDialogBoxEventHandlerObsolete(e)
    End Sub

    ''' <summary>
    ''' Each dialog's HelpId is appended to EventHandlerStr, followed by a space. Dialogs with
    ''' HelpId -1, 1145 or 3181 are answered Yes; any other dialog is left for the host to handle.
    ''' </summary>
    Public Sub RevitDialogBoxEventHandlerObsolete(ByVal dialogBoxData As Autodesk.Revit.UI.Events.DialogBoxData)
        '
        ' WARNING: tentative di gestire la dialog box...
        ' I numeri sono scritti nel resource ID sotto.
        '
        EventHandlerStr &= dialogBoxData.HelpId.ToString & " "
        Select Case dialogBoxData.HelpId
            Case -1
                dialogBoxData.OverrideResult(TaskDialogResult.Yes)
            Case 1145
                ' To prevent an error message given Analytical Model analysis
                ' which may result into a model error
                dialogBoxData.OverrideResult(TaskDialogResult.Yes)
            Case 3181
                dialogBoxData.OverrideResult(TaskDialogResult.Yes)
        End Select
    End Sub

#Region "FAMILY STRUCTURE"

    Public Sub CheckAnalyticalModel(ByVal Element As Autodesk.Revit.DB.Element)
    End Sub

#End Region

    ''' <summary>
    ''' Raises m_ObjNumber to the element's proposed user number when that is larger, so numbers
    ''' drawn later in GetElementUserNumber come after it. For example, with m_ObjNumber at 5 and a
    ''' proposal of 12, the counter becomes 12 and the next drawn number is 13. A zero proposal,
    ''' including any copied element, changes nothing.
    ''' </summary>
    Private Sub UpdateRMStartUserNumber(ByVal Element As Autodesk.Revit.DB.Element)
        Dim Proposed As Integer = GetProposedElementUserNumber(Element)
        If Proposed > 0 Then
            If m_ObjNumber < Proposed Then m_ObjNumber = Proposed
        End If
    End Sub

    ''' <summary>
    ''' A non-positive stored number is returned unchanged; a positive one becomes 0 when the
    ''' element is a copy.
    ''' </summary>
    Private Function GetProposedElementUserNumber(ByVal Element As Autodesk.Revit.DB.Element) As Integer
        GetProposedElementUserNumber = TheRevitParameters.GetElementUserNumber(Element)
        ' 2021.0.0.4684 - We don't want to copy any RobotObj properties to copied elements
        If GetProposedElementUserNumber > 0 Then
            If TheRevitParameters.IsCopiedRevitElement(Element) Then
                GetProposedElementUserNumber = 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Keeps the stored number only when the element is not a copy and m_ObjServ.Exist reports no
    ''' object with that number; otherwise it takes the next value of m_ObjNumber. For example, a
    ''' stored 7 that already exists, with m_ObjNumber at 20, gives 21 and leaves the counter at 21.
    ''' </summary>
    Private Function GetElementUserNumber(ByVal Element As Autodesk.Revit.DB.Element) As Integer
        GetElementUserNumber = TheRevitParameters.GetElementUserNumber(Element)
        If GetElementUserNumber > 0 Then
            If Not TheRevitParameters.IsCopiedRevitElement(Element) Then
                If m_ObjServ.Exist(GetElementUserNumber) Then GetElementUserNumber = 0
            Else
                GetElementUserNumber = 0
            End If
        End If
        If GetElementUserNumber <= 0 Then
            m_ObjNumber += 1
            GetElementUserNumber = m_ObjNumber
        End If
    End Function

End Module
