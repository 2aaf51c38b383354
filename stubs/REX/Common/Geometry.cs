// Replacement of the extension framework's CAD-side geometry (REX.Common.Geometry, REX.Common.Revit.Geometry): section profiles and section kinds of bars.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using Autodesk.SMX.Core;

namespace REX.Common.Geometry
{
    /// <summary>The outline of a section at one end of a bar, in the section's own system.</summary>
    public class REXCompoundSectionProfile
    {
        public REXCompoundSectionProfile(IList<REXxyz> points, TransformREXxyz transform)
        {
            Transform = transform;
            Profiles = new List<REXSectionProfile> { new REXSectionProfile(new REXShape(points)) };
        }

        public TransformREXxyz Transform { get; }

        /// <summary>The parts of the section; here one, the outline.</summary>
        public List<REXSectionProfile> Profiles { get; }

        public bool GetMinMax(out REXxyz min, out REXxyz max)
        {
            var box = new BoundingBoxREXxyz();
            Profiles[0].Shape.Points.ForEach(box.AddPoint);
            min = box.Min;
            max = box.Max;
            return min != null;
        }

        public REXxyz GetCenter()
        {
            if (!GetMinMax(out REXxyz min, out REXxyz max))
                return new REXxyz();
            return new REXxyz((min.x + max.x) / 2, (min.y + max.y) / 2, (min.z + max.z) / 2);
        }
    }

    public class REXSectionProfile
    {
        public REXSectionProfile(REXShape shape)
        {
            Shape = shape;
        }

        public REXShape Shape { get; }
    }

    /// <summary>A closed outline.</summary>
    public class REXShape
    {
        public REXShape(IEnumerable<REXxyz> points)
        {
            Points = points.ToList();
        }

        public List<REXxyz> Points { get; }
    }

    public enum REXSectionType
    {
        eUnknown,
        eRectangle,
        eRound,
        eAngleL,
        eDoubleT,
        eTee,
        eTap,
        eDoubleC,
    }

    /// <summary>Dimensions of a section [m]: width, height, radius, web and flange thicknesses, the widths and thicknesses of both flanges.</summary>
    public class REXSectionDimensions
    {
        public double b { get; set; }
        public double h { get; set; }
        public double rad { get; set; }
        public double tw { get; set; }
        public double bf { get; set; }
        public double bf2 { get; set; }
        public double tf { get; set; }
        public double tf2 { get; set; }
    }

    /// <summary>The kind and dimensions of a section; turned when it stands upside down.</summary>
    public class REXSectionParams
    {
        public REXSectionType type { get; set; }
        public bool turned { get; set; }
        public REXSectionDimensions Dimens { get; } = new REXSectionDimensions();
    }
}

namespace REX.Common.Revit.Geometry
{
    using REX.Common.Geometry;

    public enum REXElementType
    {
        eUnknown,
        eBeam,
        eColumn,
    }

    /// <summary>A bar as the analysis sees it: beam or column, and its section (a REXSectionParams).</summary>
    public class REXElement
    {
        public REXElementType typeElement { get; set; }
        public object sectionBase { get; set; }
    }

    /// <summary>
    /// Reads bars of the CAD document: section profiles off the solids of family geometry, or, for an
    /// instance without solids, off its type's section ("Section Shape", an ESectionType name, and the
    /// dimensions h, b, tw, tf, d, t in feet) placed at the ends of its axis.
    /// </summary>
    public class REXAnalyseElement
    {
        private const double Foot = 0.3048;
        private readonly Document _document;

        public REXAnalyseElement(Document document)
        {
            _document = document;
        }

        public REXAnalyseElement(ExternalCommandData commandData) : this(commandData?.Application?.ActiveUIDocument?.Document) { }

        /// <summary>The start and end profiles of the instance's solids; null when the element has no solid geometry.</summary>
        public REXCompoundSectionProfile[] GetProfiles(FamilyInstance familyInstance, ViewDetailLevel detailLevel, bool symbolGeometry) =>
            Profiles(familyInstance?.GetOriginalGeometry(new Options { DetailLevel = detailLevel }));

