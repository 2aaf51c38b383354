// Stand-in for the analysis host's COM API enumerations (namespace RobotOM): only the values the parts use.
namespace RobotOM
{
    public enum IRobotDirectory { IRD_ROBOT_EX, I_DIRECTORY_BINARY }

    public enum IRobotProjectType
    {
        I_PT_RYSZARD, I_PT_MACHINERY, I_PT_BUILDING, I_PT_SHELL, I_PT_VOLUMETRIC, I_PT_TRUSS_2D, I_PT_TRUSS_3D, I_PT_GRILLAGE,
        I_PT_FRAME_2D, I_PT_FRAME_3D, I_PT_AXISYMMETRIC, I_PT_PLATE, I_PT_STRUCTURE_GEOMETRY, I_PT_STRUCTURE_GEOMETRY_FRAME3D,
        I_PT_FRAME_BIM,
    }

    /// <summary>Element kinds; the parts also pass the raw value -2 for bars and objects together.</summary>
    public enum IRobotObjectType { I_OT_NODE, I_OT_BAR, I_OT_OBJECT, I_OT_CASE }

    public enum IRobotLabelType
    {
        I_LT_SUPPORT, I_LT_MATERIAL, I_LT_BAR_SECTION, I_LT_BAR_CABLE, I_LT_BAR_RELEASES, I_LT_BAR_MEMBER_TYPE,
        I_LT_RC_FOR_REINF_BAR, I_LT_NODE_RIGID_LINK, I_LT_PANEL_THICKNESS, I_LT_PANEL_CALC_MODEL,
        I_LT_PANEL_REINFORCEMENT, I_LT_CLADDING, I_LT_BAR_OFFSET, I_LT_BAR_ELASTIC_GROUND, I_LT_BAR_GEO_IMPERFECTIONS,
        I_LT_BAR_NONLINEAR_HINGE, I_LT_BAR_BRACKET, I_LT_BAR_STRUCTURE_TYPE, I_LT_MEMBER_REINFORCEMENT_PARAMS,
        I_LT_PANEL_REINFGROUP, I_LT_PANEL_CALCULATIONINTERVAL,
        I_LT_BAR_RELEASE = I_LT_BAR_RELEASES, I_LT_MEMBER_TYPE = I_LT_BAR_MEMBER_TYPE, I_LT_RIGID_LINK_PARAMETERS = I_LT_NODE_RIGID_LINK,
    }

    public enum IRobotPredefinedLabel
    {
        I_PLN_CONCRETE, I_PRE_LT_RC_BEAM, I_PRE_LT_RC_COLUMN, I_PRE_LT_TIMBER_BEAM, I_PRE_LT_TIMBER_COLUMN,
        I_PRE_LT_TIMBER_OTHERS, I_PRL_PANEL_DEFLECTION_CONTROL_AS_RIGID_PLATE, I_PRL_PANEL_DEFLECTION_CONTROL_BENDING,
        I_PRL_PANEL_REINFORCEMENT_ONLY_MESH_GEN, I_PL_STEEL_BEAM, I_PL_STEEL_COLUMN, I_PL_STEEL_BRACE, I_PL_BESTLABEL,
        IRP_LA_PANEL_REINFGROUP, IRP_LA_PANEL_CALCULATIONINTERVAL, IRP_O_PANEL_TYPE,
        I_PL_CONCRETE_BEAM = I_PRE_LT_RC_BEAM, I_PL_CONCRETE_COLUMN = I_PRE_LT_RC_COLUMN, I_PL_TIMBER_BEAM = I_PRE_LT_TIMBER_BEAM,
        I_PL_TIMBER_COLUMN = I_PRE_LT_TIMBER_COLUMN, I_PL_TIMBER_BRACE = I_PRE_LT_TIMBER_OTHERS,
    }

    /// <summary>
    /// Structural type of bars and objects; the other beam/column names (a flexion bar is a beam, a compression bar a
    /// column) are the bar ones under further names.
    /// </summary>
    public enum IRobotObjectStructuralType
    {
        I_OST_BAR_GENERAL, I_OST_BAR_BEAM, I_OST_BAR_COLUMN, I_OST_BAR_CABLE, I_OST_GENERAL_2D, I_OST_Meshed, I_OST_Shell,
        I_OST_PANEL_SLAB, I_OST_PANEL_WALL,
        I_OST_BEAM = I_OST_BAR_BEAM, I_OST_COLUMN = I_OST_BAR_COLUMN, I_ST_BEAM = I_OST_BAR_BEAM, I_ST_COLUMN = I_OST_BAR_COLUMN,
        I_OST_BAR_FLEXION = I_OST_BAR_BEAM, I_OST_BAR_COMPRESSION = I_OST_BAR_COLUMN,
    }

