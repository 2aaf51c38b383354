using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.SMX.Core
{
    /// <summary>
    /// Point and polyline queries on SMX model geometry (points packed x, y, z, x, y, z, ...).
    /// </summary>
    public static class GeometryModelSMX
    {
        public static bool IsPointOnList(double[] pt, List<double[]> pts)
        {
            return pts.Any(o => REXGeometry.PointsAreAlmostEqual(o, pt));
        }

        /// <summary>
        /// Pieces (two points each) that a segment of polylineA shares with a collinear segment of polylineB.
        /// Collinear segments that only touch give a piece whose two points are equal (unless it lies on another piece).
        /// </summary>
        public static List<List<double[]>> GetCommonEdges(double[] polylineA, double[] polylineB, bool closeA, bool closeB)
        {
            var edges = new List<List<double[]>>();
            foreach (var segmentA in GetSegments(polylineA, closeA))
            {
                double[] a1 = segmentA[0], a2 = segmentA[1];
                double lengthA = REXGeometry.GetDistance(a1, a2);
                if (lengthA <= REXGeometry.EpsilonLength)
                    continue;
                foreach (var segmentB in GetSegments(polylineB, closeB))
                {
                    if (!REXGeometry.IsPointOnLine(a1, a2, segmentB[0], false) || !REXGeometry.IsPointOnLine(a1, a2, segmentB[1], false))
                        continue;
                    double t1 = REXGeometry.GetRelativeDistance(a1, a2, segmentB[0]);
                    double t2 = REXGeometry.GetRelativeDistance(a1, a2, segmentB[1]);
                    double from = Math.Max(0.0, Math.Min(t1, t2));
                    double to = Math.Min(1.0, Math.Max(t1, t2));
                    if ((to - from) * lengthA < -REXGeometry.EpsilonLength)
                        continue;
                    to = Math.Max(from, to);
                    edges.Add(new List<double[]> { REXGeometry.GetRelativePoint(a1, a2, from), REXGeometry.GetRelativePoint(a1, a2, to) });
                }
            }
            return DropTouchingPoints(edges);
        }

        /// <summary>
        /// Removes single-point pieces that repeat another one or lie on a piece of non-zero length.
        /// </summary>
        internal static List<List<double[]>> DropTouchingPoints(List<List<double[]>> lines)
        {
            var result = lines.Where(o => !REXGeometry.PointsAreAlmostEqual(o[0], o[1])).ToList();
            var points = new List<double[]>();
            foreach (var line in lines.Where(o => REXGeometry.PointsAreAlmostEqual(o[0], o[1])))
            {
                if (!IsPointOnList(line[0], points) && !result.Any(o => REXGeometry.IsPointOnLine(o[0], o[1], line[0])))
                    points.Add(line[0]);
            }
            result.AddRange(points.Select(o => new List<double[]> { o, o }));
            return result;
        }

        /// <summary>
        /// Consecutive point pairs of a polyline; close adds the pair last - first.
        /// </summary>
        internal static IEnumerable<double[][]> GetSegments(double[] polyline, bool close)
        {
            int count = polyline.PointsCount();
            int max = close && count > 2 ? count : count - 1;
            for (int i = 0; i < max; i++)
                yield return new double[][] { polyline.get_Item(i), polyline.get_Item((i + 1) % count) };
        }
    }
}
