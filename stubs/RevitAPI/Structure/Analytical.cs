// Stand-in for the CAD host's analytical model: members, panels, openings, links and link types, release conditions, selectors.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB.Structure
{
    public class AnalyticalElement : Element
    {
        private AnalyticalStructuralRole _role = AnalyticalStructuralRole.StructuralRoleUnset;

        internal AnalyticalElement()
        {
            AddParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM, StorageType.ElementId, ElementId.InvalidElementId, false, SpecTypeId.Reference.Material);
        }

        public ElementId MaterialId
        {
            get => GetId(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM);
            set => get_Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM).Set(value ?? ElementId.InvalidElementId);
        }

        public AnalyticalStructuralRole StructuralRole
        {
            get => _role;
            set
            {
                CheckModifiable();
                _role = value;
            }
        }

        public virtual bool IsSingleCurve() => false;

        public virtual Curve GetCurve() => throw new Exceptions.InvalidOperationException("The analytical element is not a single curve.");

        public virtual Transform GetTransform() => Transform.Identity;

        public virtual Reference GetReference(AnalyticalModelSelector selector) => new Reference(Id, null, Reference.Kind.Element);

        internal override void WriteXml(XElement x) => x.Add(new XAttribute("role", _role.ToString()));

        internal override void ReadXml(XElement x) =>
            _role = (AnalyticalStructuralRole)Enum.Parse(typeof(AnalyticalStructuralRole), (string)x.Attribute("role") ?? "StructuralRoleUnset");
    }

    public class ReleaseConditions
    {
        public ReleaseConditions(bool start)
        {
            Start = start;
        }

        public bool Start { get; set; }
        public bool Fx { get; set; }
        public bool Fy { get; set; }
        public bool Fz { get; set; }
        public bool Mx { get; set; }
        public bool My { get; set; }
        public bool Mz { get; set; }

        internal bool[] ToArray() => new[] { Fx, Fy, Fz, Mx, My, Mz };

        internal static ReleaseConditions From(bool start, bool[] r) =>
            new ReleaseConditions(start) { Fx = r[0], Fy = r[1], Fz = r[2], Mx = r[3], My = r[4], Mz = r[5] };
    }

    public class AnalyticalModelSelector
    {
        public AnalyticalModelSelector(Curve curve, AnalyticalCurveSelector selector)
        {
            Curve = curve;
            CurveSelector = selector;
        }

        public Curve Curve { get; }

        public AnalyticalCurveSelector CurveSelector { get; }
    }

    /// <summary>A bar of the analytical model: a line or an arc with a section type, a rotation and end releases.</summary>
    public class AnalyticalMember : AnalyticalElement
    {
        private Curve _curve;
        private double _rotation;
        private ElementId _sectionTypeId = ElementId.InvalidElementId;
        private bool[] _startReleases = new bool[6];
        private bool[] _endReleases = new bool[6];

        internal AnalyticalMember() { }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_AnalyticalMember;

        public static AnalyticalMember Create(Document document, Curve curve)
        {
            if (!(curve is Line) && !(curve is Arc))
                throw new Exceptions.ArgumentException("An analytical member needs a line or an arc.");
            var member = document.AddElement(new AnalyticalMember { _curve = curve.Clone() });
            member.SetNameRaw("Analytical Member");
            Hub.EnsureAt(member);
            return member;
        }

        public override bool IsSingleCurve() => true;

        public override Curve GetCurve() => _curve.Clone();

        public void SetCurve(Curve curve)
        {
            CheckModifiable();
            if (Pinned)
                throw new Exceptions.InvalidOperationException("A pinned member cannot be moved.");
            if (!(curve is Line) && !(curve is Arc))
                throw new Exceptions.ArgumentException("An analytical member needs a line or an arc.");
            _curve = curve.Clone();
            Hub.EnsureAt(this);
            Hub.RemoveOrphans(Document);
        }

        internal IEnumerable<XYZ> EndPoints() => new[] { _curve.GetEndPoint(0), _curve.GetEndPoint(1) };

        public ElementId SectionTypeId
        {
            get => _sectionTypeId;
            set
            {
                CheckModifiable();
                if (value != ElementId.InvalidElementId && !(Document.GetElement(value) is FamilySymbol))
                    throw new Exceptions.ArgumentException("The section type is not a family type.");
                _sectionTypeId = value;
            }
        }

        public override ElementId GetTypeId() => _sectionTypeId;

        /// <summary>Rotation of the section about the member axis (radians).</summary>
        public double CrossSectionRotation
        {
            get => _rotation;
            set
            {
                CheckModifiable();
                _rotation = value;
            }
        }

        /// <summary>Local system: X along the member, Z the section's up direction turned by the rotation.</summary>
        public override Transform GetTransform()
        {
            XYZ start = _curve.GetEndPoint(0);
            XYZ x = (_curve.GetEndPoint(1) - start).Normalize();
            XYZ up = Math.Abs(x.Z) > 1 - 1e-9 ? new XYZ(-1, 0, 0) : (XYZ.BasisZ - x * x.Z).Normalize();
            XYZ side = x.CrossProduct(up);
            XYZ z = (up * Math.Cos(_rotation) - side * Math.Sin(_rotation)).Normalize();
            return new Transform(x, z.CrossProduct(x), z, start);
        }

        public IList<ReleaseConditions> GetReleaseConditions() =>
            new List<ReleaseConditions> { ReleaseConditions.From(true, _startReleases), ReleaseConditions.From(false, _endReleases) };

        public void SetReleaseConditions(ReleaseConditions releaseConditions)
        {
            CheckModifiable();
            if (releaseConditions.Start)
                _startReleases = releaseConditions.ToArray();
            else
                _endReleases = releaseConditions.ToArray();
        }

        /// <summary>Sets the release type of an end (the one type is Fixed: nothing released).</summary>
        public void SetReleaseType(bool start, ReleaseType releaseType)
        {
            CheckModifiable();
            // The releaseType argument is ignored: this stub always fixes all six freedoms of the
            // chosen end. Revit's ReleaseType also has Pinned, BendingMoment and UserDefined, and
            // there the type given decides which freedoms are released.
            if (start)
                _startReleases = new bool[6];
            else
                _endReleases = new bool[6];
        }

        public override Reference GetReference(AnalyticalModelSelector selector)
        {
            switch (selector.CurveSelector)
            {
                case AnalyticalCurveSelector.StartPoint: return new Reference(Id, _curve, Reference.Kind.StartPoint);
                case AnalyticalCurveSelector.EndPoint: return new Reference(Id, _curve, Reference.Kind.EndPoint);
                default: return new Reference(Id, _curve, Reference.Kind.Curve);
            }
        }

        internal override void WriteXml(XElement x)
        {
            base.WriteXml(x);
            x.Add(new XAttribute("section", _sectionTypeId.Value), new XAttribute("rotation", Num(_rotation)),
                new XAttribute("startReleases", Flags(_startReleases)), new XAttribute("endReleases", Flags(_endReleases)), _curve.ToXml());
        }

        internal override void ReadXml(XElement x)
        {
            base.ReadXml(x);
            _sectionTypeId = IdAttr(x, "section");
            _rotation = DblAttr(x, "rotation");
            _startReleases = Flags((string)x.Attribute("startReleases"));
            _endReleases = Flags((string)x.Attribute("endReleases"));
            _curve = Curve.FromXml(x.Elements().First(Curve.IsCurve));
        }

        private static string Flags(bool[] r) => new string(r.Select(b => b ? '1' : '0').ToArray());

        private static bool[] Flags(string s) => Enumerable.Range(0, 6).Select(i => s != null && i < s.Length && s[i] == '1').ToArray();
    }

    /// <summary>A surface of the analytical model: an outer contour (planar, or a curve extruded), openings, thickness.</summary>
    public class AnalyticalPanel : AnalyticalElement
    {
        private CurveLoop _outer;
        private double _thickness = 0.5;
        private AnalyzeAs _analyzeAs = AnalyzeAs.NotApplicable;
        private Transform _localSystem;

        internal AnalyticalPanel() { }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_AnalyticalPanel;

        public static AnalyticalPanel Create(Document document, CurveLoop profile)
        {
            if (profile == null || profile.NumberOfCurves() < 2 || profile.IsOpen() || !profile.HasPlane())
                throw new Exceptions.ArgumentException("The contour of a panel must be closed and planar.");
            var panel = document.AddElement(new AnalyticalPanel { _outer = CurveLoop.CreateViaCopy(profile) });
            panel.SetNameRaw("Analytical Panel");
            return panel;
        }

        /// <summary>A single-curvature panel: the curve swept along the direction.</summary>
        public static AnalyticalPanel Create(Document document, Curve curve, XYZ direction)
        {
            if (direction.GetLength() < Curve.ShortCurveTolerance)
                throw new Exceptions.ArgumentException("The extrusion is too short.");
            XYZ p0 = curve.GetEndPoint(0), p1 = curve.GetEndPoint(1);
            var loop = new CurveLoop();
            loop.Append(curve.Clone());
            loop.Append(Line.CreateBound(p1, p1 + direction));
            loop.Append(GeometryUtil.Reversed(GeometryUtil.Translated(curve, direction)));
            loop.Append(Line.CreateBound(p0 + direction, p0));
            var panel = document.AddElement(new AnalyticalPanel { _outer = loop });
            panel.SetNameRaw("Analytical Panel");
            return panel;
        }

        public CurveLoop GetOuterContour() => CurveLoop.CreateViaCopy(_outer);

        public void SetOuterContour(CurveLoop profile)
        {
            CheckModifiable();
            if (Pinned)
                throw new Exceptions.InvalidOperationException("A pinned panel cannot be changed.");
            if (profile == null || profile.IsOpen() || !profile.HasPlane())
                throw new Exceptions.ArgumentException("The contour of a panel must be closed and planar.");
            _outer = CurveLoop.CreateViaCopy(profile);
        }

        public ISet<ElementId> GetAnalyticalOpeningsIds() =>
            new HashSet<ElementId>(Document.Elements.OfType<AnalyticalOpening>().Where(o => o.PanelId == Id).Select(o => o.Id));

        public double Thickness
        {
            get => _thickness;
            set
            {
                CheckModifiable();
                if (value <= 0)
                    throw new Exceptions.ArgumentException("The thickness must be positive.");
                _thickness = value;
            }
        }

        public AnalyzeAs AnalyzeAs
        {
            get => _analyzeAs;
            set
            {
                CheckModifiable();
                _analyzeAs = value;
            }
        }

        private XYZ Normal() => _outer.HasPlane() ? _outer.GetPlane().Normal : XYZ.BasisZ;

        /// <summary>The panel's local system: the one set, else X along the first edge and Z normal to the panel.</summary>
        public override Transform GetTransform()
        {
            XYZ origin = _outer.First().GetEndPoint(0);
            if (_localSystem != null)
                return new Transform(_localSystem.BasisX, _localSystem.BasisY, _localSystem.BasisZ, origin);
            XYZ z = Normal();
            Curve first = _outer.First();
            XYZ x = (first.GetEndPoint(1) - first.GetEndPoint(0));
            x = (x - z * x.DotProduct(z)).Normalize();
            return new Transform(x, z.CrossProduct(x), z, origin);
        }

        public bool IsValidTransform(Transform transform) =>
            transform != null && transform.IsConformal && Math.Abs(Math.Abs(transform.BasisZ.DotProduct(Normal())) - 1) < 1e-6 &&
            transform.BasisX.CrossProduct(transform.BasisY).IsAlmostEqualTo(transform.BasisZ, 1e-6);

        public void SetTransform(Transform transform)
        {
            CheckModifiable();
            if (!IsValidTransform(transform))
                throw new Exceptions.ArgumentException("The transform does not fit the panel.");
            _localSystem = new Transform(transform);
        }

        public override Reference GetReference(AnalyticalModelSelector selector)
        {
            List<Curve> edges = _outer.ToList();
            int index = selector.Curve == null ? -1 : edges.FindIndex(c =>
                (c.GetEndPoint(0).IsAlmostEqualTo(selector.Curve.GetEndPoint(0), 1e-6) && c.GetEndPoint(1).IsAlmostEqualTo(selector.Curve.GetEndPoint(1), 1e-6)) ||
                (c.GetEndPoint(0).IsAlmostEqualTo(selector.Curve.GetEndPoint(1), 1e-6) && c.GetEndPoint(1).IsAlmostEqualTo(selector.Curve.GetEndPoint(0), 1e-6)));
            if (index < 0)
                return new Reference(Id, null, Reference.Kind.Element);
            return new Reference(Id, edges[index], Reference.Kind.Curve) { EdgeIndex = index };
        }

        internal Curve GetEdge(int index) => _outer.ElementAtOrDefault(index);

        internal override void WriteXml(XElement x)
        {
            base.WriteXml(x);
            x.Add(new XAttribute("thickness", Num(_thickness)), new XAttribute("analyzeAs", _analyzeAs.ToString()), _outer.ToXml("Loop"));
            if (_localSystem != null)
                x.Add(new XElement("LocalSystem", new XAttribute("x", _localSystem.BasisX.ToText()),
                    new XAttribute("y", _localSystem.BasisY.ToText()), new XAttribute("z", _localSystem.BasisZ.ToText())));
        }

        internal override void ReadXml(XElement x)
        {
            base.ReadXml(x);
            _thickness = DblAttr(x, "thickness", 0.5);
            _analyzeAs = (AnalyzeAs)Enum.Parse(typeof(AnalyzeAs), (string)x.Attribute("analyzeAs") ?? "NotApplicable");
            _outer = CurveLoop.FromXml(x.Element("Loop"));
            XElement ls = x.Element("LocalSystem");
            _localSystem = ls == null ? null : new Transform(XYZ.Parse((string)ls.Attribute("x")), XYZ.Parse((string)ls.Attribute("y")),
                XYZ.Parse((string)ls.Attribute("z")), XYZ.Zero);
        }
    }

    /// <summary>A hole in an analytical panel; it goes with its panel.</summary>
    public class AnalyticalOpening : AnalyticalElement
    {
        private CurveLoop _outer;

        internal AnalyticalOpening() { }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_AnalyticalOpening;

        internal ElementId PanelId { get; private set; } = ElementId.InvalidElementId;

        public static AnalyticalOpening Create(Document document, CurveLoop profile, ElementId panelId)
        {
            if (!(document.GetElement(panelId) is AnalyticalPanel))
                throw new Exceptions.ArgumentException("The opening's panel does not exist.");
            if (profile == null || profile.IsOpen() || !profile.HasPlane())
                throw new Exceptions.ArgumentException("The contour of an opening must be closed and planar.");
            var opening = document.AddElement(new AnalyticalOpening { _outer = CurveLoop.CreateViaCopy(profile), PanelId = panelId });
            opening.SetNameRaw("Analytical Opening");
            return opening;
        }

        public CurveLoop GetOuterContour() => CurveLoop.CreateViaCopy(_outer);

        internal override bool DependsOn(ISet<long> deletedIds) => deletedIds.Contains(PanelId.Value);

        internal override void WriteXml(XElement x)
        {
            base.WriteXml(x);
            x.Add(new XAttribute("panel", PanelId.Value), _outer.ToXml("Loop"));
        }

        internal override void ReadXml(XElement x)
        {
            base.ReadXml(x);
            PanelId = IdAttr(x, "panel");
            _outer = CurveLoop.FromXml(x.Element("Loop"));
        }
    }

    /// <summary>Kind of a rigid link: which of its six freedoms are released (0 fixed, 1 released).</summary>
    public class AnalyticalLinkType : ElementType
    {
        internal AnalyticalLinkType() { }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_LinksAnalytical;

        public int TranslationX { get; set; }
        public int TranslationY { get; set; }
        public int TranslationZ { get; set; }
        public int RotationX { get; set; }
        public int RotationY { get; set; }
        public int RotationZ { get; set; }

        internal override void WriteXml(XElement x) =>
            x.Add(new XAttribute("releases", string.Join(" ", TranslationX, TranslationY, TranslationZ, RotationX, RotationY, RotationZ)));

        internal override void ReadXml(XElement x)
        {
            int[] r = ((string)x.Attribute("releases") ?? "0 0 0 0 0 0").Split(' ').Select(int.Parse).ToArray();
            TranslationX = r[0]; TranslationY = r[1]; TranslationZ = r[2];
            RotationX = r[3]; RotationY = r[4]; RotationZ = r[5];
        }
    }

    /// <summary>A rigid link between two hubs; it bears its type's name.</summary>
    public class AnalyticalLink : Element
    {
        internal AnalyticalLink() { }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_LinksAnalytical;

        internal ElementId TypeId { get; private set; } = ElementId.InvalidElementId;
        internal ElementId StartHubId { get; private set; } = ElementId.InvalidElementId;
        internal ElementId EndHubId { get; private set; } = ElementId.InvalidElementId;

        public override ElementId GetTypeId() => TypeId;

        public override string Name
        {
            get => Document?.GetElement(TypeId)?.Name ?? base.Name;
            set => base.Name = value;
        }

        public XYZ Start => (Document.GetElement(StartHubId) as Hub)?.GetOrigin();

        public XYZ End => (Document.GetElement(EndHubId) as Hub)?.GetOrigin();

        public static AnalyticalLink Create(Document document, ElementId typeId, ElementId startHubId, ElementId endHubId)
        {
            if (!(document.GetElement(typeId) is AnalyticalLinkType))
                throw new Exceptions.ArgumentException("The link type does not exist.");
            if (!(document.GetElement(startHubId) is Hub) || !(document.GetElement(endHubId) is Hub) || startHubId == endHubId)
                throw new Exceptions.ArgumentException("A link needs two different hubs.");
            return document.AddElement(new AnalyticalLink { TypeId = typeId, StartHubId = startHubId, EndHubId = endHubId });
        }

        internal override bool DependsOn(ISet<long> deletedIds) =>
            deletedIds.Contains(StartHubId.Value) || deletedIds.Contains(EndHubId.Value) || deletedIds.Contains(TypeId.Value);

        internal override void WriteXml(XElement x) =>
            x.Add(new XAttribute("type", TypeId.Value), new XAttribute("startHub", StartHubId.Value), new XAttribute("endHub", EndHubId.Value));

        internal override void ReadXml(XElement x)
        {
            TypeId = IdAttr(x, "type");
            StartHubId = IdAttr(x, "startHub");
            EndHubId = IdAttr(x, "endHub");
        }
    }

    public class Rebar : Element
    {
        /// <summary>
        /// This stub holds only the bar type parameter, with no shape, geometry or creation members
        /// like those of Revit's Rebar.
        /// </summary>
        internal Rebar()
        {
            AddParameter(BuiltInParameter.REBAR_ELEM_BAR_TYPE, StorageType.ElementId, ElementId.InvalidElementId);
        }
    }

    public class RebarBarType : ElementType
    {
        /// <summary>
        /// This stub is empty and has none of the properties of Revit's RebarBarType, such as the
        /// bar diameter.
        /// </summary>
        internal RebarBarType() { }
    }
}