    /// <summary>Material types; I_MT_ALL stands for any type.</summary>
    public enum IRobotMaterialType { I_MT_OTHER, I_MT_STEEL, I_MT_CONCRETE, I_MT_TIMBER, I_MT_ALUMINIUM, I_MT_ALL }

    public enum IRobotNodeSupportFixingDirection { I_NSFD_UX, I_NSFD_UY, I_NSFD_UZ, I_NSFD_RX, I_NSFD_RY, I_NSFD_RZ }

    public enum IRobotCladdingType { I_CT_WALL, I_CT_SLAB }

    public enum IRobotMeshGenerationType { I_MGT_DEFAULT, I_MGT_ELEMENT_SIZE }

    /// <summary>How the local x axis of an object is given: by default (its local system), by a vector, or along a global axis.</summary>
    public enum IRobotObjLocalXDirDefinitionType
    {
        I_ODT_DEFAULT, I_ODT_Vector, I_OLXDDT_GLOBAL_DIR,
        I_OLXDDT_LOCAL = I_ODT_DEFAULT, I_OLXDDT_CARTESIAN = I_ODT_Vector,
    }

    public enum IRobotGeoSegmentType { I_GST_LINE, I_GST_ARC }

    public enum IRobotGeoObjectType { I_GOT_CONTOUR, I_GOT_POLYLINE, I_GOT_CIRCLE }

    public enum IRobotComponentType
    {
        I_CT_GEO_POINT_3D, I_CT_GEO_CONTOUR, I_CT_GEO_POLYLINE, I_CT_GEO_SEGMENT_LINE, I_CT_GEO_SEGMENT_ARC,
        I_CT_GEO_LAYER, I_CT_POINTS_ARRAY, I_CT_RESULT_QUERY_PARAMS, I_CT_STRUCTURE_GEOMETRY_ANALYSER,
        I_CT_STRUCT_GEOMETRY_ANALYSER = I_CT_STRUCTURE_GEOMETRY_ANALYSER,
    }

    public enum IRobotCaseType { I_CT_SIMPLE, I_CT_GENERATED, I_CT_COMBINATION, I_CT_CODE_COMBINATION }

    public enum IRobotCaseNature
    {
        I_CN_PERMANENT, I_CN_EXPLOATATION, I_CN_WIND, I_CN_SNOW, I_CN_TEMPERATURE, I_CN_ACCIDENTAL, I_CN_SEISMIC,
    }

    public enum IRobotCaseAnalizeType { I_CAT_STATIC_LINEAR, I_CAT_COMB }

    public enum IRobotCombinationType { I_CBT_ULS, I_CBT_SLS, I_CBT_ACC, I_CBT_SEI, I_CBT_ULS_PLUS, I_CBT_SLS_PLUS, I_CBT_ACC_PLUS }

    public enum IRobotCodeCmbFlag { I_CCR_ACCORDING_TO_CODE, I_CCR_USER }

    /// <summary>Load record types; the numbers are the ones the plug-in passes as raw values.</summary>
    public enum IRobotLoadRecordType
    {
        I_LRT_NODE_FORCE = 0, I_LRT_BAR_FORCE_CONCENTRATED = 3, I_LRT_BAR_MOMENT_DISTRIBUTED = 4, I_LRT_BAR_UNIFORM = 5,
        I_LRT_BAR_TRAPEZOIDALE = 6, I_LRT_DEAD = 7, I_LRT_LINEAR_3D = 19, I_LRT_NODE_FORCE_IN_POINT = 23, I_LRT_UNIFORM = 26,
        I_LRT_IN_CONTOUR = 28,
    }

    public enum IRobotBarSectionType
    {
        I_BST_STANDARD, I_BST_NS_I, I_BST_NS_II, I_BST_NS_T, I_BST_NS_C, I_BST_NS_DBL_C, I_BST_NS_BOX, I_BST_NS_BOX_3,
        I_BST_NS_RECT, I_BST_NS_DRECT, I_BST_NS_TUBE, I_BST_NS_CROSS, I_BST_NS_POLYGON, I_BST_NS_I_ASYM, I_BST_NS_H,
        I_BST_NS_I_MONOSYM = I_BST_NS_II, I_BST_NS_POLYGONAL = I_BST_NS_POLYGON,
    }

