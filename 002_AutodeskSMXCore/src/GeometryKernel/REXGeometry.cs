using System;

namespace Autodesk.SMX.Core
{
    /// <summary>
    /// Geometry on points and vectors given as REXxyz or as double arrays (a point is x, y, z; several points are
    /// packed x, y, z, x, y, z, ...). Angles are in radians. Derived classes add overloads for other point types.
    /// </summary>
    public class REXGeometry
    {
        public const double EpsilonDouble = 1e-9;
        public const double EpsilonLength = 1e-6;
        public const double EpsilonLengthTessellated = 1e-3;

        #region Comparisons
        public static bool IsEqual(double a, double b)
        {
            return IsEqual(a, b, EpsilonLength);
        }

        public static bool IsEqual(double a, double b, double eps)
        {
            return Math.Abs(a - b) <= eps;
        }

        public static bool IsZero(double a)
        {
            return IsEqual(a, 0.0);
        }

        public static bool PointsAreAlmostEqual(double[] pt1, double[] pt2)
        {
            return GetDistance(pt1, pt2) <= EpsilonLength;
        }

        public static bool PointsAreAlmostEqual(REXxyz pt1, REXxyz pt2)
        {
            return PointsAreAlmostEqual(ToArray(pt1), ToArray(pt2));
        }
        #endregion

        #region Vectors
        public static double GetDistance(double[] pt1, double[] pt2)
        {
            return GetLength(Subtract(pt2, pt1));
        }

        public static double GetLength(double[] vector)
        {
            return Math.Sqrt(DotProduct(vector, vector));
        }

        public static double AngleBetween(double[] vector1, double[] vector2)
        {
            double lengths = GetLength(vector1) * GetLength(vector2);
            if (lengths == 0.0)
                return 0.0;
            return Math.Acos(Math.Max(-1.0, Math.Min(1.0, DotProduct(vector1, vector2) / lengths)));
        }

        public static double[] Subtract(double[] pEnd, double[] pStart)
        {
            return new double[] { pEnd[0] - pStart[0], pEnd[1] - pStart[1], pEnd[2] - pStart[2] };
        }

        public static double[] Add(double[] p1, double[] p2)
        {
            return new double[] { p1[0] + p2[0], p1[1] + p2[1], p1[2] + p2[2] };
        }

        public static double[] Multiply(double[] vector, double ratio)
        {
            return new double[] { vector[0] * ratio, vector[1] * ratio, vector[2] * ratio };
        }

        public static double[] CrossProduct(double[] v1, double[] v2)
        {
            return new double[] { v1[1] * v2[2] - v1[2] * v2[1], v1[2] * v2[0] - v1[0] * v2[2], v1[0] * v2[1] - v1[1] * v2[0] };
        }

        public static REXxyz CrossProduct(REXxyz v1, REXxyz v2)
        {
            return v1.CrossProduct(v2);
        }

        public static double DotProduct(double[] v1, double[] v2)
        {
            return v1[0] * v2[0] + v1[1] * v2[1] + v1[2] * v2[2];
        }

        public static double DotProduct(REXxyz v1, REXxyz v2)
        {
            return v1.DotProduct(v2);
        }

        /// <summary>
        /// Vector of length 1 in the same direction; a zero vector stays zero.
        /// </summary>
        public static double[] GetUnitVector(double[] vector)
        {
            double length = GetLength(vector);
            return length == 0.0 ? Multiply(vector, 1.0) : Multiply(vector, 1.0 / length);
        }

        public static bool PerpendicularVectors(double[] vector1, double[] vector2)
        {
            return IsZero(DotProduct(GetUnitVector(vector1), GetUnitVector(vector2)));
        }

        /// <summary>
        /// Normal (not unit) of the face through three points: (pt2 - pt1) x (pt3 - pt1).
        /// </summary>
        public static double[] CrossProductFace(double[] pt1, double[] pt2, double[] pt3)
        {
            return CrossProduct(Subtract(pt2, pt1), Subtract(pt3, pt1));
        }

        /// <summary>
        /// D of the plane normal . p + D = 0 through pt.
        /// </summary>
        public static double GetD(double[] pt, double[] normal)
        {
            return -DotProduct(normal, pt);
        }

