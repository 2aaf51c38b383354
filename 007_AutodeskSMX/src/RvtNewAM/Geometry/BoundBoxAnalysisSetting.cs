/*
 * Holds six per-face tolerances (bottom, top, left, right, front, back) for bounding-box analysis.
 * The parameterless constructor applies REXGeometry.EpsilonLength to all six faces, and the
 * single-value constructor copies one tolerance to every face.
 */
namespace Autodesk.SMX.RvtNewAM.Geometry
{
    class BoundBoxAnalysisSetting
    {
        public double BottomEpsilon { get; set; }
        public double TopEpsilon { get; set; }
        public double LeftEpsilon { get; set; }
        public double RightEpsilon { get; set; }
        public double FrontEpsilon { get; set; }
        public double BackEpsilon { get; set; }
        public BoundBoxAnalysisSetting() : this(Autodesk.SMX.Core.REXGeometry.EpsilonLength)
        {
        }
        public BoundBoxAnalysisSetting(double eps) : this(eps, eps, eps, eps, eps, eps)
        {
        }
        /// <summary>
        /// Values are stored exactly as given, with no check of sign or range.
        /// </summary>
        public BoundBoxAnalysisSetting(double bottom, double top, double left, double right, double front, double back)
        {
            this.BottomEpsilon = bottom;
            this.TopEpsilon = top;
            this.LeftEpsilon = left;
            this.RightEpsilon = right;
            this.FrontEpsilon = front;
            this.BackEpsilon = back;
        }
    }
}
