// Replacement of the extension framework's CAD-side geometry (REX.Common.Geometry, REX.Common.Revit.Geometry): section profiles read from element geometry.
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.SMX.Core;

namespace REX.Common.Geometry
{
    /// <summary>The outline of a section at one end of a bar, in the section's own system.</summary>
    public class REXCompoundSectionProfile
    {
        public REXCompoundSectionProfile(IList<REXxyz> points, TransformREXxyz transform)
        {
            Points = points.ToList();
            Transform = transform;
        }

        public List<REXxyz> Points { get; }

        public TransformREXxyz Transform { get; }

        public bool GetMinMax(out REXxyz min, out REXxyz max)
        {
            min = max = null;
            if (Points.Count == 0)
                return false;
            min = new REXxyz(Points.Min(p => p.x), Points.Min(p => p.y), Points.Min(p => p.z));
            max = new REXxyz(Points.Max(p => p.x), Points.Max(p => p.y), Points.Max(p => p.z));
            return true;
        }

        public REXxyz GetCenter()
        {
            if (!GetMinMax(out REXxyz min, out REXxyz max))
                return new REXxyz();
            return new REXxyz((min.x + max.x) / 2, (min.y + max.y) / 2, (min.z + max.z) / 2);
        }
    }
}

namespace REX.Common.Revit.Geometry
{
    using REX.Common.Geometry;

    /// <summary>Reads section profiles off the solids of family geometry.</summary>
    public class REXAnalyseElement
    {
        private readonly Document _document;

        public REXAnalyseElement(Document document)
        {
            _document = document;
        }

        /// <summary>The start and end profiles of the instance's solids; null when the element has no solid geometry.</summary>
        public REXCompoundSectionProfile[] GetProfiles(FamilyInstance familyInstance, ViewDetailLevel detailLevel, bool symbolGeometry) =>
            Profiles(familyInstance?.GetOriginalGeometry(new Options { DetailLevel = detailLevel }));

        public REXCompoundSectionProfile[] GetProfiles(FamilySymbol familySymbol, ViewDetailLevel detailLevel) =>
            Profiles(familySymbol?.get_Geometry(new Options { DetailLevel = detailLevel }));

        private static REXCompoundSectionProfile[] Profiles(GeometryElement geometry)
        {
            List<Solid> solids = geometry?.OfType<Solid>().Where(s => s.Faces.Size > 0).ToList();
            if (solids == null || solids.Count == 0)
                return null;
            // the ends of a prismatic bar are its two smallest planar faces
            var ends = solids.SelectMany(s => s.Faces).OfType<PlanarFace>().OrderBy(f => f.Area).ToList();
            if (ends.Count < 2)
                return null;
            return ends.Take(2).Select(f => new REXCompoundSectionProfile(
                f.EdgeLoops.SelectMany(l => l).Select(e => e.AsCurve().GetEndPoint(0)).Select(p => new REXxyz(p.X, p.Y, p.Z)).ToList(),
                new TransformREXxyz())).ToArray();
        }
    }
}
