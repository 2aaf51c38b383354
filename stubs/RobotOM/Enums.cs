// Stand-in for the analysis host's COM API enumerations (namespace RobotOM): only the values the parts use.
namespace RobotOM
{
    public enum IRobotDirectory { IRD_ROBOT_EX }

    public enum IRobotProjectType { I_PT_RYSZARD, I_PT_MACHINERY, I_PT_BUILDING, I_PT_SHELL, I_PT_VOLUMETRIC }

    public enum IRobotObjectType { I_OT_NODE, I_OT_BAR, I_OT_OBJECT }

    public enum IRobotLabelType
    {
        I_LT_SUPPORT, I_LT_MATERIAL, I_LT_BAR_SECTION, I_LT_BAR_CABLE, I_LT_BAR_RELEASES, I_LT_BAR_MEMBER_TYPE,
        I_LT_RC_FOR_REINF_BAR, I_LT_NODE_RIGID_LINK, I_LT_PANEL_THICKNESS, I_LT_PANEL_CALC_MODEL,
        I_LT_PANEL_REINFORCEMENT, I_LT_CLADDING,
    }

    public enum IRobotPredefinedLabel
    {
        I_PLN_CONCRETE, I_PRE_LT_RC_BEAM, I_PRE_LT_RC_COLUMN, I_PRE_LT_TIMBER_BEAM, I_PRE_LT_TIMBER_COLUMN,
        I_PRE_LT_TIMBER_OTHERS, I_PRL_PANEL_DEFLECTION_CONTROL_AS_RIGID_PLATE, I_PRL_PANEL_DEFLECTION_CONTROL_BENDING,
        I_PRL_PANEL_REINFORCEMENT_ONLY_MESH_GEN,
    }

    /// <summary>Structural type of bars and objects; the plain beam/column names are the bar ones under a second name.</summary>
    public enum IRobotObjectStructuralType
    {
        I_OST_BAR_GENERAL, I_OST_BAR_BEAM, I_OST_BAR_COLUMN, I_OST_BAR_CABLE, I_OST_GENERAL_2D, I_OST_Meshed, I_OST_Shell,
        I_OST_BEAM = I_OST_BAR_BEAM, I_OST_COLUMN = I_OST_BAR_COLUMN,
    }

    public enum IRobotMaterialType { I_MT_OTHER, I_MT_STEEL, I_MT_CONCRETE, I_MT_TIMBER }

    public enum IRobotNodeSupportFixingDirection { I_NSFD_UX, I_NSFD_UY, I_NSFD_UZ, I_NSFD_RX, I_NSFD_RY, I_NSFD_RZ }

    public enum IRobotCladdingType { I_CT_WALL, I_CT_SLAB }

    public enum IRobotMeshGenerationType { I_MGT_DEFAULT, I_MGT_ELEMENT_SIZE }

    public enum IRobotObjLocalXDirDefinitionType { I_ODT_DEFAULT, I_ODT_Vector }

    public enum IRobotGeoObjectType { I_GOT_CONTOUR, I_GOT_POLYLINE, I_GOT_CIRCLE }

    public enum IRobotComponentType
    {
        I_CT_GEO_POINT_3D, I_CT_GEO_CONTOUR, I_CT_GEO_POLYLINE, I_CT_GEO_SEGMENT_LINE, I_CT_GEO_SEGMENT_ARC,
        I_CT_GEO_LAYER, I_CT_POINTS_ARRAY,
    }

    public enum IRobotCaseType { I_CT_SIMPLE, I_CT_GENERATED, I_CT_COMBINATION, I_CT_CODE_COMBINATION }

    public enum IRobotCaseNature
    {
        I_CN_PERMANENT, I_CN_EXPLOATATION, I_CN_WIND, I_CN_SNOW, I_CN_TEMPERATURE, I_CN_ACCIDENTAL, I_CN_SEISMIC,
    }

    public enum IRobotCaseAnalizeType { I_CAT_STATIC_LINEAR, I_CAT_COMB }

    public enum IRobotCombinationType { I_CBT_ULS, I_CBT_SLS, I_CBT_ACC, I_CBT_SEI, I_CBT_ULS_PLUS, I_CBT_SLS_PLUS, I_CBT_ACC_PLUS }

    public enum IRobotCodeCmbFlag { I_CCR_ACCORDING_TO_CODE, I_CCR_USER }

