// Stand-in for the CAD host's structural enums (the names the parts use; values are the stand-in's own unless the parts cast them).
namespace Autodesk.Revit.DB.Structure
{
    public enum StructuralType
    {
        NonStructural,
        Beam,
        Brace,
        Column,
        Footing,
    }

    public enum StructuralMaterialType
    {
        Undefined,
        Steel,
        Concrete,
        Wood,
        Other,
        PrecastConcrete,
        Generic,
        Aluminum
    }

    public enum StructuralInstanceUsage
    {
        Undefined = -1,
        Automatic,
        Column,
        Girder,
        Joist,
        Purlin,
        Brace,
        HorizontalBracing,
        KickerBracing,
        TrussChord,
        TrussWeb,
        Wall,
        Other,
        // the VB part's spellings
        KBracing = KickerBracing,
        VerticalBracing = Brace
    }

    public enum AnalyticalStructuralRole
    {
        StructuralRoleUnset,
        StructuralRoleBeam,
        StructuralRoleColumn,
        StructuralRoleMember,
        StructuralRoleGirder,
        StructuralRoleWall,
        StructuralRoleFloor,
        StructuralRolePanel,
        StructuralRoleSlab,
        StructuralRoleCurtainWall,
        StructuralRoleGeneric
    }

    public enum AnalyzeAs
    {
        NotApplicable,
        NotForAnalysis,
        Gravity,
        Lateral,
        GravityLateral,
        SlabOneWay,
        SlabTwoWay,
        Mat,
        Hosted,
        Slab,
        Hanger,
        SlabOnGrade,
        NotForModel,
        CentreLine,
        // the VB part's spelling
        Hangerstrut = Hanger
    }

    public enum AnalyticalCurveSelector
    {
        WholeCurve,
        StartPoint,
        EndPoint
    }

    public enum ReleaseType
    {
        Fixed,
    }

    /// <summary>The parts cast the BOUNDARY_CONDITIONS_TYPE value to this: Point=0, Line=1, Area=2.</summary>
    public enum BoundaryConditionsType
    {
        Point = 0,
        Line = 1,
        Area = 2
    }

    /// <summary>The parts cast the BOUNDARY_DIRECTION_* values to and from this: Fixed=0, Release=1, Spring=2.</summary>
    public enum TranslationRotationValue
    {
        Fixed = 0,
        Release = 1,
        Spring = 2
    }

    public enum LoadOrientTo
    {
        Project,
        WorkPlane,
        HostLocalCoordinateSystem
    }

    public enum LoadCaseCategory
    {
        Dead,
        Live,
        Seismic,
        Snow,
        Wind,
        Accidental,
        Temperature,
        RoofLive
    }

    /// <summary>The parts cast 0/1 to this: Combination=0, Envelope=1.</summary>
    public enum LoadCombinationType
    {
        Combination = 0,
        Envelope = 1
    }

    public enum LoadCombinationState
    {
        ServiceabilityMax,
        ServiceabilityMin,
        StrengthMax,
        StrengthMin,
        UltimateMax,
        UltimateMin,
        UserDefined,
        // the VB part's spellings
        Serviceability = ServiceabilityMax,
        Ultimate = UltimateMax
    }
}
