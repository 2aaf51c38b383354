/*
 * Defines axis-aligned boxes and an octree that sorts elements by their boxes for spatial queries.
 * Box3D keeps min and max corners, grows through ExtendBy, and answers Contains and Intersects
 * with a tolerance. An OctanNode stores elements only while it is a leaf, and an element is placed
 * in every leaf its box intersects. When a leaf holds more than MaxElementCount elements it splits
 * into eight cubes and pushes its elements down. Queries walk only intersecting nodes and collect
 * results into a caller's HashSet, which also removes duplicates of elements found in several
 * leaves; all node tests use OctanTree.Epsilon.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media.Media3D;

namespace Autodesk.SMX.Core
{
    public class Box3D
    {
        public Point3D MinPoint;
        public Point3D MaxPoint;

        /// <summary>
        /// Corners start inverted at ±1e20, so an empty sequence leaves IsEmpty true and the first
        /// real extent replaces both corners.
        /// </summary>
        public Box3D(IEnumerable<Point3D> points)
        {
            MinPoint = new Point3D(1e20, 1e20, 1e20);
            MaxPoint = new Point3D(-1e20, -1e20, -1e20);
            ExtendBy(points);
        }

        public Box3D(Point3D minPoint, Point3D maxPoint)
        {
            SafeSetMinMax(minPoint, maxPoint);
        }

        /// <summary>
        /// Orders each axis separately, so corners (2,0,5) and (1,3,4) give min (1,0,4) and max
        /// (2,3,5).
        /// </summary>
        private void SafeSetMinMax(Point3D minPoint, Point3D maxPoint)
        {
            this.MinPoint = new Point3D(System.Math.Min(minPoint.X, maxPoint.X), System.Math.Min(minPoint.Y, maxPoint.Y), System.Math.Min(minPoint.Z, maxPoint.Z));
            this.MaxPoint = new Point3D(System.Math.Max(minPoint.X, maxPoint.X), System.Math.Max(minPoint.Y, maxPoint.Y), System.Math.Max(minPoint.Z, maxPoint.Z));
        }

        /// <summary>
        /// Builds a cube of side |maxOffset|; a negative offset places the cube below and behind
        /// minPoint.
        /// </summary>
        public Box3D(Point3D minPoint, double maxOffset)
        {
            SafeSetMinMax(minPoint, new Point3D(minPoint.X + maxOffset, minPoint.Y + maxOffset, minPoint.Z + maxOffset));
        }

        /// <summary>
        /// Offsets may differ per axis and may be negative. The box starts as the single point and
        /// extends to the offset corner.
        /// </summary>
        public Box3D(Point3D point, double offsetX, double offsetY, double offsetZ)
        {
            SafeSetMinMax(point, point);
            ExtendBy(new Point3D(point.X + offsetX, point.Y + offsetY, point.Z + offsetZ));
        }

        public bool IsEmpty
        {
            get
            {
                return MinPoint.X > MaxPoint.X ||
                       MinPoint.Y > MaxPoint.Y ||
                       MinPoint.Z > MaxPoint.Z;
            }
        }

        public void ExtendBy(Point3D point)
        {
            // MinPoint and MaxPoint are fields, so their components can be assigned in place even
            // though Point3D is a struct.
            MinPoint.X = System.Math.Min(MinPoint.X, point.X);
            MinPoint.Y = System.Math.Min(MinPoint.Y, point.Y);
            MinPoint.Z = System.Math.Min(MinPoint.Z, point.Z);

            MaxPoint.X = System.Math.Max(MaxPoint.X, point.X);
            MaxPoint.Y = System.Math.Max(MaxPoint.Y, point.Y);
            MaxPoint.Z = System.Math.Max(MaxPoint.Z, point.Z);
        }

        public void ExtendBy(Box3D box3D)
        {
            // Skipping empty boxes keeps their ±1e20 sentinel corners from inflating this box.
            if (!box3D.IsEmpty)
            {
                ExtendBy(box3D.MinPoint);
                ExtendBy(box3D.MaxPoint);
            }
        }

        public void ExtendBy(IEnumerable<Point3D> points)
        {
            // The sequence is enumerated several times: once for Count and once per Min or Max.
            // The result matches extending by each point in turn.
            if (points.Count() > 0)
            {
                ExtendBy(new Point3D(points.Min(p => p.X), points.Min(p => p.Y), points.Min(p => p.Z)));
                ExtendBy(new Point3D(points.Max(p => p.X), points.Max(p => p.Y), points.Max(p => p.Z)));
            }
        }

        public double Diagonal
        {
            get
            {
                // Only X is checked for emptiness, and the unmodified sentinel box yields 0. A box
                // from (0,0,0) to (3,4,0) gives 5.
                if (MinPoint.X > MaxPoint.X)
                    return 0;

                return (MinPoint - MaxPoint).Length;
            }
        }

        public Point3D GetCenter()
        {
            return new Point3D((MinPoint.X + MaxPoint.X) / 2.0, (MinPoint.Y + MaxPoint.Y) / 2, (MinPoint.Z + MaxPoint.Z) / 2);
        }

        public bool Contains(Box3D bb, double epsilon)
        {
            // True when bb lies within this box, allowing bb to stick out by up to epsilon on any
            // side.
            if (MaxPoint.X + epsilon < bb.MaxPoint.X || MaxPoint.Y + epsilon < bb.MaxPoint.Y || MaxPoint.Z + epsilon < bb.MaxPoint.Z)
                return false;

            if (bb.MinPoint.X + epsilon < MinPoint.X || bb.MinPoint.Y + epsilon < MinPoint.Y || bb.MinPoint.Z + epsilon < MinPoint.Z)
                return false;

            return true;
        }

        public bool Intersects(Box3D bb, double Epsilon)
        {
            // Separating-axis test: the boxes intersect unless some axis has a gap larger than
            // epsilon, so boxes that just touch count as intersecting.
            if (MinPoint.X - Epsilon > bb.MaxPoint.X || MinPoint.Y - Epsilon > bb.MaxPoint.Y || MinPoint.Z - Epsilon > bb.MaxPoint.Z)
                return false;

            if (bb.MinPoint.X - Epsilon > MaxPoint.X || bb.MinPoint.Y - Epsilon > MaxPoint.Y || bb.MinPoint.Z - Epsilon > MaxPoint.Z)
                return false;

            return true;
        }

        public double GetDX()
        {
            return MaxPoint.X - MinPoint.X;
        }

        public double GetDY()
        {
            return MaxPoint.Y - MinPoint.Y;
        }

        public double GetDZ()
        {
            return MaxPoint.Z - MinPoint.Z;
        }
    }

    public class OctanNode
    {
        /// <summary>
        /// This field is static and mutable, so a change applies to every node in every tree.
        /// </summary>
        public static int MaxElementCount = 30;

        public OctanNode(Box3D box)
        {
            Children = new List<OctanNode>();
            Elements = new List<OctanElement>();
            Box = box;
        }

        /// <summary>
        /// Returns false without splitting when the box is narrower in X than minWidth, leaving the
        /// leaf holding more than MaxElementCount.
        /// </summary>
        public bool Devide(double minWidth)
        {
            if (Box.GetDX() < minWidth)
                return false;

            // Children take half the X width on all three axes, so the node's box is expected to
            // be a cube. For example (0,0,0)-(8,8,8) yields eight cubes of side 4 with min corners
            // at 0 or 4, ordered X outer, then Y, then Z (index i·4 + j·2 + k).
            double dx = Box.GetDX() / 2.0;
            double dy = dx;
            double dz = dx;

            for (int i = 0; i < 2; i++)
            {
                for (int j = 0; j < 2; j++)
                {
                    for (int k = 0; k < 2; k++)
                    {
                        Box3D newBox = new Box3D(new Point3D(Box.MinPoint.X + i * dx, Box.MinPoint.Y + j * dy, Box.MinPoint.Z + k * dz), new Point3D(Box.MinPoint.X + (i + 1) * dx, Box.MinPoint.Y + (j + 1) * dy, Box.MinPoint.Z + (k + 1) * dz));
                        Children.Add(new OctanNode(newBox));
                    }
                }
            }

            // The children must exist before this loop, so that AddElement forwards each element
            // to them. Otherwise it would add to Elements, the list being enumerated. A child that
            // receives too many elements splits in turn.
            foreach (OctanElement elem in Elements)
            {
                AddElement(elem, minWidth);
            }
            Elements.Clear();

            return true;
        }

        /// <summary>
        /// Replaces each leaf whose box matches node's box within Epsilon in both directions with
        /// node itself, and recurses into non-leaf children. This node is not checked itself, and
        /// the result is always false.
        /// </summary>
        public bool SetOctanNode(OctanNode node)
        {
            for (int i = 0; i < Children.Count; i++)
            {
                OctanNode ch = Children[i];
                if (ch.Children.Count > 0) // if ch not leaf
                {
                    ch.SetOctanNode(node);
                }
                else if (ch.Box.Contains(node.Box, OctanTree.Epsilon) && node.Box.Contains(ch.Box, OctanTree.Epsilon)) // if node.Box == ch.Box
                {
                    Children[i] = node;
                }
            }

            return false;
        }

        public bool AddElement(OctanElement elem, double minWidth)
        {
            // An element goes into every intersecting leaf, so one spanning a boundary is stored
            // several times, and adding the same element twice stores it twice in a leaf. The
            // return value only reports whether this node's box intersects.
            if (Box.Intersects(elem.Box, OctanTree.Epsilon))
            {
                if (Children.Count == 0)
                {
                    Elements.Add((elem));
                    if (Elements.Count > MaxElementCount)
                    {
                        Devide(minWidth);
                    }
                    return true;
                }

                Children.ForEach(o => o.AddElement(elem, minWidth));
                return true;
            }

            return false;
        }

        public bool RemoveElement(OctanElement elem)
        {
            // Leaves are found by elem.Box, so the box must be the one used when adding, or copies
            // in other leaves stay behind. List.Remove drops only the first occurrence.
            if (Box.Intersects(elem.Box, OctanTree.Epsilon))
            {
                if (Children.Count == 0)
                {
                    if (Elements.Contains(elem))
                        Elements.Remove(elem);

                    return true;
                }

                Children.ForEach(o => o.RemoveElement(elem));
                return true;
            }

            return false;
        }

        /// <summary>
        /// Elements already in outElements are skipped before the box test, so elements stored in
        /// several leaves are not tested again. Entries the caller put in the set beforehand are
        /// kept.
        /// </summary>
        public void GetElementsIntersect(Box3D box3D, HashSet<OctanElement> outElements)
        {
            if (Box.Intersects(box3D, OctanTree.Epsilon))
            {
                if (Children.Count == 0)
                {
                    foreach (var elem in Elements)
                    {
                        if (!outElements.Contains(elem))
                        {
                            if (box3D.Intersects(elem.Box, OctanTree.Epsilon))
                                outElements.Add(elem);
                        }
                    }
                }
                else
                {
                    Children.ForEach(o => o.GetElementsIntersect(box3D, outElements));
                }
            }
        }

        /// <summary>
        /// Uses the same walk as GetElementsIntersect, but a leaf element is collected only when
        /// box3D contains its whole box within Epsilon.
        /// </summary>
        public void GetElementsContains(Box3D box3D, HashSet<OctanElement> outElements)
        {
            if (Box.Intersects(box3D, OctanTree.Epsilon))
            {
                if (Children.Count == 0)
                {
                    foreach (var elem in Elements)
                    {
                        if (!outElements.Contains(elem))
                        {
                            if (box3D.Contains(elem.Box, OctanTree.Epsilon))
                                outElements.Add(elem);
                        }
                    }
                }
                else
                {
                    Children.ForEach(o => o.GetElementsContains(box3D, outElements));
                }
            }
        }

        public Box3D Box { set; get; }

        /// <summary>
        /// An empty Children list marks a leaf; only leaves keep Elements.
        /// </summary>
        public List<OctanNode> Children { set; get; }
        public List<OctanElement> Elements { set; get; }
    }
}
