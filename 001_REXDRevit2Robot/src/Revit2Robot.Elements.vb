' Builds a structural analysis model from Revit elements: RM_CreateElements turns point boundary
' conditions, beams, columns, braces, footings, curtain-wall mullions and rigid links into nodes,
' bars and supports, and RM_CreateObjects turns floors and walls into panels, then adds openings
' and area supports in a second pass. Every node is requested through a RobotStructureCache, which
' merges points that are already known and is applied to the structure in one step at the end of
' RM_CreateElements. Module state is shared across calls: m_NodNumber holds the last node number
' returned, m_NodFreeNumber is kept above every node number seen, m_ObjNumber counts bars, and the
' vElem arrays and support arrays grow in step. How materials are resolved depends on
' TheSendOptions.Materials: default names are kept, or each Revit material is matched to, or
' created as, a Robot material.
Option Compare Text

#Region "Imports"
Imports System
Imports System.Math
Imports System.Linq
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Forms
Imports System.Collections
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Collections.Generic

Imports Autodesk.Revit
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.ApplicationServices

Imports RobotOM

Imports SMX

Imports REX.API
Imports REX.Common
Imports REX.Common.Revit.Geometry
Imports REX.Foundation
Imports REX.Geometry
Imports REX.Geometry.Revit

#End Region

