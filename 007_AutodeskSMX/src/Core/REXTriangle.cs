/*
 * Holds a triangle as three points, adds those points to bounding boxes and tests the triangle
 * against another triangle or a segment. A plane normal and offset are computed on first use by
 * SetNormal and cached, and nothing shown recomputes them, so changing Points after a plane test
 * leaves them stale. TriangleIntersect first checks whether the two planes are parallel. Coplanar
 * triangles are tested by containment and then edge crossings. Otherwise the other triangle's
 * edges are cut by this plane, and the cut point or segment is tested against this triangle.
 */
namespace Autodesk.SMX.Core
{
    using System;
    using System.Collections.Generic;

    internal class REXTriangle
    {
        #region Properties
        public REXxyz[] Points { get; set; }
        #endregion

        #region Атрибуты
        /// <summary>
        /// Null until SetNormal runs; it is the normalised (P0 − P1) × (P2 − P1), and D pairs with
        /// it as Normal·p + D in GetPointOnPlaneResult.
        /// </summary>
        private REXxyz Normal;
        private double D;
        #endregion

        public REXTriangle()
        {
            Points = new REXxyz[3];
        }

        public REXTriangle(REXxyz pt1, REXxyz pt2, REXxyz pt3)
        {
            Points = new REXxyz[] { pt1, pt2, pt3 };
        }

        #region Coplanar
        void SetNormal()
        {
            if (Normal == null)
            {
                Normal = (Points[0].Subtract(Points[1]).CrossProduct(Points[2].Subtract(Points[1]))).GetUnitVector();
                D = REXGeometry.GetD(Points[0], Normal);
            }
        }

        bool IsPointOnPlane(REXxyz pt)
        {
            SetNormal();
            return REXGeometry.IsEqual(GetPointOnPlaneResult(pt), 0d);
        }

        double GetPointOnPlaneResult(REXxyz pt)
        {
            SetNormal();
            // Zero for a point on the plane, and the sign tells which side pt lies on, which
            // ArePointsOnTheSameSideOfPlane relies on.
            return Normal.x * pt.x + Normal.y * pt.y + Normal.z * pt.z + D;
        }

        bool IsOnThePlaneOfSameNormal(REXTriangle tr)
        {
            SetNormal();
            // Reads tr.Normal directly, so tr must already have run SetNormal; an absolute dot of
            // 1 treats the normals as parallel or opposite.
            if (REXGeometry.IsEqual(Math.Abs(tr.Normal.DotProduct(Normal)), 1d))
                return true;
            return false;
        }
        #endregion

        #region Bounding Box
        public void Add2BoundingBox(BoundingBoxREXxyz boundBox)
        {
            for (int i = 0; i < 3; i++)
                boundBox.AddPoint(Points[i]);
        }

        public void AddToLocalBoundingBox(BoundingBoxREXxyz boundBox, TransformREXxyz trans)
        {
            for (int i = 0; i < 3; i++)
                boundBox.AddPoint(REXGeometry.TransformSinglePt2Local(Points[i], trans));
        }
        #endregion //Bounding Box

        #region Intersections
        public bool TriangleIntersect(REXTriangle triangle)
        {
            SetNormal();
            // The other triangle's normal must exist before IsOnThePlaneOfSameNormal reads it.
            triangle.SetNormal();
            if (IsOnThePlaneOfSameNormal(triangle))
            {
                // Parallel planes only share points when they coincide, so one vertex of the other
                // triangle lying on this plane decides it.
                if (IsPointOnPlane(triangle.Points[0]))
                {
                    if (IsTriangleInTriangle(Points, triangle.Points))
                        return true;
                    return TrianglesEdgesIntersect(this, triangle);
                }
                return false;
            }
            // Every vertex strictly on one side rules out contact; a vertex on the plane or a sign
            // change goes on to the 3D test.
            if (ArePointsOnTheSameSideOfPlane(triangle.Points))
                return false;
            return TrianglesIntersect3D(this, triangle);
        }

        public bool LineIntersect(REXxyz pt1, REXxyz pt2, out REXxyz pt)
        {
            return IsLineIntersectsTriangle(this, pt1, pt2, out pt);
        }

        /// <summary>
        /// Check only intersections between edges of one triangle with the second triangle.
        /// Only 3D variant.
        /// </summary>
        static bool TrianglesEdgesIntersect(REXTriangle triangle1, REXTriangle triangle2)
        {
            for (int i = 0; i < 3; i++)
            {
                // Wraps the last index to 0, so the edges are (0,1), (1,2) and (2,0).
                int ind2 = i == 2 ? 0 : i + 1;
                if (EdgeIntersectTriangle(triangle1, triangle2.Points[i], triangle2.Points[ind2]))
                    return true;
            }
            return false;
        }

        static bool EdgeIntersectTriangle(REXTriangle triangle, REXxyz pt1, REXxyz pt2)
        {
            for (int i = 0; i < 3; i++)
            {
                REXxyz ptInt;
                int ind2 = i == 2 ? 0 : i + 1;
                if (REXGeometry.IsIntersectionLine3D(triangle.Points[i], triangle.Points[ind2], pt1, pt2, true, out ptInt))
                    return true;
            }
            return false;
        }