    public enum IRobotLoadRecordType
    {
        I_LRT_NODE_FORCE, I_LRT_NODE_FORCE_IN_POINT, I_LRT_BAR_FORCE_CONCENTRATED, I_LRT_BAR_UNIFORM,
        I_LRT_BAR_TRAPEZOIDALE, I_LRT_BAR_MOMENT_DISTRIBUTED, I_LRT_DEAD, I_LRT_UNIFORM, I_LRT_IN_CONTOUR, I_LRT_LINEAR_3D,
    }

    public enum IRobotBarSectionType
    {
        I_BST_STANDARD, I_BST_NS_I, I_BST_NS_II, I_BST_NS_T, I_BST_NS_C, I_BST_NS_DBL_C, I_BST_NS_BOX, I_BST_NS_BOX_3,
        I_BST_NS_RECT, I_BST_NS_DRECT, I_BST_NS_TUBE, I_BST_NS_CROSS, I_BST_NS_POLYGON,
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
    }

    public enum IRobotBarSectionDataValue { I_BSDV_AX, I_BSDV_ALUX_Y, I_BSDV_GAMMA }

    public enum IRobotBarSectionConcreteDataValue
    {
        I_BSCDV_B, I_BSCDV_BF, I_BSCDV_BF1, I_BSCDV_BF2, I_BSCDV_D, I_BSCDV_H, I_BSCDV_H1, I_BSCDV_H2, I_BSCDV_HF,
        I_BSCDV_HF1, I_BSCDV_HF2, I_BSCDV_L1, I_BSCDV_L2, I_BSCDV_N,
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
    }

    // Design-code parameter values of member-type labels
    public enum IRDimBuckDiagramLRFD { I_LDC_BD_NONE, I_LDC_BD_RECTANGULAR_1 }
    public enum IRDimBuckDiagramEC3 { I_LDC_BD_NONE, I_LDC_BD_RECTANGULAR_1 }
    public enum IRDimBuckDiagramNS34 { I_LDC_BD_NONE, I_LDC_BD_RECTANGULAR_1 }
    public enum IRDimBuckDiagramCM66 { I_LDC_BD_NONE, I_LDC_BD_RECTANGULAR_1 }
    public enum IRDimBuckDiagramBS59 { I_LDC_BD_NONE, I_LDC_BD_RECTANGULAR_1 }
    public enum IRDimBuckDiagramBS59_2000 { I_LDC_BD_NONE, I_LDC_BD_DOUBLE_SYMMETRIC_3 }
    public enum IRDimLatBuckCoefDiagramLRFD { I_LDC_LBCD_EQUAL_14 }
    public enum IRDimLatBuckCoefDiagramNS34 { I_LDC_LBCD_EQUAL_14 }
    public enum IRDimLatBuckCoefDiagramCM66 { I_LDC_LBCD_EQUAL_14 }
    public enum IRDimLatBuckCoeffDiagramEC3 { I_LDC_LBCC_EQUAL_14 }
    public enum IRDimLatBuckCbCoeffDiagramLRFD { I_LDC_LBCC_LINEAR_M }
    public enum IRDimLatBuckLengthCoefDiagramBS59 { I_LDC_LBLCD_EQUAL_12_B }
    public enum IRDimLatBuckLengthCoefDiagramBS59_2000 { I_LDC_LBLCD_EQUAL_12_B }
    public enum IRDimLaterBuckTypeEC3 { I_LBT_BENDING_CURVATURE_UNDEFORMED, I_LBT_B_UNIFORM_S_B_C_M }
    public enum IRDimLaterBuckTypeCM66 { I_LBT_STANDARD, I_LBT_B_UNIFORM_S_B_C_M }
    public enum IRDimLaterBuckTypeBS59 { I_LBT_STANDARD, I_LBT_B_UNIFORM_S_B_C_M }
    public enum IRDimLaterBuckTypeBS59_2000 { I_LBT_STANDARD, I_LBT_B_UNIFORM_S_B_C_M }
    public enum IRDimLoadLevelEC3 { I_LT_SHEAR_CENTRE, I_LT_BOTTOM_FLANGE }
    public enum IRDimLoadLevelNS34 { I_LT_SHEAR_CENTRE, I_LT_BOTTOM_FLANGE }
    public enum IRDimLoadLevelCM66 { I_LT_SHEAR_CENTRE, I_LT_BOTTOM_FLANGE }
    public enum IRDimLoadTypeEC3 { I_LT_NONE, I_LT_POSITIVE_BENDING }
    public enum IRDimLoadTypeNS34 { I_LT_NONE, I_LT_POSITIVE_BENDING }
    public enum IRDimLoadTypeCM66 { I_LT_NONE, I_LT_POSITIVE_BENDING }
}