        public static double GetD(REXxyz pt, REXxyz normal)
        {
            return -normal.DotProduct(pt);
        }

        /// <summary>
        /// Side of the plane through pt1, pt2, pt3 on which pt lies: 1 on the side of the normal (pt2 - pt1) x (pt3 - pt1), -1 on the other, 0 on the plane.
        /// </summary>
        public static int OrientPointOnFace(double[] pt1, double[] pt2, double[] pt3, double[] pt)
        {
            double dist = DotProduct(GetUnitVector(CrossProductFace(pt1, pt2, pt3)), Subtract(pt, pt1));
            return dist > EpsilonLength ? 1 : dist < -EpsilonLength ? -1 : 0;
        }
        #endregion

        #region Transformations
        /// <summary>
        /// Coordinate system with the given origin whose BasisZ is the unit normal; BasisX is horizontal unless the plane is.
        /// </summary>
        internal static TransformDbl GetAnyTransformOfPlane(double[] origin, double[] normal)
        {
            double[] z = GetUnitVector(normal);
            double[] x = IsEqual(Math.Abs(z[2]), 1.0)
                ? GetUnitVector(Subtract(new double[] { 1, 0, 0 }, Multiply(z, z[0])))
                : GetUnitVector(CrossProduct(new double[] { 0, 0, 1 }, z));
            return new TransformDbl { Origin = Multiply(origin, 1.0), BasisX = x, BasisY = CrossProduct(z, x), BasisZ = z };
        }

        public static TransformREXxyz GetAnyTransformOfPlane(REXxyz origin, REXxyz normal)
        {
            return ToREXxyz(GetAnyTransformOfPlane(ToArray(origin), ToArray(normal)));
        }

        internal static double[] TransformVector2Global(double[] vector, TransformDbl transform)
        {
            double[] res = new double[3];
            for (int i = 0; i < 3; i++)
                res[i] = vector[0] * transform.BasisX[i] + vector[1] * transform.BasisY[i] + vector[2] * transform.BasisZ[i];
            return res;
        }

        /// <summary>
        /// Coordinates of the vector in the (not necessarily orthonormal) basis of the transform.
        /// </summary>
        internal static double[] TransformVector2Local(double[] vector, TransformDbl transform)
        {
            double[] yz = CrossProduct(transform.BasisY, transform.BasisZ);
            double[] zx = CrossProduct(transform.BasisZ, transform.BasisX);
            double[] xy = CrossProduct(transform.BasisX, transform.BasisY);
            double det = DotProduct(transform.BasisX, yz);
            return new double[] { DotProduct(vector, yz) / det, DotProduct(vector, zx) / det, DotProduct(vector, xy) / det };
        }

        internal static double[] TransformSinglePt2Global(double[] pt, TransformDbl transform)
        {
            return Add(transform.Origin, TransformVector2Global(pt, transform));
        }

        internal static double[] TransformSinglePt2Local(double[] pt, TransformDbl transform)
        {
            return TransformVector2Local(Subtract(pt, transform.Origin), transform);
        }

        public static REXxyz TransformSinglePt2Global(REXxyz pt, TransformREXxyz transform)
        {
            return ToREXxyz(TransformSinglePt2Global(ToArray(pt), ToTransformDbl(transform)));
        }

        public static REXxyz TransformSinglePt2Local(REXxyz pt, TransformREXxyz transform)
        {
            return ToREXxyz(TransformSinglePt2Local(ToArray(pt), ToTransformDbl(transform)));
        }

        internal static double[] TransformManyPt2Global(double[] points, TransformDbl transform)
        {
            return MapPoints(points, pt => TransformSinglePt2Global(pt, transform));
        }

        internal static double[] TransformManyPt2Local(double[] points, TransformDbl transform)
        {
            return MapPoints(points, pt => TransformSinglePt2Local(pt, transform));
        }

        public static double[] RotateXYAntiClockwise(double[] pt, double angle)
        {
            double cos = Math.Cos(angle);
            double sin = Math.Sin(angle);
            return new double[] { pt[0] * cos - pt[1] * sin, pt[0] * sin + pt[1] * cos, pt[2] };
        }