        public REXCompoundSectionProfile[] GetProfiles(FamilySymbol familySymbol, ViewDetailLevel detailLevel) =>
            Profiles(familySymbol?.get_Geometry(new Options { DetailLevel = detailLevel }));

        /// <summary>The profiles at the start and the end of the bar (from its solids, else from its type's section); null when neither is there.</summary>
        public REXCompoundSectionProfile[] GetProfiles(FamilyInstance familyInstance) =>
            GetProfiles(familyInstance, ViewDetailLevel.Medium, false) ?? SectionProfiles(familyInstance);

        /// <summary>The centres of the section at the start and at the end of the bar; both null when there is no section.</summary>
        public void GetGeometryCenter(FamilyInstance familyInstance, ViewDetailLevel detailLevel, bool symbolGeometry, ref XYZ center1, ref XYZ center2)
        {
            center1 = center2 = null;
            REXCompoundSectionProfile[] profiles = GetProfiles(familyInstance, detailLevel, symbolGeometry) ?? SectionProfiles(familyInstance);
            if (profiles == null || profiles.Length < 2)
                return;
            REXxyz c1 = REXGeometry.TransformSinglePt2Global(profiles[0].GetCenter(), profiles[0].Transform);
            REXxyz c2 = REXGeometry.TransformSinglePt2Global(profiles[1].GetCenter(), profiles[1].Transform);
            center1 = new XYZ(c1.x, c1.y, c1.z);
            center2 = new XYZ(c2.x, c2.y, c2.z);
        }

        public REXElement GetElemConcrete(Element element) =>
            Bar(element, StructuralMaterialType.Concrete, StructuralMaterialType.PrecastConcrete);

        public REXElement GetElemSteel(Element element) => Bar(element, StructuralMaterialType.Steel);

        public REXElement GetElemWood(Element element) => Bar(element, StructuralMaterialType.Wood);

        /// <summary>A beam or column of one of the materials, with its type's section; null for anything else.</summary>
        private static REXElement Bar(Element element, params StructuralMaterialType[] materials)
        {
            FamilySymbol symbol = (element as FamilyInstance)?.Symbol;
            if (symbol == null || !materials.Contains(symbol.Family?.StructuralMaterialType ?? StructuralMaterialType.Undefined))
                return null;
            long category = symbol.Category?.Id.Value ?? 0;
            REXElementType type = category == (long)BuiltInCategory.OST_StructuralColumns ? REXElementType.eColumn
                : category == (long)BuiltInCategory.OST_StructuralFraming ? REXElementType.eBeam : REXElementType.eUnknown;
            if (type == REXElementType.eUnknown)
                return null;
            Section section = Section.Of(symbol);
            var parameters = new REXSectionParams { type = section.Type };
            REXSectionDimensions d = parameters.Dimens;
            d.b = section.B * Foot;
            d.h = section.H * Foot;
            d.rad = section.D * Foot / 2;
            d.tw = section.Tw * Foot;
            d.tf = d.tf2 = section.Tf * Foot;
            d.bf = d.bf2 = section.B * Foot;
            return new REXElement { typeElement = type, sectionBase = parameters };
        }

        #region sections of types
        /// <summary>A type's section in feet.</summary>
        private class Section
        {
            internal REXSectionType Type;
            internal double H, B, Tw, Tf, D, T;

            internal static Section Of(FamilySymbol symbol)
            {
                ContentGenerator.Families.ESectionType st = ContentGenerator.Converters.RVTFamilyConverter.SectionOf(symbol, out Dictionary<string, double> dims);
                double Dim(string name) => dims.TryGetValue(name, out double v) ? v : 0.0;
                var s = new Section { H = Dim("h"), B = Dim("b"), Tw = Dim("tw"), Tf = Dim("tf"), D = Dim("d"), T = Dim("t") };
                switch (st)
                {
                    case ContentGenerator.Families.ESectionType.eRectangular: s.Type = REXSectionType.eRectangle; break;
                    case ContentGenerator.Families.ESectionType.eCircular: s.Type = REXSectionType.eRound; break;
                    case ContentGenerator.Families.ESectionType.eIShape: s.Type = REXSectionType.eDoubleT; break;
                    case ContentGenerator.Families.ESectionType.eTShape:
                    case ContentGenerator.Families.ESectionType.eTSection: s.Type = REXSectionType.eTee; break;
                    case ContentGenerator.Families.ESectionType.eLSection: s.Type = REXSectionType.eAngleL; break;
                    case ContentGenerator.Families.ESectionType.eDoubleC: s.Type = REXSectionType.eDoubleC; break;
                    default: s.Type = REXSectionType.eUnknown; break;
                }
                return s;
            }

