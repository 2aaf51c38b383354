namespace Autodesk.SMX.RSA.ElementUtils
{
    // Indices of the value slots of the analysis host's load records (IRobotLoadRecord.SetValue/GetValue).
    // Slot -1 is the "hosted" flag of in-contour records, so no index here is -1.

    /// <summary>Nodal and point loads, as written on import.</summary>
    internal enum ENodalLoad
    {
        I_BL_FX_VALUE = 0, I_BL_FY_VALUE = 1, I_BL_FZ_VALUE = 2,
        I_BL_MX_VALUE = 3, I_BL_MY_VALUE = 4, I_BL_MZ_VALUE = 5,
        I_BL_DISTANCE = 6, I_BL_REL_DISTANCE = 7,
        I_IL_COORD_X = 8, I_IL_COORD_Y = 9, I_IL_COORD_Z = 10,
    }

    /// <summary>Nodal and point loads, as read on export: the same slots as ENodalLoad.</summary>
    internal enum EPointLoad
    {
        I_BL_FX_VALUE = ENodalLoad.I_BL_FX_VALUE, I_BL_FY_VALUE = ENodalLoad.I_BL_FY_VALUE, I_BL_FZ_VALUE = ENodalLoad.I_BL_FZ_VALUE,
        I_BL_MX_VALUE = ENodalLoad.I_BL_MX_VALUE, I_BL_MY_VALUE = ENodalLoad.I_BL_MY_VALUE, I_BL_MZ_VALUE = ENodalLoad.I_BL_MZ_VALUE,
        I_BL_DISTANCE = ENodalLoad.I_BL_DISTANCE, I_BL_REL_DISTANCE = ENodalLoad.I_BL_REL_DISTANCE,
        I_IL_COORD_X = ENodalLoad.I_IL_COORD_X, I_IL_COORD_Y = ENodalLoad.I_IL_COORD_Y, I_IL_COORD_Z = ENodalLoad.I_IL_COORD_Z,
    }

    /// <summary>
    /// Bar loads: the load at point A (VALUE) and at point B (END_LOAD), whether their positions are relative,
    /// the relative (REL_DIST) or absolute (DISTANCE) positions of A and B, projection, local axes and offsets.
    /// </summary>
    internal enum ELinearLoad
    {
        I_LL_VALUE_V = 0, I_LL_VALUE_P = 1, I_LL_VALUE_S = 2,
        I_LL_END_LOAD_V = 3, I_LL_END_LOAD_P = 4, I_LL_END_LOAD_S = 5,
        I_LL_REL_DISTANCE = 6, I_LL_REL_DIST_A = 7, I_LL_REL_DIST_B = 8,
        I_LL_DISTANCE_A = 9, I_LL_DISTANCE_B = 10,
        I_LL_PROJECTION = 11, I_LL_LOCAL_LOAD = 12,
        I_LL_OFFSET_X = 13, I_LL_OFFSET_Y = 14, I_LL_OFFSET_Z = 15,
    }

    /// <summary>Area loads: the forces at up to three points (the P and S ones 3 and 6 slots after the V ones).</summary>
    internal enum EArealLoad
    {
        I_LL_GLOBAL_FORCE_X_V = 0, I_LL_GLOBAL_FORCE_Y_V = 1, I_LL_GLOBAL_FORCE_Z_V = 2,
        I_LL_GLOBAL_FORCE_X_P = 3, I_LL_GLOBAL_FORCE_Y_P = 4, I_LL_GLOBAL_FORCE_Z_P = 5,
        I_LL_GLOBAL_FORCE_X_S = 6, I_LL_GLOBAL_FORCE_Y_S = 7, I_LL_GLOBAL_FORCE_Z_S = 8,
        I_LL_COUNT_POINTS_V = 9, I_LL_LOCAL_LOAD = 10, I_LL_PROJECTION_V = 11,
    }

    /// <summary>Linear 3D loads: forces and moments at the first point (0-5) and at the second one (6-11), as export reads them.</summary>
    internal enum ELinearFieldLoad
    {
        I_LL_FORCE_X_FIRST = 0, I_LL_FORCE_Y_FIRST = 1, I_LL_FORCE_Z_FIRST = 2,
        I_LL_MOMENT_X_FIRST = 3, I_LL_MOMENT_Y_FIRST = 4, I_LL_MOMENT_Z_FIRST = 5,
        I_LL_FORCE_X_SECOND = 6, I_LL_FORCE_Y_SECOND = 7, I_LL_FORCE_Z_SECOND = 8,
        I_LL_MOMENT_X_SECOND = 9, I_LL_MOMENT_Y_SECOND = 10, I_LL_MOMENT_Z_SECOND = 11,
        I_LL_PROJECTION = 12, I_LL_LOCAL_LOAD = 13,
    }
}
