// Replacement of the extension framework's vector and plane arithmetic (REX.Geometry.clRBCT_Geom) and its element filter for the CAD host.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.SMX.Core;

namespace REX.Geometry
{
    /// <summary>
    /// Points and vectors are arrays of at least three numbers (x, y, z at 0..2; callers often size
    /// them 0..3, as Double or as Object arrays). A plane is four doubles a, b, c, d with (a, b, c) its
    /// unit normal and a*x + b*y + c*z + d = 0 on it.
    /// </summary>
    public class clRBCT_Geom
    {
        private static double[] New(double x, double y, double z) => new[] { x, y, z, 0.0 };

        private static double[] Of(object v)
        {
            var list = (IList)v;
            return New(Convert.ToDouble(list[0]), Convert.ToDouble(list[1]), Convert.ToDouble(list[2]));
        }

        /// <summary>Fills p (made when missing or too short) with a point.</summary>
        public void InitPoint(ref object p, double x, double y, double z)
        {
            if (!(p is IList list) || list.Count < 3)
                p = list = new double[4];
            list[0] = x;
            list[1] = y;
            list[2] = z;
        }

        public void InitVect(ref object v, double x, double y, double z) => InitPoint(ref v, x, y, z);

        private static double[] New(double[] v) => New(v[0], v[1], v[2]);

        public double VectorLength(object v) => REXGeometry.GetLength(Of(v));

        public double PointsDistance(object a, object b) => VectorLength(def_vector(a, b));

        public void Swap(ref double a, ref double b)
        {
            double t = a;
            a = b;
            b = t;
        }

        /// <summary>The vector from a to b.</summary>
        public double[] def_vector(object a, object b) => New(REXGeometry.Subtract(Of(b), Of(a)));

        public double scalar_prod(object a, object b) => REXGeometry.DotProduct(Of(a), Of(b));

        public double[] Prod_vect_unnormalized(object a, object b) => New(REXGeometry.CrossProduct(Of(a), Of(b)));

        /// <summary>The cross product as a unit vector (the zero vector for parallel vectors).</summary>
        public double[] Prod_vect(object a, object b) => (double[])Unit_vector(Prod_vect_unnormalized(a, b));

        /// <summary>Makes v a unit vector in place (a zero vector stays zero) and returns it.</summary>
        public object Unit_vector(object v)
        {
            double length = VectorLength(v);
            if (length > 0)
            {
                var list = (IList)v;
                for (int i = 0; i < 3; i++)
                    list[i] = Convert.ToDouble(list[i]) / length;
            }
            return v;
        }

        /// <summary>The angle between two vectors [rad, 0..pi]; 0 when one of them is zero.</summary>
        public double GetAngleByVectors(object a, object b) => REXGeometry.AngleBetween(Of(a), Of(b));

        /// <summary>The plane through p0 with normal n.</summary>
        public double[] def_plan_by_vector(object p0, object n)
        {
            var u = (double[])Unit_vector(Of(n));
            return new[] { u[0], u[1], u[2], -scalar_prod(u, p0) };
        }

        /// <summary>The plane through three points, its normal (p2 - p1) x (p3 - p1).</summary>
        public double[] def_plan_3points(object p1, object p2, object p3) =>
            def_plan_by_vector(p1, Prod_vect_unnormalized(def_vector(p1, p2), def_vector(p1, p3)));

        /// <summary>The signed distance of p from the plane, positive on the side the normal points to.</summary>
        public double dist_to_plan(object plane, object p)
        {
            var n = (IList)plane;
            double[] q = Of(p);
            return Convert.ToDouble(n[0]) * q[0] + Convert.ToDouble(n[1]) * q[1] + Convert.ToDouble(n[2]) * q[2] + Convert.ToDouble(n[3]);
        }

        /// <summary>True when p lies within eps of the segment ab (its ends included).</summary>
        public bool test_point_on_segment(object a, object b, object p, double eps)
        {
            double[] s = Of(a), ab = def_vector(a, b), ap = def_vector(a, p);
            double ll = scalar_prod(ab, ab);
            double t = ll > 0 ? Math.Max(0.0, Math.Min(1.0, scalar_prod(ap, ab) / ll)) : 0.0;
            return PointsDistance(New(s[0] + t * ab[0], s[1] + t * ab[1], s[2] + t * ab[2]), p) <= eps;
        }

        /// <summary>
        /// Appends a point to the coordinate arrays (which may start empty), unless checkLast is set and
        /// it is within eps of the last one. The points stay at 0..count-1 and each array keeps one spare
        /// slot, so its upper bound is the point count.
        /// </summary>
        public void PushPoint(double x, double y, double z, ref double[] xArray, ref double[] yArray, ref double[] zArray, double eps, bool checkLast)
        {
            int count = xArray == null ? 0 : xArray.Length - 1;
            if (checkLast && count > 0 && Math.Abs(xArray[count - 1] - x) < eps && Math.Abs(yArray[count - 1] - y) < eps && Math.Abs(zArray[count - 1] - z) < eps)
                return;
            Array.Resize(ref xArray, count + 2);
            Array.Resize(ref yArray, count + 2);
            Array.Resize(ref zArray, count + 2);
            xArray[count] = x;
            yArray[count] = y;
            zArray[count] = z;
        }
    }

    /// <summary>Element queries of the CAD host's documents.</summary>
    public static class REXGeometryRvt
    {
        /// <summary>The document's elements of any of the classes (subclasses included).</summary>
        public static IList<Element> FilterElements(Document document, Type[] types)
        {
            var found = new List<Element>();
            foreach (Type type in types.Distinct())
                found.AddRange(new FilteredElementCollector(document).OfClass(type).ToElements().Where(e => !found.Contains(e)));
            return found;
        }
    }
}