    public enum IRobotBarSectionShapeType
    {
        I_BSST_UNKNOWN, I_BSST_BOX, I_BSST_CHANNEL, I_BSST_TUBE, I_BSST_RECT_HOLLOW, I_BSST_ROUND_BAR,
        I_BSST_CONCR_BEAM, I_BSST_CONCR_BEAM_I, I_BSST_CONCR_BEAM_RECT, I_BSST_CONCR_BEAM_T,
        I_BSST_CONCR_COL_C, I_BSST_CONCR_COL_HC, I_BSST_CONCR_COL_L, I_BSST_CONCR_COL_P, I_BSST_CONCR_COL_QC,
        I_BSST_CONCR_COL_R, I_BSST_CONCR_COL_T, I_BSST_CONCR_COL_Z,
        I_BSST_USER_BOX, I_BSST_USER_BOX_3, I_BSST_USER_CIRC_FILLED, I_BSST_USER_CROSS, I_BSST_USER_C_SHAPE,
        I_BSST_USER_DBL_C, I_BSST_USER_DRECT, I_BSST_USER_I_BISYM, I_BSST_USER_I_MONOSYM, I_BSST_USER_POLYGON,
        I_BSST_USER_RECT, I_BSST_USER_TUBE, I_BSST_USER_T_SHAPE, I_BSST_WOOD_CIRC, I_BSST_WOOD_RECT, I_BSST_ROLLED_I,
        I_BSST_HEA, I_BSST_HEB, I_BSST_UPN, I_BSST_RECT, I_BSST_ROND, I_BSST_TRON, I_BSST_USER_BOX_2, I_BSST_USER_H_SHAPE,
        I_BSST_USER_I_ASYM, I_BSST_WOOD_DRECT,
        I_BSST_CONCR_COL_CH = I_BSST_CONCR_COL_HC, I_BSST_CONCR_COL_CQ = I_BSST_CONCR_COL_QC, I_BSST_USER_POLYGONAL = I_BSST_USER_POLYGON,
    }

    /// <summary>Computed section values; IRBSD_ROTATION_G is the section's own rotation (gamma).</summary>
    public enum IRobotBarSectionDataValue { I_BSDV_ALUX_Y, I_BSDV_GAMMA, IRBSD_ROTATION_G = I_BSDV_GAMMA }

    /// <summary>Concrete section dimensions; the names per shape (beam, column, I, T) are the plain ones under further names.</summary>
    public enum IRobotBarSectionConcreteDataValue
    {
        I_BSCDV_B, I_BSCDV_BF, I_BSCDV_BF1, I_BSCDV_BF2, I_BSCDV_D, I_BSCDV_H, I_BSCDV_H1, I_BSCDV_H2, I_BSCDV_HF,
        I_BSCDV_HF1, I_BSCDV_HF2, I_BSCDV_L1, I_BSCDV_L2, I_BSCDV_N,
        I_BSCDV_BEAM_B = I_BSCDV_B, I_BSCDV_BEAM_H = I_BSCDV_H, I_BSCDV_COL_DE = I_BSCDV_D, I_BSCDV_COL_N = I_BSCDV_N,
        I_BSCDV_COL_H1 = I_BSCDV_H1, I_BSCDV_COL_H2 = I_BSCDV_H2, I_BSCDV_COL_L1 = I_BSCDV_L1, I_BSCDV_COL_L2 = I_BSCDV_L2,
        I_BSCDV_I_BF1 = I_BSCDV_BF1, I_BSCDV_I_BF2 = I_BSCDV_BF2, I_BSCDV_I_HF1 = I_BSCDV_HF1, I_BSCDV_I_HF2 = I_BSCDV_HF2,
        I_BSCDV_T_BF = I_BSCDV_BF, I_BSCDV_T_HF = I_BSCDV_HF,
    }

