/*
 * Builds an octree-like spatial index over Revit elements. Each element is wrapped in a
 * REXBoundBoxRevitElement and stored by integer id, and the root box is grown around the global
 * boxes of the valid wrappers. The root is then split recursively into up to eight children per
 * level, and each valid element is pushed down into every leaf its box intersects within epsilon.
 * Leaves and elements point at each other: the leaf's Elements list holds the element and the
 * element's BoundBoxes holds the leaf. The order matters: the root must be fully sized before
 * DivideMe, and DivideMe must run before elements are added, because AddElement stores only at
 * nodes without children.
 */
using System.Collections.Generic;
using Autodesk.SMX.Core;
using Autodesk.Revit.DB;

namespace Autodesk.SMX.RST.Geometry
{
    class REXBoundBoxExtended : BoundingBoxREXxyz
    {
        /// <summary>
        /// Filled only on leaves by AddElement; nodes with children keep this list empty.
        /// </summary>
        public System.Collections.Generic.List<REXBoundBoxRevitElement> Elements { get; set; }

        public REXBoundBoxExtended()
        {
            Elements = new List<REXBoundBoxRevitElement>();
        }

        /// <summary>
        /// Each child runs its own intersection test, so an element spanning several leaves is
        /// recorded in each of them. Nothing checks for duplicates, so adding the same element
        /// twice records it twice.
        /// </summary>
        public void AddElement(REXBoundBoxRevitElement re, double epsilon)
        {
            if (this.Intersects(re.GlobalBoundBox, epsilon))
            {
                if (this.Children.Count == 0)
                {
                    re.BoundBoxes.Add(this);
                    this.Elements.Add(re);
                    return;
                }
                foreach (BoundingBoxREXxyz b in this.Children)
                {
                    // Only children of this type are descended into; the ones DivideMe creates
                    // always are.
                    var b1 = b as REXBoundBoxExtended;
                    if (b1 != null) b1.AddElement(re, epsilon);
                }
            }
        }

        public void DivideMe(double minX, double minY, double minZ)
        {
            REXxyz dif = this.Max - this.Min;
            double x = dif.x;
            double y = dif.y;
            double z = dif.z;

            int xHalf = 1;
            int yHalf = 1;
            int zHalf = 1;

            // An axis is halved only when it is longer than its minimum. For a 10x3x1 box with
            // minimum 4, only x is halved, giving 2 children of 5x3x1. Each child halves x again
            // to 2.5, then stops.
            if (x > minX)
            {
                x /= 2;
                xHalf = 2;
            }
            if (y > minY)
            {
                y /= 2;
                yHalf = 2;
            }
            if (z > minZ)
            {
                z /= 2;
                zHalf = 2;
            }
            // Nothing left to split, so this node stays a leaf.
            if (xHalf == 1 && yHalf == 1 && zHalf == 1) return;

            // Replaces any earlier subdivision of this node.
            this.Children.Clear();
            for (int i = 0; i < xHalf; i++)
            {
                for (int j = 0; j < yHalf; j++)
                {
                    for (int k = 0; k < zHalf; k++)
                    {
                        // Child i on an axis spans Min plus i halves to Min plus i+1 halves, so
                        // the last child ends at this node's Max.
                        REXBoundBoxExtended bb = new REXBoundBoxExtended
                        {
                            Min = new REXxyz(Min.x + (i) * x, Min.y + (j) * y, Min.z + (k) * z),
                            Max = new REXxyz(Min.x + (i + 1) * x, Min.y + (j + 1) * y, Min.z + (k + 1) * z)
                        };
                        this.Children.Add(bb);
                    }
                }
            }
            foreach (REXBoundBoxExtended b in this.Children)
            {
                b.DivideMe(minX, minY, minZ);
            }
        }

