/*
 * Indexes objects by axis-aligned box in a tree of cubic nodes, so box queries can skip distant
 * space. AddElement builds the root from the first element, grows it by doubling until the new box
 * fits, then passes the element and MinimumWidth down to the nodes. RemoveElement and both queries
 * go through the same root and do nothing while it is null. Query results are sets, so each
 * element appears at most once.
 */
using System.Collections.Generic;
using System.Windows.Media.Media3D;

namespace Autodesk.SMX.Core
{
    /// <summary>
    /// Octree of element boxes; the root is a cube that grows to take any element added.
    /// </summary>
    public class OctanTree
    {
        /// <summary>
        /// Static, so shared by every tree: the containment tolerance that decides whether the root
        /// must grow again.
        /// </summary>
        public static double Epsilon = 1e-6;

        /// <summary>
        /// Lower bound for the first root's side; it is also handed to the nodes on every add.
        /// </summary>
        public double MinimumWidth { get; set; }

        public OctanNode Root { get; private set; }

        public void AddElement(OctanElement element)
        {
            if (Root == null)
            {
                // Example: MinimumWidth 1 and a box of 4 by 2 by 0.5 give a root cube of side 4 at
                // the box's minimum corner.
                double size = System.Math.Max(MinimumWidth, System.Math.Max(element.Box.GetDX(), System.Math.Max(element.Box.GetDY(), element.Box.GetDZ())));
                Root = new OctanNode(new Box3D(element.Box.MinPoint, size));
            }
            // Each pass doubles the side, so a box at any finite distance is reached after a
            // bounded number of passes.
            while (!Root.Box.Contains(element.Box, Epsilon))
            {
                Grow(element.Box);
            }
            Root.AddElement(element, MinimumWidth);
        }

        // doubles the root towards the box, the old root becoming one octant of the new one
        private void Grow(Box3D towards)
        {
            Box3D box = Root.Box;
            double size = box.GetDX();
            Point3D min = box.MinPoint;
            // Only minimum corners are compared, so a box lying past the root's far side keeps the
            // old origin and the cube extends positively. Example: a root at 0 with side 4 and a
            // box whose min x is -3 give a new min x of -4 and a side of 8.
            double x = towards.MinPoint.X < min.X ? min.X - size : min.X;
            double y = towards.MinPoint.Y < min.Y ? min.Y - size : min.Y;
            double z = towards.MinPoint.Z < min.Z ? min.Z - size : min.Z;
            OctanNode newRoot = new OctanNode(new Box3D(new Point3D(x, y, z), 2 * size));
            newRoot.Devide(0);
            newRoot.SetOctanNode(Root);
            Root = newRoot;
        }

        public void RemoveElement(OctanElement element)
        {
            if (Root != null)
                Root.RemoveElement(element);
        }

        public IEnumerable<OctanElement> GetElementsInside(Box3D box)
        {
            var result = new HashSet<OctanElement>();
            if (Root != null)
                Root.GetElementsContains(box, result);
            return result;
        }

        public IEnumerable<OctanElement> GetElementsIntersect(Box3D box)
        {
            var result = new HashSet<OctanElement>();
            if (Root != null)
                Root.GetElementsIntersect(box, result);
            return result;
        }
    }

    public class OctanElement
    {
        public OctanElement(Box3D box, object element)
        {
            Box = box;
            Element = element;
        }

        public Box3D Box { get; private set; }

        public object Element { get; private set; }
    }
}
