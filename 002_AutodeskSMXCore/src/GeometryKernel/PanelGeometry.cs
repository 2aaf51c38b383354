using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.SMX.Core.Schema;

namespace Autodesk.SMX.Core
{
    /// <summary>
    /// Geometry of an SMX panel: faces and holes as closed polygons (points packed x, y, z, x, y, z, ...), the plane
    /// frame (Transform, BasisZ = normal) and the contacts with bars and other panels. A contact line is a list of two
    /// points (equal when the contact is a single point).
    /// </summary>
    internal class PanelGeometry
    {
        // Largest distance from the plane at which a point still counts as lying in it.
        private const double PlaneEps = REXGeometry.EpsilonLengthTessellated;

        private readonly List<double[]> _faces;
        private readonly List<double[]> _holes;
        // Faces and holes in Transform coordinates, flattened to z = 0.
        private readonly List<double[]> _localFaces;
        private readonly List<double[]> _localHoles;

        public bool IsFlat { get; private set; }

        public TransformDbl Transform { get; private set; }

        public PanelGeometry(Panel panel, SMXModel smx)
        {
            _faces = panel.Faces.Select(o => GetPoints(o, smx)).Where(o => o.Length > 0).ToList();
            _holes = panel.Holes.Select(o => GetPoints(o, smx)).Where(o => o.Length > 0).ToList();
            Transform = new TransformDbl();
            if (_faces.Count > 0)
            {
                double[] normal = GetNormal(_faces[0]);
                if (REXGeometry.GetLength(normal) > REXGeometry.EpsilonDouble)
                {
                    Transform = REXGeometry.GetAnyTransformOfPlane(_faces[0].get_Item(0), normal);
                    IsFlat = _faces.Concat(_holes).All(IsContourInPlane);
                }
            }
            _localFaces = _faces.Select(ToLocalFlat).ToList();
            _localHoles = _holes.Select(ToLocalFlat).ToList();
        }

        /// <summary>
        /// Whether the panel is flat and all points of contour lie in its plane.
        /// </summary>
        public bool IsContourOnPlane(double[] contour)
        {
            return IsFlat && IsContourInPlane(contour);
        }

        /// <summary>
        /// Parts of the segments of a contour lying in the plane of the panel that are inside or on the panel.
        /// </summary>
        public List<List<double[]>> GetIntersectionWithContourInSamePlane(double[] contour, bool close)
        {
            var lines = new List<List<double[]>>();
            if (!IsFlat)
                return lines;
            foreach (var segment in GeometryModelSMX.GetSegments(contour, close))
            {
                foreach (var piece in Clip(segment[0], segment[1]))
                    lines.Add(new List<double[]> { REXGeometry.GetRelativePoint(segment[0], segment[1], piece[0]), REXGeometry.GetRelativePoint(segment[0], segment[1], piece[1]) });
            }
            return GeometryModelSMX.DropTouchingPoints(lines);
        }

        /// <summary>
        /// Points where the open contour meets the external edges (faces) of the panel and, for a flat panel, where it
        /// passes through or ends on the panel.
        /// </summary>
        public List<double[]> GetIntersectionWithExternalEdge(double[] contour)
        {
            var points = new List<double[]>();
            foreach (var segment in GeometryModelSMX.GetSegments(contour, false))
            {
                double[] p1 = segment[0], p2 = segment[1];
                foreach (var face in _faces)
                {
                    foreach (var edge in GeometryModelSMX.GetSegments(face, true))
                    {
                        double[] pt;
                        if (REXGeometry.IsIntersectionLine3D(p1, p2, edge[0], edge[1], true, out pt))
                            AddPoint(points, pt);
                    }
                    foreach (var common in GeometryModelSMX.GetCommonEdges(p1.Concat(p2).ToArray(), face, false, true))
                    {
                        AddPoint(points, common[0]);
                        AddPoint(points, common[1]);
                    }
                }
                if (IsFlat)
                {
                    double d1 = DistanceFromPlane(p1), d2 = DistanceFromPlane(p2);
                    bool on1 = Math.Abs(d1) <= PlaneEps, on2 = Math.Abs(d2) <= PlaneEps;
                    double[] pt = null;
                    if (on1 && !on2)
                        pt = p1;
                    else if (on2 && !on1)
                        pt = p2;
                    else if (!on1 && d1 * d2 < 0.0)
                        pt = REXGeometry.GetRelativePoint(p1, p2, d1 / (d1 - d2));
                    if (pt != null && Locate(pt) >= 0)
                        AddPoint(points, pt);
                }
            }
            return points;
        }