        public static double[] RotateXYClockwise(double[] pt, double angle)
        {
            return RotateXYAntiClockwise(pt, -angle);
        }

        public static double[] RotateXYClockwise(double[] pt, double[] center, double angle)
        {
            return Add(center, RotateXYClockwise(Subtract(pt, center), angle));
        }

        public static double[] RotateXYAntiClockwiseManyPoints(double[] points, double angle)
        {
            return MapPoints(points, pt => RotateXYAntiClockwise(pt, angle));
        }

        public static double[] RotateXYClockwiseManyPoints(double[] points, double angle)
        {
            return MapPoints(points, pt => RotateXYClockwise(pt, angle));
        }

        /// <summary>
        /// Angle in XY from the X axis to the direction pt1 -> pt2, in [0, 2 pi).
        /// </summary>
        public static double AngleBetweenX(double[] pt1, double[] pt2)
        {
            double angle = Math.Atan2(pt2[1] - pt1[1], pt2[0] - pt1[0]);
            return angle < 0.0 ? angle + 2.0 * Math.PI : angle;
        }

        /// <summary>
        /// Minimum and maximum corner (two points) of the points' box, null for no points.
        /// </summary>
        public static double[] GetBoundaryBox(double[] points)
        {
            if (points == null || points.PointsCount() == 0)
                return null;
            double[] box = new double[6];
            for (int c = 0; c < 3; c++)
            {
                box[c] = double.MaxValue;
                box[c + 3] = double.MinValue;
            }
            for (int i = 0; i < points.PointsCount(); i++)
            {
                for (int c = 0; c < 3; c++)
                {
                    box[c] = Math.Min(box[c], points.get_Item(i, c));
                    box[c + 3] = Math.Max(box[c + 3], points.get_Item(i, c));
                }
            }
            return box;
        }

        /// <summary>
        /// 1, 2 or 3 when pt1 -> pt2 runs along the X, Y or Z axis (negative when against it), otherwise 0.
        /// </summary>
        public static int GetLineDirection(double[] pt1, double[] pt2)
        {
            double[] dir = GetUnitVector(Subtract(pt2, pt1));
            for (int c = 0; c < 3; c++)
            {
                if (IsEqual(Math.Abs(dir[c]), 1.0))
                    return dir[c] > 0 ? c + 1 : -(c + 1);
            }
            return 0;
        }
        #endregion

        #region Lines and planes
        /// <summary>
        /// Whether pt lies on the line through pt1Line and pt2Line; bounded: also between them.
        /// </summary>
        public static bool IsPointOnLine(double[] pt1Line, double[] pt2Line, double[] pt, bool bounded)
        {
            double[] dir = Subtract(pt2Line, pt1Line);
            double length = GetLength(dir);
            if (length <= EpsilonLength)
                return PointsAreAlmostEqual(pt1Line, pt);
            double[] w = Subtract(pt, pt1Line);
            if (GetLength(CrossProduct(w, dir)) / length > EpsilonLength)
                return false;
            double along = DotProduct(w, dir) / length;
            return !bounded || (along >= -EpsilonLength && along <= length + EpsilonLength);
        }

        /// <summary>
        /// Whether pt lies on the segment pt1Line - pt2Line.
        /// </summary>
        public static bool IsPointOnLine(double[] pt1Line, double[] pt2Line, double[] pt)
        {
            return IsPointOnLine(pt1Line, pt2Line, pt, true);
        }

        public static bool IsPointOnLine(REXxyz pt1Line, REXxyz pt2Line, REXxyz pt)
        {
            return IsPointOnLine(ToArray(pt1Line), ToArray(pt2Line), ToArray(pt));
        }

        /// <summary>
        /// In XY: 1 when pt lies on the segment pt1Line - pt2Line, -1 when on the line outside the segment, 0 when off the line.
        /// </summary>
        public static int IsPointOnLineXY(double[] pt1Line, double[] pt2Line, double[] pt)
        {
            double[] a = FlatXY(pt1Line), b = FlatXY(pt2Line), p = FlatXY(pt);
            if (!IsPointOnLine(a, b, p, false))
                return 0;
            return IsPointOnLine(a, b, p, true) ? 1 : -1;
        }