    public enum IRobotBarSectionNonstdDataValue
    {
        I_BSNDV_I_H, I_BSNDV_I_B, I_BSNDV_I_TW, I_BSNDV_I_TF,
        I_BSNDV_II_H, I_BSNDV_II_B1, I_BSNDV_II_B2, I_BSNDV_II_TW, I_BSNDV_II_TF1, I_BSNDV_II_TF2,
        I_BSNDV_T_H, I_BSNDV_T_B, I_BSNDV_T_TW, I_BSNDV_T_TF,
        I_BSNDV_C_H, I_BSNDV_C_B, I_BSNDV_C_TW, I_BSNDV_C_TF,
        I_BSNDV_DBL_C_H, I_BSNDV_DBL_C_B, I_BSNDV_DBL_C_B1, I_BSNDV_DBL_C_TW, I_BSNDV_DBL_C_TF,
        I_BSNDV_BOX_H, I_BSNDV_BOX_B, I_BSNDV_BOX_TW, I_BSNDV_BOX_TF,
        I_BSNDV_BOX_3_H, I_BSNDV_BOX_3_B, I_BSNDV_BOX_3_B1, I_BSNDV_BOX_3_B2, I_BSNDV_BOX_3_TW, I_BSNDV_BOX_3_TF, I_BSNDV_BOX_3_TF2,
        I_BSNDV_RECT_H, I_BSNDV_RECT_B, I_BSNDV_RECT_T,
        I_BSNDV_DRECT_H, I_BSNDV_DRECT_B, I_BSNDV_DRECT_D,
        I_BSNDV_TUBE_D, I_BSNDV_TUBE_T,
        I_BSNDV_CROSS_L1, I_BSNDV_CROSS_T1, I_BSNDV_CROSS_L2, I_BSNDV_CROSS_T2, I_BSNDV_CROSS_L3, I_BSNDV_CROSS_T3, I_BSNDV_CROSS_L4, I_BSNDV_CROSS_T4,
        I_BSNDV_POLYGON_D, I_BSNDV_POLYGON_N, I_BSNDV_POLYGON_T, I_BSNDV_POLYGON_INSCRIBED,
        I_BSNDV_II_B, I_BSNDV_II_TF,
        // monosymmetric I (II_*, MI_*) and polygon (POLYGON_*, POLYGONAL_*) under both spellings
        I_BSNDV_MI_H = I_BSNDV_II_H, I_BSNDV_MI_B1 = I_BSNDV_II_B1, I_BSNDV_MI_B2 = I_BSNDV_II_B2, I_BSNDV_MI_TW = I_BSNDV_II_TW,
        I_BSNDV_MI_TF1 = I_BSNDV_II_TF1, I_BSNDV_MI_TF2 = I_BSNDV_II_TF2,
        I_BSNDV_POLYGONAL_DE = I_BSNDV_POLYGON_D, I_BSNDV_POLYGONAL_N = I_BSNDV_POLYGON_N, I_BSNDV_POLYGONAL_T = I_BSNDV_POLYGON_T,
        I_BSNDV_POLYGONAL_INSCRIBED = I_BSNDV_POLYGON_INSCRIBED,
    }

    public enum IRobotLanguage { I_L_ENGLISH = 0, I_L_COUNTRY = 2 }

    public enum IRobotLicenseEntitlement { I_RLE_LT_REVIT2RSA, I_LE_BUILDING360 }

    public enum IRobotLicenseEntitlementStatus { I_LEST_IS_ENTITLED, I_LEST_IS_NOT_ENTITLED, IRLES_UNCKECKED, IRLES_NOTSIGNEDINTO360 }

    public enum IRobotUnitType { I_UT_DIM_LENGTH = 2 }

    public enum IRobotCodeType
    {
        I_CT_STEEL_STRUCTURES, I_CT_STEEL_CONNECTIONS, I_CT_TIMBER_STRUCTURES, I_CT_RC_REAL_REINF, I_CT_RC_THEORETICAL_REINF,
        I_CT_FOUNDATIONS_DESIGN, I_CT_SNOW_WIND_LOADS, I_CT_SEISMIC_LOADS, I_CT_MOVING_LOADS, I_CT_CODE_COMBINATIONS,
    }

    public enum IRobotDatabaseType { I_DBT_PROFILE }

    public enum IRobotProjectSaveFormat { I_PSF_STR }

    public enum IRobotViewProjection { I_VP_ISOMETRIC_Z = 3, I_VP_ISOMETRIC_SW = 4 }