        /// <summary>
        /// Pieces of the contour lying on edges of the panel (faces and holes).
        /// </summary>
        public List<List<double[]>> GetCommonEdges(double[] contour, bool close)
        {
            var lines = new List<List<double[]>>();
            foreach (var ring in _faces.Concat(_holes))
                lines.AddRange(GeometryModelSMX.GetCommonEdges(contour, ring, close, true));
            return GeometryModelSMX.DropTouchingPoints(lines);
        }

        /// <summary>
        /// Pieces of the edges of the other panel lying on edges of this panel.
        /// </summary>
        public List<List<double[]>> GetCommonEdges(PanelGeometry other)
        {
            var lines = new List<List<double[]>>();
            foreach (var ring in other._faces.Concat(other._holes))
                lines.AddRange(GetCommonEdges(ring, true));
            return GeometryModelSMX.DropTouchingPoints(lines);
        }

        public bool IsPanelParallel(PanelGeometry other)
        {
            return IsFlat && other.IsFlat
                && REXGeometry.IsEqual(Math.Abs(REXGeometry.DotProduct(Transform.BasisZ, other.Transform.BasisZ)), 1.0);
        }

        public bool IsPanelCoplanar(PanelGeometry other)
        {
            return IsPanelParallel(other) && Math.Abs(DistanceFromPlane(other.Transform.Origin)) <= PlaneEps;
        }

        /// <summary>
        /// For a coplanar panel: the parts of its outline (faces) inside or on this panel.
        /// </summary>
        public List<List<double[]>> GetIntersectionWithPanelInSamePlane(PanelGeometry other)
        {
            var lines = new List<List<double[]>>();
            foreach (var face in other._faces)
                lines.AddRange(GetIntersectionWithContourInSamePlane(face, true));
            return GeometryModelSMX.DropTouchingPoints(lines);
        }

        /// <summary>
        /// Contact of two panels: for flat panels in different planes the parts of the planes' common line that lie
        /// on both panels; for coplanar panels as GetIntersectionWithPanelInSamePlane; otherwise the common edges.
        /// </summary>
        public List<List<double[]>> GetIntersectionWithPanel(PanelGeometry other)
        {
            if (!IsFlat || !other.IsFlat)
                return GetCommonEdges(other);
            if (IsPanelParallel(other))
                return IsPanelCoplanar(other) ? GetIntersectionWithPanelInSamePlane(other) : new List<List<double[]>>();

            double[] n1 = Transform.BasisZ, n2 = other.Transform.BasisZ;
            double[] dir = REXGeometry.CrossProduct(n1, n2);
            double h1 = REXGeometry.DotProduct(n1, Transform.Origin), h2 = REXGeometry.DotProduct(n2, other.Transform.Origin);
            double[] onBoth = REXGeometry.Multiply(REXGeometry.Add(REXGeometry.Multiply(REXGeometry.CrossProduct(n2, dir), h1),
                REXGeometry.Multiply(REXGeometry.CrossProduct(dir, n1), h2)), 1.0 / REXGeometry.DotProduct(dir, dir));
            dir = REXGeometry.GetUnitVector(dir);

            // A segment of the common line long enough to cover both panels.
            var along = _faces.Concat(other._faces).SelectMany(o => Enumerable.Range(0, o.PointsCount())
                .Select(i => REXGeometry.DotProduct(REXGeometry.Subtract(o.get_Item(i), onBoth), dir))).ToList();
            double[] a = REXGeometry.Add(onBoth, REXGeometry.Multiply(dir, along.Min()));
            double[] b = REXGeometry.Add(onBoth, REXGeometry.Multiply(dir, along.Max()));
            double length = REXGeometry.GetDistance(a, b);

            var lines = new List<List<double[]>>();
            foreach (var piece1 in Clip(a, b))
            {
                foreach (var piece2 in other.Clip(a, b))
                {
                    double from = Math.Max(piece1[0], piece2[0]);
                    double to = Math.Min(piece1[1], piece2[1]);
                    if ((to - from) * length >= -REXGeometry.EpsilonLength)
                        lines.Add(new List<double[]> { REXGeometry.GetRelativePoint(a, b, from), REXGeometry.GetRelativePoint(a, b, Math.Max(from, to)) });
                }
            }
            return lines;
        }