        static bool TrianglesIntersect3D(REXTriangle triangle1, REXTriangle triangle2)
        {
            // Cuts triangle2's edges with triangle1's plane, taken through its first point with
            // its cached normal.
            List<REXxyz> lstIntPts = GetIntersectionsWithPlane(triangle2, triangle1.Points[0], triangle1.Normal);
            switch (lstIntPts.Count)
            {
                case 0:
                    return false;
                // One cut point means triangle2 only touches the plane, so that point must lie
                // inside triangle1.
                case 1:
                    return (IsPointInTriangle(lstIntPts[0], triangle1.Points) > 0);
                case 2:
                    // Two points are the segment where triangle2 crosses the plane; it meets
                    // triangle1 if either end is inside or it crosses one of triangle1's edges.
                    if (IsPointInTriangle(lstIntPts[0], triangle1.Points) > 0)
                        return true;
                    if (IsPointInTriangle(lstIntPts[1],triangle1.Points) > 0)
                        return true;
                    return EdgeIntersectTriangle(triangle1, lstIntPts[0], lstIntPts[1]);
                default:
                    return false;
            }
        }

        static List<REXxyz> GetIntersectionsWithPlane(REXTriangle triangle, REXxyz origin, REXxyz normal)
        {
            List<REXxyz> lstIntPts = new List<REXxyz>();

            for (int i = 0; i < 3; i++)
            {
                REXxyz pt;
                int ind2 = i == 2 ? 0 : i + 1;
                pt = REXGeometry.IntersectionFaceAndLine(origin, normal, triangle.Points[i], triangle.Points[ind2]);
                // Keeps a hit only if it lies on the edge itself, and drops near-duplicates, so a
                // plane through a vertex yields that vertex once, not once per adjacent edge.
                if (pt != null && REXGeometry.IsPointOnLine(triangle.Points[i], triangle.Points[ind2], pt))
                    if (!PointsContains(pt, lstIntPts))
                        lstIntPts.Add(pt);
            }
            return lstIntPts;
        }

        static bool PointsContains(REXxyz point, List<REXxyz> points)
        {
            foreach (REXxyz pt in points)
                if (REXGeometry.PointsAreAlmostEqual(pt, point))
                    return true;
            return false;
        }

        bool ArePointsOnTheSameSideOfPlane(REXxyz[] points)
        {
            double val = GetPointOnPlaneResult(points[0]);
            for (int i = 1; i < points.Length; i++)
            {
                double val2 = GetPointOnPlaneResult(points[i]);
                // A product of zero or less means a vertex on the plane or on the opposite side.
                if (val * val2 <= 0d)
                    return false;
            }
            return true;
        }

        static bool SameSide(REXxyz p1, REXxyz p2, REXxyz a, REXxyz b)
        {
            REXxyz normal1 = REXGeometry.CrossProduct(b - a, p1 - a);
            REXxyz normal2 = REXGeometry.CrossProduct(b - a, p2 - a);
            double val = REXGeometry.DotProduct(normal1, normal2);
            // A non-negative dot, or one within 0.0001 of zero, counts as the same side of line
            // ab, so points on an edge count as inside.
            if ((val >= 0.0) || ((REXGeometry.IsEqual(val, 0.0, 0.0001))))
                return true;
            return false;
        }

        /// <summary>
        /// Returns 1 or 0 so callers can add up results; the point must lie on the same side of
        /// each edge as the opposite vertex.
        /// </summary>
        static int IsPointInTriangle(REXxyz point, REXxyz[] triangle)
        {
            if (SameSide(point, triangle[0], triangle[1], triangle[2])
                && SameSide(point, triangle[1], triangle[0], triangle[2])
                && SameSide(point, triangle[2], triangle[0], triangle[1]))
                return 1;
            return 0;
        }

        static bool IsTriangleInTriangle(REXxyz[] triangle1, REXxyz[] triangle2)
        {
            // Counts the vertices of each triangle inside the other; three for either direction
            // means one triangle contains the other.
            int numIn01 = 0, numIn10 = 0;
            for (int i = 0; i < 3; i++)
            {
                numIn01 += IsPointInTriangle(triangle1[i], triangle2); if (numIn01 > 2) return true;
                numIn10 += IsPointInTriangle(triangle2[i], triangle1); if (numIn10 > 2) return true;
            }
            return false;
        }

        static bool IsLineIntersectsTriangle(REXTriangle triangle, REXxyz pt1, REXxyz pt2, out REXxyz pt)
        {
            triangle.SetNormal();
            // Meets the infinite line with the plane, then requires the hit to lie on the segment
            // and inside the triangle; pt may still be set when false is returned.
            pt = REXGeometry.IntersectionFaceAndLine(triangle.Points[0], triangle.Normal, pt1, pt2);
            if (pt != null && REXGeometry.IsPointOnLine(pt1, pt2, pt))
                if (IsPointInTriangle(pt, triangle.Points) == 1)
                    return true;
            return false;
        }
        #endregion //Intersections

        public override string ToString()
        {
            return (Points[0].ToString() + " | " + Points[1].ToString() + " | " + Points[2].ToString());
        }
    }
}