    public enum IRobotViewDisplayAttributes
    {
        I_VDA_PANEL_INTERIOR, I_VDA_PANEL_THICKNESS, I_VDA_BAR_SPECIALNODES, I_VDA_BAR_FRAME, I_VDA_DRAW_PICFRAME, I_VDA_PICFRAME_SCALE,
    }

    public enum IRobotStructuralAxisGridType { I_SAGT_CARTESIAN }

    public enum IRobotGeoCoordinateAxis { I_GCA_X, I_GCA_Z = 2 }

    public enum IRobotGeoCoordinateSystem { I_GCS_GLOBAL, I_GCS_LOCAL }

    /// <summary>The cardinal point a bar is offset to; 0 is none.</summary>
    public enum IRobotBarOffsetAutoPosition
    {
        I_BOAP_BOTTOM_LEFT = 1, I_BOAP_BOTTOM_MIDDLE, I_BOAP_BOTTOM_RIGHT, I_BOAP_MIDDLE_LEFT, I_BOAP_CENTER, I_BOAP_MIDDLE_RIGHT,
        I_BOAP_TOP_LEFT, I_BOAP_TOP_MIDDLE, I_BOAP_TOP_RIGHT,
    }

    /// <summary>A released (1) or fixed (0) end direction.</summary>
    public enum IRobotBarEndReleaseValue { I_BERV_NONE = 0, I_BERV_STD = 1 }

    /// <summary>A bar working in compression or tension only; 0 is both.</summary>
    public enum IRobotBarTensionCompression { I_BTC_COMPRESSION_ONLY = 1, I_BTC_TENSION_ONLY = 2 }

    public enum IRobotThicknessType { I_TT_HOMOGENEOUS }

    public enum IRobotThicknessUpliftType { I_TUT_NONE }

    public enum IRobotThicknessHomoType { I_THT_CONSTANT }

    /// <summary>Predefined selections; both names select the nodes that carry a support.</summary>
    public enum IRobotPredefinedSelection { I_PS_NODE_SUPPORTED, I_PS_SUPPORTS = I_PS_NODE_SUPPORTED }

    public enum IRobotBackgroundVisibilityRangeType { I_BVRT_ACTIVE_TASK }

    public enum IRobotProjectComponentType { I_PCT_CBEAM, I_PCT_CCOLUMN, I_PCT_CFOOTING, I_PCT_CSLAB }

    public enum IRJointConnectionDefType { I_JCDT_JOINTONLY }

    public enum IRJointConnectionType
    {
        I_JCT_KNEE_BOLTED, I_JCT_KNEE_WELDED, I_JCT_COL_FIXED, I_JCT_COL_PINNED, I_JCT_BEAM_COLUMN, I_JCT_BEAM_GIRDER,
        I_JCT_ANGLE, I_JCT_COL_CONCR, I_JCT_GUSSET_CROSS, I_JCT_GUSSET_FLANGE, I_JCT_GUSSET_SIMPLE, I_JCT_TUBE,
    }

    public enum IRobotParamValueType { I_PVT_STRING }

    public enum IRobotResultParamType
    {
        I_RPT_BAR, I_RPT_NODE, I_RPT_PANEL, I_RPT_LOAD_CASE, I_RPT_RESULT_POINT_COORDINATES, I_RPT_BAR_DIV_COUNT,
        I_RPT_BAR_EXTREMUM_TYPE, I_RPT_RESULTS_LOCAL_AXES, I_RPT_MAX_BUFFER_SIZE, I_RPT_LAYER, I_RPT_SMOOTHING, I_RPT_DIR_X,
        I_RPT_DIR_X_DEFTYPE,
    }

    public enum IRobotResultQueryReturnType { I_RQRT_MORE_AVAILABLE, I_RQRT_DONE }

    public enum IRobotDegreeOfFreedom { I_DOF_UX, I_DOF_UY, I_DOF_UZ, I_DOF_RX, I_DOF_RY, I_DOF_RZ }

    public enum IRobotFeLayerType { I_FLT_MIDDLE }

    public enum IRobotFeResultSmoothing { I_FRS_NODAL_AVE }

