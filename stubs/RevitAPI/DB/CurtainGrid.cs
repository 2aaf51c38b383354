// Stand-in for the CAD host's curtain walls: the grid of a curtain wall, its grid lines, cells, mullions and panels.
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    /// <summary>The grid of a curtain wall: the grid lines, mullions and panels hosted by the wall (each panel fills one cell).</summary>
    public class CurtainGrid
    {
        private readonly Wall _wall;

        internal CurtainGrid(Wall wall)
        {
            _wall = wall;
        }

        private IEnumerable<T> Hosted<T>() where T : Element, ICurtainGridMember =>
            _wall.Document.Elements.OfType<T>().Where(e => e.HostId == _wall.Id);

        public ICollection<ElementId> GetUGridLineIds() => Hosted<CurtainGridLine>().Where(l => l.IsUGridLine).Select(l => l.Id).ToList();

        public ICollection<ElementId> GetVGridLineIds() => Hosted<CurtainGridLine>().Where(l => !l.IsUGridLine).Select(l => l.Id).ToList();

        public ICollection<ElementId> GetMullionIds() => Hosted<Mullion>().Select(m => m.Id).ToList();

        public ICollection<ElementId> GetPanelIds() => Hosted<Panel>().Select(p => p.Id).ToList();

        public ICollection<CurtainCell> GetCurtainCells() => Hosted<Panel>().Select(p => new CurtainCell(p.Outline)).ToList();
    }

    /// <summary>A cell of a curtain grid: its outline as curve loops.</summary>
    public class CurtainCell
    {
        private readonly CurveLoop _outline;

        internal CurtainCell(CurveLoop outline)
        {
            _outline = outline;
        }

        public CurveArrArray CurveLoops => ToArrArray(_outline);

        /// <summary>The outline flattened to its best-fit plane (the stand-in's outlines are flat already).</summary>
        public CurveArrArray PlanarizedCurveLoops => ToArrArray(_outline);

        private static CurveArrArray ToArrArray(CurveLoop loop)
        {
            var result = new CurveArrArray();
            result.Append(loop.ToCurveArray());
            return result;
        }
    }

    internal interface ICurtainGridMember
    {
        ElementId HostId { get; }
    }

    /// <summary>A grid line of a curtain wall: U lines run horizontally, V lines vertically; segments end where lines of the other direction cross.</summary>
    public class CurtainGridLine : Element, ICurtainGridMember
    {
        private Curve _curve;

        internal CurtainGridLine() { }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_CurtainGridsWall;

        public ElementId HostId { get; private set; } = ElementId.InvalidElementId;

        public bool IsUGridLine { get; private set; }

        public Curve FullCurve => _curve.Clone();

        public CurveArray AllSegmentCurves
        {
            get
            {
                var cuts = new List<double>();
                foreach (CurtainGridLine other in Document.Elements.OfType<CurtainGridLine>().Where(l => l.HostId == HostId && l.IsUGridLine != IsUGridLine))
                    foreach (CurveOverlapPoint p in _curve.Intersect(other._curve, CurveIntersectResultOption.Detailed).GetOverlaps())
                        if (p.FirstParameter > 1e-9 && p.FirstParameter < 1 - 1e-9)
                            cuts.Add(p.FirstParameter);
                var result = new CurveArray();
                XYZ start = _curve.GetEndPoint(0), end = _curve.GetEndPoint(1);
                XYZ prev = start;
                foreach (double t in cuts.Distinct().OrderBy(t => t))
                {
                    XYZ p = start + (end - start) * t;
                    result.Append(Line.CreateBound(prev, p));
                    prev = p;
                }
                result.Append(Line.CreateBound(prev, end));
                return result;
            }
        }

        internal override bool DependsOn(ISet<long> deletedIds) => deletedIds.Contains(HostId.Value);

        internal override void WriteXml(XElement x)
        {
            x.Add(new XAttribute("host", HostId.Value), new XAttribute("u", IsUGridLine), _curve.ToXml());
        }

        internal override void ReadXml(XElement x)
        {
            HostId = IdAttr(x, "host");
            IsUGridLine = (bool?)x.Attribute("u") ?? true;
            _curve = Curve.FromXml(x.Elements().First(Curve.IsCurve));
        }
    }

    /// <summary>A mullion: a family instance along a grid line of a curtain wall.</summary>
    public class Mullion : FamilyInstance, ICurtainGridMember
    {
        internal Mullion() { }

        public ElementId HostId { get; private set; } = ElementId.InvalidElementId;

        public Curve LocationCurve => (Location as LocationCurve)?.Curve;

        internal override bool DependsOn(ISet<long> deletedIds) => base.DependsOn(deletedIds) || deletedIds.Contains(HostId.Value);

        internal override void WriteXml(XElement x)
        {
            base.WriteXml(x);
            x.Add(new XAttribute("host", HostId.Value));
        }

        internal override void ReadXml(XElement x)
        {
            base.ReadXml(x);
            HostId = IdAttr(x, "host");
        }
    }

    /// <summary>A panel filling one cell of a curtain wall: a plate of the outline and the panel type's thickness.</summary>
    public class Panel : FamilyInstance, ICurtainGridMember
    {
        internal Panel() { }

        public ElementId HostId { get; private set; } = ElementId.InvalidElementId;

        internal CurveLoop Outline { get; private set; } = new CurveLoop();

        internal double Thickness { get; private set; } = 1.0 / 12.0;

        public override Location Location => null;

        /// <summary>The plate as an instance of its symbol's geometry (symbol geometry in place, identity transform).</summary>
        public override GeometryElement get_Geometry(Options options)
        {
            List<XYZ> outline = Outline.Points();
            if (outline.Count < 3 || !Outline.HasPlane())
                return new GeometryElement();
            XYZ normal = Outline.GetPlane().Normal;
            List<XYZ> baseOutline = outline.Select(p => p - normal * (Thickness / 2)).ToList();
            return new GeometryElement(new GeometryInstance(new GeometryElement(Solid.Extrusion(baseOutline, normal * Thickness)), Transform.Identity));
        }

        internal override bool DependsOn(ISet<long> deletedIds) => base.DependsOn(deletedIds) || deletedIds.Contains(HostId.Value);

        internal override void WriteXml(XElement x)
        {
            base.WriteXml(x);
            x.Add(new XAttribute("host", HostId.Value), new XAttribute("thickness", Num(Thickness)), Outline.ToXml("Loop"));
        }

        internal override void ReadXml(XElement x)
        {
            base.ReadXml(x);
            HostId = IdAttr(x, "host");
            Thickness = DblAttr(x, "thickness", 1.0 / 12.0);
            XElement loop = x.Element("Loop");
            Outline = loop == null ? new CurveLoop() : CurveLoop.FromXml(loop);
        }
    }
}