        // Parameter ranges [t0, t1] (0 at a, 1 at b) of the segment a - b, lying in the plane, that are inside or on the
        // panel; a range with t0 == t1 is a single touching point.
        private List<double[]> Clip(double[] a, double[] b)
        {
            double[] la = ToLocalFlat(a), lb = ToLocalFlat(b);
            double length = REXGeometry.GetDistance(la, lb);
            var cuts = new List<double> { 0.0, 1.0 };
            foreach (var ring in _localFaces.Concat(_localHoles))
            {
                for (int i = 0; i < ring.PointsCount(); i++)
                {
                    if (REXGeometry.IsPointOnLine(la, lb, ring.get_Item(i)))
                        cuts.Add(REXGeometry.GetRelativeDistance(la, lb, ring.get_Item(i)));
                }
                foreach (var edge in GeometryModelSMX.GetSegments(ring, true))
                {
                    double[] pt;
                    if (REXGeometry.IsIntersectionLine2D(la, lb, edge[0], edge[1], true, out pt))
                        cuts.Add(REXGeometry.GetRelativeDistance(la, lb, pt));
                }
            }
            var ts = new List<double>();
            foreach (double t in cuts.Select(o => Math.Max(0.0, Math.Min(1.0, o))).OrderBy(o => o))
            {
                if (ts.Count == 0 || (t - ts[ts.Count - 1]) * length > REXGeometry.EpsilonLength)
                    ts.Add(t);
            }

            var pieces = new List<double[]>();
            bool previousIn = false;
            double start = 0.0;
            for (int i = 0; i < ts.Count; i++)
            {
                bool nextIn = i + 1 < ts.Count && LocateLocal(REXGeometry.GetRelativePoint(la, lb, (ts[i] + ts[i + 1]) / 2)) >= 0;
                if (nextIn && !previousIn)
                    start = ts[i];
                else if (!nextIn && previousIn)
                    pieces.Add(new double[] { start, ts[i] });
                else if (!nextIn && LocateLocal(REXGeometry.GetRelativePoint(la, lb, ts[i])) >= 0)
                    pieces.Add(new double[] { ts[i], ts[i] });
                previousIn = nextIn;
            }
            return pieces;
        }

        // 1 inside the panel, 0 on an edge of a face or hole, -1 outside (or in a hole); pt is a global point in the plane.
        private int Locate(double[] pt)
        {
            return LocateLocal(ToLocalFlat(pt));
        }

        private int LocateLocal(double[] pt)
        {
            foreach (var ring in _localFaces.Concat(_localHoles))
            {
                if (GeometryModelSMX.GetSegments(ring, true).Any(o => REXGeometry.IsPointOnLine(o[0], o[1], pt)))
                    return 0;
            }
            bool inside = _localFaces.Any(o => REXGeometry.InsideObjectXY(o, pt)) && !_localHoles.Any(o => REXGeometry.InsideObjectXY(o, pt));
            return inside ? 1 : -1;
        }

        private double DistanceFromPlane(double[] pt)
        {
            return REXGeometry.DotProduct(REXGeometry.Subtract(pt, Transform.Origin), Transform.BasisZ);
        }

        private bool IsContourInPlane(double[] contour)
        {
            return Enumerable.Range(0, contour.PointsCount()).All(i => Math.Abs(DistanceFromPlane(contour.get_Item(i))) <= PlaneEps);
        }

        private double[] ToLocalFlat(double[] points)
        {
            double[] local = REXGeometry.TransformManyPt2Local(points, Transform);
            for (int i = 2; i < local.Length; i += 3)
                local[i] = 0.0;
            return local;
        }

        private static void AddPoint(List<double[]> points, double[] pt)
        {
            if (!GeometryModelSMX.IsPointOnList(pt, points))
                points.Add(pt);
        }

        // Points of the contour (curved segments by their tessellation); a repeated first point at the end is dropped.
        private static double[] GetPoints(Contour contour, SMXModel smx)
        {
            double[] points = contour.GetNodesWithTessellation()
                .Where(id => smx.NodesById.ContainsKey(id))
                .Select(id => smx.NodesById[id])
                .SelectMany(n => new double[] { n.X, n.Y, n.Z })
                .ToArray();
            int count = points.PointsCount();
            if (count > 1 && REXGeometry.PointsAreAlmostEqual(points.get_Item(0), points.get_Item(count - 1)))
                Array.Resize(ref points, points.Length - 3);
            return points;
        }

        // Newell normal of a polygon (not unit; zero when it has no area).
        private static double[] GetNormal(double[] polygon)
        {
            double[] normal = new double[3];
            int count = polygon.PointsCount();
            for (int i = 0; i < count; i++)
            {
                double[] p = polygon.get_Item(i), q = polygon.get_Item((i + 1) % count);
                normal[0] += (p[1] - q[1]) * (p[2] + q[2]);
                normal[1] += (p[2] - q[2]) * (p[0] + q[0]);
                normal[2] += (p[0] - q[0]) * (p[1] + q[1]);
            }
            return normal;
        }
    }
}
