/*
 * Builds a spatial index over Revit elements. The union of their bounding boxes is split
 * recursively in half along each axis that exceeds a size threshold, and each usable element is
 * then registered in every leaf cell it overlaps. Each BuildElementsBoundingBox overload first
 * wraps the elements as REXBoundBoxRevitElement, keyed by id, and grows the root box to cover the
 * usable ones. It calls DivideMe before AddElement, because AddElement stores elements only in
 * boxes that are leaves at the time of the call. The links run both ways: each leaf lists its
 * elements and each element lists its leaves.
 */
using Autodesk.Revit.DB;
using Autodesk.SMX.Core;
using System.Collections.Generic;

namespace Autodesk.SMX.RvtNewAM.Geometry
{
    class REXBoundBoxExtended : BoundingBoxREXxyz
    {

        /// <summary>
        /// Filled by AddElement only while this box has no children.
        /// </summary>
        public List<REXBoundBoxRevitElement> Elements { get; set; }

        public REXBoundBoxExtended() : base()
        {
            this.Elements = new List<REXBoundBoxRevitElement>();
        }

        public void AddElement(REXBoundBoxRevitElement re, double epsilon)
        {
            // A box that does not intersect the element's global box, within the epsilon
            // tolerance, is pruned together with its whole subtree.
            if (!this.Intersects(re.GlobalBoundBox, epsilon))
                return;
            if(this.Children.Count  == 0)
            {
                re.BoundBoxes.Add(this);
                this.Elements.Add(re);
            }
            else
            {
                // Children that are not REXBoundBoxExtended are skipped. An element spanning
                // several leaves ends up in each of them.
                foreach (var ch in this.Children)
                    if(ch as REXBoundBoxExtended != null)
                         ((REXBoundBoxExtended)ch).AddElement(re, epsilon);
            }
        }

        public void DivideMe(double minX, double minY, double minZ)
        {
            REXxyz d = this.Max - this.Min;
            double sx = d.x;
            double sy = d.y;
            double sz = d.z;

            int ix = 1;
            int iy = 1;
            int iz = 1;

            // Each axis whose extent exceeds its minimum is halved, giving 2, 4 or 8 children, and
            // each child is divided again. For example, a 10×4×1 box with all minimums 3 gives
            // four 5×2×1 children. Each of those splits once more along X, for eight 2.5×2×1
            // leaves.
            if(sx > minX)
            {
                sx /= 2;
                ix = 2;
            }
            if(sy > minY)
            {
                sy /= 2;
                iy = 2;
            }
            if(sz > minZ)
            {
                sz /= 2;
                iz = 2;
            }
            // No axis exceeds its minimum, so this box stays as it is and any existing children
            // are kept.
            if (ix == iy && iy == iz && iz == 1)
                return;

            // Clearing discards any earlier subdivision before the new children are built.
            this.Children.Clear();
            for(int i=0; i< ix; i++)
            {
                for(int j=0; j<iy; j++)
                {
                    for(int k=0; k<iz; k++)
                    {
                        REXBoundBoxExtended bb = new REXBoundBoxExtended();
                        bb.Min = new REXxyz(
                            this.Min.x + i * sx, this.Min.y + j * sy, this.Min.z + k * sz);
                        bb.Max = new REXxyz(
                            this.Min.x + (i + 1) * sx, this.Min.y + (j + 1) * sy, this.Min.z + (k + 1) * sz);
                        this.Children.Add(bb);
                    }
                }
            }
            foreach (REXBoundBoxExtended bb in this.Children)
                bb.DivideMe(minX, minY, minZ);
        }