        public static REXBoundBoxExtended BuildElementsBoundingBox
        (IList<Autodesk.Revit.DB.Element> elements,
        double minX, double minY, double minZ, double epsilon,
        ViewDetailLevel detLevel,
        out Dictionary<int, REXBoundBoxRevitElement> revitBoundBoxElements)
        {
            revitBoundBoxElements = new Dictionary<int, REXBoundBoxRevitElement>();

            REXBoundBoxExtended boundBox = new REXBoundBoxExtended();

            BuildBoundingBoxFromElements(elements, detLevel, revitBoundBoxElements, boundBox, false);

            // Null Min or Max means no element gave a usable box, which includes an empty list.
            // The method returns null, but the out dictionary still holds every wrapper.
            if (boundBox.Max == null || boundBox.Min == null) return null;
            boundBox.DivideMe(minX, minY, minZ);

            AddElementsToBoundBox(epsilon, revitBoundBoxElements, boundBox);

            return boundBox;
        }

        public static REXBoundBoxExtended BuildElementsBoundingBox
        (IList<Autodesk.Revit.DB.Element> elements,
        int devNumber, double minimum, double epsilon,
        ViewDetailLevel detLevel,
        out Dictionary<int, REXBoundBoxRevitElement> revitBoundBoxElements)        
        {
            // Delegates with analytical set to false.
            return BuildElementsBoundingBox(elements, devNumber, minimum, epsilon, detLevel, false, out revitBoundBoxElements);
        }

        public static REXBoundBoxExtended BuildElementsBoundingBox
        (IList<Autodesk.Revit.DB.Element> elements,
        int devNumber, double minimum, double epsilon,
        ViewDetailLevel detLevel, bool analytical,
        out Dictionary<int, REXBoundBoxRevitElement> revitBoundBoxElements)
        {
            // Clamped to at least 1 so the step division below is valid.
            if (devNumber < 1) devNumber = 1;
            revitBoundBoxElements = new Dictionary<int, REXBoundBoxRevitElement>();

            REXBoundBoxExtended boundBox = new REXBoundBoxExtended();

            BuildBoundingBoxFromElements(elements, detLevel, revitBoundBoxElements, boundBox, analytical);

            if (boundBox.Max == null || boundBox.Min == null) return null;
            REXxyz dif = boundBox.Max - boundBox.Min;

            // Example: extents 20x10x5 with devNumber 4 give steps 5, 2.5 and 1.25, so minSize is
            // 5. The 20 side ends in 4 cells, the 10 side in 2, and the 5 side in 1.
            double stepX = dif.x / devNumber;
            double stepY = dif.y / devNumber;
            double stepZ = dif.z / devNumber;
            
            double minSize = System.Math.Max(stepX, System.Math.Max(stepY, stepZ));
            // Raised to the minimum so cells never get smaller than it.
            if (minSize < minimum) minSize = minimum;

            boundBox.DivideMe(minSize, minSize, minSize);

            AddElementsToBoundBox(epsilon, revitBoundBoxElements, boundBox);

            return boundBox;
        }

        private static void AddElementsToBoundBox(double epsilon, Dictionary<int, REXBoundBoxRevitElement> revitBoundBoxElements, REXBoundBoxExtended boundBox)
        {
            foreach (REXBoundBoxRevitElement re in revitBoundBoxElements.Values)
            {
                // Wrappers that are not IsOK stay in the dictionary but never enter the tree.
                if (re.IsOK)
                {
                    boundBox.AddElement(re, epsilon);
                }
            }
        }

        private static void BuildBoundingBoxFromElements(IList<Autodesk.Revit.DB.Element> elements, ViewDetailLevel detLevel, Dictionary<int, REXBoundBoxRevitElement> revitBoundBoxElements, REXBoundBoxExtended boundBox, bool analytical)
        {
            foreach (Autodesk.Revit.DB.Element ele in elements)
            {                
                REXBoundBoxRevitElement re = new REXBoundBoxRevitElement(ele, analytical, detLevel);
                // Dictionary.Add throws if two elements share the same IntegerValue id.
                revitBoundBoxElements.Add(re.Id.IntegerValue, re);
                if (re.IsOK)
                {
                    // Only valid wrappers contribute to the root's Min and Max, which the callers
                    // check for null.
                    boundBox.AddBoundingBox(re.GlobalBoundBox);
                }
            }
        }
    }
}
