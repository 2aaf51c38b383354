' Saves Robot project settings, identifier lists, super elements and element labels as named Revit
' parameters, and reads them back into the running Robot session. The binding subs attach text,
' integer and number parameters to project information and to a few structural categories. The
' store subs then push Robot values through StoreRobotProjectInfoItem, which silently skips any
' name not bound on the element, so binding must come before storing. The retrieve subs pull
' values back through RetrieveRobotProjectInfoItem, often passing a Robot property ByRef so that
' VB's copy-back writes the stored value into Robot. The synchronize subs align units, regional
' settings and section databases with Revit and REX preferences.
Option Compare Text

''' <summary>
''' Option Compare Text makes every = and &lt;&gt; between strings in this module ignore letter
''' case. Stored material names, code names, unit names and section lists that differ from Robot's
''' values only in case therefore count as equal and are not reapplied. The module keeps no state of
''' its own. All data lives in the Revit elements passed in and in the objects reached through
''' Revit2Robot, Revit2RobotRSAOnly and RevitUtl.
''' </summary>
Module ProjectInfo

#Region "Shared declarations"

    ' Robot preferences parameters
    Const Pref_MeshParams_Flag As String = "RMPref.MeshParams.Flag"
    ''' <summary>
    ''' Each constant is the definition name of a Revit parameter. The binding subs create a
    ''' parameter under that name, and the store and retrieve subs find it by the same name through
    ''' GetParameterByDefinitionName. Changing a string therefore stops values saved under the old
    ''' name from being found in existing documents. The mesh names in this block are also written
    ''' on individual elements by StoreRobotObjectMeshOptions, not only on project information.
    ''' </summary>
    Const Pref_MeshAutoAdjust As String = "RMPref.MeshAutoAdjust"
    Const Pref_KinematicConstraints As String = "RMPref.KinematicConstraints"
    Const Pref_CalcModelCoherence As String = "RMPref.CalcModelCoherence"
    Const Pref_MeshParams_MeshType As String = "RMPref.MeshParams.MeshType"
    Const Pref_MeshParams_SurfaceParams_Coons_ForcingRatio As String = "RMPref.MeshParams.SurfaceParams.Coons.ForcingRatio"
    Const Pref_MeshParams_SurfaceParams_Coons_PanelDivisionType As String = "RMPref.MeshParams.SurfaceParams.Coons.PanelDivisionType"
    Const Pref_MeshParams_SurfaceParams_Delaunay_EmittersDefault As String = "RMPref.MeshParams.SurfaceParams.Delaunay.EmittersDefault"
    Const Pref_MeshParams_SurfaceParams_Delaunay_EmittersSmoothing As String = "RMPref.MeshParams.SurfaceParams.Delaunay.EmittersSmoothing"
    Const Pref_MeshParams_SurfaceParams_Delaunay_EmittersUser As String = "RMPref.MeshParams.SurfaceParams.Delaunay.EmittersUser"
    Const Pref_MeshParams_SurfaceParams_Delaunay_H0 As String = "RMPref.MeshParams.SurfaceParams.Delaunay.H0"
    Const Pref_MeshParams_SurfaceParams_Delaunay_H_max As String = "RMPref.MeshParams.SurfaceParams.Delaunay.H_max"
    Const Pref_MeshParams_SurfaceParams_Delaunay_Q As String = "RMPref.MeshParams.SurfaceParams.Delaunay.Q"
    Const Pref_MeshParams_SurfaceParams_Delaunay_Type As String = "RMPref.MeshParams.SurfaceParams.Delaunay.Type"
    Const Pref_MeshParams_SurfaceParams_Delaunay_RegularMesh As String = "RMPref.MeshParams.SurfaceParams.Delaunay.RegularMesh"
    Const Pref_MeshParams_SurfaceParams_FiniteElems_ConversionCoeff As String = "RMPref.MeshParams.SurfaceParams.FiniteElems.ConversionCoeff"
    Const Pref_MeshParams_SurfaceParams_FiniteElems_ForcingRatio As String = "RMPref.MeshParams.SurfaceParams.FiniteElems.ForcingRatio"
    Const Pref_MeshParams_SurfaceParams_FiniteElems_Type As String = "RMPref.MeshParams.SurfaceParams.FiniteElems.Type"
    Const Pref_MeshParams_SurfaceParams_Generation_Division1 As String = "RMPref.MeshParams.SurfaceParams.Generation.Division1"
    Const Pref_MeshParams_SurfaceParams_Generation_Division2 As String = "RMPref.MeshParams.SurfaceParams.Generation.Division2"
    Const Pref_MeshParams_SurfaceParams_Generation_ElementSize As String = "RMPref.MeshParams.SurfaceParams.Generation.ElementSize"
    Const Pref_MeshParams_SurfaceParams_Generation_Type As String = "RMPref.MeshParams.SurfaceParams.Generation.Type"
    Const Pref_MeshParams_SurfaceParams_Method_ForcingRatio As String = "RMPref.MeshParams.SurfaceParams.Method.ForcingRatio"
    Const Pref_MeshParams_SurfaceParams_Method_ImplementDegree As String = "RMPref.MeshParams.SurfaceParams.Method.ImplementDegree"
    Const Pref_MeshParams_SurfaceParams_Method_Method As String = "RMPref.MeshParams.SurfaceParams.Method.Method"

    ''' <summary>
    ''' Material entries hold text: the default material name Robot returns for each material type.
    ''' StoreRobotProjectInfo writes them, and RetrieveRobotProjectInfo hands them to
    ''' StoreDefaultMaterialSafe to reapply. The steel entry also serves as the marker
    ''' CanRetrieveRobotProjectInfo checks to decide whether any preferences were saved at all.
    ''' </summary>
    Const Pref_Materials_I_MT_ALL As String = "RMPref.Materials.I_MT_ALL"
    Const Pref_Materials_I_MT_ALUMINIUM As String = "RMPref.Materials.I_MT_ALUMINIUM"
    Const Pref_Materials_I_MT_CONCRETE As String = "RMPref.Materials.I_MT_CONCRETE"
    Const Pref_Materials_I_MT_OTHER As String = "RMPref.Materials.I_MT_OTHER"
    Const Pref_Materials_I_MT_STEEL As String = "RMPref.Materials.I_MT_STEEL"
    Const Pref_Materials_I_MT_TIMBER As String = "RMPref.Materials.I_MT_TIMBER"

    ''' <summary>
    ''' Design code entries, one per code type queried through GetActiveCode. Each holds the active
    ''' code name as text and is bound to project information only.
    ''' </summary>
    Const Pref_I_CT_STEEL_STRUCTURES As String = "RMPref.I_CT_STEEL_STRUCTURES"
    Const Pref_I_CT_STEEL_CONNECTIONS As String = "RMPref.I_CT_STEEL_CONNECTIONS"
    Const Pref_I_CT_TIMBER_STRUCTURES As String = "RMPref.I_CT_TIMBER_STRUCTURES"
    Const Pref_I_CT_RC_REAL_REINF As String = "RMPref.I_CT_RC_REAL_REINF"
    Const Pref_I_CT_RC_THEORETICAL_REINF As String = "RMPref.I_CT_RC_THEORETICAL_REINF"
    Const Pref_I_CT_FOUNDATIONS_DESIGN As String = "RMPref.I_CT_FOUNDATIONS_DESIGN"
    Const Pref_I_CT_SNOW_WIND_LOADS As String = "RMPref.I_CT_SNOW_WIND_LOADS"
    Const Pref_I_CT_SEISMIC_LOADS As String = "RMPref.I_CT_SEISMIC_LOADS"
    Const Pref_I_CT_MOVING_LOADS As String = "RMPref.I_CT_MOVING_LOADS"
    Const Pref_I_CT_CODE_COMBINATIONS As String = "RMPref.I_CT_CODE_COMBINATIONS"

    ''' <summary>
    ''' Holds the active section databases as one semicolon-separated string. GetRobotSectionsActive
    ''' builds it, and RetrieveRobotSectionsActiveItem splits it again.
    ''' </summary>
    Const Pref_SectionsActive As String = "RMPref.SectionsActive"

    ''' <summary>
    ''' Unit base names. BindRobotUnitsItem, StoreRobotUnitsItem and RetrieveRobotUnitsItem each
    ''' append the unit index in parentheses. Unit 3, for example, lives under RMPref.Units.Name(3),
    ''' RMPref.Units.Precision(3) and RMPref.Units.E(3).
    ''' </summary>
    Const Pref_Units_Name As String = "RMPref.Units.Name"
    Const Pref_Units_Precision As String = "RMPref.Units.Precision"
    Const Pref_Units_E As String = "RMPref.Units.E"

    ' Model generation parameters
    Const Calc_AutoFreezeResults As String = "RMCalc.AutoFreezeResults"
    ''' <summary>
    ''' The calculation entries map one to one onto properties of CalcEngine, its AnalysisParams and
    ''' its GenerationParams. Unlike the mesh entries above, they are bound only to project
    ''' information, so they cannot be stored per element.
    ''' </summary>
    Const Calc_AutoGenerateModel As String = "RMCalc.AutoGenerateModel"
    Const Calc_AnalysisParams_AutoBarMerging As String = "RMCalc.AnalysisParams.AutoBarMerging"
    Const Calc_AnalysisParams_AutoVerification As String = "RMCalc.AnalysisParams.AutoVerification"
    Const Calc_AnalysisParams_DSCAlgorithm As String = "RMCalc.AnalysisParams.DSCAlgorithm"
    Const Calc_AnalysisParams_EquationSolvingMethod As String = "RMCalc.AnalysisParams.EquationSolvingMethod"
    Const Calc_AnalysisParams_FictitiousRigidityCoeff As String = "RMCalc.AnalysisParams.FictitiousRigidityCoeff"
    Const Calc_AnalysisParams_IgnoreWarnings As String = "RMCalc.AnalysisParams.IgnoreWarnings"
    Const Calc_AnalysisParams_IterativeParams_AggregationLevelsCount As String = "RMCalc.AnalysisParams.IterativeParams.AggregationLevelsCount"
    Const Calc_AnalysisParams_IterativeParams_AnalyseDiagonale As String = "RMCalc.AnalysisParams.IterativeParams.AnalyseDiagonale"
    Const Calc_AnalysisParams_IterativeParams_CalcKMatrix As String = "RMCalc.AnalysisParams.IterativeParams.CalcKMatrix"
    Const Calc_AnalysisParams_IterativeParams_InternalIterationsCount As String = "RMCalc.AnalysisParams.IterativeParams.InternalIterationsCount"
    Const Calc_AnalysisParams_IterativeParams_MemoryUsage As String = "RMCalc.AnalysisParams.IterativeParams.MemoryUsage"
    Const Calc_AnalysisParams_IterativeParams_Method As String = "RMCalc.AnalysisParams.IterativeParams.Method"
    Const Calc_AnalysisParams_IterativeParams_Multilevel As String = "RMCalc.AnalysisParams.IterativeParams.Multilevel"
    Const Calc_AnalysisParams_IterativeParams_PrediconditionerType As String = "RMCalc.AnalysisParams.IterativeParams.PrediconditionerType"
    Const Calc_AnalysisParams_IterativeParams_Tolerance As String = "RMCalc.AnalysisParams.IterativeParams.Tolerance"
    Const Calc_AnalysisParams_ModalParticipationCoeff As String = "RMCalc.AnalysisParams.ModalParticipationCoeff"
    Const Calc_AnalysisParams_SparseMParams_Method As String = "RMCalc.AnalysisParams.SparseMParams.Method"
    Const Calc_GenerationParams_AssemblingCase As String = "RMCalc.GenerationParams.AssemblingCase"
    Const Calc_GenerationParams_GenerateNodes_BarsAndFiniteElems As String = "RMCalc.GenerationParams.GenerateNodes_BarsAndFiniteElems"
    Const Calc_GenerationParams_GenerateNodes_DiagonalBars As String = "RMCalc.GenerationParams.GenerateNodes_DiagonalBars"
    Const Calc_GenerationParams_GenerateNodes_VertHorizBars As String = "RMCalc.GenerationParams.GenerateNodes_VertHorizBars"
    Const Calc_GenerationParams_MaxElementLength As String = "RMCalc.GenerationParams.MaxElementLength"
    Const Calc_GenerationParams_NeglectedBars As String = "RMCalc.GenerationParams.NeglectedBars"
    Const Calc_GenerationParams_NeglectedGeoObjects As String = "RMCalc.GenerationParams.NeglectedGeoObjects"
    Const Calc_GenerationParams_ToleranceAutomatic As String = "RMCalc.GenerationParams.ToleranceAutomatic"
    Const Calc_GenerationParams_ToleranceValue As String = "RMCalc.GenerationParams.ToleranceValue"
    Const Calc_UseStatusWindow As String = "RMCalc.UseStatusWindow"

    ' Project information parameters
    Const Project_Name As String = "RMProject_Name"
    ''' <summary>
    ''' These RUID names are public so that other code can pass them as ParamName to
    ''' StoreRobotRUIDs, RetrieveRobotRUIDs and their element variants. Each holds the text an RUID
    ''' collection's Store method produces, kept on project information.
    ''' </summary>
    Public Const RM_RUID_Bars As String = "RM_RUID_Bars"
    Public Const RM_RUID_Objects As String = "RM_RUID_Objects"
    Public Const RM_RUID_LoadCases As String = "RM_RUID_LoadCases"
    Public Const RM_RUID_LoadCombinations As String = "RM_RUID_LoadCombinations"
    Public Const RM_RUID_Loads As String = "RM_RUID_Loads"
    Public Const RM_RUID_Openings As String = "RM_RUID_Openings"
    Public Const RM_RUID_CurtainWalls As String = "RM_RUID_CurtainWalls"
    ''' <summary>
    ''' The Update names receive a copy of the matching base entry through StoreRobotUpdateRUIDs.
    ''' The RetrieveRobotUpdate subs later load that copy back into the same collection objects the
    ''' base entries fill.
    ''' </summary>
    Public Const RM_RUID_UpdateLoadCases As String = "RM_RUID_UpdateLoadCases"
    Public Const RM_RUID_UpdateLoadCombinations As String = "RM_RUID_UpdateLoadCombinations"
    Public Const RM_RUID_UpdateLoads As String = "RM_RUID_UpdateLoads"
    Public Const RM_RUID_UpdateOpenings As String = "RM_RUID_UpdateOpenings"
    Public Const RM_RUID_UpdateCurtainWalls As String = "RM_RUID_UpdateCurtainWalls"
    Public Const LinkedFileName As String = "RMLinkedFileName"
    ''' <summary>
    ''' Holds the linked-document id list as plain text. StoreSessionIdList writes it and
    ''' RetrieveSessionIdList reads it, both on project information.
    ''' </summary>
    Public Const RM_R2R_LinkSessionIdList As String = "RM_R2R_LinkSessionIdList"
    Public Const RM_R2R_OriginOffset As String = "RM_R2R_OriginOffset"
    Public Const RM_Loads As String = "RM_Loads"
    Public Const RM_RSLoads As String = "RM_RSLoads"
    ''' <summary>
    ''' RM_SuperBars holds the serialized Robot super bars. RS_SuperBars is bound only by
    ''' SetRevitSuperElementsInProjectInfoInstanceBindings and is read only as a fallback, when the
    ''' Robot project parameter for Revit super bars is empty.
    ''' </summary>
    Public Const RM_SuperBars As String = "RM_SuperBars"
    Public Const RS_SuperBars As String = "RS_SuperBars"
    Public Const RM_Groups As String = "RM_Groups"

    ''' <summary>
    ''' Label texts are kept on the structural elements themselves, not on project information.
    ''' Object labels go on walls and floors, bar labels on structural columns and framing, and node
    ''' labels on structural foundations plus one more category, matching the sets built in
    ''' SetProjectInfoInstanceBindings.
    ''' </summary>
    Public Const RMObject_Labels As String = "RMObject_Labels"
    Public Const RMBar_Labels As String = "RMBar_Labels"
    Public Const RMNode_Labels As String = "RMNode_Labels"

#End Region

    ''' <summary>
    ''' Sets the RM parameters as project information instance bindings.
    ''' </summary>
    Public Sub SetProjectInfoInstanceBindings()
        ' Builds five category sets and binds every preference, calculation, identifier and label
        ' name with its storage kind. The kind chosen here decides which branch of
        ' StoreRobotProjectInfoItem and RetrieveRobotProjectInfoItem handles the name, and values
        ' are converted to that kind on store. StoreRobotProjectInfoItem writes nothing for a name
        ' that is not bound on the element, so this sub must run before any store.
        Dim Categories As Autodesk.Revit.DB.CategorySet
        Dim Preferences_Materials_Categories As Autodesk.Revit.DB.CategorySet
        Dim ModelGen_Categories As Autodesk.Revit.DB.CategorySet
        Dim Analytical_Categories As Autodesk.Revit.DB.CategorySet
        Dim Structural_Categories As Autodesk.Revit.DB.CategorySet
        Dim AuxCategoryIds(3) As Long

        ' Create the set of categories to bind the parameters to (OST_ProjectInformation: -2003101)
        Categories = RevitUtl.TheRevitApplication.Create.NewCategorySet
        ' This first set holds only project information. It receives materials, codes, sections,
        ' units, calculation settings, the project name and all identifier lists.
        Revit2Robot.TheRevitParameters.CreateCategorySet4IdValues(CategoryIdProjectInformation, Categories)

        ' Create the set of categories to bind the parameters to: project information, walls and floors
        Preferences_Materials_Categories = RevitUtl.TheRevitApplication.Create.NewCategorySet
        ' Mesh preferences are bound to project information, walls and floors. The same names
        ' written per object by StoreRobotObjectMeshOptions therefore exist on wall and floor
        ' elements. The array was declared with four slots; three are filled and 3 is passed as
        ' the id count.
        AuxCategoryIds(0) = CategoryIdProjectInformation        ' OST_ProjectInformation
        AuxCategoryIds(1) = CategoryIdWalls        ' OST_Walls
        AuxCategoryIds(2) = CategoryIdFloors        ' OST_Floors
        Revit2Robot.TheRevitParameters.CreateCategorySet4IdValues(AuxCategoryIds, 3, Preferences_Materials_Categories)

        ' Create the set of categories to bind the parameters to: walls and floors
        ModelGen_Categories = RevitUtl.TheRevitApplication.Create.NewCategorySet
        ' ReDim without Preserve discards the earlier ids and leaves three zeroed slots. Only two
        ' are filled, and 2 is passed as the id count. The two ReDims below repeat this pattern
        ' for the label categories.
        ReDim AuxCategoryIds(2)
        AuxCategoryIds(0) = CategoryIdWalls        ' OST_Walls
        AuxCategoryIds(1) = CategoryIdFloors        ' OST_Floors
        Revit2Robot.TheRevitParameters.CreateCategorySet4IdValues(AuxCategoryIds, 2, ModelGen_Categories)

        ' Create the set of categories to bind the bar labels to
        Analytical_Categories = RevitUtl.TheRevitApplication.Create.NewCategorySet
        ' Bar labels are bound to structural columns and structural framing only.
        ReDim AuxCategoryIds(2)
        AuxCategoryIds(0) = CategoryIdStructuralColumns
        AuxCategoryIds(1) = CategoryIdStructuralFraming
        Revit2Robot.TheRevitParameters.CreateCategorySet4IdValues(AuxCategoryIds, 2, Analytical_Categories)

        ' Create the set of categories to bind the node labels to
        Structural_Categories = RevitUtl.TheRevitApplication.Create.NewCategorySet
        ' Node labels are bound to structural foundations and to a second category, given directly
        ' as a numeric id rather than through a named constant.
        ReDim AuxCategoryIds(2)
        AuxCategoryIds(0) = CategoryIdStructuralFoundations
        AuxCategoryIds(1) = -2005301
        Revit2Robot.TheRevitParameters.CreateCategorySet4IdValues(AuxCategoryIds, 2, Structural_Categories)

        ' Robot preferences parameters
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_Flag, Revit2Robot.ParTypeInteger)
        ' Mesh preferences go to the three-category set. H0, H_max, Q, ConversionCoeff and
        ' ElementSize are numbers and the rest are integers, which is the form
        ' StoreRobotProjectInfoItem converts each Robot value into.
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshAutoAdjust, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_KinematicConstraints, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_CalcModelCoherence, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_MeshType, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_SurfaceParams_Coons_ForcingRatio, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_SurfaceParams_Coons_PanelDivisionType, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_SurfaceParams_Delaunay_EmittersDefault, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_SurfaceParams_Delaunay_EmittersSmoothing, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_SurfaceParams_Delaunay_EmittersUser, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_SurfaceParams_Delaunay_H0, Revit2Robot.ParTypeNumber)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_SurfaceParams_Delaunay_H_max, Revit2Robot.ParTypeNumber)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_SurfaceParams_Delaunay_Q, Revit2Robot.ParTypeNumber)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_SurfaceParams_Delaunay_Type, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_SurfaceParams_Delaunay_RegularMesh, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_SurfaceParams_FiniteElems_ConversionCoeff, Revit2Robot.ParTypeNumber)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_SurfaceParams_FiniteElems_ForcingRatio, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_SurfaceParams_FiniteElems_Type, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_SurfaceParams_Generation_Division1, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_SurfaceParams_Generation_Division2, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_SurfaceParams_Generation_ElementSize, Revit2Robot.ParTypeNumber)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_SurfaceParams_Generation_Type, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_SurfaceParams_Method_ForcingRatio, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_SurfaceParams_Method_ImplementDegree, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Preferences_Materials_Categories, Pref_MeshParams_SurfaceParams_Method_Method, Revit2Robot.ParTypeInteger)

        ' From here on every binding targets project information only. Material and code entries
        ' are text because they hold names returned by Robot.
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Pref_Materials_I_MT_ALL, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Pref_Materials_I_MT_ALUMINIUM, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Pref_Materials_I_MT_CONCRETE, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Pref_Materials_I_MT_OTHER, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Pref_Materials_I_MT_STEEL, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Pref_Materials_I_MT_TIMBER, Revit2Robot.ParTypeText)

        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Pref_I_CT_STEEL_STRUCTURES, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Pref_I_CT_STEEL_CONNECTIONS, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Pref_I_CT_TIMBER_STRUCTURES, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Pref_I_CT_RC_REAL_REINF, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Pref_I_CT_RC_THEORETICAL_REINF, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Pref_I_CT_FOUNDATIONS_DESIGN, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Pref_I_CT_SNOW_WIND_LOADS, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Pref_I_CT_SEISMIC_LOADS, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Pref_I_CT_MOVING_LOADS, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Pref_I_CT_CODE_COMBINATIONS, Revit2Robot.ParTypeText)

        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Pref_SectionsActive, Revit2Robot.ParTypeText)

        ' Units 1 through 17 are bound one at a time. StoreRobotProjectInfo and
        ' RetrieveRobotProjectInfo walk the same 17 indices, so adding or removing a unit means
        ' changing all three lists together.
        BindRobotUnitsItem(Categories, 1)
        BindRobotUnitsItem(Categories, 2)
        BindRobotUnitsItem(Categories, 3)
        BindRobotUnitsItem(Categories, 4)
        BindRobotUnitsItem(Categories, 5)
        BindRobotUnitsItem(Categories, 6)
        BindRobotUnitsItem(Categories, 7)
        BindRobotUnitsItem(Categories, 8)
        BindRobotUnitsItem(Categories, 9)
        BindRobotUnitsItem(Categories, 10)
        BindRobotUnitsItem(Categories, 11)
        BindRobotUnitsItem(Categories, 12)
        BindRobotUnitsItem(Categories, 13)
        BindRobotUnitsItem(Categories, 14)
        BindRobotUnitsItem(Categories, 15)
        BindRobotUnitsItem(Categories, 16)
        BindRobotUnitsItem(Categories, 17)

        ' Model generation parameters (in project information)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_AutoFreezeResults, Revit2Robot.ParTypeInteger)
        ' Calculation settings are mostly integers. FictitiousRigidityCoeff, Tolerance,
        ' MaxElementLength and ToleranceValue are numbers, and NeglectedBars and
        ' NeglectedGeoObjects are text.
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_AutoGenerateModel, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_AnalysisParams_AutoBarMerging, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_AnalysisParams_AutoVerification, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_AnalysisParams_DSCAlgorithm, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_AnalysisParams_EquationSolvingMethod, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_AnalysisParams_FictitiousRigidityCoeff, Revit2Robot.ParTypeNumber)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_AnalysisParams_IgnoreWarnings, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_AnalysisParams_IterativeParams_AggregationLevelsCount, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_AnalysisParams_IterativeParams_AnalyseDiagonale, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_AnalysisParams_IterativeParams_CalcKMatrix, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_AnalysisParams_IterativeParams_InternalIterationsCount, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_AnalysisParams_IterativeParams_MemoryUsage, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_AnalysisParams_IterativeParams_Method, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_AnalysisParams_IterativeParams_Multilevel, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_AnalysisParams_IterativeParams_PrediconditionerType, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_AnalysisParams_IterativeParams_Tolerance, Revit2Robot.ParTypeNumber)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_AnalysisParams_ModalParticipationCoeff, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_AnalysisParams_SparseMParams_Method, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_GenerationParams_AssemblingCase, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_GenerationParams_GenerateNodes_BarsAndFiniteElems, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_GenerationParams_GenerateNodes_DiagonalBars, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_GenerationParams_GenerateNodes_VertHorizBars, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_GenerationParams_MaxElementLength, Revit2Robot.ParTypeNumber)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_GenerationParams_NeglectedBars, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_GenerationParams_NeglectedGeoObjects, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_GenerationParams_ToleranceAutomatic, Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_GenerationParams_ToleranceValue, Revit2Robot.ParTypeNumber)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Calc_UseStatusWindow, Revit2Robot.ParTypeInteger)

        ' Project information parameters
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Project_Name, Revit2Robot.ParTypeText)
        ' The project name, linked-file entries and all RUID, loads, super bars and group entries
        ' are text. The RUID entries hold serialized collections whose format belongs to the
        ' collections' own Store and Retrieve methods.
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, LinkedFileName, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, RM_R2R_LinkSessionIdList, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, RM_R2R_OriginOffset, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, RM_RUID_Bars, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, RM_RUID_Objects, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, RM_RUID_LoadCases, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, RM_RUID_LoadCombinations, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, RM_RUID_Loads, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, RM_RUID_Openings, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, RM_RUID_CurtainWalls, Revit2Robot.ParTypeText)
        ' Update RUID parameters
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, RM_RUID_UpdateLoadCases, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, RM_RUID_UpdateLoadCombinations, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, RM_RUID_UpdateLoads, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, RM_RUID_UpdateOpenings, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, RM_RUID_UpdateCurtainWalls, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, RM_RSLoads, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, RM_SuperBars, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, RM_Groups, Revit2Robot.ParTypeText)
        ' Object, Bar and Node labels
        Revit2Robot.TheRevitParameters.SetInstanceBinding(ModelGen_Categories, RMObject_Labels, Revit2Robot.ParTypeText)
        ' Each label name uses its own category set, so the parameter exists only on those
        ' categories. A label store aimed at an element of another category finds no parameter and
        ' ends at the early Exit Sub of StoreRobotProjectInfoItem.
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Analytical_Categories, RMBar_Labels, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Structural_Categories, RMNode_Labels, Revit2Robot.ParTypeText)
    End Sub

    ''' <summary>
    ''' Sets the common options RM parameters as project information instance bindings.
    ''' </summary>
    Public Sub SetCommonOptionsInProjectInfoInstanceBindings()
        ' Binds the common option names, written as literals rather than constants, to project
        ' information. UOptSilentModeFileName is text and the other six are integers.
        Dim Categories As Autodesk.Revit.DB.CategorySet

        ' Only if RM parameters are used ...
        If clOptions.UseRevitParams Then

            ' Create the set of categories to bind the parameters to (OST_ProjectInformation: -2003101)
            Categories = RevitUtl.TheRevitApplication.Create.NewCategorySet
            Revit2Robot.TheRevitParameters.CreateCategorySet4IdValues(CategoryIdProjectInformation, Categories)

            ' Common options
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "UOptReinforcement", Revit2Robot.ParTypeInteger)
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "UOptConnections", Revit2Robot.ParTypeInteger)
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "UOptTransferSubject", Revit2Robot.ParTypeInteger)
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "UOptIsFileMode", Revit2Robot.ParTypeInteger)
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "UOptTransferDirSend", Revit2Robot.ParTypeInteger)
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "UOptSilentMode", Revit2Robot.ParTypeInteger)
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "UOptSilentModeFileName", Revit2Robot.ParTypeText)
        End If
    End Sub

    ''' <summary>
    ''' Sets the send options RM parameters as project information instance bindings.
    ''' </summary>
    Public Sub SetSendOptionsInProjectInfoInstanceBindings()
        ' Binds the send option names to project information under the same UseRevitParams
        ' condition. SOptRevitBuild, SOptRevitName and SOptRevitNumber are text; the remaining
        ' eight are integers.
        Dim Categories As Autodesk.Revit.DB.CategorySet

        ' Only if RM parameters are used ...
        If clOptions.UseRevitParams Then

            ' Create the set of categories to bind the parameters to (OST_ProjectInformation: -2003101)
            Categories = RevitUtl.TheRevitApplication.Create.NewCategorySet
            Revit2Robot.TheRevitParameters.CreateCategorySet4IdValues(CategoryIdProjectInformation, Categories)

            ' Send options
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "SOptRevitBuild", Revit2Robot.ParTypeText)
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "SOptRevitName", Revit2Robot.ParTypeText)
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "SOptRevitNumber", Revit2Robot.ParTypeText)
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "SOptCorrection", Revit2Robot.ParTypeInteger)
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "SOptSelection", Revit2Robot.ParTypeInteger)
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "SOptMaterials", Revit2Robot.ParTypeInteger)
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "SOptReleases", Revit2Robot.ParTypeInteger)
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "SOptOffsets", Revit2Robot.ParTypeInteger)
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "SOptViews", Revit2Robot.ParTypeInteger)
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "SOptDeadLoadCase", Revit2Robot.ParTypeInteger)
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "SOptCurtainWalls", Revit2Robot.ParTypeInteger)
        End If
    End Sub

    ''' <summary>
    ''' Sets the update options RM parameters as project information instance bindings.
    ''' </summary>
    Public Sub SetUpdateOptionsInProjectInfoInstanceBindings()
        ' Binds the four update option names to project information when Revit parameters are in
        ' use. UOptSelection here is a separate name from SOptSelection in the send set, so send
        ' and update selections are stored apart.
        Dim Categories As Autodesk.Revit.DB.CategorySet

        ' Only if RM parameters are used ...
        If clOptions.UseRevitParams Then

            ' Create the set of categories to bind the parameters to (OST_ProjectInformation: -2003101)
            Categories = RevitUtl.TheRevitApplication.Create.NewCategorySet
            Revit2Robot.TheRevitParameters.CreateCategorySet4IdValues(CategoryIdProjectInformation, Categories)

            ' Update options
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "UOptSelection", Revit2Robot.ParTypeInteger)
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "UOptShowModified", Revit2Robot.ParTypeInteger)
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "UOptReactions", Revit2Robot.ParTypeInteger)
            Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, "UOptTheoreticalReinforcement", Revit2Robot.ParTypeInteger)
        End If

        ' Update options
        Dim Options As New clOptions
        Options.SetParam("UOptShowModified", True)
    End Sub

    ''' <summary>
    ''' Sets RUIDs as project information instance bindings.
    ''' </summary>
    Public Sub SetRUIDsInProjectInfoInstanceBindings()
        ' Binds only the twelve names in these two groups: seven base RUID entries and five update
        ' entries. SetProjectInfoInstanceBindings binds the same names together with everything
        ' else.
        Dim ProjectInfo_Categories As Autodesk.Revit.DB.CategorySet

        ' Create the set of categories to bind the parameters to (OST_ProjectInformation: -2003101)
        ProjectInfo_Categories = RevitUtl.TheRevitApplication.Create.NewCategorySet
        Revit2Robot.TheRevitParameters.CreateCategorySet4IdValues(CategoryIdProjectInformation, ProjectInfo_Categories)

        ' RUID parameters
        Revit2Robot.TheRevitParameters.SetInstanceBinding(ProjectInfo_Categories, RM_RUID_Bars, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(ProjectInfo_Categories, RM_RUID_Objects, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(ProjectInfo_Categories, RM_RUID_LoadCases, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(ProjectInfo_Categories, RM_RUID_LoadCombinations, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(ProjectInfo_Categories, RM_RUID_Loads, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(ProjectInfo_Categories, RM_RUID_Openings, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(ProjectInfo_Categories, RM_RUID_CurtainWalls, Revit2Robot.ParTypeText)
        ' Update RUID parameters
        Revit2Robot.TheRevitParameters.SetInstanceBinding(ProjectInfo_Categories, RM_RUID_UpdateLoadCases, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(ProjectInfo_Categories, RM_RUID_UpdateLoadCombinations, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(ProjectInfo_Categories, RM_RUID_UpdateLoads, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(ProjectInfo_Categories, RM_RUID_UpdateOpenings, Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(ProjectInfo_Categories, RM_RUID_UpdateCurtainWalls, Revit2Robot.ParTypeText)
    End Sub

    ''' <summary>
    ''' Sets Revit super elements as project information instance bindings.
    ''' </summary>
    Public Sub SetRevitSuperElementsInProjectInfoInstanceBindings()
        ' Binds the single RS_SuperBars text entry, which the full binding sub does not include.
        ' RetrieveRevitSuperElements reads this entry only when the Robot project parameter is
        ' empty.
        Dim ProjectInfo_Categories As Autodesk.Revit.DB.CategorySet

        ' Create the set of categories to bind the parameters to (OST_ProjectInformation: -2003101)
        ProjectInfo_Categories = RevitUtl.TheRevitApplication.Create.NewCategorySet
        Revit2Robot.TheRevitParameters.CreateCategorySet4IdValues(CategoryIdProjectInformation, ProjectInfo_Categories)

        ' Super elements parameter
        Revit2Robot.TheRevitParameters.SetInstanceBinding(ProjectInfo_Categories, RS_SuperBars, Revit2Robot.ParTypeText)
    End Sub

    ''' <summary>
    ''' Stores the current RM project information in the given element.
    ''' </summary>
    ''' <param name="ProjectInfoElement">the element where to store</param>
    Public Sub StoreRobotProjectInfo(ByVal ProjectInfoElement As Autodesk.Revit.DB.Element)
        ' Copies Robot's preferences, calculation settings and project name into parameters of the
        ' given element. Each value passes through StoreRobotProjectInfoItem, which converts it to
        ' the parameter's storage kind and writes only when the value differs and the parameter is
        ' writable. Calling it again with unchanged Robot settings therefore modifies nothing.
        Dim Preferences As RobotOM.RobotProjectPreferences
        Dim Pref As RobotOM.IRobotProjectPreferences
        Dim CalcEngine As RobotOM.IRobotCalcEngine
        Dim MeshParams As RobotOM.IRobotMeshParams
        Dim CodeName As String

        ' Check if the parameters are used ...
        If ProjectInfoElement Is Nothing Then Exit Sub
        ' Both guards return silently, leaving the element untouched when there is no element or
        ' no Robot application.
        If Revit2RobotRSAOnly.TheRobotApplication Is Nothing Then Exit Sub

        ' Initializes the Robot's objects
        Preferences = Revit2Robot.TheRobotProjectPreferences
        ' Pref is the same preferences object seen through its interface type. Both names are used
        ' below for that one object.
        Pref = Preferences
        CalcEngine = Revit2RobotRSAOnly.TheRobotApplication.Project.CalcEngine

        ' Robot preferences parameters
        StoreRobotProjectInfoItem(Pref_MeshAutoAdjust, Pref.MeshAutoAdjust, ProjectInfoElement)
        StoreRobotProjectInfoItem(Pref_CalcModelCoherence, Pref.CalcModelCoherence, ProjectInfoElement)
        StoreRobotProjectInfoItem(Pref_KinematicConstraints, Pref.KinematicConstraints, ProjectInfoElement)
        ' The whole mesh block is skipped when the preferences carry no mesh parameters, leaving
        ' any mesh values already in the element as they were.
        If Pref.MeshParams IsNot Nothing Then
            MeshParams = Pref.MeshParams
            StoreRobotProjectInfoItem(Pref_MeshParams_Flag, MeshParams.Flag, ProjectInfoElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_MeshType, MeshParams.MeshType, ProjectInfoElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Coons_ForcingRatio, MeshParams.SurfaceParams.Coons.ForcingRatio, ProjectInfoElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Coons_PanelDivisionType, MeshParams.SurfaceParams.Coons.PanelDivisionType, ProjectInfoElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_EmittersDefault, MeshParams.SurfaceParams.Delaunay.EmittersDefault, ProjectInfoElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_EmittersSmoothing, MeshParams.SurfaceParams.Delaunay.EmittersSmoothing, ProjectInfoElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_EmittersUser, MeshParams.SurfaceParams.Delaunay.EmittersUser, ProjectInfoElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_H0, MeshParams.SurfaceParams.Delaunay.H0, ProjectInfoElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_H_max, MeshParams.SurfaceParams.Delaunay.H_max, ProjectInfoElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_Q, MeshParams.SurfaceParams.Delaunay.Q, ProjectInfoElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_Type, MeshParams.SurfaceParams.Delaunay.Type, ProjectInfoElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_RegularMesh, MeshParams.SurfaceParams.Delaunay.RegularMesh, ProjectInfoElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_FiniteElems_ConversionCoeff, MeshParams.SurfaceParams.FiniteElems.ConversionCoeff, ProjectInfoElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_FiniteElems_ForcingRatio, MeshParams.SurfaceParams.FiniteElems.ForcingRatio, ProjectInfoElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_FiniteElems_Type, MeshParams.SurfaceParams.FiniteElems.Type, ProjectInfoElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Generation_Division1, MeshParams.SurfaceParams.Generation.Division1, ProjectInfoElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Generation_Division2, MeshParams.SurfaceParams.Generation.Division2, ProjectInfoElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Generation_ElementSize, MeshParams.SurfaceParams.Generation.ElementSize, ProjectInfoElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Generation_Type, MeshParams.SurfaceParams.Generation.Type, ProjectInfoElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Method_ForcingRatio, MeshParams.SurfaceParams.Method.ForcingRatio, ProjectInfoElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Method_ImplementDegree, MeshParams.SurfaceParams.Method.ImplementDegree, ProjectInfoElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Method_Method, MeshParams.SurfaceParams.Method.Method, ProjectInfoElement)
        End If

        ' GetDefault returns the default material name for each material type, stored as text. The
        ' steel entry written here is what CanRetrieveRobotProjectInfo later tests to decide
        ' whether anything can be retrieved.
        CodeName = Preferences.Materials.GetDefault(RobotOM.IRobotMaterialType.I_MT_ALL)
        StoreRobotProjectInfoItem(Pref_Materials_I_MT_ALL, CodeName, ProjectInfoElement)
        CodeName = Preferences.Materials.GetDefault(RobotOM.IRobotMaterialType.I_MT_ALUMINIUM)
        StoreRobotProjectInfoItem(Pref_Materials_I_MT_ALUMINIUM, CodeName, ProjectInfoElement)
        CodeName = Preferences.Materials.GetDefault(RobotOM.IRobotMaterialType.I_MT_CONCRETE)
        StoreRobotProjectInfoItem(Pref_Materials_I_MT_CONCRETE, CodeName, ProjectInfoElement)
        CodeName = Preferences.Materials.GetDefault(RobotOM.IRobotMaterialType.I_MT_OTHER)
        StoreRobotProjectInfoItem(Pref_Materials_I_MT_OTHER, CodeName, ProjectInfoElement)
        CodeName = Preferences.Materials.GetDefault(RobotOM.IRobotMaterialType.I_MT_STEEL)
        StoreRobotProjectInfoItem(Pref_Materials_I_MT_STEEL, CodeName, ProjectInfoElement)
        CodeName = Preferences.Materials.GetDefault(RobotOM.IRobotMaterialType.I_MT_TIMBER)
        StoreRobotProjectInfoItem(Pref_Materials_I_MT_TIMBER, CodeName, ProjectInfoElement)

        ' Active design code names, one per code type, stored as text. RetrieveRobotProjectInfo
        ' reapplies them only when they are non-blank and differ from the active code.
        CodeName = Preferences.GetActiveCode(RobotOM.IRobotCodeType.I_CT_STEEL_STRUCTURES)
        StoreRobotProjectInfoItem(Pref_I_CT_STEEL_STRUCTURES, CodeName, ProjectInfoElement)
        CodeName = Preferences.GetActiveCode(RobotOM.IRobotCodeType.I_CT_STEEL_CONNECTIONS)
        StoreRobotProjectInfoItem(Pref_I_CT_STEEL_CONNECTIONS, CodeName, ProjectInfoElement)
        CodeName = Preferences.GetActiveCode(RobotOM.IRobotCodeType.I_CT_TIMBER_STRUCTURES)
        StoreRobotProjectInfoItem(Pref_I_CT_TIMBER_STRUCTURES, CodeName, ProjectInfoElement)
        CodeName = Preferences.GetActiveCode(RobotOM.IRobotCodeType.I_CT_RC_REAL_REINF)
        StoreRobotProjectInfoItem(Pref_I_CT_RC_REAL_REINF, CodeName, ProjectInfoElement)
        CodeName = Preferences.GetActiveCode(RobotOM.IRobotCodeType.I_CT_RC_THEORETICAL_REINF)
        StoreRobotProjectInfoItem(Pref_I_CT_RC_THEORETICAL_REINF, CodeName, ProjectInfoElement)
        CodeName = Preferences.GetActiveCode(RobotOM.IRobotCodeType.I_CT_FOUNDATIONS_DESIGN)
        StoreRobotProjectInfoItem(Pref_I_CT_FOUNDATIONS_DESIGN, CodeName, ProjectInfoElement)
        CodeName = Preferences.GetActiveCode(RobotOM.IRobotCodeType.I_CT_SNOW_WIND_LOADS)
        StoreRobotProjectInfoItem(Pref_I_CT_SNOW_WIND_LOADS, CodeName, ProjectInfoElement)
        CodeName = Preferences.GetActiveCode(RobotOM.IRobotCodeType.I_CT_SEISMIC_LOADS)
        StoreRobotProjectInfoItem(Pref_I_CT_SEISMIC_LOADS, CodeName, ProjectInfoElement)
        CodeName = Preferences.GetActiveCode(RobotOM.IRobotCodeType.I_CT_MOVING_LOADS)
        StoreRobotProjectInfoItem(Pref_I_CT_MOVING_LOADS, CodeName, ProjectInfoElement)
        CodeName = Preferences.GetActiveCode(RobotOM.IRobotCodeType.I_CT_CODE_COMBINATIONS)
        StoreRobotProjectInfoItem(Pref_I_CT_CODE_COMBINATIONS, CodeName, ProjectInfoElement)

        ' Stores the robot sections active
        StoreRobotSectionsActiveItem(ProjectInfoElement)

        ' Units 1 to 17, each stored as name, precision and E under its indexed parameter names.
        StoreRobotUnitsItem(1, ProjectInfoElement)
        StoreRobotUnitsItem(2, ProjectInfoElement)
        StoreRobotUnitsItem(3, ProjectInfoElement)
        StoreRobotUnitsItem(4, ProjectInfoElement)
        StoreRobotUnitsItem(5, ProjectInfoElement)
        StoreRobotUnitsItem(6, ProjectInfoElement)
        StoreRobotUnitsItem(7, ProjectInfoElement)
        StoreRobotUnitsItem(8, ProjectInfoElement)
        StoreRobotUnitsItem(9, ProjectInfoElement)
        StoreRobotUnitsItem(10, ProjectInfoElement)
        StoreRobotUnitsItem(11, ProjectInfoElement)
        StoreRobotUnitsItem(12, ProjectInfoElement)
        StoreRobotUnitsItem(13, ProjectInfoElement)
        StoreRobotUnitsItem(14, ProjectInfoElement)
        StoreRobotUnitsItem(15, ProjectInfoElement)
        StoreRobotUnitsItem(16, ProjectInfoElement)
        StoreRobotUnitsItem(17, ProjectInfoElement)

        ' Model generation parameters
        StoreRobotProjectInfoItem(Calc_AutoFreezeResults, CalcEngine.AutoFreezeResults, ProjectInfoElement)
        ' Calculation engine values are passed as they are. StoreRobotProjectInfoItem converts
        ' each one to the integer, number or text kind the parameter was bound with, following
        ' VB's implicit conversion rules.
        StoreRobotProjectInfoItem(Calc_AutoGenerateModel, CalcEngine.AutoGenerateModel, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_AnalysisParams_AutoBarMerging, CalcEngine.AnalysisParams.AutoBarMerging, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_AnalysisParams_AutoVerification, CalcEngine.AnalysisParams.AutoVerification, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_AnalysisParams_DSCAlgorithm, CalcEngine.AnalysisParams.DSCAlgorithm, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_AnalysisParams_EquationSolvingMethod, CalcEngine.AnalysisParams.EquationSolvingMethod, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_AnalysisParams_FictitiousRigidityCoeff, CalcEngine.AnalysisParams.FictitiousRigidityCoeff, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_AnalysisParams_IgnoreWarnings, CalcEngine.AnalysisParams.IgnoreWarnings, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_AnalysisParams_IterativeParams_AggregationLevelsCount, CalcEngine.AnalysisParams.IterativeParams.AggregationLevelsCount, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_AnalysisParams_IterativeParams_AnalyseDiagonale, CalcEngine.AnalysisParams.IterativeParams.AnalyseDiagonale, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_AnalysisParams_IterativeParams_CalcKMatrix, CalcEngine.AnalysisParams.IterativeParams.CalcKMatrix, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_AnalysisParams_IterativeParams_InternalIterationsCount, CalcEngine.AnalysisParams.IterativeParams.InternalIterationsCount, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_AnalysisParams_IterativeParams_MemoryUsage, CalcEngine.AnalysisParams.IterativeParams.MemoryUsage, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_AnalysisParams_IterativeParams_Method, CalcEngine.AnalysisParams.IterativeParams.Method, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_AnalysisParams_IterativeParams_Multilevel, CalcEngine.AnalysisParams.IterativeParams.Multilevel, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_AnalysisParams_IterativeParams_PrediconditionerType, CalcEngine.AnalysisParams.IterativeParams.PrediconditionerType, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_AnalysisParams_IterativeParams_Tolerance, CalcEngine.AnalysisParams.IterativeParams.Tolerance, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_AnalysisParams_ModalParticipationCoeff, CalcEngine.AnalysisParams.ModalParticipationCoeff, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_AnalysisParams_SparseMParams_Method, CalcEngine.AnalysisParams.SparseMParams.Method, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_GenerationParams_AssemblingCase, CalcEngine.GenerationParams.AssemblingCase, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_GenerationParams_GenerateNodes_BarsAndFiniteElems, CalcEngine.GenerationParams.GenerateNodes_BarsAndFiniteElems, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_GenerationParams_GenerateNodes_DiagonalBars, CalcEngine.GenerationParams.GenerateNodes_DiagonalBars, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_GenerationParams_GenerateNodes_VertHorizBars, CalcEngine.GenerationParams.GenerateNodes_VertHorizBars, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_GenerationParams_MaxElementLength, CalcEngine.GenerationParams.MaxElementLength, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_GenerationParams_NeglectedBars, CalcEngine.GenerationParams.NeglectedBars, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_GenerationParams_NeglectedGeoObjects, CalcEngine.GenerationParams.NeglectedGeoObjects, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_GenerationParams_ToleranceAutomatic, CalcEngine.GenerationParams.ToleranceAutomatic, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_GenerationParams_ToleranceValue, CalcEngine.GenerationParams.ToleranceValue, ProjectInfoElement)
        StoreRobotProjectInfoItem(Calc_UseStatusWindow, CalcEngine.UseStatusWindow, ProjectInfoElement)

        ' Project information parameters
        StoreRobotProjectInfoItem(Project_Name, Revit2RobotRSAOnly.TheRobotApplication.Project.Name, ProjectInfoElement)
    End Sub

    ''' <summary>
    ''' Stores the Robot super elements set in the Robot parameters in the current RM project information.
    ''' </summary>
    Public Sub StoreRobotSuperBars()
        ' Serializes the Robot super bars through their Store method and writes the text to
        ' project information. Nothing is written when the super bars object does not exist.
        Dim StoredString As String

        If Revit2Robot.TheRobotSuperBars IsNot Nothing Then
            Revit2Robot.TheRobotSuperBars.Store(StoredString)
            StoreRobotProjectInfoItem(RM_SuperBars, StoredString, RevitUtl.TheRevitProjectInfoElement)
        End If
    End Sub

    ''' <summary>
    ''' Stores the Revit super elements set in the Robot parameters in the current RM project information.
    ''' </summary>
    Public Sub StoreRevitSuperElements()
        ' Unlike the other store subs, writes to a Robot project parameter named Revit Super Bars
        ' rather than to a Revit parameter. RetrieveRevitSuperElements reads that same name first.
        Dim StoredString As String

        Revit2Robot.TheRevitSuperElements.Store(StoredString)
        Revit2Robot.TheRobotParameters.SetProjectParameter("Revit Super Bars", StoredString)
    End Sub

    ''' <summary>
    ''' Stores the given RUIDs in the current RM project info.
    ''' </summary>
    ''' <param name="RUIDs">the object containing the RUIDs to be stored</param>
    ''' <param name="ParamName">the project info parameter name</param>
    Public Sub StoreRobotRUIDs(ByVal RUIDs As clRobotRUIDs, ByVal ParamName As String)
        ' Serializes an RUID collection with its Store method and writes the text under ParamName
        ' on project information. If ParamName is not bound there, the write is skipped without
        ' error.
        Dim Value As String

        RUIDs.Store(Value)
        StoreRobotProjectInfoItem(ParamName, Value, RevitUtl.TheRevitProjectInfoElement)
    End Sub

    ''' <summary>
    ''' Stores the given element RUIDs in the current RM project info.
    ''' </summary>
    ''' <param name="RUIDs">the object containing the RUIDs to be stored</param>
    ''' <param name="ParamName">the project info parameter name</param>
    Public Sub StoreRobotElemRUIDs(ByVal RUIDs As clRobotElemRUIDs, ByVal ParamName As String)
        ' Works like StoreRobotRUIDs, but for element RUID collections, which serialize through
        ' their own Store method.
        Dim Value As String

        RUIDs.Store(Value)
        StoreRobotProjectInfoItem(ParamName, Value, RevitUtl.TheRevitProjectInfoElement)
    End Sub

    ''' <summary>
    ''' Stores the given update RUIDs in the current RM project info.
    ''' </summary>
    ''' <param name="ParamName">the original RUIDs project info parameter name</param>
    ''' <param name="ParamUpdateName">the modified RUIDs project info parameter name</param>
    Public Sub StoreRobotUpdateRUIDs(ByVal ParamName As String, ByVal ParamUpdateName As String)
        ' Copies the text already stored under ParamName into ParamUpdateName on project
        ' information. The update entry is therefore a snapshot of what was last stored, not of
        ' the in-memory collection. Store the base entry first if the collection has changed
        ' since.
        Dim Value As String

        RetrieveRobotProjectInfoItem(ParamName, Value, RevitUtl.TheRevitProjectInfoElement)
        StoreRobotProjectInfoItem(ParamUpdateName, Value, RevitUtl.TheRevitProjectInfoElement)
    End Sub

    ''' <summary>
    ''' Stores the Robot objects and bars RUIDs in RM project info.
    ''' </summary>
    Public Sub StoreRobotObjRUIDs()
        ' Bar and object RUIDs are stored under separate names, matching RetrieveRobotObjRUIDs.
        StoreRobotRUIDs(Revit2Robot.TheBarRUIDs, RM_RUID_Bars)
        StoreRobotRUIDs(Revit2Robot.TheObjectRUIDs, RM_RUID_Objects)
    End Sub

    ''' <summary>
    ''' Stores the Robot load cases and combinations element RUIDs in RM project info.
    ''' </summary>
    Public Sub StoreRobotLoadElemRUIDs()
        ' Load case and combination element RUIDs are stored under their own names.
        ' StoreRobotUpdateLoadElemRUIDs later copies these stored texts into the update names.
        StoreRobotElemRUIDs(Revit2Robot.TheLoadCaseElemRUIDs, RM_RUID_LoadCases)
        StoreRobotElemRUIDs(Revit2Robot.TheLoadCombinationElemRUIDs, RM_RUID_LoadCombinations)
    End Sub

    ''' <summary>
    ''' Stores the Robot loads RUIDs in RM project info.
    ''' </summary>
    Public Sub StoreRobotLoadRUIDs()
        ' Writes the loads RUID collection to the entry that StoreRobotUpdateLoadRUIDs copies
        ' from.
        StoreRobotRUIDs(Revit2Robot.TheLoadRUIDs, RM_RUID_Loads)
    End Sub

    ''' <summary>
    ''' Stores the Robot openings RUIDs in RM project info.
    ''' </summary>
    Public Sub StoreRobotOpeningRUIDs()
        ' Writes the openings RUID collection to the entry that StoreRobotUpdateOpeningRUIDs
        ' copies from.
        StoreRobotRUIDs(Revit2Robot.TheOpeningRUIDs, RM_RUID_Openings)
    End Sub

    ''' <summary>
    ''' Stores the Robot curtain walls RUIDs in RM project info.
    ''' </summary>
    Public Sub StoreRobotCurtainWallRUIDs()
        ' Writes the curtain walls RUID collection to the entry that
        ' StoreRobotUpdateCurtainWallRUIDs copies from.
        StoreRobotRUIDs(Revit2Robot.TheCurtainWallRUIDs, RM_RUID_CurtainWalls)
    End Sub

    ''' <summary>
    ''' Stores the Robot update load cases and combinations element RUIDs in RM project info.
    ''' </summary>
    Public Sub StoreRobotUpdateLoadElemRUIDs()
        ' Snapshots the stored load case and combination entries into their update names. These
        ' pairs match what RetrieveRobotUpdateLoadElemRUIDs reads.
        StoreRobotUpdateRUIDs(RM_RUID_LoadCases, RM_RUID_UpdateLoadCases)
        StoreRobotUpdateRUIDs(RM_RUID_LoadCombinations, RM_RUID_UpdateLoadCombinations)
    End Sub

    ''' <summary>
    ''' Stores the Robot update loads RUIDs in RM project info.
    ''' </summary>
    Public Sub StoreRobotUpdateLoadRUIDs()
        ' Snapshots the stored loads entry into its update name, which
        ' RetrieveRobotUpdateLoadRUIDs reads.
        StoreRobotUpdateRUIDs(RM_RUID_Loads, RM_RUID_UpdateLoads)
    End Sub

    ''' <summary>
    ''' Stores the Robot update openings RUIDs in RM project info.
    ''' </summary>
    Public Sub StoreRobotUpdateOpeningRUIDs()
        ' Snapshots the stored openings entry into its update name, which
        ' RetrieveRobotUpdateOpeningRUIDs reads.
        StoreRobotUpdateRUIDs(RM_RUID_Openings, RM_RUID_UpdateOpenings)
    End Sub

    ''' <summary>
    ''' Stores the Robot update curtain walls RUIDs in RM project info.
    ''' </summary>
    Public Sub StoreRobotUpdateCurtainWallRUIDs()
        ' Snapshots the stored curtain walls entry into its update name, which
        ' RetrieveRobotUpdateCurtainWallRUIDs reads.
        StoreRobotUpdateRUIDs(RM_RUID_CurtainWalls, RM_RUID_UpdateCurtainWalls)
    End Sub

    ''' <summary>
    ''' Clears the Robot loads RUIDs.
    ''' </summary>
    Public Sub ClearRobotLoadRUIDs()
        ' Empties only the in-memory collection. The text stored on project information stays
        ' until StoreRobotLoadRUIDs writes again.
        Revit2Robot.TheLoadRUIDs.Clear()
    End Sub

    ''' <summary>
    ''' Clears the Robot openings RUIDs.
    ''' </summary>
    Public Sub ClearRobotOpeningRUIDs()
        ' Empties only the in-memory openings collection; the stored text is unchanged until the
        ' next store.
        Revit2Robot.TheOpeningRUIDs.Clear()
    End Sub

    ''' <summary>
    ''' Clears the Robot curtain walls RUIDs.
    ''' </summary>
    Public Sub ClearRobotCurtainWallRUIDs()
        ' Empties only the in-memory curtain walls collection; the stored text is unchanged until
        ' the next store.
        Revit2Robot.TheCurtainWallRUIDs.Clear()
    End Sub

    ''' <summary>
    ''' Stores the Robot loads in RM project info.
    ''' </summary>
    Public Sub StoreRobotRevitLoads()
        Dim Value As String

        ' Serializes the Revit loads collection and stores it under RM_RSLoads, the entry
        ' RetrieveRobotRevitLoads reads back.
        Revit2Robot.TheRevitLoads.Store(Value)
        StoreRobotProjectInfoItem(RM_RSLoads, Value, RevitUtl.TheRevitProjectInfoElement)
    End Sub

    ''' <summary>
    ''' Sets the default material from the value stored in the given element.
    ''' </summary>
    ''' <param name="ProjectInfoElement">the element where the value is stored</param>
    ''' <param name="MaterialType">the material type</param>
    ''' <param name="ParamName">the project information parameter name</param>
    ''' <remarks>If the stored material cannot be set, the previous default material is restored.</remarks>
    Private Sub StoreDefaultMaterialSafe(ByVal ProjectInfoElement As Autodesk.Revit.DB.Element, ByVal MaterialType As RobotOM.IRobotMaterialType, ByVal ParamName As String)
        ' Applies a stored material name to Robot's materials database, not to the element.
        ' CodeName keeps the current default so it can be put back. Worked example: current
        ' default A, stored B. SetDefault(B) runs, and if GetDefault then returns B the loop ends.
        ' If it still returns A, SetDefault(A) runs and the stored parameter is left untouched.
        Dim Materials As RobotOM.IRobotMaterialDatabase
        Dim CodeName As String
        Dim StoredCodeName As String
        Dim NewCodeName As String

        ' Initializes the Robot's object
        Materials = Revit2Robot.TheRobotProjectPreferences.Materials

        CodeName = Materials.GetDefault(MaterialType)
        ' This Do ... Loop While False runs its body exactly once. Every path reaches an Exit Do,
        ' so the loop only provides a block to leave early.
        Do
            ' Seeding StoredCodeName with the current name means a missing parameter leaves the
            ' two equal, so nothing is changed. A blank stored name is also ignored, and the
            ' comparison ignores letter case.
            StoredCodeName = CodeName

            ' Gets the stored material type
            RetrieveRobotProjectInfoItem(ParamName, StoredCodeName, ProjectInfoElement)

            ' Changes the element parameter if it has a new value
            If (CodeName = StoredCodeName) = False And Trim(StoredCodeName) <> "" Then
                ' Changes the default material
                Materials.SetDefault(MaterialType, StoredCodeName)

                ' seems in Robot 2018 or before, SetDefault would not raise error when default material value is wrong

                NewCodeName = Materials.GetDefault(MaterialType)
                If StoredCodeName = NewCodeName Then
                    Exit Do
                Else
                    ' BCSIT-3245 Due to order of sets in Revit. the params can be changed to wrong values during initialization, here fails
                    ' roll back and end the loop, won't change/refresh the param value, so the param won't be overwritten to wrong value.
                    Materials.SetDefault(MaterialType, CodeName)
                    Exit Do
                End If
            End If

            Exit Do

        Loop While False

    End Sub

    ''' <summary>
    ''' Checks if the RM preferences parameters have been stored in the given element.
    ''' </summary>
    ''' <param name="ProjectInfoElement">the element</param>
    Public Function CanRetrieveRobotProjectInfo(ByVal ProjectInfoElement As Autodesk.Revit.DB.Element) As Boolean
        ' Uses the steel default material entry as the marker that preferences were ever stored. A
        ' missing parameter, a Nothing value or blank text all give False; any other text gives
        ' True. While this returns False, RetrieveRobotProjectInfo applies none of the stored
        ' preferences.
        Dim Result As Boolean
        Dim StoredString As String

        StoredString = ""
        ' StoredString starts empty, so a missing steel parameter leaves it empty and yields
        ' False.
        RetrieveRobotProjectInfoItem(Pref_Materials_I_MT_STEEL, StoredString, ProjectInfoElement)
        If StoredString Is Nothing Then
            Result = False
        ElseIf Trim(StoredString) = "" Then
            Result = False
        Else
            Result = True
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Retrieves the present RM project information from the given element.
    ''' </summary>
    ''' <param name="ProjectInfoElement">the element where to retrieve</param>
    Public Sub RetrieveRobotProjectInfo(ByVal ProjectInfoElement As Autodesk.Revit.DB.Element)
        ' Loads stored preferences, materials, codes, sections, units, calculation settings and
        ' the project name from the element into Robot. Most calls pass a Robot property as the
        ' ByRef argument: VB copies the property into a temporary, the callee replaces it when the
        ' stored value differs, and VB writes it back after the call. When nothing was stored,
        ' only a configured mesh element size is applied.
        Dim Preferences As RobotOM.RobotProjectPreferences
        Dim Pref As RobotOM.IRobotProjectPreferences
        Dim CodeName As String
        Dim CalcEngine As RobotOM.IRobotCalcEngine
        Dim CodeActive As String
        Dim ParValue As Object

        ' Check if the parameters are used ...
        If ProjectInfoElement Is Nothing Then Exit Sub
        ' Returns without changes when there is no element or no Robot application, the same
        ' guards StoreRobotProjectInfo uses.
        If Revit2RobotRSAOnly.TheRobotApplication Is Nothing Then Exit Sub

        ' Initializes the Robot's preferences
        Preferences = Revit2Robot.TheRobotProjectPreferences

        ' Check if the preferences have been stored ...
        If CanRetrieveRobotProjectInfo(ProjectInfoElement) Then

            ' Initializes the Robot's objects
            Pref = Preferences
            ' CalcEngine is taken only after the stored-data check, so an element without stored
            ' preferences never reaches the calculation engine.
            CalcEngine = Revit2RobotRSAOnly.TheRobotApplication.Project.CalcEngine

            ' Robot preferences parameters
            ParValue = Pref.MeshParams.Flag
            ' Flag is read into the local ParValue rather than passed as the property, so the
            ' stored flag ends up in ParValue and MeshParams.Flag itself is not assigned.
            RetrieveRobotProjectInfoItem(Pref_MeshParams_Flag, ParValue, ProjectInfoElement)
            ' From here on the argument is the Robot property itself, and the ByRef copy-back
            ' writes the stored value into Robot.
            RetrieveRobotProjectInfoItem(Pref_MeshAutoAdjust, Pref.MeshAutoAdjust, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_KinematicConstraints, Pref.KinematicConstraints, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_CalcModelCoherence, Pref.CalcModelCoherence, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_MeshType, Preferences.MeshParams.MeshType, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Coons_ForcingRatio, Preferences.MeshParams.SurfaceParams.Coons.ForcingRatio, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Coons_PanelDivisionType, Preferences.MeshParams.SurfaceParams.Coons.PanelDivisionType, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_EmittersDefault, Preferences.MeshParams.SurfaceParams.Delaunay.EmittersDefault, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_EmittersSmoothing, Preferences.MeshParams.SurfaceParams.Delaunay.EmittersSmoothing, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_EmittersUser, Preferences.MeshParams.SurfaceParams.Delaunay.EmittersUser, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_H0, Preferences.MeshParams.SurfaceParams.Delaunay.H0, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_H_max, Preferences.MeshParams.SurfaceParams.Delaunay.H_max, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_Q, Preferences.MeshParams.SurfaceParams.Delaunay.Q, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_Type, Preferences.MeshParams.SurfaceParams.Delaunay.Type, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_RegularMesh, Preferences.MeshParams.SurfaceParams.Delaunay.RegularMesh, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_FiniteElems_ConversionCoeff, Preferences.MeshParams.SurfaceParams.FiniteElems.ConversionCoeff, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_FiniteElems_ForcingRatio, Preferences.MeshParams.SurfaceParams.FiniteElems.ForcingRatio, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_FiniteElems_Type, Preferences.MeshParams.SurfaceParams.FiniteElems.Type, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Generation_Division1, Preferences.MeshParams.SurfaceParams.Generation.Division1, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Generation_Division2, Preferences.MeshParams.SurfaceParams.Generation.Division2, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Generation_ElementSize, Preferences.MeshParams.SurfaceParams.Generation.ElementSize, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Generation_Type, Preferences.MeshParams.SurfaceParams.Generation.Type, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Method_ForcingRatio, Preferences.MeshParams.SurfaceParams.Method.ForcingRatio, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Method_ImplementDegree, Preferences.MeshParams.SurfaceParams.Method.ImplementDegree, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Method_Method, Preferences.MeshParams.SurfaceParams.Method.Method, ProjectInfoElement)

            ' Each material type goes through StoreDefaultMaterialSafe. It sets the stored name as
            ' Robot's default only when the name is non-blank and different, and puts the old
            ' default back if Robot does not take it.
            StoreDefaultMaterialSafe(ProjectInfoElement, RobotOM.IRobotMaterialType.I_MT_ALL, Pref_Materials_I_MT_ALL)
            StoreDefaultMaterialSafe(ProjectInfoElement, RobotOM.IRobotMaterialType.I_MT_ALUMINIUM, Pref_Materials_I_MT_ALUMINIUM)
            StoreDefaultMaterialSafe(ProjectInfoElement, RobotOM.IRobotMaterialType.I_MT_CONCRETE, Pref_Materials_I_MT_CONCRETE)
            StoreDefaultMaterialSafe(ProjectInfoElement, RobotOM.IRobotMaterialType.I_MT_OTHER, Pref_Materials_I_MT_OTHER)
            StoreDefaultMaterialSafe(ProjectInfoElement, RobotOM.IRobotMaterialType.I_MT_STEEL, Pref_Materials_I_MT_STEEL)
            StoreDefaultMaterialSafe(ProjectInfoElement, RobotOM.IRobotMaterialType.I_MT_TIMBER, Pref_Materials_I_MT_TIMBER)

            ' Each code type runs the same one-pass block. CodeName is seeded with the active code
            ' so that a missing parameter leaves them equal. A stored name that is blank or equal
            ' ignoring case is skipped; otherwise SetActiveCode applies it. Example: active X and
            ' stored Y make Y active; stored empty leaves X.
            CodeActive = Preferences.GetActiveCode(RobotOM.IRobotCodeType.I_CT_STEEL_STRUCTURES)
            Do
                CodeName = CodeActive
                RetrieveRobotProjectInfoItem(Pref_I_CT_STEEL_STRUCTURES, CodeName, ProjectInfoElement)
                If (CodeActive = CodeName) = False And Trim(CodeName) <> "" Then
                    Preferences.SetActiveCode(RobotOM.IRobotCodeType.I_CT_STEEL_STRUCTURES, CodeName)
                End If
                Exit Do
            Loop While False

            CodeActive = Preferences.GetActiveCode(RobotOM.IRobotCodeType.I_CT_STEEL_CONNECTIONS)
            Do
                CodeName = CodeActive
                RetrieveRobotProjectInfoItem(Pref_I_CT_STEEL_CONNECTIONS, CodeName, ProjectInfoElement)
                If (CodeActive = CodeName) = False And Trim(CodeName) <> "" Then
                    Preferences.SetActiveCode(RobotOM.IRobotCodeType.I_CT_STEEL_CONNECTIONS, CodeName)
                End If
                Exit Do
            Loop While False

            CodeActive = Preferences.GetActiveCode(RobotOM.IRobotCodeType.I_CT_TIMBER_STRUCTURES)
            Do
                CodeName = CodeActive
                RetrieveRobotProjectInfoItem(Pref_I_CT_TIMBER_STRUCTURES, CodeName, ProjectInfoElement)
                If (CodeActive = CodeName) = False And Trim(CodeName) <> "" Then
                    Preferences.SetActiveCode(RobotOM.IRobotCodeType.I_CT_TIMBER_STRUCTURES, CodeName)
                End If
                Exit Do
            Loop While False

            CodeActive = Preferences.GetActiveCode(RobotOM.IRobotCodeType.I_CT_RC_REAL_REINF)
            Do
                CodeName = CodeActive
                RetrieveRobotProjectInfoItem(Pref_I_CT_RC_REAL_REINF, CodeName, ProjectInfoElement)
                If (CodeActive = CodeName) = False And Trim(CodeName) <> "" Then
                    Preferences.SetActiveCode(RobotOM.IRobotCodeType.I_CT_RC_REAL_REINF, CodeName)
                End If
                Exit Do
            Loop While False

            CodeActive = Preferences.GetActiveCode(RobotOM.IRobotCodeType.I_CT_RC_THEORETICAL_REINF)
            Do
                CodeName = CodeActive
                RetrieveRobotProjectInfoItem(Pref_I_CT_RC_THEORETICAL_REINF, CodeName, ProjectInfoElement)
                If (CodeActive = CodeName) = False And Trim(CodeName) <> "" Then
                    Preferences.SetActiveCode(RobotOM.IRobotCodeType.I_CT_RC_THEORETICAL_REINF, CodeName)
                End If
                Exit Do
            Loop While False

            CodeActive = Preferences.GetActiveCode(RobotOM.IRobotCodeType.I_CT_FOUNDATIONS_DESIGN)
            Do
                CodeName = CodeActive
                RetrieveRobotProjectInfoItem(Pref_I_CT_FOUNDATIONS_DESIGN, CodeName, ProjectInfoElement)
                If (CodeActive = CodeName) = False And Trim(CodeName) <> "" Then
                    Preferences.SetActiveCode(RobotOM.IRobotCodeType.I_CT_FOUNDATIONS_DESIGN, CodeName)
                End If
                Exit Do
            Loop While False

            CodeActive = Preferences.GetActiveCode(RobotOM.IRobotCodeType.I_CT_SNOW_WIND_LOADS)
            Do
                CodeName = CodeActive
                RetrieveRobotProjectInfoItem(Pref_I_CT_SNOW_WIND_LOADS, CodeName, ProjectInfoElement)
                If (CodeActive = CodeName) = False And Trim(CodeName) <> "" Then
                    Preferences.SetActiveCode(RobotOM.IRobotCodeType.I_CT_SNOW_WIND_LOADS, CodeName)
                End If
                Exit Do
            Loop While False

            CodeActive = Preferences.GetActiveCode(RobotOM.IRobotCodeType.I_CT_SEISMIC_LOADS)
            Do
                CodeName = CodeActive
                RetrieveRobotProjectInfoItem(Pref_I_CT_SEISMIC_LOADS, CodeName, ProjectInfoElement)
                If (CodeActive = CodeName) = False And Trim(CodeName) <> "" Then
                    Preferences.SetActiveCode(RobotOM.IRobotCodeType.I_CT_SEISMIC_LOADS, CodeName)
                End If
                Exit Do
            Loop While False

            CodeActive = Preferences.GetActiveCode(RobotOM.IRobotCodeType.I_CT_MOVING_LOADS)
            Do
                CodeName = CodeActive
                RetrieveRobotProjectInfoItem(Pref_I_CT_MOVING_LOADS, CodeName, ProjectInfoElement)
                If (CodeActive = CodeName) = False And Trim(CodeName) <> "" Then
                    Preferences.SetActiveCode(RobotOM.IRobotCodeType.I_CT_MOVING_LOADS, CodeName)
                End If
                Exit Do
            Loop While False

            CodeActive = Preferences.GetActiveCode(RobotOM.IRobotCodeType.I_CT_CODE_COMBINATIONS)
            Do
                CodeName = CodeActive
                RetrieveRobotProjectInfoItem(Pref_I_CT_CODE_COMBINATIONS, CodeName, ProjectInfoElement)
                If (CodeActive = CodeName) = False And Trim(CodeName) <> "" Then
                    Preferences.SetActiveCode(RobotOM.IRobotCodeType.I_CT_CODE_COMBINATIONS, CodeName)
                End If
                Exit Do
            Loop While False

            ' Retrieves the robot sections active
            CodeActive = GetRobotSectionsActive()
            ' Sections are compared as whole joined strings, so any difference in order or content
            ' calls RetrieveRobotSectionsActiveItem. That sub only adds missing names and never
            ' removes active ones. Example: active A;B and stored B;C leave A, B and C active.
            Do
                CodeName = CodeActive
                RetrieveRobotProjectInfoItem(Pref_SectionsActive, CodeName, ProjectInfoElement)
                If (CodeActive = CodeName) = False And Trim(CodeName) <> "" Then
                    RetrieveRobotSectionsActiveItem(ProjectInfoElement)
                End If
                Exit Do
            Loop While False

            ' Each unit index is loaded and written to Robot only if it changed. Robot units are
            ' refreshed once, after all 17, rather than once per unit.
            RetrieveRobotUnitsItem(1, ProjectInfoElement)
            RetrieveRobotUnitsItem(2, ProjectInfoElement)
            RetrieveRobotUnitsItem(3, ProjectInfoElement)
            RetrieveRobotUnitsItem(4, ProjectInfoElement)
            RetrieveRobotUnitsItem(5, ProjectInfoElement)
            RetrieveRobotUnitsItem(6, ProjectInfoElement)
            RetrieveRobotUnitsItem(7, ProjectInfoElement)
            RetrieveRobotUnitsItem(8, ProjectInfoElement)
            RetrieveRobotUnitsItem(9, ProjectInfoElement)
            RetrieveRobotUnitsItem(10, ProjectInfoElement)
            RetrieveRobotUnitsItem(11, ProjectInfoElement)
            RetrieveRobotUnitsItem(12, ProjectInfoElement)
            RetrieveRobotUnitsItem(13, ProjectInfoElement)
            RetrieveRobotUnitsItem(14, ProjectInfoElement)
            RetrieveRobotUnitsItem(15, ProjectInfoElement)
            RetrieveRobotUnitsItem(16, ProjectInfoElement)
            RetrieveRobotUnitsItem(17, ProjectInfoElement)

            ' Refreshes the units
            Preferences.Units.Refresh()

            ' Model generation parameters
            RetrieveRobotProjectInfoItem(Calc_AutoFreezeResults, CalcEngine.AutoFreezeResults, ProjectInfoElement)
            ' Calculation settings are restored through the same ByRef copy-back as the mesh
            ' preferences. A parameter that is missing or already equal leaves the property's
            ' value as it was.
            RetrieveRobotProjectInfoItem(Calc_AutoGenerateModel, CalcEngine.AutoGenerateModel, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_AnalysisParams_AutoBarMerging, CalcEngine.AnalysisParams.AutoBarMerging, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_AnalysisParams_AutoVerification, CalcEngine.AnalysisParams.AutoVerification, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_AnalysisParams_DSCAlgorithm, CalcEngine.AnalysisParams.DSCAlgorithm, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_AnalysisParams_EquationSolvingMethod, CalcEngine.AnalysisParams.EquationSolvingMethod, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_AnalysisParams_FictitiousRigidityCoeff, CalcEngine.AnalysisParams.FictitiousRigidityCoeff, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_AnalysisParams_IgnoreWarnings, CalcEngine.AnalysisParams.IgnoreWarnings, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_AnalysisParams_IterativeParams_AggregationLevelsCount, CalcEngine.AnalysisParams.IterativeParams.AggregationLevelsCount, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_AnalysisParams_IterativeParams_AnalyseDiagonale, CalcEngine.AnalysisParams.IterativeParams.AnalyseDiagonale, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_AnalysisParams_IterativeParams_CalcKMatrix, CalcEngine.AnalysisParams.IterativeParams.CalcKMatrix, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_AnalysisParams_IterativeParams_InternalIterationsCount, CalcEngine.AnalysisParams.IterativeParams.InternalIterationsCount, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_AnalysisParams_IterativeParams_MemoryUsage, CalcEngine.AnalysisParams.IterativeParams.MemoryUsage, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_AnalysisParams_IterativeParams_Method, CalcEngine.AnalysisParams.IterativeParams.Method, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_AnalysisParams_IterativeParams_Multilevel, CalcEngine.AnalysisParams.IterativeParams.Multilevel, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_AnalysisParams_IterativeParams_PrediconditionerType, CalcEngine.AnalysisParams.IterativeParams.PrediconditionerType, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_AnalysisParams_IterativeParams_Tolerance, CalcEngine.AnalysisParams.IterativeParams.Tolerance, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_AnalysisParams_ModalParticipationCoeff, CalcEngine.AnalysisParams.ModalParticipationCoeff, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_AnalysisParams_SparseMParams_Method, CalcEngine.AnalysisParams.SparseMParams.Method, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_GenerationParams_AssemblingCase, CalcEngine.GenerationParams.AssemblingCase, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_GenerationParams_GenerateNodes_BarsAndFiniteElems, CalcEngine.GenerationParams.GenerateNodes_BarsAndFiniteElems, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_GenerationParams_GenerateNodes_DiagonalBars, CalcEngine.GenerationParams.GenerateNodes_DiagonalBars, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_GenerationParams_GenerateNodes_VertHorizBars, CalcEngine.GenerationParams.GenerateNodes_VertHorizBars, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_GenerationParams_MaxElementLength, CalcEngine.GenerationParams.MaxElementLength, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_GenerationParams_NeglectedBars, CalcEngine.GenerationParams.NeglectedBars, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_GenerationParams_NeglectedGeoObjects, CalcEngine.GenerationParams.NeglectedGeoObjects, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_GenerationParams_ToleranceAutomatic, CalcEngine.GenerationParams.ToleranceAutomatic, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_GenerationParams_ToleranceValue, CalcEngine.GenerationParams.ToleranceValue, ProjectInfoElement)
            RetrieveRobotProjectInfoItem(Calc_UseStatusWindow, CalcEngine.UseStatusWindow, ProjectInfoElement)

            ' Project information parameters
            ParValue = Revit2RobotRSAOnly.TheRobotApplication.Project.Name
            ' As with Flag, the stored project name lands in the local ParValue, not in the Robot
            ' project's Name property.
            RetrieveRobotProjectInfoItem(Project_Name, ParValue, ProjectInfoElement)

            ' Returning here keeps the element size fallback below from overriding stored mesh
            ' settings.
            Exit Sub
        End If

        ' Otherwise uses the mesh element size, if one is defined
        Dim meshElSize As Double = Revit2Robot.RM_GetMeshElementSize()
        ' Reached only when no preferences were stored. A positive size from RM_GetMeshElementSize
        ' switches surface mesh generation to element-size mode with that size; zero or a negative
        ' value leaves Robot's mesh settings alone. Example: 0.5 sets ElementSize to 0.5 and the
        ' element-size generation type.
        If meshElSize > 0 Then
            Preferences.MeshParams.SurfaceParams.Generation.ElementSize = meshElSize
            Preferences.MeshParams.SurfaceParams.Generation.Type = RobotOM.IRobotMeshGenerationType.I_MGT_ELEMENT_SIZE
        End If

    End Sub

    ''' <summary>
    ''' Retrieves the super elements set in the current RM project information in the Robot parameters.
    ''' </summary>
    Public Sub RetrieveRobotSuperBars()
        ' Reads the Robot super bars text from project information and hands it to their Retrieve
        ' method. StoredString starts empty, so a missing parameter passes an empty string.
        Dim StoredString As String

        StoredString = ""
        RetrieveRobotProjectInfoItem(RM_SuperBars, StoredString, RevitUtl.TheRevitProjectInfoElement)
        Revit2Robot.TheRobotSuperBars.Retrieve(StoredString)
    End Sub

    ''' <summary>
    ''' Retrieves the super elements set in Revit stored as parameter in the current revit project document.
    ''' </summary>
    Public Sub RetrieveRevitSuperElements()
        ' Prefers the Robot project parameter written by StoreRevitSuperElements. Only when that
        ' is empty does it fall back to the RS_SuperBars entry on project information. The result,
        ' which may still be empty, goes to the Revit super elements' Retrieve method.
        Dim StoredString As String

        StoredString = ""

        ' Retrieves the Revit super elements from the project parameter
        StoredString = Revit2Robot.TheRobotParameters.GetProjectParameter("Revit Super Bars")

        ' Compatibility with data stored in the project information
        If StoredString = "" Then
            RetrieveRobotProjectInfoItem(RS_SuperBars, StoredString, RevitUtl.TheRevitProjectInfoElement)
        End If

        Revit2Robot.TheRevitSuperElements.Retrieve(StoredString)
    End Sub

    ''' <summary>
    ''' Retrieves the RUIDs stored in the current RM project info.
    ''' </summary>
    ''' <param name="RUIDs">the object receiving the RUIDs</param>
    ''' <param name="ParamName">the project info parameter name</param>
    Public Sub RetrieveRobotRUIDs(ByVal RUIDs As clRobotRUIDs, ByVal ParamName As String)
        ' Loads the text under ParamName into an RUID collection through its Retrieve method.
        ' Value starts empty, so an absent parameter passes an empty string.
        Dim Value As String

        Value = ""
        RetrieveRobotProjectInfoItem(ParamName, Value, RevitUtl.TheRevitProjectInfoElement)
        RUIDs.Retrieve(Value)
    End Sub

    ''' <summary>
    ''' Retrieves the element RUIDs stored in the current RM project information.
    ''' </summary>
    ''' <param name="RUIDs">the object containing the element RUIDs</param>
    ''' <param name="ParamName">the project info parameter name</param>
    Public Sub RetrieveRobotElemRUIDs(ByVal RUIDs As clRobotElemRUIDs, ByVal ParamName As String)
        ' Element RUID counterpart of RetrieveRobotRUIDs; an absent parameter likewise passes an
        ' empty string.
        Dim Value As String

        Value = ""
        RetrieveRobotProjectInfoItem(ParamName, Value, RevitUtl.TheRevitProjectInfoElement)
        RUIDs.Retrieve(Value)
    End Sub

    ''' <summary>
    ''' Retrieves the Robot objects and bars RUIDs from RM project information.
    ''' </summary>
    Public Sub RetrieveRobotObjRUIDs()
        ' Loads bar and object RUIDs from the same names StoreRobotObjRUIDs writes.
        RetrieveRobotRUIDs(Revit2Robot.TheBarRUIDs, RM_RUID_Bars)
        RetrieveRobotRUIDs(Revit2Robot.TheObjectRUIDs, RM_RUID_Objects)
    End Sub

    ''' <summary>
    ''' Retrieves the Robot load cases and combinations element RUIDs from RM project information.
    ''' </summary>
    Public Sub RetrieveRobotLoadElemRUIDs()
        ' Loads load case and combination element RUIDs from the base names
        ' StoreRobotLoadElemRUIDs writes.
        RetrieveRobotElemRUIDs(Revit2Robot.TheLoadCaseElemRUIDs, RM_RUID_LoadCases)
        RetrieveRobotElemRUIDs(Revit2Robot.TheLoadCombinationElemRUIDs, RM_RUID_LoadCombinations)
    End Sub

    ''' <summary>
    ''' Retrieves the Robot update load cases and combinations element RUIDs from RM project information.
    ''' </summary>
    Public Sub RetrieveRobotUpdateLoadElemRUIDs()
        ' Loads the update snapshots into the same load case and combination collection objects
        ' the base entries fill. What they hold afterwards therefore comes from the snapshot taken
        ' by StoreRobotUpdateLoadElemRUIDs.
        RetrieveRobotElemRUIDs(Revit2Robot.TheLoadCaseElemRUIDs, RM_RUID_UpdateLoadCases)
        RetrieveRobotElemRUIDs(Revit2Robot.TheLoadCombinationElemRUIDs, RM_RUID_UpdateLoadCombinations)
    End Sub

    ''' <summary>
    ''' Retrieves the Robot update loads RUIDs from RM project information.
    ''' </summary>
    Public Sub RetrieveRobotUpdateLoadRUIDs()
        ' Loads the loads update snapshot into the same collection object as the base loads entry.
        RetrieveRobotRUIDs(Revit2Robot.TheLoadRUIDs, RM_RUID_UpdateLoads)
    End Sub

    ''' <summary>
    ''' Retrieves the Robot update openings RUIDs from RM project information.
    ''' </summary>
    Public Sub RetrieveRobotUpdateOpeningRUIDs()
        ' Loads the openings update snapshot into the openings collection object.
        RetrieveRobotRUIDs(Revit2Robot.TheOpeningRUIDs, RM_RUID_UpdateOpenings)
    End Sub

    ''' <summary>
    ''' Retrieves the Robot update curtain walls RUIDs from RM project information.
    ''' </summary>
    Public Sub RetrieveRobotUpdateCurtainWallRUIDs()
        ' Loads the curtain walls update snapshot into the curtain walls collection object.
        RetrieveRobotRUIDs(Revit2Robot.TheCurtainWallRUIDs, RM_RUID_UpdateCurtainWalls)
    End Sub

    ''' <summary>
    ''' Retrieves the Robot loads from RM project information.
    ''' </summary>
    Public Sub RetrieveRobotRevitLoads()
        ' Loads the RM_RSLoads text into the Revit loads collection, passing an empty string when
        ' the parameter is absent.
        Dim Value As String

        Value = ""
        RetrieveRobotProjectInfoItem(RM_RSLoads, Value, RevitUtl.TheRevitProjectInfoElement)
        Revit2Robot.TheRevitLoads.Retrieve(Value)
    End Sub

    ''' <summary>
    ''' Retrieves Ids of linked document.
    ''' </summary>
    ''' <returns>Ids, if presents</returns>
    Public Function RetrieveSessionIdList() As Object
        ' Returns the stored id list as text typed Object. The result is empty text when the
        ' parameter is absent, and also when it holds no string, because VB compares a Nothing
        ' string as empty.
        Dim Value As String

        Value = ""
        RetrieveRobotProjectInfoItem(RM_R2R_LinkSessionIdList, Value, RevitUtl.TheRevitProjectInfoElement)
        RetrieveSessionIdList = Value
    End Function

    ''' <summary>
    ''' Stores the Ids of linked document.
    ''' </summary>
    ''' <param name="sessionIdList">list of ids</param>
    Public Sub StoreSessionIdList(ByVal sessionIdList As String)
        ' Writes the id list text to project information; the write is skipped if the name is not
        ' bound there.
        StoreRobotProjectInfoItem(RM_R2R_LinkSessionIdList, sessionIdList, RevitUtl.TheRevitProjectInfoElement)
    End Sub

    ''' <summary>
    ''' Stores the current RM object mesh options in the given element.
    ''' </summary>
    ''' <param name="RobotObj">the Robot object</param>
    ''' <param name="RevitElement">the Revit element</param>
    Public Sub StoreRobotObjectMeshOptions(ByVal RobotObj As RobotOM.RobotObjObject, ByVal RevitElement As Autodesk.Revit.DB.Element)
        ' Copies one Robot object's mesh parameters onto the given Revit element, under the same
        ' names used for the project-wide mesh preferences. Nothing is written when the object has
        ' no mesh parameters. The element's category must have these names bound;
        ' SetProjectInfoInstanceBindings does that for walls and floors.
        Dim Preferences As RobotOM.RobotProjectPreferences
        Dim Params As RobotOM.RobotMeshParams

        Preferences = Revit2Robot.TheRobotProjectPreferences
        Params = RobotObj.Mesh.Params
        If Params IsNot Nothing Then

            ' Store the mesh preferences parameters
            StoreRobotProjectInfoItem(Pref_MeshParams_Flag, Params.Flag, RevitElement)
            ' The mesh type is written as a fixed 0 rather than a value taken from Params, and
            ' RetrieveRobotObjectMeshOptions does not read it back.
            StoreRobotProjectInfoItem(Pref_MeshParams_MeshType, 0, RevitElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Coons_ForcingRatio, Params.SurfaceParams.Coons.ForcingRatio, RevitElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Coons_PanelDivisionType, Params.SurfaceParams.Coons.PanelDivisionType, RevitElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_EmittersDefault, Params.SurfaceParams.Delaunay.EmittersDefault, RevitElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_EmittersSmoothing, Params.SurfaceParams.Delaunay.EmittersSmoothing, RevitElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_EmittersUser, Params.SurfaceParams.Delaunay.EmittersUser, RevitElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_H0, Params.SurfaceParams.Delaunay.H0, RevitElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_H_max, Params.SurfaceParams.Delaunay.H_max, RevitElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_Q, Params.SurfaceParams.Delaunay.Q, RevitElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_Type, Params.SurfaceParams.Delaunay.Type, RevitElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_RegularMesh, Params.SurfaceParams.Delaunay.RegularMesh, RevitElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_FiniteElems_ConversionCoeff, Params.SurfaceParams.FiniteElems.ConversionCoeff, RevitElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_FiniteElems_ForcingRatio, Params.SurfaceParams.FiniteElems.ForcingRatio, RevitElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_FiniteElems_Type, Params.SurfaceParams.FiniteElems.Type, RevitElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Generation_Division1, Params.SurfaceParams.Generation.Division1, RevitElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Generation_Division2, Params.SurfaceParams.Generation.Division2, RevitElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Generation_ElementSize, Params.SurfaceParams.Generation.ElementSize, RevitElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Generation_Type, Params.SurfaceParams.Generation.Type, RevitElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Method_ForcingRatio, Params.SurfaceParams.Method.ForcingRatio, RevitElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Method_ImplementDegree, Params.SurfaceParams.Method.ImplementDegree, RevitElement)
            StoreRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Method_Method, Params.SurfaceParams.Method.Method, RevitElement)
        End If
    End Sub

    ''' <summary>
    ''' Checks if the mesh options are present (set) in the given Revit element parameters.
    ''' </summary>
    ''' <param name="Element">the Revit element</param>
    Public Function CanRetrieveMeshOptions(ByVal Element As Autodesk.Revit.DB.Element) As Boolean
        ' Decides whether an element carries usable mesh options by checking Division1, then
        ' Division2, then ElementSize, and stops at the first nonzero value. Without a Division1
        ' parameter the answer is False, even if the other two exist. Example: Division1 0 and
        ' Division2 4 give True without reading ElementSize; all three zero give False.
        Dim Result As Boolean
        Dim Par As Autodesk.Revit.DB.Parameter
        Dim Division1 As Integer
        Dim Division2 As Integer
        Dim ElementSize As Double

        ' Initialization
        Result = False

        ' Check if any analytical mesh option is present ...
        Par = Revit2Robot.TheRevitParameters.GetParameterByDefinitionName(Element, Pref_MeshParams_SurfaceParams_Generation_Division1)
        If Par IsNot Nothing Then
            ElementSize = 0.0
            Division1 = 0
            Division2 = 0
            ' Division1 is read only from an integer parameter; any other storage leaves it at 0
            ' and moves the check on to Division2.
            If Par.StorageType = Autodesk.Revit.DB.StorageType.Integer Then Division1 = Par.AsInteger
            If Division1 = 0 Then
                Par = Revit2Robot.TheRevitParameters.GetParameterByDefinitionName(Element, Pref_MeshParams_SurfaceParams_Generation_Division2)
                If Par IsNot Nothing Then
                    If Par.StorageType = Autodesk.Revit.DB.StorageType.Integer Then Division2 = Par.AsInteger
                End If
                If Division2 = 0 Then
                    Par = Revit2Robot.TheRevitParameters.GetParameterByDefinitionName(Element, Pref_MeshParams_SurfaceParams_Generation_ElementSize)
                    If Par IsNot Nothing Then
                        If Par.StorageType = Autodesk.Revit.DB.StorageType.Double Then ElementSize = Par.AsDouble
                    End If
                End If
            End If
            ' Any nonzero value makes the options count as present, so a negative division or
            ' element size also counts.
            If Division1 <> 0 Or Division2 <> 0 Or ElementSize <> 0.0 Then Result = True
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Checks if the mesh options flag is set in the given Revit element parameters.
    ''' </summary>
    ''' <param name="Element">the Revit element</param>
    Public Function MeshOptionsStored(ByVal Element As Autodesk.Revit.DB.Element) As Boolean
        ' Reports whether the stored mesh flag is nonzero. VB converts the integer to Boolean, so
        ' any nonzero value counts as set, while a missing parameter or 0 counts as not set.
        Dim Result As Boolean
        Dim Par As Autodesk.Revit.DB.Parameter

        ' Initialization
        Result = False

        ' Check if the mesh options flag is set ...
        Par = Revit2Robot.TheRevitParameters.GetParameterByDefinitionName(Element, Pref_MeshParams_Flag)
        If Par IsNot Nothing Then If Par.AsInteger Then Result = True

        Return Result
    End Function

    ''' <summary>
    ''' Retrieves the current RM object mesh options from the given element.
    ''' </summary>
    ''' <param name="RobotObj">the Robot object</param>
    ''' <param name="RevitElement">the Revit element</param>
    Public Sub RetrieveRobotObjectMeshOptions(ByVal RobotObj As RobotOM.RobotObjObject, ByVal RevitElement As Autodesk.Revit.DB.Element)
        ' Restores one Robot object's mesh parameters from the element, but only when
        ' CanRetrieveMeshOptions finds a nonzero division or element size. Values reach Params
        ' through the ByRef copy-back of RetrieveRobotProjectInfoItem, and the mesh type is not
        ' read.
        Dim Preferences As RobotOM.RobotProjectPreferences
        Dim Params As RobotOM.RobotMeshParams
        Dim ParValue As Object

        ' Check if the parameters are stored ...
        If CanRetrieveMeshOptions(RevitElement) Then
            Preferences = Revit2Robot.TheRobotProjectPreferences
            Params = RobotObj.Mesh.Params
            ' Flag is read into a local, so the stored flag is not written into Params.Flag.
            ParValue = Params.Flag
            RetrieveRobotProjectInfoItem(Pref_MeshParams_Flag, ParValue, RevitElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Coons_ForcingRatio, Params.SurfaceParams.Coons.ForcingRatio, RevitElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Coons_PanelDivisionType, Params.SurfaceParams.Coons.PanelDivisionType, RevitElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_EmittersDefault, Params.SurfaceParams.Delaunay.EmittersDefault, RevitElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_EmittersSmoothing, Params.SurfaceParams.Delaunay.EmittersSmoothing, RevitElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_EmittersUser, Params.SurfaceParams.Delaunay.EmittersUser, RevitElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_H0, Params.SurfaceParams.Delaunay.H0, RevitElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_H_max, Params.SurfaceParams.Delaunay.H_max, RevitElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_Q, Params.SurfaceParams.Delaunay.Q, RevitElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_Type, Params.SurfaceParams.Delaunay.Type, RevitElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Delaunay_RegularMesh, Params.SurfaceParams.Delaunay.RegularMesh, RevitElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_FiniteElems_ConversionCoeff, Params.SurfaceParams.FiniteElems.ConversionCoeff, RevitElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_FiniteElems_ForcingRatio, Params.SurfaceParams.FiniteElems.ForcingRatio, RevitElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_FiniteElems_Type, Params.SurfaceParams.FiniteElems.Type, RevitElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Generation_Division1, Params.SurfaceParams.Generation.Division1, RevitElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Generation_Division2, Params.SurfaceParams.Generation.Division2, RevitElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Generation_ElementSize, Params.SurfaceParams.Generation.ElementSize, RevitElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Generation_Type, Params.SurfaceParams.Generation.Type, RevitElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Method_ForcingRatio, Params.SurfaceParams.Method.ForcingRatio, RevitElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Method_ImplementDegree, Params.SurfaceParams.Method.ImplementDegree, RevitElement)
            RetrieveRobotProjectInfoItem(Pref_MeshParams_SurfaceParams_Method_Method, Params.SurfaceParams.Method.Method, RevitElement)
        End If
    End Sub

    ''' <summary>
    ''' Stores the current Robot object labels in the given element.
    ''' </summary>
    ''' <param name="RobotObj">the Robot object</param>
    ''' <param name="RevitElement">the Revit element</param>
    Public Sub StoreRobotObjectLabels(ByVal RobotObj As RobotOM.RobotObjObject, ByVal RevitElement As Autodesk.Revit.DB.Element)
        Dim ParString As String

        ' Builds the object's label text through RobotLabels_ObjGet and stores it under
        ' RMObject_Labels, which is bound on walls and floors.
        RobotLabels.RobotLabels_ObjGet(RobotObj, ParString)
        StoreRobotProjectInfoItem(RMObject_Labels, ParString, RevitElement)
    End Sub

    ''' <summary>
    ''' Retrieves the object labels to the current Robot object from the given element.
    ''' </summary>
    ''' <param name="RobotObj">the Robot object</param>
    ''' <param name="RevitElement">the Revit element</param>
    Public Sub RetrieveRobotObjectLabels(ByVal RobotObj As RobotOM.RobotObjObject, ByVal RevitElement As Autodesk.Revit.DB.Element)
        Dim ParString As String

        ' The object labels
        RetrieveRobotProjectInfoItem(RMObject_Labels, ParString, RevitElement)
        ' Hands the RMObject_Labels text read from the element to RobotLabels_ObjSet, which
        ' applies it to the Robot object.
        RobotLabels.RobotLabels_ObjSet(RobotObj, ParString)
    End Sub

    ''' <summary>
    ''' Stores all the labels for the given bar to the given element as text.
    ''' </summary>
    ''' <param name="RobotObj">the bar to store</param>
    ''' <param name="RevitElement">the element where to store the bar labels</param>
    Public Sub StoreRobotBarLabels(ByVal RobotObj As RobotOM.RobotBar, ByVal RevitElement As Autodesk.Revit.DB.Element)
        Dim ParString As String

        ' Builds the bar's label text through RobotLabels_BarGet and stores it under RMBar_Labels,
        ' which is bound on structural columns and framing.
        RobotLabels.RobotLabels_BarGet(RobotObj, ParString)
        StoreRobotProjectInfoItem(RMBar_Labels, ParString, RevitElement)
    End Sub

    ''' <summary>
    ''' Retrieves from the given element the saved labels for the given bar.
    ''' </summary>
    ''' <param name="RobotObj">the bar to retrieve</param>
    ''' <param name="RevitElement">the element from where to retrieve the bar labels</param>
    ''' <param name="RMSetTypeLabelAcc">bar type label accumulator</param>
    ''' <param name="RMSetBestLabelAcc">best match label accumulator</param>
    Public Sub RetrieveRobotBarLabels(ByVal RobotObj As RobotOM.RobotBar, ByVal RevitElement As Autodesk.Revit.DB.Element, ByVal RMSetTypeLabelAcc As clRMSetLabelAcc, ByVal RMSetBestLabelAcc As clRMSetLabelAcc)
        Dim ParString As String

        ' The bar labels
        RetrieveRobotProjectInfoItem(RMBar_Labels, ParString, RevitElement)
        ' Passes the stored bar label text and both label accumulators to RobotLabels_BarSet; the
        ' accumulators are handed on unchanged by this sub.
        RobotLabels.RobotLabels_BarSet(RobotObj, ParString, RMSetTypeLabelAcc, RMSetBestLabelAcc)
    End Sub

    ''' <summary>
    ''' Stores all the labels for the given node to the given element as text.
    ''' </summary>
    ''' <param name="RobotObj">the node to store</param>
    ''' <param name="RevitElement">the element where to store the node labels</param>
    Public Sub StoreRobotNodeLabels(ByVal RobotObj As RobotOM.RobotNode, ByVal RevitElement As Autodesk.Revit.DB.Element)
        Dim ParString As String

        ' Builds the node's label text through RobotLabels_NodeGet and stores it under
        ' RMNode_Labels on the given element.
        RobotLabels.RobotLabels_NodeGet(RobotObj, ParString)
        StoreRobotProjectInfoItem(RMNode_Labels, ParString, RevitElement)
    End Sub

    ''' <summary>
    ''' Retrieves from the given element the saved labels for the given node.
    ''' </summary>
    ''' <param name="RobotObj">the node to retrieve</param>
    ''' <param name="RevitElement">the element from where to retrieve the node labels</param>
    Public Sub RetrieveRobotNodeLabels(ByVal RobotObj As RobotOM.RobotNode, ByVal RevitElement As Autodesk.Revit.DB.Element)
        Dim ParString As String

        ' the labels
        RetrieveRobotProjectInfoItem(RMNode_Labels, ParString, RevitElement)
        ' Hands the stored node label text to RobotLabels_NodeSet for the given node.
        RobotLabels.RobotLabels_NodeSet(RobotObj, ParString)
    End Sub

    ''' <summary>
    ''' Retrieves the label name of the specified label type of the object saved in the given revit element.
    ''' </summary>
    ''' <param name="RevitElement">the revit element storing the label</param>
    ''' <param name="sLabelType">label type</param>
    ''' <returns>the label name</returns>
    Public Function GetRobotObjectLabelName(ByVal RevitElement As Autodesk.Revit.DB.Element, ByVal sLabelType As String) As String
        Dim ParString As Autodesk.Revit.DB.Parameter
        Dim LabelName As String

        ' Retrieves the actual value of the property
        LabelName = ""
        ' Reads the label text straight from the parameter rather than through
        ' RetrieveRobotProjectInfoItem, and asks RobotLabels_GetLabelName for the sLabelType
        ' entry. The result is empty text when the element has no RMObject_Labels parameter.
        ParString = Revit2Robot.TheRevitParameters.GetParameterByDefinitionName(RevitElement, RMObject_Labels)
        If ParString IsNot Nothing Then
            LabelName = RobotLabels.RobotLabels_GetLabelName(ParString.AsString, sLabelType)
        End If

        Return LabelName
    End Function

    ''' <summary>
    ''' Retrieves the label name of the specified label type of the bar saved in the given revit element.
    ''' </summary>
    ''' <param name="RevitElement">the revit element storing the label</param>
    ''' <param name="sLabelType">label type</param>
    ''' <returns>the label name</returns>
    Public Function GetRobotBarLabelName(ByVal RevitElement As Autodesk.Revit.DB.Element, ByVal sLabelType As String) As String
        Dim ParString As Autodesk.Revit.DB.Parameter
        Dim LabelName As String

        ' Retrieves the actual value of the property
        LabelName = ""
        ' Same lookup as GetRobotObjectLabelName, on the RMBar_Labels parameter; empty text when
        ' it is absent.
        ParString = Revit2Robot.TheRevitParameters.GetParameterByDefinitionName(RevitElement, RMBar_Labels)
        If ParString IsNot Nothing Then
            LabelName = RobotLabels.RobotLabels_GetLabelName(ParString.AsString, sLabelType)
        End If

        Return LabelName
    End Function

    ''' <summary>
    ''' Retrieves the label name of the specified label type of the node saved in the given revit element.
    ''' </summary>
    ''' <param name="RevitElement">the revit element storing the label</param>
    ''' <param name="sLabelType">label type</param>
    ''' <returns>the label name</returns>
    Public Function GetRobotNodeLabelName(ByVal RevitElement As Autodesk.Revit.DB.Element, ByVal sLabelType As String) As String
        Dim ParString As Autodesk.Revit.DB.Parameter
        Dim LabelName As String

        ' Retrieves the actual value of the property
        LabelName = ""
        ' Same lookup as GetRobotObjectLabelName, on the RMNode_Labels parameter; empty text when
        ' it is absent.
        ParString = Revit2Robot.TheRevitParameters.GetParameterByDefinitionName(RevitElement, RMNode_Labels)
        If ParString IsNot Nothing Then
            LabelName = RobotLabels.RobotLabels_GetLabelName(ParString.AsString, sLabelType)
        End If

        Return LabelName
    End Function

    ''' <summary>
    ''' Gets the Robot sections active and returns a string with the active sections separated by semicolons.
    ''' </summary>
    ''' <returns>the string with the Robot sections</returns>
    Public Function GetRobotSectionsActive() As String
        ' Joins the trimmed names of Robot's active section databases with semicolons, in list
        ' order, walking the 1-based list. Example: two entries " A" and "B " give "A;B"; an empty
        ' list gives empty text.
        Dim Result As String
        Dim sName As String
        Dim sSection As String
        Dim SectionsCount As Integer
        Dim SectionCounter As Integer

        ' Initialization
        Result = ""
        sName = ""

        ' Traces the section names
        SectionsCount = Revit2Robot.TheRobotProjectPreferences.SectionsActive.Count
        For SectionCounter = 1 To SectionsCount
            If SectionCounter > 1 Then sName = sName & ";"
            sSection = Trim(Revit2Robot.TheRobotProjectPreferences.SectionsActive.Get(SectionCounter))
            sName = sName & sSection
        Next

        Result = sName
        Return Result
    End Function

    ''' <summary>
    ''' Stores the Robot sections active item in the given Revit element.
    ''' </summary>
    ''' <param name="ProjectInfoElement">the element where to store</param>
    Public Sub StoreRobotSectionsActiveItem(ByVal ProjectInfoElement As Autodesk.Revit.DB.Element)
        ' Stores the joined active-section text. RetrieveRobotProjectInfo compares it with the
        ' current joined text before splitting it again.
        StoreRobotProjectInfoItem(Pref_SectionsActive, GetRobotSectionsActive(), ProjectInfoElement)
    End Sub

    ''' <summary>
    ''' Retrieves the Robot sections active from the given Revit element.
    ''' </summary>
    ''' <param name="ProjectInfoElement">the element where to retrieve</param>
    Public Sub RetrieveRobotSectionsActiveItem(ByVal ProjectInfoElement As Autodesk.Revit.DB.Element)
        ' Splits the stored text on semicolons and adds each trimmed, non-empty name that Find
        ' does not locate. Existing active sections stay, and repeated retrieves do not duplicate
        ' names. Example: "A; B;;C" adds A, B and C if absent and skips the empty piece.
        Dim StoredString As String
        Dim Substring As String
        Dim Position, StartPosition As Integer
        Dim Counter As Integer

        ' Retrieves the sections active
        RetrieveRobotProjectInfoItem(Pref_SectionsActive, StoredString, ProjectInfoElement)

        StartPosition = 1
        Counter = 1
        ' Counter caps the pass at 50 pieces, so anything after the 50th semicolon-separated piece
        ' is ignored. When no further semicolon is found, the rest of the string is taken and the
        ' loop ends.
        Do
            ' InStr with a text comparison finds the next semicolon at or after StartPosition; a
            ' result of 0 means none remains.
            Position = InStr(StartPosition, StoredString, ";", CompareMethod.Text)
            If Position <= 0 Then
                Substring = Trim(Mid(StoredString, StartPosition, Len(StoredString) + 1 - StartPosition))
            Else
                Substring = Trim(Mid(StoredString, StartPosition, Position - StartPosition))
            End If
            ' A Find result of zero or less is taken as not present. Only then is the name added,
            ' so a name already active is left alone.
            If Substring <> "" Then If Revit2Robot.TheRobotProjectPreferences.SectionsActive.Find(Substring) <= 0 Then Revit2Robot.TheRobotProjectPreferences.SectionsActive.Add(Substring)
            If Position <= 0 Then Exit Do
            StartPosition = Position + 1
            Counter = Counter + 1
        Loop While Counter <= 50
    End Sub

    ''' <summary>
    ''' Binds the elements of a Robot units to the given categories.
    ''' </summary>
    ''' <param name="Categories">the Categories to bind to</param>
    ''' <param name="UnitIndex">the unit index</param>
    Public Sub BindRobotUnitsItem(ByVal Categories As Autodesk.Revit.DB.CategorySet, ByVal UnitIndex As Integer)
        ' Binds the three entries of one unit, with the index appended in parentheses. Format
        ' gives the plain decimal index, so index 12 binds RMPref.Units.Name(12) as text and
        ' Precision(12) and E(12) as integers.
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Pref_Units_Name & "(" & Format(UnitIndex) & ")", Revit2Robot.ParTypeText)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Pref_Units_Precision & "(" & Format(UnitIndex) & ")", Revit2Robot.ParTypeInteger)
        Revit2Robot.TheRevitParameters.SetInstanceBinding(Categories, Pref_Units_E & "(" & Format(UnitIndex) & ")", Revit2Robot.ParTypeInteger)
    End Sub

    ''' <summary>
    ''' Stores the Robot units item in the given Revit element.
    ''' </summary>
    ''' <param name="UnitIndex">the unit index</param>
    ''' <param name="ProjectInfoElement">the element where to store</param>
    Public Sub StoreRobotUnitsItem(ByVal UnitIndex As Integer, ByVal ProjectInfoElement As Autodesk.Revit.DB.Element)
        ' Reads unit UnitIndex from Robot and stores its name, precision and E under the indexed
        ' names that BindRobotUnitsItem created.
        Dim UnitData As RobotOM.IRobotUnitData

        ' Retrieves the Robot unit item
        UnitData = Revit2Robot.TheRobotProjectPreferences.Units.Get(UnitIndex)

        ' Stores the robot's unit in the revit document
        StoreRobotProjectInfoItem(Pref_Units_Name & "(" & Format(UnitIndex) & ")", UnitData.Name, ProjectInfoElement)
        StoreRobotProjectInfoItem(Pref_Units_Precision & "(" & Format(UnitIndex) & ")", UnitData.Precision, ProjectInfoElement)
        StoreRobotProjectInfoItem(Pref_Units_E & "(" & Format(UnitIndex) & ")", UnitData.E, ProjectInfoElement)
    End Sub

    ''' <summary>
    ''' Retrieves the Robot units item from the given Revit element.
    ''' </summary>
    ''' <param name="UnitIndex">the unit index</param>
    ''' <param name="ProjectInfoElement">the element from where to retrieve</param>
    Public Sub RetrieveRobotUnitsItem(ByVal UnitIndex As Integer, ByVal ProjectInfoElement As Autodesk.Revit.DB.Element)
        ' Loads one unit from the element and calls Units.Set only if the name, precision or E
        ' differs from the values read at the start. Name and E come back through the ByRef
        ' copy-back into UnitData, while precision goes through a local first.
        Dim UnitData As RobotOM.IRobotUnitData
        Dim OriginalUnitData As RobotOM.IRobotUnitData
        Dim Precision As Integer

        ' Retrieves the Robot unit item
        OriginalUnitData = Revit2Robot.TheRobotProjectPreferences.Units.Get(UnitIndex)
        UnitData = Revit2Robot.TheRobotProjectPreferences.Units.Get(UnitIndex)

        ' Loads the robot's unit from the Revit document
        RetrieveRobotProjectInfoItem(Pref_Units_Name & "(" & Format(UnitIndex) & ")", UnitData.Name, ProjectInfoElement)
        ' Precision starts at 0, so a missing parameter also yields 0.
        RetrieveRobotProjectInfoItem(Pref_Units_Precision & "(" & Format(UnitIndex) & ")", Precision, ProjectInfoElement)
        ' When RM_COMVersion is 20 or lower, a precision of 0 becomes 1; on later versions 0 is
        ' kept. Example: stored 0 at version 20 gives 1, and stored 3 gives 3 on any version.
        If RobotCOMVersion.RM_COMVersion <= 20 And Precision = 0 Then
            UnitData.Precision = 1
        Else
            UnitData.Precision = Precision
        End If
        RetrieveRobotProjectInfoItem(Pref_Units_E & "(" & Format(UnitIndex) & ")", UnitData.E, ProjectInfoElement)

        ' The names compare ignoring case, so a stored unit name that differs only in letter case
        ' does not trigger Units.Set on its own.
        If (OriginalUnitData.Name = UnitData.Name) = False Or OriginalUnitData.Precision <> UnitData.Precision Or OriginalUnitData.E <> UnitData.E Then
            Revit2Robot.TheRobotProjectPreferences.Units.Set(UnitIndex, UnitData)
        End If
    End Sub

    ''' <summary>
    ''' Checks if the Robot units have been stored in the given Revit element.
    ''' </summary>
    ''' <param name="ProjectInfoElement">the element where to check</param>
    ''' <returns>true if the units have been stored, false otherwise</returns>
    Public Function RobotUnitsStored(ByVal ProjectInfoElement As Autodesk.Revit.DB.Element) As Boolean
        ' Treats units as stored when the name of unit 1 is non-empty; the other 16 are not
        ' checked. SynchronizeUnits relies on this to leave Robot's unit system alone once a
        ' document has saved its units.
        Dim Index As Integer
        Dim Result As Boolean
        Dim StoredString As String

        ' Initialization
        Index = 1
        Result = False
        StoredString = ""

        ' Loads the first robot's unit from the Revit document
        RetrieveRobotProjectInfoItem(Pref_Units_Name & "(" & Format(Index) & ")", StoredString, ProjectInfoElement)
        If StoredString <> "" Then Result = True

        Return Result
    End Function

    ''' <summary>
    ''' Stores a parameter in the current Revit document.
    ''' </summary>
    ''' <param name="ParName">the parameter name</param>
    ''' <param name="ParValue">the parameter value</param>
    ''' <param name="Element">the element</param>
    '''
    ''' <remarks>This method cares also to keep track of the elements updated in the transaction.</remarks>
    Public Sub StoreRobotProjectInfoItem(ByVal ParName As String, ByVal ParValue As Object, ByVal Element As Autodesk.Revit.DB.Element)
        ' Writes ParValue into the named parameter of Element, converted to the parameter's
        ' storage kind. It does nothing when the name is not found, the value already matches, or
        ' the parameter is read-only. For elements other than project information, writes are
        ' reported through SignalOtherUpdate and InsertUpdatedElement as the branches below show.
        ' Writes to project information are never reported.
        Dim Par As Autodesk.Revit.DB.Parameter, NewString As String, NewDouble As Double, NewInteger As Integer
        Dim UseInstanceData As Boolean
        Dim Changed As Boolean = False

        ' Check if the parameters are used ...
        Par = Revit2Robot.TheRevitParameters.GetParameterByDefinitionName(Element, ParName)
        ' A name GetParameterByDefinitionName does not find on the element ends the call silently,
        ' with no error for the caller.
        If Par Is Nothing Then Exit Sub

        UseInstanceData = True
        ' Elements are matched to the project information element by id value. Only other elements
        ' have their updates reported below.
        If Element.Id.Value <> RevitUtl.TheRevitProjectInfoElement.Id.Value Then UseInstanceData = False

        ' Stores the parameter in the Revit document
        If Par.StorageType = Autodesk.Revit.DB.StorageType.Double Then
            ' The conversion from Object follows VB's implicit rules. A Boolean or numeric string
            ' is converted, and a value that cannot be converted raises an exception.
            NewDouble = ParValue
            If Not (NewDouble = Par.AsDouble) Then
                If Not Par.IsReadOnly Then
                    If UseInstanceData = False Then
                        ' A change counts only when both the old and the new values are nonzero.
                        ' Example on a wall: 2.5 to 3.0 records the element, while 0 to 3.0 only
                        ' calls SignalOtherUpdate.
                        If (Par.AsDouble = 0.0) = False And (NewDouble = 0.0) = False Then Changed = True
                    End If
                    Par.Set(NewDouble)
                    ' Reading back after Set catches a write the parameter did not keep. The
                    ' element is then not recorded, though SignalOtherUpdate still runs for other
                    ' elements.
                    If NewDouble <> Par.AsDouble Then Changed = False
                    If Changed = True Then
                        RevitUtlCommon.InsertUpdatedElement(Element)
                    ElseIf UseInstanceData = False Then
                        RevitUtlCommon.SignalOtherUpdate()
                    End If
                End If
            End If
        End If

        ' Integer branch, with the same rules as the double branch, except that SignalOtherUpdate
        ' runs only when the read-back matches, alongside InsertUpdatedElement when the change
        ' counts. Example on a wall: 3 to 5 signals and records; 0 to 5 only signals; a Set that
        ' does not stick does neither.
        If Par.StorageType = Autodesk.Revit.DB.StorageType.Integer Then
            NewInteger = ParValue
            If Not (NewInteger = Par.AsInteger) Then
                If Not Par.IsReadOnly Then
                    ' And binds tighter than AndAlso, so this reads as: not project information,
                    ' and both the old and new values nonzero.
                    If Not UseInstanceData AndAlso Par.AsInteger <> 0 And NewInteger <> 0 Then Changed = True
                    Par.Set(NewInteger)
                    If NewInteger <> Par.AsInteger Then
                        Changed = False
                    Else
                        If Not UseInstanceData Then RevitUtlCommon.SignalOtherUpdate()
                    End If
                    If Changed = True Then RevitUtlCommon.InsertUpdatedElement(Element)
                End If
            End If
        End If

        ' Text branch, following the integer rules with empty text in place of zero. VB string
        ' comparison treats a Nothing AsString as empty, so a parameter never set compares equal
        ' to empty text.
        If Par.StorageType = Autodesk.Revit.DB.StorageType.String Then
            NewString = ParValue
            If Not (NewString = Par.AsString) Then
                If Not Par.IsReadOnly Then
                    If Not UseInstanceData AndAlso Par.AsString <> "" And NewString <> "" Then Changed = True
                    Par.Set(NewString)
                    If NewString <> Par.AsString Then
                        Changed = False
                    Else
                        If Not UseInstanceData Then RevitUtlCommon.SignalOtherUpdate()
                    End If
                    If Changed = True Then RevitUtlCommon.InsertUpdatedElement(Element)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Retrieves a RM project info parameter in the current Revit document.
    ''' </summary>
    ''' <param name="ParName">the parameter name</param>
    ''' <param name="ParValue">the (returned) parameter value</param>
    ''' <param name="ProjectInfoElement">the element to which the project info is associated</param>
    Public Sub RetrieveRobotProjectInfoItem(ByVal ParName As String, ByRef ParValue As Object, ByVal ProjectInfoElement As Autodesk.Revit.DB.Element)
        ' Reads the named parameter into ParValue as a double, integer or text, by the parameter's
        ' storage kind. ParValue is left untouched when the parameter is missing or already equal.
        ' Callers therefore either seed ParValue with a current value, so that missing means keep,
        ' or pass a Robot property, so that VB's ByRef copy-back writes the result into it.
        Dim Par As Autodesk.Revit.DB.Parameter

        Par = Revit2Robot.TheRevitParameters.GetParameterByDefinitionName(ProjectInfoElement, ParName)
        If Par IsNot Nothing Then

            ' Loads the parameter from the ProjectInfo
            If Par.StorageType = Autodesk.Revit.DB.StorageType.Double Then If ParValue <> Par.AsDouble Then ParValue = Par.AsDouble
            ' These comparisons are late-bound on Object and follow Option Compare Text. A stored
            ' text that differs only in case from ParValue is not copied in.
            If Par.StorageType = Autodesk.Revit.DB.StorageType.Integer Then If ParValue <> Par.AsInteger Then ParValue = Par.AsInteger
            If Par.StorageType = Autodesk.Revit.DB.StorageType.String Then
                If ParValue <> Par.AsString Then
                    ParValue = Par.AsString
                    If ParValue Is Nothing Then ParValue = "" ' to avoid an exception when 'Par.AsString' is 'Nothing'
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Synchronizes the Robot settings with the internal preferences of the software.
    ''' </summary>
    ''' <param name="robotProjectPreferences"></param>
    ''' <param name="robotPreferences"></param>
    Public Sub SynchronizeSettings(ByVal robotProjectPreferences As RobotOM.IRobotProjectPreferences, ByVal robotPreferences As RobotOM.IRobotPreferences)
        ' Runs the three synchronizations in a fixed order: units against the Revit display
        ' system, then a regional settings check that may log a warning, then section databases
        ' for the selected region.
        SynchronizeUnits(robotProjectPreferences)
        SynchronizeRegionalSettings(robotPreferences)
        SynchronizeDatabases(robotProjectPreferences)
    End Sub

    ''' <summary>
    ''' Synchronizes the Robot units with the internal preferences of the software only if the project information has no RM units stored.
    ''' </summary>
    ''' <param name="robotProjectPreferences"></param>
    Public Sub SynchronizeUnits(ByVal robotProjectPreferences As RobotOM.IRobotProjectPreferences)
        ' Gets the system unit
        Dim useMetricAsDefaultUnit As Boolean = robotProjectPreferences.Units.UseMetricAsDefault
        ' Switches Robot's default unit system to match the Revit document, but only when no units
        ' are stored on project information, and refreshes Robot units after switching. Example: a
        ' metric document, Robot defaulting to imperial and no stored units gives metric. Once
        ' units are stored, Robot's setting is kept.
        If RevitUtl.TheRevitDocument.DisplayUnitSystem = Autodesk.Revit.DB.DisplayUnit.METRIC Then
            If Not useMetricAsDefaultUnit AndAlso Not RobotUnitsStored(RevitUtl.TheRevitProjectInfoElement) Then
                robotProjectPreferences.Units.UseMetricAsDefault = True
                robotProjectPreferences.Units.Refresh()
            End If
        ElseIf RevitUtl.TheRevitDocument.DisplayUnitSystem = Autodesk.Revit.DB.DisplayUnit.IMPERIAL Then
            If useMetricAsDefaultUnit AndAlso Not RobotUnitsStored(RevitUtl.TheRevitProjectInfoElement) Then
                robotProjectPreferences.Units.UseMetricAsDefault = False
                robotProjectPreferences.Units.Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks the Robot regional settings against the selected regional settings.
    ''' </summary>
    ''' <param name="robotPreferences"></param>
    Public Sub SynchronizeRegionalSettings(ByVal robotPreferences As RobotOM.IRobotPreferences)
        ' Loads regional settings into the REX preferences, falling back to defaults when loading
        ' returns False or throws. It then compares the selected region's country code with
        ' Robot's country setting. A mismatch only adds a warning to the log; nothing is changed.
        Dim rexPreferences As Autodesk.REX.Framework.IREXPreferences2
        rexPreferences = Progress.m_REXAppContext.Engine.Preferences

        Dim rexStorage As Global.REX.Common.Revit.Storage.REXStorageGeneral
        rexStorage = New Global.REX.Common.Revit.Storage.REXStorageGeneral
        rexStorage.Setup(RevitUtl.TheRevitApplication)
        Try
            If Not rexStorage.LoadRegionalSettings(rexPreferences) Then
                rexPreferences.RegionalSettings.LoadDefaults()
            End If
        Catch ex As Exception
            rexPreferences.RegionalSettings.LoadDefaults()
        End Try

        Dim regional As Autodesk.REX.Framework.REXRegional = rexPreferences.RegionalSettings.Selected
        ' AndAlso short-circuits, so GetLanguage is asked only when a region is selected and its
        ' country code is above 0; otherwise no check is made.
        If (Not regional Is Nothing) AndAlso regional.CountryCode > 0 _
            AndAlso regional.CountryCode <> robotPreferences.GetLanguage(RobotOM.IRobotLanguage.I_L_COUNTRY) Then
            Revit2Robot.TheLog.AddWarning(String.Format(My.Resources.R2R_WarnRegionalSettings, regional.Country), 0)
        End If

    End Sub

    ''' <summary>
    ''' Synchronizes the Robot databases with the internal preferences of the software.
    ''' </summary>
    ''' <param name="robotProjectPreferences"></param>
    Public Sub SynchronizeDatabases(ByVal robotProjectPreferences As RobotOM.IRobotProjectPreferences)
        ' Adds to Robot's active sections each database that the REX Robot catalogue lists for the
        ' selected region, matched by name after stripping a PRO or JST suffix. Names that Find
        ' already locates are not added again.
        Dim rexPreferences As Autodesk.REX.Framework.IREXPreferences2
        rexPreferences = Progress.m_REXAppContext.Engine.Preferences

        Dim robotCatalogue As Autodesk.REX.Framework.REXCatalogue
        robotCatalogue = rexPreferences.RegionalSettings.Catalogues.GetOne(Autodesk.REX.Framework.REXCatalogues.KnownNames.Robot)

        ' Synchronizes with the selected region
        Dim regional As Autodesk.REX.Framework.REXRegional
        regional = rexPreferences.RegionalSettings.Selected
        Dim databases As List(Of Autodesk.REX.Framework.REXDatabase)
        ' GetByRegion is queried with the selected region's name, so only that region's databases
        ' are considered.
        databases = robotCatalogue.Databases.GetByRegion(regional.Name)
        For Each rexDatabase As Autodesk.REX.Framework.REXDatabase In databases
            Dim databaseName As String = rexDatabase.Name
            ' Removes the PRO or JST suffix (the last 3 characters)
            If Len(databaseName) > 3 Then
                Dim characters As String
                ' The suffix test upper-cases the last three characters, so lower- or mixed-case
                ' suffixes are stripped too. Names of three characters or fewer are kept whole.
                ' Example: "ABCpro" becomes "ABC", while "PRO" stays "PRO".
                characters = Right(databaseName, 3).ToUpper
                If characters = "PRO" Or characters = "JST" Then databaseName = Left(databaseName, Len(databaseName) - 3)
            End If
            If robotProjectPreferences.SectionsActive.Find(databaseName) <= 0 Or robotProjectPreferences.SectionsActive.Count = 0 Then
                robotProjectPreferences.SectionsActive.Add(databaseName)
            End If
        Next

    End Sub

End Module