        /// <summary>
        /// Position of the projection of pt on the line: 0 at pt1Line, 1 at pt2Line.
        /// </summary>
        public static double GetRelativeDistance(double[] pt1Line, double[] pt2Line, double[] pt)
        {
            double[] dir = Subtract(pt2Line, pt1Line);
            double length2 = DotProduct(dir, dir);
            return length2 == 0.0 ? 0.0 : DotProduct(Subtract(pt, pt1Line), dir) / length2;
        }

        public static double[] GetRelativePoint(double[] pt1Line, double[] pt2Line, double ratio)
        {
            return Add(pt1Line, Multiply(Subtract(pt2Line, pt1Line), ratio));
        }

        /// <summary>
        /// Intersection of the lines pt11 - pt12 and pt21 - pt22 in 3D; false for parallel or skew lines.
        /// check: the intersection has to lie on both segments.
        /// </summary>
        public static bool IsIntersectionLine3D(double[] pt11, double[] pt12, double[] pt21, double[] pt22, bool check, out double[] pt)
        {
            pt = null;
            double[] u = Subtract(pt12, pt11);
            double[] v = Subtract(pt22, pt21);
            double[] w = Subtract(pt11, pt21);
            double uu = DotProduct(u, u), uv = DotProduct(u, v), vv = DotProduct(v, v);
            double denom = uu * vv - uv * uv;
            if (uu == 0.0 || vv == 0.0 || denom <= EpsilonDouble * uu * vv)
                return false;
            double uw = DotProduct(u, w), vw = DotProduct(v, w);
            double s = (uv * vw - vv * uw) / denom;
            double t = (uu * vw - uv * uw) / denom;
            double[] onFirst = Add(pt11, Multiply(u, s));
            double[] onSecond = Add(pt21, Multiply(v, t));
            if (GetDistance(onFirst, onSecond) > EpsilonLength)
                return false;
            if (check && !(IsOnSegment(s, Math.Sqrt(uu)) && IsOnSegment(t, Math.Sqrt(vv))))
                return false;
            pt = Multiply(Add(onFirst, onSecond), 0.5);
            return true;
        }

        public static bool IsIntersectionLine3D(REXxyz pt11, REXxyz pt12, REXxyz pt21, REXxyz pt22, bool check, out REXxyz pt)
        {
            double[] res;
            bool found = IsIntersectionLine3D(ToArray(pt11), ToArray(pt12), ToArray(pt21), ToArray(pt22), check, out res);
            pt = found ? ToREXxyz(res) : null;
            return found;
        }

        /// <summary>
        /// Intersection of the lines pt11 - pt12 and pt21 - pt22 in XY (z taken along the first line); false for parallel lines.
        /// check1 / check2: the intersection has to lie on the first / second segment.
        /// </summary>
        public static bool IsIntersectionLine2D(double[] pt11, double[] pt12, double[] pt21, double[] pt22, bool check1, bool check2, out double[] pt)
        {
            pt = null;
            double ux = pt12[0] - pt11[0], uy = pt12[1] - pt11[1];
            double vx = pt22[0] - pt21[0], vy = pt22[1] - pt21[1];
            double wx = pt21[0] - pt11[0], wy = pt21[1] - pt11[1];
            double lu = Math.Sqrt(ux * ux + uy * uy), lv = Math.Sqrt(vx * vx + vy * vy);
            double denom = ux * vy - uy * vx;
            if (Math.Abs(denom) <= EpsilonDouble * lu * lv)
                return false;
            double s = (wx * vy - wy * vx) / denom;
            double t = (wx * uy - wy * ux) / denom;
            if ((check1 && !IsOnSegment(s, lu)) || (check2 && !IsOnSegment(t, lv)))
                return false;
            pt = GetRelativePoint(pt11, pt12, s);
            return true;
        }

        public static bool IsIntersectionLine2D(double[] pt11, double[] pt12, double[] pt21, double[] pt22, bool check, out double[] pt)
        {
            return IsIntersectionLine2D(pt11, pt12, pt21, pt22, check, check, out pt);
        }

