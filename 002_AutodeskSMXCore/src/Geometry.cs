/*
 * Provides tolerance-based geometry helpers for model nodes: comparing points, angles and moduli
 * within a fixed 1e-6 tolerance, converting and normalizing angles, and rounding values. Node ids
 * are turned into coordinates through SMXModel.NodesById and then into flat x,y,z double arrays.
 * The contour routines walk those arrays edge by edge and pass each edge to REXGeometry for
 * point-on-line, inside and intersection tests. DoSegmentsContainCommonSubsegment builds on those
 * tests to decide whether two node segments overlap along a stretch of positive length. All
 * members except the empty constructor are static, and no state is shared.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Media.Media3D;
using Autodesk.SMX.Core.Schema;

namespace Autodesk.SMX.Core
{
    public class Geometry
    {
        /// <summary>
        /// Absolute tolerance used by the point, angle and modulus comparisons, and as the rounding
        /// step in RoundToEps and GetDoubleHashCode.
        /// </summary>
        public static double Eps
        {
            get { return _eps; }
        }

        public static Vector3D VectorEps
        {
            get { return new Vector3D(Eps, Eps, Eps); }
        }

        public static bool PointsEqual(Point3D p0, Point3D p1)
        {
            // Measures Euclidean distance, so two points that are 1e-6 apart on one axis still
            // count as equal.
            var v = (p0 - p1);
            return (v.Length <= _eps);
        }

        /// <summary>
        /// Compares the length of the axis's XY projection with its full length, which is the sine
        /// of its tilt from Z, against 0.001. So (0.0005, 0, 1) counts as vertical and (0.01, 0, 1)
        /// does not. A zero-length axis returns false instead of dividing by zero.
        /// </summary>
        public static bool IsVerticalBar(Vector3D axis)
        {
            Vector3D xyAxis = new Vector3D(axis.X, axis.Y, 0);
            if (axis.Length <= _eps)
                return false;
            return (xyAxis.Length / axis.Length <= _epsVerticalBar);
        }

        public static double Rad2Deg(double angleRad)
        {
            return angleRad / Math.PI * 180;
        }

        /// <summary>
        /// Returns radians in the range -π..π from Atan2 of the sine (the cross product projected
        /// onto the axis) and the cosine. Turning from (1,0,0) to (0,1,0) about (0,0,1): the cross
        /// product of to and from is (0,0,-1), giving -π/2.
        /// </summary>
        public static double DirectedAngle(Vector3D vectorFrom, Vector3D vectorTo, Vector3D axis)
        {
            // Vector3D is a struct passed by value, so normalizing here leaves the caller's
            // vectors untouched.
            vectorFrom.Normalize();
            vectorTo.Normalize();
            axis.Normalize();

            // return value will be positive if the angle goes counterclockwise when looking to the direction of the axis
            return Math.Atan2(Vector3D.DotProduct(Vector3D.CrossProduct(vectorTo, vectorFrom), axis), Vector3D.DotProduct(vectorFrom, vectorTo));
        }

        /// <summary>
        /// Subtracting floor(angle/360)·360 lands the angle in [0, 360), then values above 180 are
        /// shifted down, giving (-180, 180]. So 270 becomes -90, -190 becomes 170, and 540 becomes
        /// 180.
        /// </summary>
        public static double NormalizeDegAngleToMinusPlus180(double gammaDeg)
        {
            double angleDeg = gammaDeg;

            // Normalize to 0-360 and wrap
            angleDeg -= Math.Floor(angleDeg / 360) * 360;

            // Now to -180 - +180
            if (angleDeg > 180)
            {
                angleDeg -= 360;
            }

            return angleDeg;
        }

        /// <summary>
        /// Rounds to a multiple of Eps by flooring d/Eps plus a fixed offset below one half, then
        /// dividing by 1/Eps. For example 0.0000025 gives 2.5 + 0.48… = 2.98…, which floors to 2,
        /// so the result is 2e-6 and an exact half rounds down.
        /// </summary>
        public static double RoundToEps(double d)
        {
            return Math.Floor((d / Eps) + 0.48047582343843369688704335788445) / (1.0 / Eps);
        }

        /// <summary>
        /// Applies the 1e-6 tolerance directly to degree values with no wrap-around, so -180 and
        /// 180 are not equal.
        /// </summary>
        public static bool AngleEqual(double angleDeg0, double angleDeg1)
        {
            return (Math.Abs(angleDeg0 - angleDeg1) <= _eps);
        }

        public static double Deg2Rad(double angleDeg)
        {
            return angleDeg * Math.PI / 180.0;
        }

        /// <summary>
        /// Uses an absolute 1e-6 difference, the same test as RotSpringModulusEqual.
        /// </summary>
        public static bool SpringModulusEqual(double springModulus1, double springModulus2)
        {
            return Math.Abs(springModulus1 - springModulus2) <= _eps;
        }

        public static bool RotSpringModulusEqual(double springModulus1, double springModulus2)
        {
            return Math.Abs(springModulus1 - springModulus2) <= _eps;
        }

        /// <summary>
        /// Equal ids return true at once. Otherwise, distinct nodes that share a location within
        /// Eps are also treated as the same.
        /// </summary>
        public static bool CompareNodes(int nodeId1, int nodeId2, SMXModel smx)
        {
            if (nodeId1 == nodeId2)
                return true;

            var p1 = GetCooridinates(nodeId1, smx);
            var p2 = GetCooridinates(nodeId2, smx);

            return PointsEqual(p1, p2);
        }


        public static Point3D GetCooridinates(long node, SMXModel smx)
        {
            return GetCooridinates(smx.NodesById[node]);
        }

        public static Point3D GetCooridinates(Node node)
        {
            return new Point3D(node.X, node.Y, node.Z);
        }

        public static double[] GetDoubleArray(long node, SMXModel smx)
        {
            return GetDoubleArray(GetCooridinates(node, smx));
        }

        /// <summary>
        /// Each id is looked up in order, and GetDoubleArray(List&lt;Point3D&gt;) flattens the
        /// resulting points.
        /// </summary>
        public static double[] GetDoubleArray(List<long> nodes, SMXModel smx)
        {
            List<Point3D> points = new List<Point3D>();
            nodes.ForEach(o => points.Add(GetCooridinates(o, smx)));

            return GetDoubleArray(points);
        }

        public static double[] GetDoubleArray(Point3D point)
        {
            return new double[] { point.X, point.Y, point.Z };
        }

        public static double[] GetDoubleArray(List<Point3D> points)
        {
            // The layout is x0, y0, z0, x1, y1, z1, …, so two points give a six-element array and
            // an empty list gives an empty array.
            double[] res = new double[points.Count * 3];
            for (int i = 0; i < points.Count; i++)
            {
                Point3D point = points[i];
                res[i * 3] = point.X;
                res[i * 3 + 1] = point.Y;
                res[i * 3 + 2] = point.Z;
            }
            return res;
        }


        public static bool IsPointOnContour(double[] contour, double[] point, bool close)
        {
            // A closed contour of n points has n edges, including the closing edge from the last
            // point back to the first; an open one has n - 1. With 4 closed points the edges are
            // 0-1, 1-2, 2-3 and 3-0.
            int max = close ? contour.PointsCount() : contour.PointsCount() - 1;
            for (int i = 0; i < max; i++)
            {
                int j = i + 1;
                // j wraps to 0 only on the last index, which the loop reaches only when close is
                // true.
                if (i == contour.PointsCount() - 1)
                    j = 0;

                if (REXGeometry.IsPointOnLine(DblArrayExt.get_Item(contour, i), DblArrayExt.get_Item(contour, j), point, true))
                {
                    return true;
                }
            }

            return false;
        }

        public static bool IsPointInsideContour(double[] contour, double[] point)
        {
            return REXGeometry.InsideObjectXY(contour, point);
        }

        public static List<double[]> GetIntersectionsWithContour3D(double[] contour1, double[] contour2, bool close1, bool close2)
        {
            List<double[]> intersections = new List<double[]>();


            // Every edge of contour1 is tested against every edge of contour2, and the results are
            // appended without removing duplicates.
            int max = close1 ? contour1.PointsCount() : contour1.PointsCount() - 1;
            for (int i = 0; i < max; i++)
            {
                int j = i + 1;
                if (i == contour1.PointsCount() - 1)
                    j = 0;

                List<double[]> intersectionsWithLine = GetIntersectionsWithLine3D(contour2, DblArrayExt.get_Item(contour1, i), DblArrayExt.get_Item(contour1, j), close2);
                intersections.AddRange(intersectionsWithLine);
            }

            return intersections;
        }

        public static List<double[]> GetIntersectionsWithLine3D(double[] contour, double[] pt1, double[] pt2, bool close)
        {
            List<double[]> intersections = new List<double[]>();

            int max = close ? contour.PointsCount() : contour.PointsCount() - 1;
            for (int i = 0; i < max; i++)
            {
                int j = i + 1;
                if (i == contour.PointsCount() - 1)
                    j = 0;

                double[] intersect;
                if (REXGeometry.IsIntersectionLine3D(DblArrayExt.get_Item(contour, i), DblArrayExt.get_Item(contour, j), pt1, pt2, true, out intersect))
                {
                    intersections.Add(intersect);
                }
            }

            return intersections;
        }

        public static List<double[]> GetIntersectionsWithLine2D(double[] contour, double[] pt1, double[] pt2, bool close, bool boundToSegmentContour, bool boundToSegmentLine)
        {
            List<double[]> intersections = new List<double[]>();

            // The two bound flags are passed straight to REXGeometry.IsIntersectionLine2D for each
            // edge.
            int max = close ? contour.PointsCount() : contour.PointsCount() - 1;
            for (int i = 0; i < max; i++)
            {
                int j = i + 1;
                if (i == contour.PointsCount() - 1)
                    j = 0;

                double[] intersect;
                if (REXGeometry.IsIntersectionLine2D(DblArrayExt.get_Item(contour, i), DblArrayExt.get_Item(contour, j), pt1, pt2, boundToSegmentContour, boundToSegmentLine, out intersect))
                {
                    intersections.Add(intersect);
                }
            }

            return intersections;
        }

        public static bool PointsAreAlmostEqual(long node1, long node2, SMXModel smx)
        {
            double[] p1 = GetDoubleArray(node1, smx);
            double[] p2 = GetDoubleArray(node2, smx);

            // Uses REXGeometry's comparison instead of PointsEqual.
            return REXGeometry.PointsAreAlmostEqual(p1, p2);
        }

        public static bool IsNodeOnControur(IEnumerable<long> contour, long node, bool close, SMXModel smx)
        {
            double[] point = GetDoubleArray(node, smx);
            // Node ids are resolved to coordinates first, then tested as an open or closed
            // contour.
            return IsPointOnContour(GetDoubleArray(contour.ToList(), smx), point, close);
        }

        public static List<double[]> GetIntersectionsWithContour3D(IEnumerable<long> contour1, IEnumerable<long> contour2, bool close1, bool close2, SMXModel smx)
        {
            double[] c1 = GetDoubleArray(contour1.ToList(), smx);
            double[] c2 = GetDoubleArray(contour2.ToList(), smx);

            return GetIntersectionsWithContour3D(c1, c2, close1, close2);
        }

        /// <summary>
        /// Each segment is treated as an open two-point contour, so the tests below ask whether
        /// each endpoint lies on the other segment. Take A from (0,0,0) to (2,0,0) and B from
        /// (1,0,0) to (3,0,0): aEndOnB and bStartOnA hold, and since (2,0,0) and (1,0,0) differ the
        /// answer is true. With B from (2,0,0) to (3,0,0) those two points coincide, the segments
        /// only touch, and the answer is false.
        /// </summary>
        public static bool DoSegmentsContainCommonSubsegment(long segmentAStart, long segmentAEnd, long segmentBStart, long segmentBEnd, SMXModel smx)
        {
            long[] a = new long[] { segmentAStart, segmentAEnd };
            long[] b = new long[] { segmentBStart, segmentBEnd };

            bool aStartOnB = IsNodeOnControur(b, segmentAStart, false, smx);
            bool aEndOnB = IsNodeOnControur(b, segmentAEnd, false, smx);

            bool bStartOnA = IsNodeOnControur(a, segmentBStart, false, smx);
            bool bEndOnA = IsNodeOnControur(a, segmentBEnd, false, smx);

            // Containment cases are checked first. When one segment lies wholly on the other, they
            // share a subsegment unless that segment has zero length.
            if (aStartOnB && aEndOnB)
                return !PointsAreAlmostEqual(segmentAStart, segmentAEnd, smx);

            if (bStartOnA && bEndOnA)
                return !PointsAreAlmostEqual(segmentBStart, segmentBEnd, smx);

            // The remaining cases pair one endpoint of each segment that lies on the other. The
            // shared stretch runs between those two points, so it has positive length only if they
            // differ.
            if (aStartOnB && bStartOnA)
                return !PointsAreAlmostEqual(segmentAStart, segmentBStart, smx);

            if (aEndOnB && bStartOnA)
                return !PointsAreAlmostEqual(segmentBStart, segmentAEnd, smx);

            if (aStartOnB && bEndOnA)
                return !PointsAreAlmostEqual(segmentAStart, segmentBEnd, smx);

            if (aEndOnB && bEndOnA)
                return !PointsAreAlmostEqual(segmentAEnd, segmentBEnd, smx);

            return false;
        }

        public Geometry()
        {
        }

        /// <summary>
        /// Returns the signed length of the projection of p0→p1 onto dir, which is normalized as a
        /// local copy. With p0 at the origin, p1 at (3,4,0) and dir (2,0,0), the result is 3.
        /// </summary>
        public static double DirectedDistance(Point3D p0, Point3D p1, Vector3D dir)
        {
            Vector3D v = (p1 - p0);
            dir.Normalize();
            return Vector3D.DotProduct(v, dir);
        }

        /// <summary>
        /// Rounds to a number of significant digits. For 1234.5 with 3 digits, ceil(log10 1234.5) =
        /// 4, the step is 10^(4-3) = 10, and floor(123.45 + 0.45…)·10 = 1230. Zero returns early
        /// because log10(0) is negative infinity.
        /// </summary>
        public static double RoundDouble(double a, int digits)
        {
            if (a == 0)
                return 0;
            int numDigitsBeforePoint = (int)Math.Ceiling(Math.Log10(Math.Abs(a)));
            double eps = Math.Pow(10.0, numDigitsBeforePoint - digits);
            // The double eps argument selects the private overload rather than this int-digits
            // one.
            return RoundDouble(a, eps);
        }

        public static int GetDoubleHashCode(double a)
        {
            // Values are first snapped to the Eps grid and formatted with the invariant culture,
            // so values that round to the same grid step hash alike regardless of thread culture.
            return RoundDouble(a, _eps).ToString(System.Globalization.CultureInfo.InvariantCulture.NumberFormat).GetHashCode();
        }

        private static double RoundDouble(double a, double eps)
        {
            // Floors a/eps plus a fixed offset below one half, then scales back by eps, so an
            // exact half step rounds down.
            return Math.Floor((a / eps) + 0.45028937264876323407281687351278) * eps;
        }

        private const double _eps = 0.000001;
        private const double _epsVerticalBar = 0.001; // Angle 1/1000 of a radian = 0.0573 degree
        private const double _epsAngleDeg = 0.000001;
    }
}