            /// <summary>The outline in the section plane (y across, z up), centred on the axis; none without dimensions.</summary>
            internal List<(double y, double z)> Outline()
            {
                if (Type == REXSectionType.eRound || (D > 0 && H <= 0))
                    return Enumerable.Range(0, 16).Select(i => (D / 2 * Math.Cos(i * Math.PI / 8), D / 2 * Math.Sin(i * Math.PI / 8))).ToList();
                if (H <= 0 || B <= 0)
                    return new List<(double, double)>();
                double y = B / 2, z = H / 2;
                if (Type == REXSectionType.eDoubleT && Tw > 0 && Tf > 0)
                {
                    double w = Tw / 2, f = z - Tf;
                    return new List<(double, double)> { (-y, -z), (y, -z), (y, -f), (w, -f), (w, f), (y, f), (y, z), (-y, z), (-y, f), (-w, f), (-w, -f), (-y, -f) };
                }
                return new List<(double, double)> { (-y, -z), (y, -z), (y, z), (-y, z) };
            }
        }

        /// <summary>The type's section at both ends of the instance's axis (a column's runs from its base to its top level).</summary>
        private REXCompoundSectionProfile[] SectionProfiles(FamilyInstance familyInstance)
        {
            FamilySymbol symbol = familyInstance?.Symbol;
            if (symbol == null)
                return null;
            List<(double y, double z)> outline = Section.Of(symbol).Outline();
            if (outline.Count == 0 || !Axis(familyInstance, out XYZ start, out XYZ end))
                return null;
            Transform t = familyInstance.GetTransform();
            XYZ along = (end - start).Normalize();
            // across and up in the section plane: a beam's own y and z, a column's x and y
            XYZ across = familyInstance.Location is LocationCurve ? t.BasisY : t.BasisX;
            XYZ up = along.CrossProduct(across).Normalize();
            REXxyz V(XYZ v) => new REXxyz(v.X, v.Y, v.Z);
            List<REXxyz> points = outline.Select(p => new REXxyz(0, p.y, p.z)).ToList();
            return new[] { start, end }.Select(o => new REXCompoundSectionProfile(points,
                new TransformREXxyz { Origin = V(o), BasisX = V(along), BasisY = V(across), BasisZ = V(up) })).ToArray();
        }

        private bool Axis(FamilyInstance familyInstance, out XYZ start, out XYZ end)
        {
            start = end = null;
            if (familyInstance.Location is LocationCurve lc && lc.Curve != null)
            {
                start = lc.Curve.GetEndPoint(0);
                end = lc.Curve.GetEndPoint(1);
            }
            else if (familyInstance.Location is LocationPoint lp && _document != null)
            {
                double? Elevation(BuiltInParameter level, BuiltInParameter offset) =>
                    _document.GetElement(familyInstance.get_Parameter(level)?.AsElementId() ?? ElementId.InvalidElementId) is Level l
                        ? l.Elevation + (familyInstance.get_Parameter(offset)?.AsDouble() ?? 0.0) : (double?)null;
                double? bottom = Elevation(BuiltInParameter.FAMILY_BASE_LEVEL_PARAM, BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM);
                double? top = Elevation(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM, BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM);
                if (bottom == null || top == null)
                    return false;
                start = new XYZ(lp.Point.X, lp.Point.Y, bottom.Value);
                end = new XYZ(lp.Point.X, lp.Point.Y, top.Value);
            }
            return start != null && start.DistanceTo(end) > 1e-9;
        }
        #endregion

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