        /// <summary>
        /// Intersection of the plane (origin, normal) and the line through pt1Line and pt2Line; null when they are parallel.
        /// </summary>
        public static double[] IntersectionFaceAndLine(double[] origin, double[] normal, double[] pt1Line, double[] pt2Line)
        {
            double[] dir = Subtract(pt2Line, pt1Line);
            double denom = DotProduct(normal, dir);
            if (Math.Abs(denom) <= EpsilonDouble * GetLength(normal) * GetLength(dir))
                return null;
            return GetRelativePoint(pt1Line, pt2Line, DotProduct(normal, Subtract(origin, pt1Line)) / denom);
        }

        public static double[] IntersectionFaceAndLine(double[] pt1Plane, double[] pt2Plane, double[] pt3Plane, double[] pt1Line, double[] pt2Line)
        {
            return IntersectionFaceAndLine(pt1Plane, CrossProductFace(pt1Plane, pt2Plane, pt3Plane), pt1Line, pt2Line);
        }

        public static REXxyz IntersectionFaceAndLine(REXxyz origin, REXxyz normal, REXxyz pt1Line, REXxyz pt2Line)
        {
            double[] pt = IntersectionFaceAndLine(ToArray(origin), ToArray(normal), ToArray(pt1Line), ToArray(pt2Line));
            return pt == null ? null : ToREXxyz(pt);
        }
        #endregion

        #region Polygons and arcs
        /// <summary>
        /// Whether pt lies inside or on the polygon, in XY. The polygon may repeat its first point at the end.
        /// </summary>
        public static bool InsideObjectXY(double[] polygon, double[] pt)
        {
            int count = polygon.PointsCount();
            bool inside = false;
            for (int i = 0, j = count - 1; i < count; j = i++)
            {
                double[] pi = polygon.get_Item(i), pj = polygon.get_Item(j);
                if (IsPointOnLineXY(pj, pi, pt) == 1)
                    return true;
                if ((pi[1] > pt[1]) != (pj[1] > pt[1])
                    && pt[0] < pi[0] + (pj[0] - pi[0]) * (pt[1] - pi[1]) / (pj[1] - pi[1]))
                    inside = !inside;
            }
            return inside;
        }

        /// <summary>
        /// 1 for a counterclockwise polygon in XY, -1 for a clockwise one, 0 when it has no area.
        /// </summary>
        public static int OrientationXY(double[] polyline)
        {
            int count = polyline.PointsCount();
            double area2 = 0.0;
            for (int i = 0, j = count - 1; i < count; j = i++)
                area2 += polyline.get_Item(j, 0) * polyline.get_Item(i, 1) - polyline.get_Item(i, 0) * polyline.get_Item(j, 1);
            return area2 > EpsilonDouble ? 1 : area2 < -EpsilonDouble ? -1 : 0;
        }

        public static bool IsClockwiseOrientation(double[] polyline)
        {
            return OrientationXY(polyline) < 0;
        }

        /// <summary>
        /// Circle through three points in XY (centre at the height of pt1); false when they are collinear.
        /// </summary>
        public static bool CalculateCircle2D(double[] pt1, double[] pt2, double[] pt3, out double[] center, out double radius)
        {
            double bx = pt2[0] - pt1[0], by = pt2[1] - pt1[1];
            double cx = pt3[0] - pt1[0], cy = pt3[1] - pt1[1];
            double b2 = bx * bx + by * by, c2 = cx * cx + cy * cy;
            double denom = 2.0 * (bx * cy - by * cx);
            if (Math.Abs(denom) <= 2.0 * EpsilonDouble * Math.Sqrt(b2 * c2))
            {
                center = new double[3];
                radius = 0.0;
                return false;
            }
            double ux = (cy * b2 - by * c2) / denom;
            double uy = (bx * c2 - cx * b2) / denom;
            center = new double[] { pt1[0] + ux, pt1[1] + uy, pt1[2] };
            radius = Math.Sqrt(ux * ux + uy * uy);
            return true;
        }