        public static REXBoundBoxExtended BuildElementsBoundingBox(IList<Element> elements, double minX, double minY, double minZ, double epsilon, ViewDetailLevel detLevel, out Dictionary<long, REXBoundBoxRevitElement> revitBoundBoxElements)
        {
            // Null is returned when the root never got a Min or Max. The out dictionary is still
            // filled with every element, usable or not.
            revitBoundBoxElements = new Dictionary<long, REXBoundBoxRevitElement>();

            REXBoundBoxExtended revitMappedBoundBox = new REXBoundBoxExtended();
            BuildBoundingBoxFromElements(elements, detLevel, revitBoundBoxElements, revitMappedBoundBox, false);
            if (revitMappedBoundBox.Max == null || revitMappedBoundBox.Min == null)
                return null;

            revitMappedBoundBox.DivideMe(minX, minY, minZ);
            AddElementsToBoundBox(epsilon, revitBoundBoxElements, revitMappedBoundBox);

            return revitMappedBoundBox;
        }

        public static REXBoundBoxExtended BuildElementsBoundingBox(IList<Element> elements, int devNumber, double minimum, double epsilon, ViewDetailLevel detLevel, out Dictionary<long, REXBoundBoxRevitElement> revitBoundBoxElements)
        {
            // The analytical flag defaults to false in this overload.
            return BuildElementsBoundingBox(elements, devNumber, minimum, epsilon, detLevel, false, out revitBoundBoxElements);
        }

        public static REXBoundBoxExtended BuildElementsBoundingBox(IList<Element> elements, int devNumber, double minimum, double epsilon, ViewDetailLevel detLevel, bool analytical, out Dictionary<long, REXBoundBoxRevitElement> revitBoundBoxElements)
        {
            // A devNumber below 1 is treated as 1, which keeps the divisors below positive.
            if (devNumber < 1)
                devNumber = 1;


            revitBoundBoxElements = new Dictionary<long, REXBoundBoxRevitElement>();

            REXBoundBoxExtended revitMappedBoundBox = new REXBoundBoxExtended();
            BuildBoundingBoxFromElements(elements, detLevel, revitBoundBoxElements, revitMappedBoundBox, analytical);
            if (revitMappedBoundBox.Max == null || revitMappedBoundBox.Min == null)
                return null;
            REXxyz dim = revitMappedBoundBox.Max - revitMappedBoundBox.Min;

            double minX = dim.x / devNumber;
            double minY = dim.y / devNumber;
            double minZ = dim.z / devNumber;
            // One threshold is used on every axis: the largest extent divided by devNumber, raised
            // to minimum if it is smaller. For extents 40×20×8 and devNumber 4 the threshold is
            // max(10,5,2)=10, and DivideMe yields eight 10×10×8 leaves.
            double minS = System.Math.Max(minX, System.Math.Max(minY, minZ));
            if (minS < minimum)
                minS = minimum;

            revitMappedBoundBox.DivideMe(minS, minS, minS);
            AddElementsToBoundBox(epsilon, revitBoundBoxElements, revitMappedBoundBox);

            return revitMappedBoundBox;
        }

        private static void AddElementsToBoundBox(double epsilon, Dictionary<long, REXBoundBoxRevitElement> revitBoundBoxElements, 
            REXBoundBoxExtended revitMappedBoundBox)
        {
            foreach (REXBoundBoxRevitElement re in revitBoundBoxElements.Values)
            {
                // Elements whose IsOK is false stay in the dictionary but are never placed in any
                // cell.
                if (re.IsOK)
                    revitMappedBoundBox.AddElement(re, epsilon);
            }
        }

        private static void BuildBoundingBoxFromElements(IList<Element> elements, ViewDetailLevel detLevel, 
            Dictionary<long, REXBoundBoxRevitElement> revitBoundBoxElements, REXBoundBoxExtended revitMappedBoundBox, bool analytical)
        {
            foreach (Element e in elements)
            {
                REXBoundBoxRevitElement re = new REXBoundBoxRevitElement(e, analytical, detLevel);
                // Dictionary.Add throws ArgumentException if two elements produce the same id
                // value.
                revitBoundBoxElements.Add(re.Id.Value, re);

                if (re.IsOK)
                {
                    // Only usable element boxes enlarge the root box.
                    revitMappedBoundBox.AddBoundingBox(re.GlobalBoundBox);
                }
            }
        }
    }
}
