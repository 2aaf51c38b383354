// Stand-in for the analysis host's member-type label data: design-code parameters of steel members (plain property bags).
namespace RobotOM
{
    public interface IRDimMembDefData
    {
        /// <summary>The parameters of the design code the project uses (one of the IRDimMembParams* bags).</summary>
        object CodeParams { get; }
    }

    /// <summary>Member type data; the project designs steel to the EC3 code.</summary>
    public partial class RDimMembDefData : IRDimMembDefData
    {
        /// <summary>
        /// In this stub the bag is always the EC3 parameters, whatever design code is chosen. In
        /// the real object, the bag's class follows the active steel design code, so casting it to
        /// another IRDimMembParams* interface fails here.
        /// </summary>
        public object CodeParams { get; private set; } = new RDimMembParamsEC3();
    }

    public interface IRDimMembParamsEC3
    {
        double BuckLengthCoeffY { get; set; }
        double BuckLengthCoeffZ { get; set; }
        double MaterCoeffGamma0 { get; set; }
        double MaterCoeffGamma1 { get; set; }
        double TensAreaNetGros { get; set; }
        IRDimBuckDiagramEC3 BucklingDiagramY { get; set; }
        IRDimBuckDiagramEC3 BucklingDiagramZ { get; set; }
        IRDimLaterBuckTypeEC3 LatBuckType { get; set; }
        IRDimLatBuckCoeffDiagramEC3 LatCoeffLowerFlange { get; set; }
        IRDimLatBuckCoeffDiagramEC3 LatCoeffUpperFlange { get; set; }
        IRDimLoadLevelEC3 LoadLevel { get; set; }
        IRDimLoadTypeEC3 LoadTypeY { get; set; }
        IRDimLoadTypeEC3 LoadTypeZ { get; set; }
    }

    public partial class RDimMembParamsEC3 : IRDimMembParamsEC3
    {
        public double BuckLengthCoeffY { get; set; } = 1;
        public double BuckLengthCoeffZ { get; set; } = 1;
        public double MaterCoeffGamma0 { get; set; } = 1;
        public double MaterCoeffGamma1 { get; set; } = 1;
        public double TensAreaNetGros { get; set; } = 1;
        public IRDimBuckDiagramEC3 BucklingDiagramY { get; set; }
        public IRDimBuckDiagramEC3 BucklingDiagramZ { get; set; }
        public IRDimLaterBuckTypeEC3 LatBuckType { get; set; }
        public IRDimLatBuckCoeffDiagramEC3 LatCoeffLowerFlange { get; set; }
        public IRDimLatBuckCoeffDiagramEC3 LatCoeffUpperFlange { get; set; }
        public IRDimLoadLevelEC3 LoadLevel { get; set; }
        public IRDimLoadTypeEC3 LoadTypeY { get; set; }
        public IRDimLoadTypeEC3 LoadTypeZ { get; set; }
    }

    // Parameter bags of the other design codes (no project here uses them)
    public interface IRDimMembParamsCB71 { }

    public interface IRDimMembParamsLRFD
    {
        double BuckLenghtCoeffY { get; set; }
        double BuckLenghtCoeffZ { get; set; }
        double FactAnetto { get; set; }
        int LatBuck { get; set; }
        double LatBuckCbCoeff { get; set; }
        IRDimLatBuckCoefDiagramLRFD LatBuckCoef_LowFlan { get; set; }
        IRDimLatBuckCoefDiagramLRFD LatBuckCoef_UppFlan { get; set; }
        IRDimBuckDiagramLRFD BucklingDiagramY { get; set; }
        IRDimBuckDiagramLRFD BucklingDiagramZ { get; set; }
        IRDimLatBuckCbCoeffDiagramLRFD LatBuckCbCoeffDiagram { get; set; }
    }

    public interface IRDimMembParamsNS34
    {
        double BuckLenghtCoeffY { get; set; }
        double BuckLenghtCoeffZ { get; set; }
        int LatBuck { get; set; }
        IRDimLatBuckCoefDiagramNS34 LatBuckCoef_LowFlan { get; set; }
        IRDimLatBuckCoefDiagramNS34 LatBuckCoef_UppFlan { get; set; }
        double TensAreaNetGros { get; set; }
        IRDimBuckDiagramNS34 BucklingDiagramY { get; set; }
        IRDimBuckDiagramNS34 BucklingDiagramZ { get; set; }
        IRDimLoadLevelNS34 LoadLevel { get; set; }
        IRDimLoadTypeNS34 LoadTypeY { get; set; }
        IRDimLoadTypeNS34 LoadTypeZ { get; set; }
    }

    public interface IRDimMembParamsCM66
    {
        double BuckLenghtCoeffY { get; set; }
        double BuckLenghtCoeffZ { get; set; }
        IRDimLatBuckCoefDiagramCM66 LatBuckCoef_LowFlan { get; set; }
        IRDimLatBuckCoefDiagramCM66 LatBuckCoef_UppFlan { get; set; }
        double TensAreaNetGros { get; set; }
        IRDimBuckDiagramCM66 BucklingDiagramY { get; set; }
        IRDimBuckDiagramCM66 BucklingDiagramZ { get; set; }
        IRDimLaterBuckTypeCM66 LatBuckType { get; set; }
        IRDimLoadLevelCM66 LoadLevel { get; set; }
        IRDimLoadTypeCM66 LoadTypeY { get; set; }
        IRDimLoadTypeCM66 LoadTypeZ { get; set; }
    }

    public interface IRDimMembParamsBS59
    {
        double BuckLengthCoeffY { get; set; }
        double BuckLengthCoeffZ { get; set; }
        IRDimBuckDiagramBS59 BucklingDiagramY { get; set; }
        IRDimBuckDiagramBS59 BucklingDiagramZ { get; set; }
        IRDimLaterBuckTypeBS59 LatBuckType { get; set; }
        IRDimLatBuckLengthCoefDiagramBS59 LatBuckLengthCoef_LowFlan { get; set; }
        IRDimLatBuckLengthCoefDiagramBS59 LatBuckLengthCoef_UppFlan { get; set; }
    }

    public interface IRDimMembParamsBS59_2000
    {
        double BuckLengthCoeffY { get; set; }
        double BuckLengthCoeffZ { get; set; }
        IRDimBuckDiagramBS59_2000 BucklingDiagramY { get; set; }
        IRDimBuckDiagramBS59_2000 BucklingDiagramZ { get; set; }
        IRDimLaterBuckTypeBS59_2000 LatBuckType { get; set; }
        IRDimLatBuckLengthCoefDiagramBS59_2000 LatBuckLengthCoef_LowFlan { get; set; }
        IRDimLatBuckLengthCoefDiagramBS59_2000 LatBuckLengthCoef_UppFlan { get; set; }
    }
}