        /// <summary>
        /// Radius of the arc through the points (first, middle and last decide), 0 when they are collinear.
        /// </summary>
        public static double GetRadius(double[] points)
        {
            double[] center;
            if (!GetArcCenter(points, out center))
                return 0.0;
            return GetDistance(center, points.get_Item(0));
        }

        public static double GetAngleSection(double[] points)
        {
            int indexOut = -1, side = 0;
            return GetAngleSection(points, ref indexOut, ref side);
        }

        /// <summary>
        /// Angle swept by the arc through the points (0 when they are collinear).
        /// indexOut: first point farther than EpsilonLengthTessellated off the circle, -1 if none;
        /// side: 1 when the arc turns counterclockwise seen from +Z, -1 clockwise, 0 in a vertical plane.
        /// </summary>
        public static double GetAngleSection(double[] points, ref int indexOut, ref int side)
        {
            indexOut = -1;
            side = 0;
            double[] center;
            if (!GetArcCenter(points, out center))
                return 0.0;
            int count = points.PointsCount();
            double radius = GetDistance(center, points.get_Item(0));
            double angle = 0.0;
            for (int i = 0; i < count; i++)
            {
                if (indexOut < 0 && !IsEqual(GetDistance(center, points.get_Item(i)), radius, EpsilonLengthTessellated))
                    indexOut = i;
                if (i + 1 < count)
                    angle += AngleBetween(Subtract(points.get_Item(i), center), Subtract(points.get_Item(i + 1), center));
            }
            double turn = CrossProductFace(points.get_Item(0), points.get_Item(count / 2), points.get_Item(count - 1))[2];
            side = turn > EpsilonDouble ? 1 : turn < -EpsilonDouble ? -1 : 0;
            return angle;
        }

        // Centre of the circle through the first, middle and last point, in 3D.
        private static bool GetArcCenter(double[] points, out double[] center)
        {
            center = null;
            int count = points.PointsCount();
            if (count < 3)
                return false;
            double[] p3 = points.get_Item(count - 1);
            double[] a = Subtract(points.get_Item(0), p3);
            double[] b = Subtract(points.get_Item(count / 2), p3);
            double[] axb = CrossProduct(a, b);
            double axb2 = DotProduct(axb, axb);
            if (Math.Sqrt(axb2) <= EpsilonDouble * GetLength(a) * GetLength(b))
                return false;
            double[] num = CrossProduct(Subtract(Multiply(b, DotProduct(a, a)), Multiply(a, DotProduct(b, b))), axb);
            center = Add(p3, Multiply(num, 0.5 / axb2));
            return true;
        }
        #endregion

        #region Helpers
        // Parameter t along a segment of the given length lies on it, within EpsilonLength.
        private static bool IsOnSegment(double t, double length)
        {
            return t * length >= -EpsilonLength && (t - 1.0) * length <= EpsilonLength;
        }

        private static double[] FlatXY(double[] pt)
        {
            return new double[] { pt[0], pt[1], 0.0 };
        }

        private static double[] MapPoints(double[] points, Func<double[], double[]> map)
        {
            double[] res = new double[points.Length];
            for (int i = 0; i < points.PointsCount(); i++)
                map(points.get_Item(i)).CopyTo(res, i * 3);
            return res;
        }

        private static double[] ToArray(REXxyz pt)
        {
            return new double[] { pt.x, pt.y, pt.z };
        }

        private static REXxyz ToREXxyz(double[] pt)
        {
            return new REXxyz(pt[0], pt[1], pt[2]);
        }

        private static TransformDbl ToTransformDbl(TransformREXxyz transform)
        {
            return new TransformDbl
            {
                BasisX = ToArray(transform.BasisX),
                BasisY = ToArray(transform.BasisY),
                BasisZ = ToArray(transform.BasisZ),
                Origin = ToArray(transform.Origin)
            };
        }

        private static TransformREXxyz ToREXxyz(TransformDbl transform)
        {
            return new TransformREXxyz
            {
                BasisX = ToREXxyz(transform.BasisX),
                BasisY = ToREXxyz(transform.BasisY),
                BasisZ = ToREXxyz(transform.BasisZ),
                Origin = ToREXxyz(transform.Origin)
            };
        }
        #endregion
    }
}
