' Turns bars from a Robot model into Revit elements, and updates Revit floors and walls from Robot
' panel thickness. CreateNewBar converts a bar's end nodes to Revit coordinates and skips
' degenerate or unlabelled bars. It then creates a family instance from the section label, records
' the ID mapping and labels, and registers the section name. CreateNewSuperBar groups the Revit
' elements already created for a super bar's simple bars. When none exist yet, it queues the super
' bar number in vUndefinedSuperbars, which RedefineSuperBars retries once and then clears, so it
' belongs after the simple bars are created. Option Compare Text makes every string = and <> below
' case-insensitive.
Option Compare Text
Imports RobotOM
Imports REX.DRevit2Robot.clRevitParameters
Imports REX.DRevit2Robot.RevitUtlCommon
Imports REX.DRevit2Robot.SectionsCommon
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.Creation
Partial Module Revit2Robot
    ''' <summary>
    ''' The ByRef counters grow only when an element is actually created. iBar and nBar feed the
    ''' progress text, and an nBar of 0 suppresses the progress stage. When FamilySymbol is given,
    ''' the alias lookup is skipped and the section is registered with the symbol's category name.
    ''' </summary>
    Public Sub CreateNewBar(CreationDocument As Autodesk.Revit.Creation.Document, UpdateFromPartialSend As Boolean, RobotBar As RobotOM.RobotBar, ByRef nUpdatedElements As Integer, ByRef nCreatedElements As Integer, iBar As Integer, nBar As Integer, Optional dTRCElements As Dictionary(Of Integer, Autodesk.Revit.DB.Element) = Nothing, Optional FamilySymbol As Autodesk.Revit.DB.FamilySymbol = Nothing)
        ' Records whether SetProgressStage ran; if it did not, one ProgressStep at the end still
        ' advances the bar.
        Dim lProgressStageDone As Boolean = False
        Dim TheClStringUtl As New clStringUtl
        Dim TheRevitElement As Autodesk.Revit.DB.FamilyInstance
        Dim Point1 As Double() = {0.0, 0.0, 0.0}
        Dim Point2 As Double() = {0.0, 0.0, 0.0}
        Dim RobotNodeA As RobotOM.RobotNode
        Dim RobotNodeB As RobotOM.RobotNode
        Dim nStartID As Integer, nEndID As Integer
        Dim SectionName As String, SectionType As String
        Dim RobotSectionLabel As RobotOM.RobotLabel
        Dim RobotSection As RobotOM.RobotBarSectionData
        Dim SectionAlias As String
        ' Starts at zero and goes to AddRevitElement, and later to SectionsAddName when no element
        ' could be created.
        Dim SectionId As Long = 0L
        Dim m_clsRBCT_Geom As New clRBCT_Geom

        nStartID = RobotBar.Start.Node
        nEndID = RobotBar.End.Node
        ' Both end nodes must exist in Robot; otherwise nothing is created or logged and only the
        ' final progress step runs.
        If m_NodServ.Exist(nStartID) And m_NodServ.Exist(nEndID) Then
            RobotNodeA = m_NodServ.Get(nStartID)
            ' The transformed coordinates are written element by element into Point1, and below
            ' into Point2.
            clTransform.Instance.PointRSA2RST(RobotNodeA.X, RobotNodeA.Y, RobotNodeA.Z, Point1(0), Point1(1), Point1(2))
            RobotNodeB = m_NodServ.Get(nEndID)
            clTransform.Instance.PointRSA2RST(RobotNodeB.X, RobotNodeB.Y, RobotNodeB.Z, Point2(0), Point2(1), Point2(2))

            ' Ends closer than ABS_EPS after transformation make a zero-length bar, which is
            ' warned about and skipped before any progress stage is set.
            If m_clsRBCT_Geom.PointsDistance(Point1, Point2) < ABS_EPS Then
                TheLog.AddWarning(My.Resources.R2R_RMBarNumber & " " & Trim(Str(RobotBar.Number)) & ": " & My.Resources.R2R_Degenerated & ". " & My.Resources.R2R_WarnRSElemCantCreate, -1)
            Else
                SectionName = ""
                ' HasLabel returns non-zero when a section label exists. Without one, SectionName
                ' stays empty and the bar ends in the no-section warning.
                If RobotBar.HasLabel(IRobotLabelType.I_LT_BAR_SECTION) <> 0 Then SectionName = StripRMSectionLabelGeom(RobotBar.GetLabelName(IRobotLabelType.I_LT_BAR_SECTION))
                If nBar > 0 Then
                    Progress.SetProgressStage(My.Resources.R2R_ProgCreateElem & ": " & Format(nCreatedElements + 1) & " (" & My.Resources.R2R_BarNumber & " " & Trim(Format(RobotBar.Number)) & "). " & My.Resources.R2R_Item & " " & Trim(Format(iBar)) & "/" & Trim(Format(nBar)) & " - " & SectionName, 0, False)
                    lProgressStageDone = True
                End If

                TheRevitElement = Nothing

                If Trim(SectionName) <> "" Then
                    ' Spaces are removed only for element creation; the unmodified SectionName is
                    ' used in the log and in SectionsAddName.
                    TheRevitElement = RevitUtl.AddRevitElement(CreationDocument, RobotBar, RobotBar.Number, Point1, Point2, TheClStringUtl.NoSpaces(SectionName), SectionId, FamilySymbol)
                    If TheRevitElement IsNot Nothing Then

                        InsertUpdatedElement(TheRevitElement)

                        ' On a partial send the ID parameters are left as they are, but the
                        ' Robot-to-Revit mapping is still recorded.
                        If Not UpdateFromPartialSend Then TheRevitParameters.SetIDParameters(TheRevitElement, RobotBar.Number, RobotBar.UniqueId)
                        TheMapping.InsertRMRSEntries(RobotBar.UniqueId, TheRevitElement.Id.Value)

                        TheLog.AddPreInfo(My.Resources.R2R_ProgCreateElem & ": " & Format(nCreatedElements + 1) & " (" & My.Resources.R2R_BarNumber & " " & Trim(Format(RobotBar.Number)) & "). " & My.Resources.R2R_Item & " " & Trim(Format(iBar)) & "/" & Trim(Format(nBar)) & " - " & SectionName, TheRevitElement.Id.Value)
                    End If

                    ' SectionType defaults to the label name and may be replaced by an alias from
                    ' the section data.
                    SectionType = SectionName
                    RobotSectionLabel = Nothing
                    If FamilySymbol Is Nothing Then
                        RobotSectionLabel = RobotBar.GetLabel(IRobotLabelType.I_LT_BAR_SECTION)
                        If Not RobotSectionLabel Is Nothing Then
                            ' The alias lookup runs only without an explicit FamilySymbol and only
                            ' when the Robot COM supports section aliases.
                            If RobotCOMVersion.RM_IsCOMWithSectionAlias Then
                                RobotSection = RobotSectionLabel.Data
                                If Not RobotSection Is Nothing Then
                                    SectionAlias = ""
                                    If RobotCOMVersion.RM_IsCOMWithMultipleSectionAlias() Then
                                        Dim bAlias As Boolean = FindRevitAlias(RobotSection, SectionAlias)
                                        If bAlias Then SectionType = SectionAlias
                                    End If
                                    ' Reached when FindRevitAlias found nothing or multiple
                                    ' aliases are unsupported. The loop leaves the last alias in
                                    ' SectionType: with aliases A, B, C it ends as C. With
                                    ' AliasCount 0, SectionType stays SectionName.
                                    If SectionAlias = "" Then
                                        For j = 1 To RobotSection.AliasCount
                                            SectionType = RobotSection.GetAlias(j)
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If Not TheRevitElement Is Nothing Then

                        If RobotSectionLabel Is Nothing Then
                            RobotSectionLabel = RobotBar.GetLabel(IRobotLabelType.I_LT_BAR_SECTION)
                        End If

                        ' Registers the new element under the bar's position iBar so it can be
                        ' refined once all bars have been added.
                        _NewBarsToRefineAfterAdd.Add(iBar, TheRevitElement.Id)

                        DEBUG_RevitElement = TheRevitElement

                        StoreRobotBarLabels(RobotBar, TheRevitElement)

                        nUpdatedElements += 1
                        nCreatedElements += 1

                        ' With an explicit FamilySymbol, created elements are not registered
                        ' through SectionsAddName.
                        If FamilySymbol Is Nothing Then
                            SectionsAddName(RobotBar.Number, TheRevitElement.Id, SectionName, SectionType, "", True, True)
                        End If
                    Else
                        ' Marks that at least one section could not be placed. The name is
                        ' registered with SectionId and, when a symbol was given, its category
                        ' name.
                        m_SectionNotReplaced = True
                        If Not FamilySymbol Is Nothing Then
                            SectionsAddName(RobotBar.Number, SectionName, SectionType, "", FamilySymbol.Category.Name, SectionId, False, True)
                        Else
                            SectionsAddName(RobotBar.Number, SectionName, SectionType, "", "", SectionId, False, True)
                        End If
                    End If
                Else
                    TheLog.AddWarning(My.Resources.R2R_RMBarNumber & " " & Trim(Str(RobotBar.Number)) & ". " & My.Resources.R2R_ErrNoSection, -1)
                End If

            End If
        End If

        ' Covers every path that never set a stage: nBar of 0, missing nodes or a degenerate bar.
        If Not lProgressStageDone And Progress.ProgressSteps > 0 Then
            Progress.ProgressStep()
        End If

    End Sub
    ''' <summary>
    ''' Looks up each simple bar's Revit element through its Robot unique ID; bars not yet present
    ''' in Revit are silently left out. RedefineSuperBars passes 0 for iBar and nBar, so no progress
    ''' stage is set on a retry.
    ''' </summary>
    Public Sub CreateNewSuperBar(CreationDocument As Autodesk.Revit.Creation.Document, RobotSuperBar As RobotOM.RobotBar, ByRef nUpdatedElements As Integer, ByRef nCreatedElements As Integer, iBar As Integer, nBar As Integer)
        Dim bDone As Boolean = False

        If nBar > 0 Then Progress.SetProgressStage(My.Resources.R2R_ProgRMSuperBar & ": " & Format(nCreatedElements + 1) & " (" & My.Resources.R2R_BarNumber & " " & Trim(Format(RobotSuperBar.Number)) & "). " & My.Resources.R2R_Item & " " & Trim(Format(iBar)) & "/" & Trim(Format(nBar)), -1, True)

        Dim TheSel As RobotSelection

        TheSel = RobotSuperBar.GetSimpleBars
        If Not TheSel Is Nothing Then
            Dim TheRobotMembers As IRobotCollection
            TheRobotMembers = m_BarServ.GetMany(TheSel)
            If Not TheRobotMembers Is Nothing Then
                Dim InternalRevitSuperBars As New Collection
                Dim TheRevitElement As Element
                Dim TheRevitIdentifier As Autodesk.Revit.DB.ElementId
                Dim RobotBar As RobotOM.RobotBar

                For i = 1 To TheRobotMembers.Count
                    RobotBar = TheRobotMembers.Get(i)
                    If Not RobotBar Is Nothing Then

                        If RobotCOMVersion.RM_IsCOMWithCorrectRUIDs Then
                            TheRevitIdentifier = TheRevitParameters.GetRevitIdFromRobotId(RobotBar.UniqueId)
                        Else
                            TheRevitIdentifier = TheRevitParameters.GetRevitIdFromRobotId(RobotBar.UniqueId)
                        End If

                        ' An ID value of 0 means no Revit element is mapped to this Robot bar.
                        If TheRevitIdentifier.Value <> 0 Then
                            TheRevitElement = RevitUtl.TheRevitDocument.GetElement(TheRevitIdentifier)
                            If Not TheRevitElement Is Nothing Then
                                InternalRevitSuperBars.Add(TheRevitElement.Id)
                            End If
                        End If
                    End If
                Next

                ' The super bar is stored as soon as at least one member element is found, even if
                ' others are missing.
                If InternalRevitSuperBars.Count > 0 Then

                    RevitUtl.StoreRobotSuperBarInRevit(InternalRevitSuperBars, RobotSuperBar)

                    nUpdatedElements += 1
                    nCreatedElements += 1

                    bDone = True
                End If
            End If
        End If

        ' Appends to the retry queue. On the first failure the count becomes 1, the array is
        ' resized to bounds 0..1, and slot 0 receives the bar number, so one spare slot always
        ' remains.
        If Not bDone Then
            nUndefinedSuperbars += 1
            ReDim Preserve vUndefinedSuperbars(nUndefinedSuperbars)
            vUndefinedSuperbars(nUndefinedSuperbars - 1) = RobotSuperBar.Number
        End If
    End Sub
    ''' <summary>
    ''' Retries each queued super bar once and discards the local counters. The For bound is
    ''' evaluated once, so entries re-queued by a failing retry are not visited and are cleared by
    ''' the reset below.
    ''' </summary>
    Public Sub RedefineSuperBars()

        Dim TheCreationDocument As Autodesk.Revit.Creation.Document
        TheCreationDocument = RevitUtl.TheRevitDocument.Create

        Dim RobotSuperBar As RobotOM.RobotBar

        For iSB = 0 To nUndefinedSuperbars - 1
            Dim nUpdatedElements As Integer = 0
            Dim nCreatedElements As Integer = 0

            RobotSuperBar = m_BarServ.Get(vUndefinedSuperbars(iSB))
            If Not RobotSuperBar Is Nothing Then
                CreateNewSuperBar(TheCreationDocument, RobotSuperBar, nUpdatedElements, nCreatedElements, 0, 0)
            End If
        Next
        ' Empties the queue so a later pass starts from nothing.
        ReDim vUndefinedSuperbars(0)
        nUndefinedSuperbars = 0
    End Sub
    ''' <summary>
    ''' Acts only on single-part objects with meshed attributes. It takes the panel thickness name
    ''' tp and looks for a type of that name; failing that, it creates one from the element's
    ''' current type, thickness and material, then falls back to an existing type of that thickness.
    ''' The floor and the wall are each handled when not Nothing.
    ''' </summary>
    Public Sub ChangeThickness(RobotObj As RobotOM.RobotObjObject, floor As Autodesk.Revit.DB.Floor, wall As Autodesk.Revit.DB.Wall)

        If RobotObj.PartsCount = 1 Then
            Dim RobotObjPart As RobotOM.RobotObjPartMain
            RobotObjPart = RobotObj.Main
            ' From here any runtime error moves on to the next statement, so a failed lookup or
            ' assignment leaves the variables unchanged and the name checks below still run.
            On Error Resume Next
            If Not RobotObjPart Is Nothing Then
                If RobotObjPart.Attribs.Meshed Then
                    Dim tp As String
                    tp = RM_GetPanelThicknessName(RobotObjPart.Attribs)

                    If Not floor Is Nothing Then
                        Dim floortype As Autodesk.Revit.DB.FloorType
                        Dim thickness As Double = 0
                        floortype = FindFloorTypeByName(tp)
                        If floortype Is Nothing Then
                            thickness = RM_GetPanelThickness(tp)
                            floortype = CreateFloorType(tp, thickness, floor.FloorType, RM_GetThicknessMater(tp))
                        End If
                        ' Reached only when both the name lookup and creation failed, so thickness
                        ' already holds the value parsed from tp.
                        If floortype Is Nothing Then
                            floortype = FindFloorTypeByThickness(thickness, False, False)
                        End If
                        If Not floortype Is Nothing Then
                            Dim prev_lock As String
                            prev_lock = floor.FloorType.Name
                            ' Assigns only when the name differs, compared case-insensitively, so
                            ' an element already on that type is neither touched nor logged.
                            If floortype.Name <> prev_lock Then

                                floor.FloorType = floortype
                                InsertUpdatedElement(floor)

                                ' The type is read back after assignment; a different name means
                                ' Revit kept the old type, which is reported as a warning.
                                If floortype.Name <> floor.FloorType.Name Then
                                    TheLog.AddWarning(My.Resources.R2R_RMObjectNumber & " " & Trim(Str(RobotObj.Number)) & ". " & String.Format(My.Resources.R2R_WarnFloorTypeChangedCannotAssign, floortype.Name), floor.Id.Value)
                                Else
                                    ' The chosen type's name differs from the thickness name, for
                                    ' example when the thickness fallback picked it, so the
                                    ' substitution is logged as well.
                                    If tp <> floortype.Name Then
                                        TheLog.Add(My.Resources.R2R_RMObjectNumber & " " & Trim(Str(RobotObj.Number)) & ". " & String.Format(My.Resources.R2R_PanelThickness2FloorType, tp, floortype.Name), floor.Id.Value, False, False, True)
                                    End If
                                    TheLog.Add(My.Resources.R2R_RMObjectNumber & " " & Trim(Str(RobotObj.Number)) & ". " & String.Format(My.Resources.R2R_ChangingFloorType, prev_lock, floortype.Name), floor.Id.Value, False, False, True)
                                End If
                            End If
                        Else
                            ' No replacement type was found; a warning is written only when the
                            ' current type does not already carry the thickness name.
                            If tp <> floor.FloorType.Name Then
                                TheLog.AddWarning(My.Resources.R2R_RMObjectNumber & " " & Trim(Str(RobotObj.Number)) & ". " & String.Format(My.Resources.R2R_WarnFloorTypeChangedNoReplacement, tp), floor.Id.Value)
                            End If
                        End If
                    End If
                    ' Same sequence as for floors: look up by name, create, fall back by
                    ' thickness, assign, then verify and log.
                    If Not wall Is Nothing Then
                        Dim walltype As Autodesk.Revit.DB.WallType
                        Dim thickness As Double = 0
                        walltype = FindWallTypeByName(tp)
                        If walltype Is Nothing Then
                            thickness = RM_GetPanelThickness(tp)
                            walltype = CreateWallType(tp, thickness, wall.WallType, RM_GetThicknessMater(tp))
                        End If
                        If walltype Is Nothing Then
                            walltype = FindWallTypeByThickness(thickness, False, False)
                        End If
                        If Not walltype Is Nothing Then
                            Dim prev_wall_type As String
                            prev_wall_type = wall.WallType.Name

                            If walltype.Name <> prev_wall_type Then
                                wall.WallType = walltype
                                InsertUpdatedElement(wall)

                                If walltype.Name <> wall.WallType.Name Then
                                    TheLog.AddWarning(My.Resources.R2R_RMObjectNumber & " " & Trim(Str(RobotObj.Number)) & ". " & String.Format(My.Resources.R2R_WarnWallTypeChangedCannotAssign, walltype.Name), wall.Id.Value)
                                Else
                                    If tp <> walltype.Name Then
                                        TheLog.Add(My.Resources.R2R_RMObjectNumber & " " & Trim(Str(RobotObj.Number)) & ". " & String.Format(My.Resources.R2R_PanelThickness2WallType, tp, walltype.Name), wall.Id.Value, False, False, True)
                                    End If
                                    TheLog.Add(My.Resources.R2R_RMObjectNumber & " " & Trim(Str(RobotObj.Number)) & ". " & String.Format(My.Resources.R2R_ChangingWallType, prev_wall_type, walltype.Name), wall.Id.Value, False, False, True)
                                End If
                            End If
                        Else
                            If tp <> wall.WallType.Name Then
                                TheLog.AddWarning(My.Resources.R2R_RMObjectNumber & " " & Trim(Str(RobotObj.Number)) & ". " & String.Format(My.Resources.R2R_WarnWallTypeChangedNoReplacement, tp), wall.Id.Value)
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub
End Module
