// Helpers of the CAD host stand-in: point-on-curve and point-in-contour tests used by hosted loads and supports.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    internal static class GeometryUtil
    {
        /// <summary>Tolerance of "lies on" tests (feet).</summary>
        public const double OnTolerance = 1e-4;

        public static bool IsOnCurve(Curve curve, XYZ point) => curve.DistanceTo(point) < OnTolerance;

        public static bool IsOnLoop(CurveLoop loop, XYZ point) => loop.Any(c => IsOnCurve(c, point));

        /// <summary>Point in the plane of a planar loop and inside it or on its boundary.</summary>
        public static bool IsInsideLoop(CurveLoop loop, XYZ point)
        {
            if (IsOnLoop(loop, point))
                return true;
            if (!loop.HasPlane())
                return false;
            Plane plane = loop.GetPlane();
            if (Math.Abs((point - plane.Origin).DotProduct(plane.Normal)) > OnTolerance)
                return false;
            List<XYZ> pts = loop.Points();
            double u = (point - plane.Origin).DotProduct(plane.XVec), v = (point - plane.Origin).DotProduct(plane.YVec);
            bool inside = false;
            for (int i = 0, j = pts.Count - 1; i < pts.Count; j = i++)
            {
                double ui = (pts[i] - plane.Origin).DotProduct(plane.XVec), vi = (pts[i] - plane.Origin).DotProduct(plane.YVec);
                double uj = (pts[j] - plane.Origin).DotProduct(plane.XVec), vj = (pts[j] - plane.Origin).DotProduct(plane.YVec);
                if ((vi > v) != (vj > v) && u < (uj - ui) * (v - vi) / (vj - vi) + ui)
                    inside = !inside;
            }
            return inside;
        }

        public static Curve Translated(Curve curve, XYZ offset) => curve.CreateTransformed(Transform.CreateTranslation(offset));

        public static Curve Reversed(Curve curve)
        {
            if (curve is Arc arc)
            {
                IList<XYZ> pts = arc.Tessellate();
                return Arc.Create(arc.GetEndPoint(1), arc.GetEndPoint(0), pts[pts.Count / 2]);
            }
            return Line.CreateBound(curve.GetEndPoint(1), curve.GetEndPoint(0));
        }
    }
}