Partial Module Revit2Robot
    ''' <summary>
    ''' Send options read by nearly every routine here (material mode, selection mode, curtain-wall
    ''' mode). It is dereferenced without a check, so it must be assigned before any of these
    ''' routines runs.
    ''' </summary>
    Public TheSendOptions As clSendOptions

#Region "Register footings for Robot processing"
    ''' <summary>
    ''' Appends one footing to seven parallel ByRef arrays that share the index
    ''' nRobotNodeSupport2Process - 1, so entry i of each array describes the same footing. The node
    ''' comes from the shared cache, so a footing placed on an existing node reuses that node's
    ''' number. Reinforced-concrete footings are also recorded in Reinforcement's own pair of
    ''' arrays.
    ''' </summary>
    Public Sub RegisterSupport4Process(FamilyInstance As FamilyInstance,
                cache As RobotStructureCache,
                xStart As Double, yStart As Double, zStart As Double,
                ByRef nRobotNodeSupport2Process As Integer,
                ByRef vRobotNodeSupport2Process() As Int64,
                ByRef vRevitSupportX() As Double, ByRef vRevitSupportY() As Double, ByRef vRevitSupportZ() As Double,
                ByRef vRevitFootingId() As Autodesk.Revit.DB.ElementId,
                ByRef vRevitSupportName() As String,
                ByRef vRobotNodeSupportRadius() As Double)
        'support follower shouldn't be processed
        If FamilyInstance.SuperComponent IsNot Nothing Then
            ' A nested instance (one with a SuperComponent) is dropped before any node is created
            ' or any array slot is used.
            Exit Sub
        End If

        Dim NodeSupportRadius As Double
        ' The footing radius is scaled by FEET2METERS. A zero or negative result means the footing
        ' is skipped, again before a node or slot is created.
        NodeSupportRadius = TheRevitParameters.GetFootingRadius(FamilyInstance) * FEET2METERS

        '--- shouldn't be processed? ---
        If NodeSupportRadius <= 0 Then Exit Sub

        'temporary bar load number is node number 
        m_NodNumber = cache.EnsureNodeExist(xStart, yStart, zStart)
        ' Keeps the next free node number strictly above every returned number. For example, if
        ' the cache returns node 12 while the free number is 10, the free number becomes 13.
        If m_NodFreeNumber <= m_NodNumber Then m_NodFreeNumber = m_NodNumber + 1

        nRobotNodeSupport2Process += 1

        ' Each ReDim Preserve sets the upper bound to the new count, which gives count + 1 slots.
        ' The value is written to slot count - 1, so one spare slot always trails. For example,
        ' when the count goes from 0 to 1, the arrays get indexes 0..1 and index 0 is filled.
        ReDim Preserve vRobotNodeSupport2Process(nRobotNodeSupport2Process)

        ReDim Preserve vRevitFootingId(nRobotNodeSupport2Process)
        ReDim Preserve vRevitSupportName(nRobotNodeSupport2Process)

        ReDim Preserve vRevitSupportX(nRobotNodeSupport2Process)
        ReDim Preserve vRevitSupportY(nRobotNodeSupport2Process)
        ReDim Preserve vRevitSupportZ(nRobotNodeSupport2Process)

        ReDim Preserve vRobotNodeSupportRadius(nRobotNodeSupport2Process)

        vRobotNodeSupport2Process(nRobotNodeSupport2Process - 1) = m_NodNumber
        vRevitFootingId(nRobotNodeSupport2Process - 1) = FamilyInstance.Id
        vRevitSupportName(nRobotNodeSupport2Process - 1) = GetSupportName(FamilyInstance)
        vRobotNodeSupportRadius(nRobotNodeSupport2Process - 1) = NodeSupportRadius
        vRevitSupportX(nRobotNodeSupport2Process - 1) = xStart
        vRevitSupportY(nRobotNodeSupport2Process - 1) = yStart
        vRevitSupportZ(nRobotNodeSupport2Process - 1) = zStart

        ' Reinforced-concrete footings get a second entry that pairs the Revit id with the same
        ' node number, using the same grow-and-write pattern as the arrays above.
        If Reinforcement.isRCFooting(FamilyInstance) Then
            Reinforcement.TheNRevitRCFootings += 1
            ReDim Preserve Reinforcement.TheRevitRCFootings(Reinforcement.TheNRevitRCFootings)
            Reinforcement.TheRevitRCFootings(Reinforcement.TheNRevitRCFootings - 1) = FamilyInstance.Id

            ReDim Preserve Reinforcement.TheRMUserNumberRCFootings(Reinforcement.TheNRevitRCFootings)
            Reinforcement.TheRMUserNumberRCFootings(Reinforcement.TheNRevitRCFootings - 1) = m_NodNumber
        End If
    End Sub
#End Region

#Region "Retrieve Robot Material Name For Floor Or Wall, take into account the thickest Core layer of structure"
    ''' <summary>
    ''' Picks the Robot material for a floor or wall type. The widest Structure layer is tried
    ''' first, then the widest StructuralDeck layer, then the category material. The chosen Revit
    ''' material is always mapped as concrete. defaultMaterial is returned in default mode, when the
    ''' type has no compound structure or layers, or when the mapping yields "".
    ''' </summary>
    Private Function GetRobotMaterFromCompoundStructure(hostObjAttributes As Autodesk.Revit.DB.HostObjAttributes, defaultMaterial As String) As String
        Dim RobotMaterial = defaultMaterial
        If TheSendOptions.Materials = clSendOptions.MaterialsEnum.MaterialsDefault Then
            Return RobotMaterial
        End If

        '--- using material of the thickest core layer, consider function Structure ---
        Dim LayerStructure As CompoundStructureLayer = Nothing
        Dim LayerStructuralDeck As CompoundStructureLayer = Nothing
        If hostObjAttributes.GetCompoundStructure IsNot Nothing AndAlso hostObjAttributes.GetCompoundStructure.GetLayers IsNot Nothing Then
            For Each Layer As CompoundStructureLayer In hostObjAttributes.GetCompoundStructure.GetLayers
                If Layer.Function = MaterialFunctionAssignment.Structure Then
                    If LayerStructure Is Nothing Then
                        LayerStructure = Layer
                    ElseIf LayerStructure.Width < Layer.Width Then
                        LayerStructure = Layer
                    End If
                End If
                If Layer.Function = MaterialFunctionAssignment.StructuralDeck Then
                    If LayerStructuralDeck Is Nothing Then
                        LayerStructuralDeck = Layer
                    ElseIf LayerStructuralDeck.Width < Layer.Width Then
                        LayerStructuralDeck = Layer
                    End If
                End If
            Next

            Dim TheMaterial As Material = Nothing
            ' The deck layer is consulted only when no material has been obtained from the
            ' Structure layer.
            If TheMaterial Is Nothing And LayerStructure IsNot Nothing Then
                TheMaterial = RevitUtl.TheRevitDocument.GetElement(LayerStructure.MaterialId)
            End If

            If TheMaterial Is Nothing And LayerStructuralDeck IsNot Nothing Then
                TheMaterial = RevitUtl.TheRevitDocument.GetElement(LayerStructuralDeck.MaterialId)
            End If

            If TheMaterial Is Nothing Then
                TheMaterial = hostObjAttributes.Category.Material
            End If

            If TheMaterial IsNot Nothing Then
                ' The type is fixed to concrete whatever the chosen layer's material actually is.
                Dim MaterType As StructuralMaterialType = StructuralMaterialType.Concrete
                Dim MaterName As String = EnsureRobotMaterial(TheMaterial, MaterType)
                If MaterName <> "" Then RobotMaterial = MaterName
            End If
        End If

        Return RobotMaterial
    End Function
#End Region

#Region "Create shell elements"
    ''' <summary>
    ''' Creates panels in two passes over the same id list. Pass 1 handles floors and walls. Pass 2
    ''' handles openings and boundary conditions that have loops, so that these are added after the
    ''' panels they may belong to. The two label accumulators are exposed through module globals
    ''' only while the passes run, and their registered labels are applied in one batch at the end.
    ''' </summary>
    Public Sub RM_CreateObjects(ByRef nStructuralElements As Integer, ByRef nObj2Process As Integer, ByRef vObj2Process() As Autodesk.Revit.DB.ElementId, ByRef vObj2ProcessRobotRuid() As Integer, ByRef MaterConcrete As String)
        Dim vLoads = New List(Of Integer)

        Dim iObj2Process As Integer

        Dim RevitElement As Autodesk.Revit.DB.Element
        Dim RevitFloor As Autodesk.Revit.DB.Floor
        Dim RevitWall As Autodesk.Revit.DB.Wall

        'set local load acceptance in order to speedup Revit processing -> introduce LabelAcc ...
        Dim RMSetPanelReinfLabelAcc = New clRMSetObjLabelAcc(IRobotLabelType.I_LT_PANEL_REINFGROUP)
        Dim RMSetPanelCalcLabelAcc = New clRMSetObjLabelAcc(IRobotLabelType.I_LT_PANEL_CALCULATIONINTERVAL)
        GlobalRMSetPanelReinfLabelAcc = RMSetPanelReinfLabelAcc
        GlobalRMSetPanelCalcLabelAcc = RMSetPanelCalcLabelAcc

        Dim sPredLabelName As String

        sPredLabelName = m_LabServ.GetPredefinedName(IRobotPredefinedLabel.IRP_LA_PANEL_REINFGROUP)
        sPredLabelName = m_LabServ.GetPredefinedName(IRobotPredefinedLabel.IRP_LA_PANEL_CALCULATIONINTERVAL)
        sPredLabelName = m_LabServ.GetPredefinedName(IRobotPredefinedLabel.IRP_O_PANEL_TYPE)

        If Not TheFilter.NoFilter And TheSendOptions.Selection = clSendOptions.SelectionEnum.CurrentSelection Then
            ' With a current-selection filter active, the ruid array is grown so that every index
            ' 0..nObj2Process has a slot. Otherwise its existing size applies, and RM_ImportPanel
            ' skips writes past its upper bound.
            ReDim Preserve vObj2ProcessRobotRuid(nObj2Process)
        End If

        ' The step count equals the list length even though the list is walked once per pass.
        Progress.ProgressSteps = nObj2Process

        For iObjType = 1 To 2 '---the order of processing is very important---
            For iObj2Process = 0 To nObj2Process - 1
                ' A missing element leaves RevitElement as Nothing, and every TypeOf test below is
                ' then False, so that id is skipped in both passes.
                RevitElement = RevitUtl.TheRevitDocument.GetElement(vObj2Process(iObj2Process))
                m_RevitElement = RevitElement
                If RevitElement IsNot Nothing AndAlso RevitElement.Category IsNot Nothing Then
                    Progress.SetProgressStage(My.Resources.R2R_ProgExportElem & ": " & Format(nStructuralElements + 1, "") & " (" & _
                        Format(iObj2Process + 1, "") & "/" & Format(nObj2Process, "") & ") - " & RevitElement.Category.Name,
                        CInt(RevitElement.Id.Value), True)
                End If

                RevitFloor = Nothing
                RevitWall = Nothing
                ' The offset is cleared for every element, so a value set while handling one
                ' element does not carry over to the next.
                m_zOffset = 0

                '=== first pass creating plain elements ===
                If iObjType = 1 Then
                    If TypeOf RevitElement Is Autodesk.Revit.DB.Floor Then
                        RevitFloor = CType(RevitElement, Autodesk.Revit.DB.Floor)

                        m_Thickness = RevitUtlCommon.StructuralFloorThickness(RevitFloor)
                        ' When no structural thickness is reported, thickness is derived as Volume
                        ' / Area from the parameters with those definition names. For example, 2.0
                        ' / 4.0 gives 0.5 in Revit units, which is later scaled by FEET2METERS. A
                        ' missing or zero Area leaves thickness at 0.
                        If m_Thickness = 0.0 Then
                            Dim AreaSolid As Double = 0
                            Dim Param = TheRevitParameters.GetParameterByDefinitionName(RevitFloor, "Volume")
                            If Param IsNot Nothing Then AreaSolid = Param.AsDouble

                            Dim Area As Double = 0
                            Param = TheRevitParameters.GetParameterByDefinitionName(RevitFloor, "Area")
                            If Param IsNot Nothing Then Area = Param.AsDouble

                            If Area <> 0 Then m_Thickness = AreaSolid / Area
                        End If

                        '--- m_Thickness must be set before call GetName and RM_GetName ---
                        m_ThicknessName = GetThicknessName()
                        ' The name is built from the unscaled thickness; only the stored value is
                        ' converted to meters.
                        m_Thickness *= FEET2METERS

                        m_ThicknessMaterName = GetRobotMaterFromCompoundStructure(RevitFloor.FloorType, MaterConcrete)

                        ' Id parameters are reset only when the whole project is being sent.
                        If TheFilter.NoFilter Or TheSendOptions.Selection = clSendOptions.SelectionEnum.EntireProject Then
                            TheRevitParameters.ResetIDParameters(RevitElement)
                        End If
                        ' The floor's loops are passed whole: RM_ImportPanel takes the first loop
                        ' as the outline and the rest as openings.
                        RM_ImportPanel(RevitElement, RevitFloor.GetLoops(), nStructuralElements, vObj2ProcessRobotRuid, iObj2Process)

                    ElseIf TypeOf RevitElement Is Autodesk.Revit.DB.Wall Then
                        RevitWall = CType(RevitElement, Autodesk.Revit.DB.Wall)

                        Dim AddCurtainInnerLayers = False

                        ' In detailed curtain-wall mode, a curtain wall bypasses the thickness,
                        ' material and panel steps below entirely and is handed to CurtainWalls
                        ' instead.
                        If TheSendOptions.CurtainWalls = clSendOptions.CurtainWallsEnum.Detailed AndAlso RevitUtlCommon.IsCurtainWall(RevitWall) Then ' revit curtain wall
                            'when wall is curtain wall we process this object separately 
                            'independettly how it is created in Revit
                            'wall profil is replaced by single rectangle with thickness 
                            AddCurtainInnerLayers = True
                        End If

                        If AddCurtainInnerLayers Then
                            CurtainWalls.AddCurtainWallPanels(RevitWall)
                        Else
                            '--- current implemetation for .net assembly ---
                            m_Thickness = RevitUtlCommon.StructuralWallThickness(RevitWall)
                            ' Falls back to the wall's Width when the structural thickness is
                            ' zero.
                            If m_Thickness = 0 Then m_Thickness = RevitWall.Width

                            '--- m_Thickness must be set before call GetName and RM_GetName ---
                            m_ThicknessName = GetThicknessName()
                            m_Thickness *= FEET2METERS

                            m_ThicknessMaterName = GetRobotMaterFromCompoundStructure(RevitWall.WallType, MaterConcrete)

                            If TheFilter.NoFilter Or TheSendOptions.Selection = clSendOptions.SelectionEnum.EntireProject Then
                                TheRevitParameters.ResetIDParameters(RevitElement)
                            End If
                            RM_ImportPanel(RevitElement, RevitWall.GetLoops(), nStructuralElements, vObj2ProcessRobotRuid, iObj2Process)
                        End If
                    End If
                End If

                '=== second pass deleted from Robot elements
                '=== must be processed after "normal" elements are processed, 
                '=== (they could define multi merged objects, openings could be part of multi merged objects)
                If iObjType = 2 Then
                    If TypeOf RevitElement Is Autodesk.Revit.DB.Opening Then
                        Dim RevitOpening As Autodesk.Revit.DB.Opening = CType(RevitElement, Autodesk.Revit.DB.Opening)
                        ' An opening is imported from its boundary curves, with the arguments 0
                        ' and True.
                        RM_ImportPanelWithHoles(RevitOpening, RevitOpening.BoundaryCurves, 0, True)
                    ElseIf TypeOf RevitElement Is Autodesk.Revit.DB.WallFoundation Then 'wall foundation
                        Dim RevitWallFoundation As Autodesk.Revit.DB.WallFoundation = CType(RevitElement, Autodesk.Revit.DB.WallFoundation)
                    ElseIf TypeOf RevitElement Is Autodesk.Revit.DB.Structure.BoundaryConditions Then
                        Dim RevitBoundaryConditions As Autodesk.Revit.DB.Structure.BoundaryConditions = CType(RevitElement, Autodesk.Revit.DB.Structure.BoundaryConditions)
                        Dim Loops As List(Of CurveLoop) = Nothing
                        ' Area conditions are handled only when their loops are obtained. All
                        ' curves of all loops are flattened into one CurveArray and passed with
                        ' the host element to the linear-support import.
                        If RevitUtlCommon.SafeGetLoops4BoundaryCondition(RevitBoundaryConditions, Loops) Then
                            RM_ImportLinearSupport(RevitElement, RevitUtlCommon.IList2CurveArray(Loops.SelectMany(Function(l) l).ToList()), RevitUtl.TheRevitDocument.GetElement(RevitBoundaryConditions.HostElementId), RevitBoundaryConditions)
                        End If
                    End If
                End If
            Next iObj2Process
        Next iObjType

        ' The globals are cleared first; the labels collected during both passes are then applied.
        GlobalRMSetPanelReinfLabelAcc = Nothing
        GlobalRMSetPanelCalcLabelAcc = Nothing
        RMSetPanelReinfLabelAcc.SetRegisteredLabels()
        RMSetPanelCalcLabelAcc.SetRegisteredLabels()

        Progress.ProgressSteps = 0
    End Sub
#End Region

    ''' <summary>
    ''' A floor or a wall becomes a panel on its first (outer) loop, and its other loops become
    ''' openings. The panel's unique id goes to RobotRuids(Index) when the array has that slot.
    ''' </summary>
    Private Sub RM_ImportPanel(Element As Element, Loops As IList(Of CurveLoop), ByRef nStructuralElements As Integer, RobotRuids() As Integer, Index As Integer)
        Dim PanelObjRuids As New List(Of Integer)
        ' If there are no loops, or the outline fails to import, nothing else happens: no
        ' openings, no count increase and no ruid written.
        If Loops.Count = 0 OrElse Not RM_ImportPanelLoops(Element, {Loops(0)}, PanelObjRuids) Then Exit Sub
        RM_ImportOpeningLoops(Element, Loops.Skip(1).ToList())
        nStructuralElements += 1
        ' The first ruid collected for the outline is stored, but only when the caller's array has
        ' that index.
        If Index <= UBound(RobotRuids) Then RobotRuids(Index) = PanelObjRuids(0)
    End Sub

#Region "Materials"
    ''' <summary>
    ''' Returns "" in default material mode, and also whenever the match or create helper returns
    ''' "".
    ''' </summary>
    Private Function EnsureRobotMaterial(revitMaterial As Autodesk.Revit.DB.Material, materType As Integer) As String
        EnsureRobotMaterial = ""
        If TheSendOptions.Materials = clSendOptions.MaterialsEnum.MaterialsMatch Then
            EnsureRobotMaterial = Materials.FindMatchingRobotMaterial(revitMaterial, materType)
        ElseIf TheSendOptions.Materials = clSendOptions.MaterialsEnum.MaterialsCreate Then
            EnsureRobotMaterial = Materials.CreateRobotMaterial(revitMaterial, materType)
        End If
    End Function

    ''' <summary>
    ''' In default mode this returns True and leaves MaterName untouched. Otherwise it returns True
    ''' only when the instance's Revit material maps to a non-empty Robot name, which then replaces
    ''' MaterName. False leaves the caller's name as it was.
    ''' </summary>
    Private Function SetMaterName(ByRef MaterName As String, MaterType As Integer, FamilyInstance As Autodesk.Revit.DB.FamilyInstance) As Boolean
        SetMaterName = True

        '-- material
        If TheSendOptions.Materials <> clSendOptions.MaterialsEnum.MaterialsDefault Then
            SetMaterName = False
            Dim RevitMat As Material = Materials.GetMaterialElem(FamilyInstance)
            If RevitMat IsNot Nothing Then
                Dim materialName = EnsureRobotMaterial(RevitMat, MaterType)
                If materialName <> "" Then
                    MaterName = materialName
                    Return True
                End If
            End If
        End If

        Return SetMaterName
    End Function

    ''' <summary>
    ''' Maps a named Revit material to a Robot material name. It falls back to the project's default
    ''' concrete, steel or timber material in default mode, when the Revit material is not found, or
    ''' when mapping yields "". If the type is none of those three, the result stays "".
    ''' </summary>
    Public Function MapRevitMaterName(MaterName As String, MaterType As Integer) As String
        MapRevitMaterName = ""
        Dim EnsureDefaultMaterial As Boolean = True

        '-- material
        If TheSendOptions.Materials <> clSendOptions.MaterialsEnum.MaterialsDefault Then
            EnsureDefaultMaterial = False
            Dim RevitMat As Material = Materials.GetMaterialElem(MaterName, MaterType)
            If RevitMat IsNot Nothing Then
                If TheSendOptions.Materials = clSendOptions.MaterialsEnum.MaterialsMatch Then
                    MapRevitMaterName = Materials.FindMatchingRobotMaterial(RevitMat, MaterType)
                ElseIf TheSendOptions.Materials = clSendOptions.MaterialsEnum.MaterialsCreate Then
                    MapRevitMaterName = Materials.CreateRobotMaterial(RevitMat, MaterType)
                End If
                If MapRevitMaterName = "" Then
                    EnsureDefaultMaterial = True
                End If
            Else
                EnsureDefaultMaterial = True
            End If
        End If

        'EnsureDefaultMaterial is set either because Revit material is not found or there is no material in Revit
        If EnsureDefaultMaterial Then
            If Materials.IsRevitMaterialConcrete(MaterType) Then
                MapRevitMaterName = TheRobotProjectPreferences.Materials.GetDefault(IRobotMaterialType.I_MT_CONCRETE)
            ElseIf Materials.IsRevitMaterialSteel(MaterType) Then
                MapRevitMaterName = TheRobotProjectPreferences.Materials.GetDefault(IRobotMaterialType.I_MT_STEEL)
            ElseIf Materials.IsRevitMaterialWood(MaterType) Then
                MapRevitMaterName = TheRobotProjectPreferences.Materials.GetDefault(IRobotMaterialType.I_MT_TIMBER)
            End If
        End If
    End Function
#End Region

#Region "Create Robot elements 4 Revit elements that belong to 1D geometry category"
    ''' <summary>
    ''' Turns each curve longer than 0.001 into bars by tessellating it and making one bar per pair
    ''' of consecutive points. For example, a curve tessellated to 3 points gives 2 bars that share
    ''' the middle node through the cache. Each bar takes the next m_ObjNumber and is appended to
    ''' the vElem arrays. The bar numbers are stored under iElem2ProcessKey and as super-element
    ''' info. m_NodNumberStart and m_NodNumberEnd end up holding the last segment's nodes.
    ''' </summary>
    Public Sub RM_CreateElements4Curves(Element As Autodesk.Revit.DB.Element,
                iElem2ProcessKey As Integer, vElem2ProcessOneToManyRobotUNums As Dictionary(Of Integer, List(Of Integer)),
                GeometryOptions As Autodesk.Revit.DB.Options,
                ByRef MaterType As Integer,
                ByRef MaterName As String,
                Curves As Autodesk.Revit.DB.CurveArray,
                cache As RobotStructureCache,
                ByRef m_NodNumberStart As Integer, ByRef m_NodNumberEnd As Integer)
        Dim ZStart As Double, XStart As Double, YStart As Double
        Dim ZEnd As Double, XEnd As Double, YEnd As Double

        Dim col As New Collection
        Dim FamilyInstance As FamilyInstance = Nothing
        Dim MaterNameOK As Boolean = False
        If TypeOf Element Is FamilyInstance Then
            FamilyInstance = CType(Element, FamilyInstance)
            ' The material is resolved once per element. Its success flag travels with each
            ' section so SectionsAdd knows whether MaterName came from Revit.
            MaterNameOK = SetMaterName(MaterName, MaterType, FamilyInstance)
        End If

        Dim vRobotUNums As New List(Of Integer)
        For iCrv As Integer = 0 To Curves.Size - 1 Step 1
            Dim Curve As Curve = Curves.Item(iCrv)
            If Curve IsNot Nothing And Curve.Length > 0.001 Then
                Dim list_points As List(Of XYZ) = RevitUtlCommon.XYZIList2List(Curve.Tessellate)
                If (IsNothing(list_points)) = False Then
                    For i As Integer = 1 To (list_points.Count - 1) Step 1
                        'Node coordinates are transformed from RST to RSA now in order to coordinates match after model retrieval from RSA
                        clTransform.Instance.PointRST2RSA(list_points(i - 1), XStart, YStart, ZStart)
                        clTransform.Instance.PointRST2RSA(list_points(i), XEnd, YEnd, ZEnd)

                        'Robot Nodes creation
                        '---------------------
                        'creates new node if such node doesn't exist
                        m_NodNumber = cache.EnsureNodeExist(XStart, YStart, ZStart)
                        If m_NodFreeNumber <= m_NodNumber Then m_NodFreeNumber = m_NodNumber + 1
                        m_NodNumberStart = m_NodNumber
                        m_NodNumber = cache.EnsureNodeExist(XEnd, YEnd, ZEnd)
                        If m_NodFreeNumber <= m_NodNumber Then m_NodFreeNumber = m_NodNumber + 1
                        m_NodNumberEnd = m_NodNumber

                        '--- create new bar, link type of bar with structural type of family instance ---

                        'Bar creation in RM with user defined section
                        m_ObjNumber += 1
                        '--- create section ---
                        If FamilyInstance IsNot Nothing Then
                            Dim FamName As String = ""
                            If FamilyInstance.Symbol IsNot Nothing AndAlso FamilyInstance.Symbol.Family IsNot Nothing Then FamName = FamilyInstance.Symbol.Family.Name
                            ' One section entry is added per bar, keyed by the bar number and the
                            ' element id, and described by the instance and family names. Elements
                            ' that are not family instances get no section.
                            Sections.SectionsAdd(m_ObjNumber, Element.Id, New SectionsCommon.SecRSFullDesc(FamilyInstance.Name, FamName),
                                    MaterType, MaterName, MaterNameOK)
                        End If

                        cache.AddBar(m_ObjNumber, m_NodNumberStart, m_NodNumberEnd, "", "", 0)
                        ' The bar and its ends are listed for the loads that lie on it.
                        nElem += 1
                        ' Same grow-by-one pattern as the support arrays. Index nElem - 1 ties the
                        ' element id, bar number and both end coordinates together.
                        ReDim Preserve vElemId(nElem), vElemRMNumber(nElem), vElemStartX(nElem), vElemStartY(nElem), vElemStartZ(nElem), vElemEndX(nElem), vElemEndY(nElem), vElemEndZ(nElem)
                        vElemId(nElem - 1) = Element.Id : vElemRMNumber(nElem - 1) = m_ObjNumber
                        vElemStartX(nElem - 1) = XStart : vElemStartY(nElem - 1) = YStart : vElemStartZ(nElem - 1) = ZStart
                        vElemEndX(nElem - 1) = XEnd : vElemEndY(nElem - 1) = YEnd : vElemEndZ(nElem - 1) = ZEnd

                        vRobotUNums.Add(m_ObjNumber)
                        col.Add(m_ObjNumber, Nothing, Nothing, Nothing)
                    Next
                End If
            End If
        Next
        If vRobotUNums.Count > 0 Then
            ' Dictionary.Add throws if the key is already present, so each element index must
            ' reach this point at most once.
            vElem2ProcessOneToManyRobotUNums.Add(iElem2ProcessKey, vRobotUNums)
        End If
        If col.Count > 0 Then
            ' Super-element info is stored only when at least one bar was created.
            RevitUtl.StoreRevitSuperElementInfo(col, Element)
        End If
        col = Nothing
    End Sub

#End Region

#Region "Set/Retrieve Structural Type"
    ''' <summary>
    ''' Columns map to compression bars and beams to flexion bars. Any other structural type leaves
    ''' the bar's type unchanged.
    ''' </summary>
    Public Sub RM_SetFamilyInstanceStructuralType(pBar As RobotOM.RobotBar, FamilyInstance As Autodesk.Revit.DB.FamilyInstance)
        If FamilyInstance.StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column Then
            pBar.StructuralType = IRobotObjectStructuralType.I_OST_BAR_COMPRESSION
        ElseIf FamilyInstance.StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam Then
            pBar.StructuralType = IRobotObjectStructuralType.I_OST_BAR_FLEXION
        End If
    End Sub

    ''' <summary>
    ''' Reverse of the mapping above. For any other bar type, the ByRef value is left as the caller
    ''' passed it.
    ''' </summary>
    Public Sub RM_GetFamilyInstanceStructuralType(ByRef StructuralType As Autodesk.Revit.DB.Structure.StructuralType, pBar As RobotOM.RobotBar)
        If pBar.StructuralType = IRobotObjectStructuralType.I_OST_BAR_COMPRESSION Then
            StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column
        ElseIf pBar.StructuralType = IRobotObjectStructuralType.I_OST_BAR_FLEXION Then
            StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam
        End If
    End Sub

    ''' <summary>
    ''' Records the bar number as a column or a beam in the accumulator, so types can be applied
    ''' later in bulk. Other structural types are not recorded.
    ''' </summary>
    Public Sub RM_RegisterFamilyInstanceStructuralType(pBar As RobotOM.RobotBar, FamilyInstance As Autodesk.Revit.DB.FamilyInstance, RMStructuralTypeAcc As clRMStructuralTypeAcc)
        If FamilyInstance.StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Column Then
            RMStructuralTypeAcc.AddColumn(pBar.Number)
        ElseIf FamilyInstance.StructuralType = Autodesk.Revit.DB.Structure.StructuralType.Beam Then
            RMStructuralTypeAcc.AddBeam(pBar.Number)
        End If
    End Sub
#End Region

#Region "Set/Retrieve Structural Type Panel (slab/wall)"
    ''' <summary>
    ''' True only for the slab panel type; any other panel type gives False.
    ''' </summary>
    Public Function RM_IsStructuralTypeSlab(pObj As RobotObjObject) As Boolean
        'Structural Type = Slab
        RM_IsStructuralTypeSlab = False
        If pObj.StructuralType = IRobotObjectStructuralType.I_OST_PANEL_SLAB Then RM_IsStructuralTypeSlab = True
    End Function

    Public Function RM_IsStructuralTypeWall(pObj As RobotObjObject) As Boolean
        'Structural Type = wall
        RM_IsStructuralTypeWall = False
        If pObj.StructuralType = IRobotObjectStructuralType.I_OST_PANEL_WALL Then RM_IsStructuralTypeWall = True
    End Function

    Public Sub RM_SetStructuralTypeSlab(pObj As RobotObjObject)
        'Structural Type = Slab
        pObj.StructuralType = IRobotObjectStructuralType.I_OST_PANEL_SLAB
    End Sub

    Public Sub RM_SetStructuralTypeWall(pObj As RobotObjObject)
        'Structural Type = wall
        pObj.StructuralType = IRobotObjectStructuralType.I_OST_PANEL_WALL
    End Sub

#End Region

#Region "Create Robot elements 4 Revit elements that belong to 0D, 1D (frame) and 2D (panels) geometry category"
    'create elements that belong to 0D(nodes), 1D (bars) and 2D (panels) geometry category
    Public Sub RM_CreateElements(ByRef nStructuralElements As Integer, ByRef nElem2Process As Integer, ByRef vElem2Process() As Autodesk.Revit.DB.ElementId, ByRef vElem2ProcessRobotUNum() As Integer, ByRef vElem2ProcessOneToManyRobotUNums As Dictionary(Of Integer, List(Of Integer)),
                ByRef nRobotNodeSupport2Process As Integer, ByRef vRobotNodeSupport2Process() As Int64, ByRef vRevitSupportX() As Double, ByRef vRevitSupportY() As Double, ByRef vRevitSupportZ() As Double, ByRef vRevitFootingId() As Autodesk.Revit.DB.ElementId, ByRef vRevitSupportName() As String, ByRef vRobotNodeSupportRadius() As Double,
                ByRef MaterSteel As String,
                ByRef MaterConcrete As String,
                ByRef MaterTimber As String)
        Dim iElement As Integer
        Dim RevitElement As Autodesk.Revit.DB.Element

        Dim XStart As Double, YStart As Double, ZStart As Double

        'support
        Dim SupportRobotUnum As Integer, nNode As Integer

        '--- create flat object ---
        Dim GeometryOptions As Autodesk.Revit.DB.Options = RevitUtl.TheRevitApplication.Create.NewGeometryOptions
        ' Fine detail level is requested for all geometry read through these options during this
        ' run.
        GeometryOptions.DetailLevel = Autodesk.Revit.DB.ViewDetailLevel.Fine

        'creates node cache which will store all nodes
        Dim NodeCache As RobotStructureCache = Revit2RobotRSAOnly.TheRobotStructure.CreateCache

        'create all elements
        Progress.ProgressSteps = nElem2Process
        ' One pass over the ids. All nodes and bars go into NodeCache and reach the structure only
        ' at ApplyCache after the loop.
        For iElement = 0 To nElem2Process - 1
            RevitElement = RevitUtl.TheRevitDocument.GetElement(vElem2Process(iElement))
            m_RevitElement = RevitElement
            If RevitElement IsNot Nothing AndAlso RevitElement.Category IsNot Nothing Then
                Progress.SetProgressStage(My.Resources.R2R_ProgCreateElem & ": " & Format(nStructuralElements + 1, "") & " (" & _
                    Format(iElement + 1, "") & "/" & Format(nElem2Process, "") & ") - " & RevitElement.Category.Name,
                    CInt(RevitElement.Id.Value), True)
            End If

            If TypeOf RevitElement Is Autodesk.Revit.DB.Structure.BoundaryConditions Then ' it is support->set references to finctions
                ' A condition with point coordinates becomes a node plus a node support.
                ' Otherwise, a condition with a curve becomes a linear support. A condition with
                ' neither is not counted.
                If GetBoundaryConditionCoords(CType(RevitElement, Autodesk.Revit.DB.Structure.BoundaryConditions), XStart, YStart, ZStart) Then

                    nStructuralElements += 1

                    'Robot Nodes creation
                    '---------------------
                    'creates new node if such node doesn't exist
                    m_NodNumber = NodeCache.EnsureNodeExist(XStart, YStart, ZStart)
                    If m_NodFreeNumber <= m_NodNumber Then m_NodFreeNumber = m_NodNumber + 1

                    BoundaryConditions.BoundaryConditionsAdd(RevitElement, m_NodNumber, 0)
                ElseIf CType(RevitElement, Autodesk.Revit.DB.Structure.BoundaryConditions).GetCurve() IsNot Nothing Then
                    ' A line condition gets a linear support along its curve.
                    Dim LineCondition As Autodesk.Revit.DB.Structure.BoundaryConditions = CType(RevitElement, Autodesk.Revit.DB.Structure.BoundaryConditions)
                    RM_ImportLinearSupport(RevitElement, RevitUtlCommon.IList2CurveArray({LineCondition.GetCurve()}), RevitUtl.TheRevitDocument.GetElement(LineCondition.HostElementId), LineCondition)
                    nStructuralElements += 1
                End If
            ElseIf TypeOf RevitElement Is Autodesk.Revit.DB.Wall Then
                'curtain wall model transcription done only in case "Detailed" is selected
                If TheSendOptions.CurtainWalls <> clSendOptions.CurtainWallsEnum.Simplified _
                                    AndAlso RevitUtlCommon.IsCurtainWall(CType(RevitElement, Wall)) Then
                    ' Mullions are added in every curtain-wall mode except Simplified.
                    CurtainWalls.AddCurtainWallMullions(CType(RevitElement, Wall), nStructuralElements, SupportRobotUnum, nNode, NodeCache, GeometryOptions, MaterConcrete, MaterSteel, MaterTimber)
                End If
            ElseIf TypeOf RevitElement Is Autodesk.Revit.DB.FamilyInstance Then
                Dim FamilyInstance As FamilyInstance = CType(RevitElement, FamilyInstance)

                Dim Curve As Curve = RevitUtlCommon.GetFamilyInstanceCurveFromLocation(FamilyInstance)
                ' Beams, columns and braces become bars along their location curve, in the
                ' material of their family (the project default of that kind when none is found).
                If (FamilyInstance.StructuralType = StructuralTypeBeam Or FamilyInstance.StructuralType = StructuralTypeColumn Or FamilyInstance.StructuralType = StructuralTypeBrace) And Curve IsNot Nothing Then
                    Dim MaterType As Integer = Materials.GetRevitMaterialType(FamilyInstance)
                    ' The default name follows the material type: concrete, then timber, and steel
                    ' for anything else. RM_CreateElements4Curves may replace it with the
                    ' instance's own material.
                    Dim MaterName As String = If(Materials.IsRevitMaterialConcrete(MaterType), MaterConcrete, If(Materials.IsRevitMaterialWood(MaterType), MaterTimber, MaterSteel))
                    RM_CreateElements4Curves(RevitElement, iElement, vElem2ProcessOneToManyRobotUNums, GeometryOptions, MaterType, MaterName, RevitUtlCommon.IList2CurveArray({Curve}), NodeCache, SupportRobotUnum, nNode)
                    nStructuralElements += 1
                ElseIf (FamilyInstance.StructuralType = StructuralTypeFooting) AndAlso TypeOf FamilyInstance.Location Is LocationPoint Then
                    clTransform.Instance.PointRST2RSA(CType(FamilyInstance.Location, LocationPoint).Point, XStart, YStart, ZStart)
                    RegisterSupport4Process(FamilyInstance, NodeCache, XStart, YStart, ZStart, nRobotNodeSupport2Process, vRobotNodeSupport2Process, vRevitSupportX, vRevitSupportY, vRevitSupportZ, vRevitFootingId, vRevitSupportName, vRobotNodeSupportRadius)
                    nStructuralElements += 1
                End If
                ' Id parameters are reset for every family instance in a whole-project send,
                ' including instances that produced no bar or support.
                If TheFilter.NoFilter Or TheSendOptions.Selection = clSendOptions.SelectionEnum.EntireProject Then
                    TheRevitParameters.ResetIDParameters(RevitElement)
                End If
            End If
        Next iElement
        Progress.ProgressSteps = 0

        ' Rigid links are added before the cache is applied, so their nodes can merge with nodes
        ' already created.
        RM_AddRigidLinks(NodeCache)

        Revit2RobotRSAOnly.TheRobotStructure.ApplyCache(NodeCache)

        ' Runs only after ApplyCache, once every cached node and bar has been handed to the
        ' structure.
        TheRevitSuperElements.ChangeUserNumbersToRuids()

        GeometryOptions = Nothing
    End Sub
#End Region

#Region "Rigid Links"
    ''' <summary>
    ''' Scans every analytical link in the document. Under a current-selection filter, links that
    ''' are not selected are skipped. Both ends are converted to analysis coordinates and resolved
    ''' to nodes through the shared cache before the link is recorded.
    ''' </summary>
    Private Sub RM_AddRigidLinks(cache As RobotStructureCache)
        Dim links As IList(Of Element) = REXGeometryRvt.FilterElements(RevitUtl.TheRevitDocument, New Type() {GetType(AnalyticalLink)})

        For Each link As AnalyticalLink In links
            If (Not TheFilter.NoFilter And TheSendOptions.Selection = clSendOptions.SelectionEnum.CurrentSelection) AndAlso Not TheFilter.Selection.Contains(link.Id) Then
                Continue For
            End If

            Dim start As XYZ = link.Start
            Dim _end As XYZ = link.End

            Dim startNode As XYZ = clTransform.Instance.PointRST2RSA(start)
            Dim endNode As XYZ = clTransform.Instance.PointRST2RSA(_end)

            m_NodNumber = cache.EnsureNodeExist(startNode.X, startNode.Y, startNode.Z)
            If m_NodFreeNumber <= m_NodNumber Then m_NodFreeNumber = m_NodNumber + 1
            Dim startNodeId = m_NodNumber

            m_NodNumber = cache.EnsureNodeExist(endNode.X, endNode.Y, endNode.Z)
            If m_NodFreeNumber <= m_NodNumber Then m_NodFreeNumber = m_NodNumber + 1
            Dim endNodeId = m_NodNumber

            RigidLinks.RigidLinksAdd(link, startNodeId, endNodeId)
        Next
    End Sub
#End Region

#Region "Create SuperBars"
    ''' <summary>
    ''' Retrieves the existing super bars, creates them in the model, then stores them again. The
    ''' three calls run in that fixed order.
    ''' </summary>
    Private Sub RM_CreateSuperBars()
        ProjectInfo.RetrieveRobotSuperBars()

        TheRobotSuperBars.CreateInRM()

        ProjectInfo.StoreRobotSuperBars()
    End Sub
#End Region

End Module