    // Design-code parameter values of member-type labels
    public enum IRDimBuckDiagramLRFD { I_LDC_BD_NONE, I_LDC_BD_RECTANGULAR_1, I_BDL_FREE_FREE, I_BDL_FIXED_FIXED }
    public enum IRDimBuckDiagramEC3 { I_LDC_BD_NONE, I_LDC_BD_RECTANGULAR_1, I_BDE_FREE_FREE, I_BDE_FIXED_FIXED }
    public enum IRDimBuckDiagramNS34 { I_LDC_BD_NONE, I_LDC_BD_RECTANGULAR_1, I_BDN_FREE_FREE, I_BDN_FIXED_FIXED_ROOF_PURLIN }
    public enum IRDimBuckDiagramCM66 { I_LDC_BD_NONE, I_LDC_BD_RECTANGULAR_1, I_BDC_FREE_FREE, I_BDC_FIXED_FIXED }
    public enum IRDimBuckDiagramBS59 { I_LDC_BD_NONE, I_LDC_BD_RECTANGULAR_1, I_BDB_FREE_FREE, I_BDB_FIXED_FIXED }
    public enum IRDimBuckDiagramBS59_2000 { I_LDC_BD_NONE, I_LDC_BD_DOUBLE_SYMMETRIC_3, I_BDB59_2000_FREE_FREE, I_BDB59_2000_FIXED_FIXED }
    public enum IRDimLatBuckCoefDiagramLRFD { I_LDC_LBCD_EQUAL_14, I_LBCDL_ONE }
    public enum IRDimLatBuckCoefDiagramNS34 { I_LDC_LBCD_EQUAL_14, I_LBCDN_ONE }
    public enum IRDimLatBuckCoefDiagramCM66 { I_LDC_LBCD_EQUAL_14, I_LBCDC_ONE }
    public enum IRDimLatBuckCoeffDiagramEC3 { I_LDC_LBCC_EQUAL_14, I_LBCDE_ONE }
    public enum IRDimLatBuckCbCoeffDiagramLRFD { I_LDC_LBCC_LINEAR_M, I_LBCCDL_NONE }
    public enum IRDimLatBuckLengthCoefDiagramBS59 { I_LDC_LBLCD_EQUAL_12_B, I_LBLCD59_ONE }
    public enum IRDimLatBuckLengthCoefDiagramBS59_2000 { I_LDC_LBLCD_EQUAL_12_B, I_LBLCD59_2000_ONE }
    public enum IRDimLaterBuckTypeEC3 { I_LBT_BENDING_CURVATURE_UNDEFORMED, I_LBT_B_UNIFORM_S_B_C_M, I_LBTE_NONE, I_LBTE_TENSION_FIELD_ACTION_GIRDERS }
    public enum IRDimLaterBuckTypeCM66 { I_LBT_STANDARD, I_LBT_B_UNIFORM_S_B_C_M, I_LBTC_NONE, I_LBTC_FULL }
    public enum IRDimLaterBuckTypeBS59 { I_LBT_STANDARD, I_LBT_B_UNIFORM_S_B_C_M, I_LBTB_NONE, I_LBTB_FULL }
    public enum IRDimLaterBuckTypeBS59_2000 { I_LBT_STANDARD, I_LBT_B_UNIFORM_S_B_C_M, I_LBTB59_2000_NONE, I_LBTB59_2000_FULL }
    public enum IRDimLoadLevelEC3 { I_LT_SHEAR_CENTRE, I_LT_BOTTOM_FLANGE, I_LLE_OTHERS, I_LLE_SELECTED_MEMBER }
    public enum IRDimLoadLevelNS34 { I_LT_SHEAR_CENTRE, I_LT_BOTTOM_FLANGE, I_LLN_OTHERS, I_LLN_SELECTED_MEMBER }
    public enum IRDimLoadLevelCM66 { I_LT_SHEAR_CENTRE, I_LT_BOTTOM_FLANGE, I_LLC_OTHERS, I_LLC_SELECTED_MEMBER }
    public enum IRDimLoadTypeEC3 { I_LT_NONE, I_LT_POSITIVE_BENDING, I_LTE_CONSTANT_WITHOUT_MOMENT, I_LTE_CONSTANT_WITH_MOMENT }
    public enum IRDimLoadTypeNS34 { I_LT_NONE, I_LT_POSITIVE_BENDING, I_LTN_RESTRAINED, I_LTN_UNBRACED }
    public enum IRDimLoadTypeCM66 { I_LT_NONE, I_LT_POSITIVE_BENDING, I_LTC_ONLY_CENTRIC_COMPRESSION, I_LTC_TRANSVERSAL_AND_CENT_COMPR_WITHOUT_MOMENT }
}
