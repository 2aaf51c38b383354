Option Compare Text
Option Strict Off
Option Explicit On

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure

''' <summary>
''' Creation of model elements from analysis ones during an update. Points are model coordinates in
''' feet (already through clTransform); thicknesses are analysis thicknesses in metres. Every creator
''' gives Nothing when the host refuses the element, and the callers log that.
''' </summary>
Partial Module RevitUtl

    ''' <summary>
    ''' A wall on the storey level at or below Elevation, built on the wall profile. A profile with
    ''' no height gives Nothing.
    ''' </summary>
    Public Function AddRevitWall(ByVal Profile As CurveArray, ByVal Elevation As Double, ByVal Height As Double,
                                 ByVal zMin As Double, ByVal zMax As Double,
                                 ByVal Thickness As Double, ByVal ThicknessName As String) As Wall
        AddRevitWall = Nothing
        If Profile Is Nothing OrElse Height < ABS_EPS OrElse zMax - zMin < ABS_EPS Then Exit Function
        Dim WallType As WallType = GetWallType4Thickness(Thickness, ThicknessName)
        If WallType Is Nothing Then Exit Function
        Dim Level As Level = LevelAt(Elevation)
        If Level Is Nothing Then Exit Function
        Try
            Dim NewWall As Wall = Wall.Create(TheRevitDocument, CurveArray2IList(Profile), WallType.Id, Level.Id, True)
            ' The wall starts at its lowest point, measured from the level it stands on.
            Dim BaseOffset As Parameter = TheRevitParameters.GetParameterByEnum(NewWall, BuiltInParameter.WALL_BASE_OFFSET)
            If BaseOffset IsNot Nothing AndAlso Not BaseOffset.IsReadOnly Then BaseOffset.Set(Elevation - Level.ProjectElevation)
            AddRevitWall = NewWall
        Catch ex As Exception
            TheLogger.Log(REX.Common.REXLogger.Level.lvERROR, My.Resources.R2R_WarnCreateWall, ex)
        End Try
    End Function

    ''' <summary>
    ''' A horizontal floor on the storey level at or below the profile.
    ''' </summary>
    Public Function AddRevitFloor(ByVal CreationDocument As Autodesk.Revit.Creation.Document, ByVal Profile As CurveArray,
                                  ByVal Thickness As Double, ByVal ThicknessName As String) As Floor
        AddRevitFloor = Nothing
        If Profile Is Nothing OrElse Profile.Size < 2 Then Exit Function
        Dim FloorType As FloorType = GetFloorType4Thickness(Thickness, ThicknessName)
        If FloorType Is Nothing Then Exit Function
        Dim Level As Level = LevelAt(Profile.Item(0).GetEndPoint(0).Z)
        If Level Is Nothing Then Exit Function
        Try
            AddRevitFloor = Floor.Create(TheRevitDocument, New List(Of CurveLoop) From {CurveLoop.Create(CurveArray2IList(Profile))}, FloorType.Id, Level.Id)
        Catch ex As Exception
            TheLogger.Log(REX.Common.REXLogger.Level.lvERROR, My.Resources.R2R_WarnCreateFloor, ex)
        End Try
    End Function

    ''' <summary>
    ''' A sloped structural floor: Profile is flattened to its lowest point, and Arrow and Slope
    ''' (rise over run) give the slope. Without a level the storey under the profile is used.
    ''' </summary>
    Public Function AddRevitSlab(ByVal CreationDocument As Autodesk.Revit.Creation.Document, ByVal Profile As CurveArray,
                                 ByVal Thickness As Double, ByVal ThicknessName As String, ByVal Level As Level,
                                 ByVal Arrow As Line, ByVal Slope As Double) As Floor
        AddRevitSlab = Nothing
        If Profile Is Nothing OrElse Profile.Size < 3 Then Exit Function
        Dim FloorType As FloorType = GetFloorType4Thickness(Thickness, ThicknessName)
        If FloorType Is Nothing Then Exit Function
        If Level Is Nothing Then Level = LevelAt(Profile.Item(0).GetEndPoint(0).Z)
        If Level Is Nothing Then Exit Function
        Try
            AddRevitSlab = Floor.Create(TheRevitDocument, New List(Of CurveLoop) From {CurveLoop.Create(CurveArray2IList(Profile))}, FloorType.Id, Level.Id, True, Arrow, Slope)
        Catch ex As Exception
            TheLogger.Log(REX.Common.REXLogger.Level.lvERROR, My.Resources.R2R_WarnCreateFloor, ex)
        End Try
    End Function

    ''' <summary>
    ''' An isolated footing at vCoord: the footing type named like the node's support label, else
    ''' the first footing type of the project. Without any footing type, Nothing.
    ''' </summary>
    Public Function AddRevitFooting(ByVal CreationDocument As Autodesk.Revit.Creation.Document, ByVal RobotNode As RobotOM.RobotNode, ByVal vCoord() As Double) As FamilyInstance
        AddRevitFooting = Nothing
        Dim SymbolId As ElementId = Nothing
        If RobotNode.HasLabel(RobotOM.IRobotLabelType.I_LT_SUPPORT) Then GetFootingId(RobotNode.GetLabelName(RobotOM.IRobotLabelType.I_LT_SUPPORT), SymbolId)
        If SymbolId Is Nothing Then GetDefaultFootingId(SymbolId)
        Dim Symbol As FamilySymbol = TryCast(SafeGetElementById(SymbolId), FamilySymbol)
        If Symbol Is Nothing Then Exit Function
        Dim Point As New XYZ(vCoord(0), vCoord(1), vCoord(2))
        Dim Level As Level = LevelAt(Point.Z)
        If Level Is Nothing Then Exit Function
        Try
            Symbol.Activate()
            AddRevitFooting = CreationDocument.NewFamilyInstance(Point, Symbol, Level, StructuralType.Footing)
        Catch ex As Exception
            TheLogger.Log(REX.Common.REXLogger.Level.lvERROR, My.Resources.R2R_WarnRSElemCantCreate, ex)
        End Try
    End Function

    ''' <summary>
    ''' A point boundary condition at the end of an analytical member ending at vCoord, fixed in
    ''' the directions the node's support label fixes. Nothing when no member ends there.
    ''' </summary>
    Public Function AddRevitBoundaryCondition(ByVal CreationDocument As Autodesk.Revit.Creation.Document, ByVal RobotNode As RobotOM.RobotNode, ByVal vCoord() As Double) As Autodesk.Revit.DB.Structure.BoundaryConditions
        AddRevitBoundaryCondition = Nothing
        Dim Point As New XYZ(vCoord(0), vCoord(1), vCoord(2))
        Dim Reference As Reference = Nothing
        For Each Member As AnalyticalMember In New FilteredElementCollector(TheRevitDocument).OfClass(GetType(AnalyticalMember)).ToElements()
            Dim Curve As Curve = Member.GetCurve()
            If Curve.GetEndPoint(0).DistanceTo(Point) < ABS_EPS_FEET Then
                Reference = Member.GetReference(New AnalyticalModelSelector(Curve, AnalyticalCurveSelector.StartPoint))
            ElseIf Curve.GetEndPoint(1).DistanceTo(Point) < ABS_EPS_FEET Then
                Reference = Member.GetReference(New AnalyticalModelSelector(Curve, AnalyticalCurveSelector.EndPoint))
            End If
            If Reference IsNot Nothing Then Exit For
        Next
        If Reference Is Nothing Then Exit Function

        ' The analysis marks a blocked direction with a non-zero value; here 0 is fixed and 1 released.
        Dim Dofs() As Integer = {1, 1, 1, 1, 1, 1}
        Dim LabData As RobotOM.RobotNodeSupportData = Nothing
        If RobotNode.HasLabel(RobotOM.IRobotLabelType.I_LT_SUPPORT) Then LabData = RobotNode.GetLabel(RobotOM.IRobotLabelType.I_LT_SUPPORT).Data
        If LabData IsNot Nothing Then
            Dofs = {SupportRobot2RevitState(LabData.UX), SupportRobot2RevitState(LabData.UY), SupportRobot2RevitState(LabData.UZ),
                    SupportRobot2RevitState(LabData.RX), SupportRobot2RevitState(LabData.RY), SupportRobot2RevitState(LabData.RZ)}
        End If
        Try
            AddRevitBoundaryCondition = CreationDocument.NewPointBoundaryConditions(Reference,
                CType(Dofs(0), TranslationRotationValue), 0, CType(Dofs(1), TranslationRotationValue), 0,
                CType(Dofs(2), TranslationRotationValue), 0, CType(Dofs(3), TranslationRotationValue), 0,
                CType(Dofs(4), TranslationRotationValue), 0, CType(Dofs(5), TranslationRotationValue), 0)
        Catch ex As Exception
            TheLogger.Log(REX.Common.REXLogger.Level.lvERROR, My.Resources.R2R_WarnRSElemCantCreate, ex)
        End Try
    End Function

    ''' <summary>
    ''' The model's length tolerance, in feet, for points taken as the same.
    ''' </summary>
    Private Const ABS_EPS_FEET As Double = 0.001

    ''' <summary>
    ''' A column, beam or brace between the two points with the analysis bar's section. FamilySymbol,
    ''' when given, is used as the type. SectionId returns the category searched, which the
    ''' caller records with a section not found.
    ''' </summary>
    Public Function AddRevitElement(ByVal CreationDocument As Autodesk.Revit.Creation.Document, ByVal RobotBar As RobotOM.RobotBar, ByVal Number As Integer,
                                    ByVal Point1() As Double, ByVal Point2() As Double, ByVal SectionName As String,
                                    ByRef SectionId As Long, ByVal FamilySymbol As FamilySymbol) As FamilyInstance
        AddRevitElement = Nothing
        Dim P1 As New XYZ(Point1(0), Point1(1), Point1(2))
        Dim P2 As New XYZ(Point2(0), Point2(1), Point2(2))
        Dim BarType As StructuralType = GetBarStructuralType(RobotBar, P1, P2)
        SectionId = RevitCategories.CategoryIdStructuralFraming
        If BarType = StructuralType.Column Then
            SectionId = RevitCategories.CategoryIdStructuralColumns
            ' Model columns run upwards.
            If P1.Z > P2.Z Then
                Dim P As XYZ = P1
                P1 = P2
                P2 = P
            End If
        End If
        Dim Symbol As FamilySymbol = FamilySymbol
        If Symbol Is Nothing Then Symbol = FindSectionSymbol(SectionName, BarType, SectionId)
        If Symbol Is Nothing Then Exit Function
        Dim Level As Level = LevelAt(Math.Min(P1.Z, P2.Z))
        If Level Is Nothing Then Exit Function
        Try
            Symbol.Activate()
            AddRevitElement = CreationDocument.NewFamilyInstance(Line.CreateBound(P1, P2), Symbol, Level, BarType)
        Catch ex As Exception
            TheLogger.Log(REX.Common.REXLogger.Level.lvERROR, My.Resources.R2R_RMBarNumber & " " & Trim(Str(Number)) & ": " & My.Resources.R2R_WarnRSElemCantCreate, ex)
        End Try
    End Function

    ''' <summary>
    ''' Gives the instance the type matching the analysis bar's section label (its name, then its
    ''' aliases), in the category of the instance. False when no such type can be found or loaded.
    ''' </summary>
    Public Function ReplaceSection(ByVal RobotBar As RobotOM.RobotBar, ByVal Instance As FamilyInstance) As Boolean
        ReplaceSection = False
        If Not RobotBar.HasLabel(RobotOM.IRobotLabelType.I_LT_BAR_SECTION) Then Exit Function
        Dim sUtl As New clStringUtl
        Dim Label As RobotOM.RobotLabel = RobotBar.GetLabel(RobotOM.IRobotLabelType.I_LT_BAR_SECTION)
        Dim CategoryId As Long = RevitCategories.CategoryIdStructuralFraming
        If Instance.Category IsNot Nothing Then CategoryId = Instance.Category.Id.Value
        Dim Symbol As FamilySymbol = FindSectionSymbol(sUtl.NoSpaces(StripRMSectionLabelGeom(Label.Name)), Instance.StructuralType, CategoryId)
        If Symbol Is Nothing AndAlso RobotCOMVersion.RM_IsCOMWithSectionAlias() Then
            Dim Data As RobotOM.RobotBarSectionData = Label.Data
            If Data IsNot Nothing Then
                For i As Integer = 1 To Data.AliasCount
                    If Trim(Data.GetAlias(i)) <> "" Then Symbol = FindSectionSymbol(sUtl.NoSpaces(Data.GetAlias(i)), Instance.StructuralType, CategoryId)
                    If Symbol IsNot Nothing Then Exit For
                Next
            End If
        End If
        If Symbol Is Nothing Then Exit Function
        Try
            Symbol.Activate()
            Instance.Symbol = Symbol
            ReplaceSection = (Instance.Symbol.Id.Value = Symbol.Id.Value)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' A copy of BaseType named Name whose structural layers add up to Thickness, the thickest one
    ''' in the material matching the analysis material MaterialName. It joins the floor type
    ''' catalogue. Nothing without a base type or when the host refuses the copy.
    ''' </summary>
    Public Function CreateFloorType(ByVal Name As String, ByVal Thickness As Double, ByVal BaseType As FloorType, ByVal MaterialName As String) As FloorType
        CreateFloorType = Nothing
        If BaseType Is Nothing OrElse Trim(Name) = "" OrElse Thickness <= 0 Then Exit Function
        Try
            CreateFloorType = TryCast(BaseType.Duplicate(Name), FloorType)
            If CreateFloorType Is Nothing Then Exit Function
            SetStructuralThickness(CreateFloorType, Thickness, MaterialName)
            AddFloorType(CreateFloorType)
        Catch ex As Exception
            CreateFloorType = Nothing
        End Try
    End Function

    Public Function CreateWallType(ByVal Name As String, ByVal Thickness As Double, ByVal BaseType As WallType, ByVal MaterialName As String) As WallType
        CreateWallType = Nothing
        If BaseType Is Nothing OrElse Trim(Name) = "" OrElse Thickness <= 0 Then Exit Function
        Try
            CreateWallType = TryCast(BaseType.Duplicate(Name), WallType)
            If CreateWallType Is Nothing Then Exit Function
            SetStructuralThickness(CreateWallType, Thickness, MaterialName)
            AddWallType(CreateWallType)
        Catch ex As Exception
            CreateWallType = Nothing
        End Try
    End Function

    ''' <summary>
    ''' A grid along the two points, or Nothing when they coincide or the host refuses it.
    ''' </summary>
    Public Function SafeCreateNewGrid(ByVal CreationDocument As Autodesk.Revit.Creation.Document,
                                      ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double,
                                      ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double) As Grid
        SafeCreateNewGrid = Nothing
        Dim P1 As New XYZ(x1, y1, z1)
        Dim P2 As New XYZ(x2, y2, z2)
        If P1.DistanceTo(P2) < ABS_EPS_FEET Then Exit Function
        Try
            SafeCreateNewGrid = Grid.Create(TheRevitDocument, Line.CreateBound(P1, P2))
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' The thickest structural layer takes what the other structural layers leave of Thickness
    ''' (all of it if they exceed it) and the material matching the analysis material.
    ''' </summary>
    Private Sub SetStructuralThickness(ByVal TypeAttributes As HostObjAttributes, ByVal Thickness As Double, ByVal MaterialName As String)
        Dim Cs As CompoundStructure = TypeAttributes.GetCompoundStructure()
        If Cs Is Nothing Then Exit Sub
        Dim Layers As IList(Of CompoundStructureLayer) = Cs.GetLayers()
        Dim Main As Integer = -1
        Dim Others As Double = 0
        For i As Integer = 0 To Layers.Count - 1
            If IsLayerStructural(Layers(i)) Then
                If Main < 0 OrElse Layers(i).Width > Layers(Main).Width Then Main = i
            End If
        Next
        If Main < 0 Then Exit Sub
        For i As Integer = 0 To Layers.Count - 1
            If i <> Main AndAlso IsLayerStructural(Layers(i)) Then Others += Layers(i).Width
        Next
        Dim Width As Double = Thickness / meters_per_feet - Others
        If Width <= 0 Then Width = Thickness / meters_per_feet
        Cs.SetLayerWidth(Main, Width)
        If Trim(MaterialName) <> "" Then
            Dim Material As Material = Nothing
            CreateRevitMaterial(MaterialName, Material, True)
            If Material IsNot Nothing Then Cs.SetMaterialId(Main, Material.Id)
        End If
        TypeAttributes.SetCompoundStructure(Cs)
    End Sub

    ''' <summary>
    ''' The type named after the thickness, else a new one copied from the closest type, else the
    ''' closest type itself with a warning.
    ''' </summary>
    Private Function GetWallType4Thickness(ByVal Thickness As Double, ByVal ThicknessName As String) As WallType
        Dim Found As WallType = FindWallTypeByName(ThicknessName)
        If Found Is Nothing Then Found = CreateWallType(ThicknessName, Thickness, FindWallTypeByThickness(Thickness, True, True), RM_GetThicknessMater(ThicknessName))
        If Found Is Nothing Then
            Found = FindWallTypeByThickness(Thickness, True, False)
            If Found IsNot Nothing Then TheLog.AddWarning(My.Resources.R2R_WarnWallDefault & " " & Found.Name, -1)
        End If
        Return Found
    End Function

    Private Function GetFloorType4Thickness(ByVal Thickness As Double, ByVal ThicknessName As String) As FloorType
        Dim Found As FloorType = FindFloorTypeByName(ThicknessName)
        If Found Is Nothing Then Found = CreateFloorType(ThicknessName, Thickness, FindFloorTypeByThickness(Thickness, True, True), RM_GetThicknessMater(ThicknessName))
        If Found Is Nothing Then
            Found = FindFloorTypeByThickness(Thickness, True, False)
            If Found IsNot Nothing Then TheLog.AddWarning(My.Resources.R2R_WarnFloorDefault & " " & Found.Name, -1)
        End If
        Return Found
    End Function

    ''' <summary>
    ''' The storey level at or below the elevation (feet); with none below, a level is created
    ''' there.
    ''' </summary>
    Private Function LevelAt(ByVal Elevation As Double) As Level
        Dim Level As Level = Storeys.FindStorey4Point(New XYZ(0, 0, Elevation))
        If Level Is Nothing Then
            Storeys.StoreysAddToRevitLevels("", Elevation * meters_per_feet, TheRevitDocument.Create)
            Level = Storeys.FindStorey4Point(New XYZ(0, 0, Elevation))
        End If
        Return Level
    End Function

    ''' <summary>
    ''' The bar's member type label decides; without one, a near vertical bar is a column, a near
    ''' horizontal one a beam and any other a brace.
    ''' </summary>
    Private Function GetBarStructuralType(ByVal RobotBar As RobotOM.RobotBar, ByVal P1 As XYZ, ByVal P2 As XYZ) As StructuralType
        Dim BarType As StructuralType = StructuralType.NonStructural
        Dim Usage As StructuralInstanceUsage = StructuralInstanceUsage.Undefined
        Dim Analyze As AnalyzeAs = CType(-1, AnalyzeAs)
        If RobotBar.HasLabel(RobotOM.IRobotLabelType.I_LT_MEMBER_TYPE) Then
            RM_RDimLabelsGetRevitTypes(RobotBar.GetLabelName(RobotOM.IRobotLabelType.I_LT_MEMBER_TYPE), BarType, Usage, Analyze)
        End If
        If BarType = StructuralType.NonStructural Then
            Dim Length As Double = P1.DistanceTo(P2)
            If IsRobotBarColumn(RobotBar) Then
                BarType = StructuralType.Column
            ElseIf Math.Abs(P2.Z - P1.Z) <= 0.01 * Length Then
                BarType = StructuralType.Beam
            Else
                BarType = StructuralType.Brace
            End If
        End If
        Return BarType
    End Function

    ''' <summary>
    ''' The family type for an analysis section name in a category: remembered from an earlier bar, else
    ''' a loaded type, else one loaded from the family library or found through its catalogue.
    ''' </summary>
    Private Function FindSectionSymbol(ByVal SectionName As String, ByVal StructuralType As StructuralType, ByVal CategoryId As Long) As FamilySymbol
        Dim Key As New SecRMFullDesc(SectionName, RobotOM.IRobotLabelType.I_LT_BAR_SECTION, CInt(CategoryId))
        Dim Symbol As FamilySymbol = Nothing
        If mSecRM2RS.ContainsKey(Key) AndAlso mFamilySymbol2Representant.ContainsKey(mSecRM2RS(Key)) Then
            Symbol = TryCast(SafeGetElementById(mFamilySymbol2Representant(mSecRM2RS(Key))), FamilySymbol)
            If Symbol IsNot Nothing Then Return Symbol
        End If
        Dim Index As Integer = FindFirstFamilySymbol(SectionName, CategoryId)
        If Index >= 0 Then Symbol = TryCast(SafeGetElementById(vFamilySymbolId(Index)), FamilySymbol)
        If Symbol Is Nothing Then Symbol = LoadFamilySymbol(SectionName, CategoryId)
        If Symbol Is Nothing Then
            Dim Found As FamilySymbol = Nothing
            If GetFamilySymbolByTxtFileSearch(Found, StructuralType, SectionName, SectionName) Then Symbol = Found
        End If
        If Symbol IsNot Nothing AndAlso Symbol.Family IsNot Nothing Then
            Dim Desc As New SecRSFullDesc(Symbol.Name, Symbol.Family.Name)
            mSecRM2RS(Key) = Desc
            mFamilySymbol2Representant(Desc) = Symbol.Id
        End If
        Return Symbol
    End Function

End Module
