// Stand-in for the CAD host's curve geometry: GeometryObject, Curve, Line, Arc, CurveArray, CurveLoop, Plane, Transform.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class GeometryObject
    {
    }

    public abstract class Curve : GeometryObject
    {
        /// <summary>Shortest curve the host accepts (feet).</summary>
        internal const double ShortCurveTolerance = 1.0 / 256.0;

        /// <summary>
        /// Always true in this stub; Revit reports false for an unbound curve, such as one from
        /// Line.CreateUnbound.
        /// </summary>
        public bool IsBound => true;

        public abstract XYZ GetEndPoint(int index);

        public abstract IList<XYZ> Tessellate();

        public abstract double Length { get; }

        public abstract Curve Clone();

        /// <summary>Reference to an end of a free curve (no element behind it).</summary>
        public Reference GetEndPointReference(int index) => new Reference(ElementId.InvalidElementId, this, index == 0 ? Reference.Kind.StartPoint : Reference.Kind.EndPoint);

        public abstract Curve CreateTransformed(Transform transform);

        /// <summary>The points this curve has in common with another (through both tessellations).</summary>
        public CurveIntersectResult Intersect(Curve curve, CurveIntersectResultOption resultOption)
        {
            // Points are found on the two tessellated polylines, so where an arc is involved they
            // fall on its chords rather than on the arc itself, unlike Revit, which intersects the
            // exact curves.
            var found = new List<CurveOverlapPoint>();
            IList<XYZ> a = Tessellate(), b = curve.Tessellate();
            double la = 0;
            for (int i = 0; i + 1 < a.Count; la += a[i].DistanceTo(a[i + 1]), i++)
            {
                double lb = 0;
                for (int j = 0; j + 1 < b.Count; lb += b[j].DistanceTo(b[j + 1]), j++)
                {
                    if (!SegmentIntersection(a[i], a[i + 1], b[j], b[j + 1], out XYZ p))
                        continue;
                    if (found.Any(f => f.Point.IsAlmostEqualTo(p, GeometryUtil.OnTolerance)))
                        continue;
                    found.Add(new CurveOverlapPoint(p, (la + a[i].DistanceTo(p)) / Length, (lb + b[j].DistanceTo(p)) / curve.Length));
                }
            }
            return new CurveIntersectResult(found);
        }

        /// <summary>Common point of two segments (closest points of their lines, if both lie on the segments and meet).</summary>
        internal static bool SegmentIntersection(XYZ p0, XYZ p1, XYZ q0, XYZ q1, out XYZ point)
        {
            point = null;
            XYZ u = p1 - p0, v = q1 - q0, w = p0 - q0;
            double a = u.DotProduct(u), b = u.DotProduct(v), c = v.DotProduct(v), d = u.DotProduct(w), e = v.DotProduct(w);
            double den = a * c - b * b;
            if (den < 1e-18)
            {
                // parallel: a shared end point, if any
                foreach (XYZ x in new[] { p0, p1 })
                    if (SegmentDistance(q0, q1, x) < GeometryUtil.OnTolerance) { point = x; return true; }
                foreach (XYZ x in new[] { q0, q1 })
                    if (SegmentDistance(p0, p1, x) < GeometryUtil.OnTolerance) { point = x; return true; }
                return false;
            }
            double s = (b * e - c * d) / den, t = (a * e - b * d) / den;
            double ts = GeometryUtil.OnTolerance / Math.Sqrt(a), tt = GeometryUtil.OnTolerance / Math.Sqrt(c);
            if (s < -ts || s > 1 + ts || t < -tt || t > 1 + tt)
                return false;
            XYZ pa = p0 + u * Math.Max(0, Math.Min(1, s)), pb = q0 + v * Math.Max(0, Math.Min(1, t));
            if (pa.DistanceTo(pb) > GeometryUtil.OnTolerance)
                return false;
            point = pa;
            return true;
        }

        /// <summary>Distance of a point to the curve (through its tessellation).</summary>
        internal double DistanceTo(XYZ point)
        {
            IList<XYZ> pts = Tessellate();
            double best = double.MaxValue;
            for (int i = 0; i + 1 < pts.Count; i++)
                best = Math.Min(best, SegmentDistance(pts[i], pts[i + 1], point));
            return best;
        }

        internal static double SegmentDistance(XYZ a, XYZ b, XYZ p)
        {
            XYZ ab = b - a;
            double len2 = ab.DotProduct(ab);
            double t = len2 < 1e-18 ? 0 : Math.Max(0, Math.Min(1, (p - a).DotProduct(ab) / len2));
            return (a + ab * t).DistanceTo(p);
        }

        internal abstract XElement ToXml();

        internal static Curve FromXml(XElement x)
        {
            if (x.Name.LocalName == "Line")
                return Line.CreateBound(XYZ.Parse((string)x.Attribute("p0")), XYZ.Parse((string)x.Attribute("p1")));
            if (x.Name.LocalName == "Arc")
                return Arc.Create(XYZ.Parse((string)x.Attribute("p0")), XYZ.Parse((string)x.Attribute("p1")), XYZ.Parse((string)x.Attribute("pm")));
            throw new FormatException("Unknown curve element " + x.Name);
        }

        internal static bool IsCurve(XElement x) => x.Name.LocalName == "Line" || x.Name.LocalName == "Arc";
    }

    public class Line : Curve
    {
        private readonly XYZ _p0;
        private readonly XYZ _p1;

        private Line(XYZ p0, XYZ p1)
        {
            _p0 = p0;
            _p1 = p1;
        }

        public static Line CreateBound(XYZ endpoint1, XYZ endpoint2)
        {
            if (endpoint1 == null || endpoint2 == null)
                throw new Exceptions.ArgumentException("An end point is null.");
            if (endpoint1.DistanceTo(endpoint2) < ShortCurveTolerance)
                throw new Exceptions.ArgumentException("Curve length is too small for the host's tolerance.");
            return new Line(endpoint1, endpoint2);
        }

        public XYZ Origin => _p0;

        public XYZ Direction => (_p1 - _p0).Normalize();

        public override double Length => _p0.DistanceTo(_p1);

        public override XYZ GetEndPoint(int index) => index == 0 ? _p0 : _p1;

        public override IList<XYZ> Tessellate() => new List<XYZ> { _p0, _p1 };

        public override Curve Clone() => new Line(_p0, _p1);

        public override Curve CreateTransformed(Transform transform) => new Line(transform.OfPoint(_p0), transform.OfPoint(_p1));

        internal override XElement ToXml() => new XElement("Line", new XAttribute("p0", _p0.ToText()), new XAttribute("p1", _p1.ToText()));
    }

    public class Arc : Curve
    {
        private readonly XYZ _p0;
        private readonly XYZ _p1;
        private readonly XYZ _pm;
        private readonly XYZ _xDir;
        private readonly XYZ _yDir;
        private readonly double _sweep;

        public XYZ Center { get; }
        public double Radius { get; }
        public XYZ Normal { get; }

        private Arc(XYZ p0, XYZ p1, XYZ pm)
        {
            _p0 = p0;
            _p1 = p1;
            _pm = pm;
            XYZ a = p0 - pm, b = p1 - pm;
            XYZ n = a.CrossProduct(b);
            double n2 = n.DotProduct(n);
            if (n2 < 1e-12)
                throw new Exceptions.ArgumentException("The three points are collinear.");
            // circumcenter of the triangle p0, p1, pm
            XYZ center = pm + (b * a.DotProduct(a) - a * b.DotProduct(b)).CrossProduct(n) / (2 * n2);
            Center = center;
            Radius = center.DistanceTo(p0);
            // three points of an arc, taken in arc order, turn the way the arc does
            Normal = (pm - p0).CrossProduct(p1 - p0).Normalize();
            _xDir = (p0 - center).Normalize();
            _yDir = Normal.CrossProduct(_xDir);
            _sweep = AngleOf(p1);
        }

        private double AngleOf(XYZ p)
        {
            XYZ v = p - Center;
            double ang = Math.Atan2(v.DotProduct(_yDir), v.DotProduct(_xDir));
            return ang < 0 ? ang + 2 * Math.PI : ang;
        }

        /// <summary>Arc through its two ends and a point on it.</summary>
        public static Arc Create(XYZ end0, XYZ end1, XYZ pointOnArc)
        {
            if (end0.DistanceTo(end1) < ShortCurveTolerance)
                throw new Exceptions.ArgumentException("The ends of the arc coincide.");
            return new Arc(end0, end1, pointOnArc);
        }

        public override double Length => Radius * _sweep;

        public override XYZ GetEndPoint(int index) => index == 0 ? _p0 : _p1;

        internal XYZ PointAtAngle(double angle) => Center + _xDir * (Radius * Math.Cos(angle)) + _yDir * (Radius * Math.Sin(angle));

        /// <summary>Points along the arc, at most 10 degrees apart (at least 3 points).</summary>
        public override IList<XYZ> Tessellate()
        {
            int segments = Math.Max(2, (int)Math.Ceiling(_sweep / (Math.PI / 18)));
            var pts = new List<XYZ> { _p0 };
            for (int i = 1; i < segments; i++)
                pts.Add(PointAtAngle(_sweep * i / segments));
            pts.Add(_p1);
            return pts;
        }

        public override Curve Clone() => new Arc(_p0, _p1, _pm);

        public override Curve CreateTransformed(Transform transform) => new Arc(transform.OfPoint(_p0), transform.OfPoint(_p1), transform.OfPoint(_pm));

        internal override XElement ToXml() => new XElement("Arc", new XAttribute("p0", _p0.ToText()), new XAttribute("p1", _p1.ToText()), new XAttribute("pm", _pm.ToText()));
    }

    public class CurveArray : IEnumerable<Curve>
    {
        private readonly List<Curve> _curves = new List<Curve>();

        public void Append(Curve curve) => _curves.Add(curve);

        public int Size => _curves.Count;

        public Curve get_Item(int index) => _curves[index];

        // the indexed forms the VB part calls: profile(i) and profile.Item(i)
        public Curve Item(int index) => _curves[index];

        [System.Runtime.CompilerServices.IndexerName("Curve")]
        public Curve this[int index] => _curves[index];

        public IEnumerator ForwardIterator() => ((IEnumerable)_curves).GetEnumerator();

        public void Clear() => _curves.Clear();

        public IEnumerator<Curve> GetEnumerator() => _curves.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class CurveLoop : IEnumerable<Curve>
    {
        private readonly List<Curve> _curves = new List<Curve>();

        public CurveLoop() { }

        public CurveLoop(IList<Curve> curves)
        {
            foreach (Curve c in curves)
                Append(c);
        }

        public static CurveLoop Create(IList<Curve> curves) => new CurveLoop(curves);

        public static CurveLoop CreateViaCopy(CurveLoop loop) => new CurveLoop(loop.Select(c => c.Clone()).ToList());

        /// <summary>
        /// Only a null curve is rejected in this stub, while Revit's Append also throws when the
        /// curve does not continue from the end of the loop's last curve.
        /// </summary>
        public void Append(Curve curve)
        {
            if (curve == null)
                throw new Exceptions.ArgumentException("The curve is null.");
            _curves.Add(curve);
        }

        public int NumberOfCurves() => _curves.Count;

        public bool IsOpen() => _curves.Count == 0 || !_curves[0].GetEndPoint(0).IsAlmostEqualTo(_curves[_curves.Count - 1].GetEndPoint(1), 1e-6);

        internal List<XYZ> Points()
        {
            var pts = new List<XYZ>();
            foreach (Curve c in _curves)
                foreach (XYZ p in c.Tessellate())
                    if (pts.Count == 0 || !pts[pts.Count - 1].IsAlmostEqualTo(p))
                        pts.Add(p);
            if (pts.Count > 1 && pts[0].IsAlmostEqualTo(pts[pts.Count - 1]))
                pts.RemoveAt(pts.Count - 1);
            return pts;
        }

        private Plane FindPlane()
        {
            List<XYZ> pts = Points();
            if (pts.Count < 3)
                return null;
            // Newell's method for the normal of the polygon
            XYZ n = XYZ.Zero;
            for (int i = 0; i < pts.Count; i++)
            {
                XYZ a = pts[i], b = pts[(i + 1) % pts.Count];
                n = n + new XYZ((a.Y - b.Y) * (a.Z + b.Z), (a.Z - b.Z) * (a.X + b.X), (a.X - b.X) * (a.Y + b.Y));
            }
            if (n.GetLength() < 1e-12)
                return null;
            n = n.Normalize();
            foreach (XYZ p in pts)
                if (Math.Abs((p - pts[0]).DotProduct(n)) > 1e-6)
                    return null;
            return Plane.CreateByNormalAndOrigin(n, pts[0]);
        }

        public bool HasPlane() => FindPlane() != null;

        public Plane GetPlane()
        {
            Plane plane = FindPlane();
            if (plane == null)
                throw new Exceptions.InvalidOperationException("The curve loop is not planar.");
            return plane;
        }

        public IEnumerator<Curve> GetEnumerator() => _curves.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        /// <summary>Copies of the loop's curves.</summary>
        internal CurveArray ToCurveArray()
        {
            var curves = new CurveArray();
            foreach (Curve c in _curves)
                curves.Append(c.Clone());
            return curves;
        }

        internal XElement ToXml(string name) => new XElement(name, _curves.Select(c => c.ToXml()));

        internal static CurveLoop FromXml(XElement x) => new CurveLoop(x.Elements().Where(Curve.IsCurve).Select(Curve.FromXml).ToList());
    }

    public class Plane : GeometryObject
    {
        public XYZ Origin { get; }
        public XYZ Normal { get; }
        public XYZ XVec { get; }
        public XYZ YVec { get; }

        private Plane(XYZ normal, XYZ origin)
        {
            Normal = normal.Normalize();
            Origin = origin;
            XYZ helper = Math.Abs(Normal.Z) > 0.9 ? XYZ.BasisY : XYZ.BasisZ;
            XVec = helper.CrossProduct(Normal).Normalize();
            YVec = Normal.CrossProduct(XVec).Normalize();
        }

        public static Plane CreateByNormalAndOrigin(XYZ normal, XYZ origin)
        {
            if (normal.IsZeroLength())
                throw new Exceptions.ArgumentException("The normal has zero length.");
            return new Plane(normal, origin);
        }
    }

    public class Transform
    {
        public XYZ BasisX { get; set; }
        public XYZ BasisY { get; set; }
        public XYZ BasisZ { get; set; }
        public XYZ Origin { get; set; }

        public static Transform Identity => new Transform(XYZ.BasisX, XYZ.BasisY, XYZ.BasisZ, XYZ.Zero);

        public Transform(Transform source) : this(source.BasisX, source.BasisY, source.BasisZ, source.Origin) { }

        internal Transform(XYZ x, XYZ y, XYZ z, XYZ origin)
        {
            BasisX = x;
            BasisY = y;
            BasisZ = z;
            Origin = origin;
        }

        public static Transform CreateTranslation(XYZ vector) => new Transform(XYZ.BasisX, XYZ.BasisY, XYZ.BasisZ, vector);

        public XYZ OfPoint(XYZ p) => Origin + OfVector(p);

        public XYZ OfVector(XYZ v) => BasisX * v.X + BasisY * v.Y + BasisZ * v.Z;

        /// <summary>This transform after the other one.</summary>
        public Transform Multiply(Transform right) =>
            new Transform(OfVector(right.BasisX), OfVector(right.BasisY), OfVector(right.BasisZ), OfPoint(right.Origin));

        /// <summary>Inverse of an orthonormal transform.</summary>
        public Transform Inverse
        {
            get
            {
                // Transposing the basis inverts only an orthonormal transform, whereas Revit's
                // Inverse also inverts a scaled one.
                var x = new XYZ(BasisX.X, BasisY.X, BasisZ.X);
                var y = new XYZ(BasisX.Y, BasisY.Y, BasisZ.Y);
                var z = new XYZ(BasisX.Z, BasisY.Z, BasisZ.Z);
                var inv = new Transform(x, y, z, XYZ.Zero);
                inv.Origin = inv.OfVector(Origin).Negate();
                return inv;
            }
        }

        public bool IsConformal =>
            Math.Abs(BasisX.GetLength() - 1) < 1e-9 && Math.Abs(BasisY.GetLength() - 1) < 1e-9 && Math.Abs(BasisZ.GetLength() - 1) < 1e-9 &&
            Math.Abs(BasisX.DotProduct(BasisY)) < 1e-9 && Math.Abs(BasisX.DotProduct(BasisZ)) < 1e-9 && Math.Abs(BasisY.DotProduct(BasisZ)) < 1e-9;
    }

    /// <summary>A reference to an element, or to an end or an edge of its analytical curve(s).</summary>
    public class Reference
    {
        internal enum Kind { Element, StartPoint, EndPoint, Curve }

        internal Kind RefKind { get; }
        internal Curve Curve { get; }
        internal int EdgeIndex { get; set; } = -1;

        public ElementId ElementId { get; }

        internal Reference(ElementId elementId, Curve curve, Kind kind)
        {
            ElementId = elementId;
            Curve = curve;
            RefKind = kind;
        }
    }
}
