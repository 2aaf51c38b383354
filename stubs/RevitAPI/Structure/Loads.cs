// Stand-in for the CAD host's loads: load natures, cases and combinations; point, line and area loads hosted on analytical elements; load types.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB.Structure
{
    public class PointLoadType : ElementType
    {
        internal PointLoadType() { }
    }

    public class LineLoadType : ElementType
    {
        internal LineLoadType() { }
    }

    public class AreaLoadType : ElementType
    {
        internal AreaLoadType() { }
    }

    public class LoadNature : Element
    {
        internal LoadNature() { }

        public static LoadNature Create(Document document, string name)
        {
            if (string.IsNullOrEmpty(name) || document.Elements.OfType<LoadNature>().Any(n => n.Name == name))
                throw new Exceptions.ArgumentException("The load nature name " + name + " is empty or already in use.");
            var nature = document.AddElement(new LoadNature());
            nature.SetNameRaw(name);
            return nature;
        }
    }

    public class LoadCase : Element
    {
        internal LoadCase()
        {
            AddParameter(BuiltInParameter.LOAD_CASE_NAME, StorageType.String, "");
            AddParameter(BuiltInParameter.LOAD_CASE_NATURE, StorageType.ElementId, ElementId.InvalidElementId);
        }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_LoadCases;

        internal LoadCaseCategory LoadCaseCategory { get; private set; }

        /// <summary>The load-case subcategory of the case's category (dead, live, ...).</summary>
        public ElementId SubcategoryId => Document.Settings.Categories[Subcategory(LoadCaseCategory)].Id;

        private static BuiltInCategory Subcategory(LoadCaseCategory c)
        {
            switch (c)
            {
                case LoadCaseCategory.Dead: return BuiltInCategory.OST_LoadCasesDead;
                case LoadCaseCategory.Live: return BuiltInCategory.OST_LoadCasesLive;
                case LoadCaseCategory.RoofLive: return BuiltInCategory.OST_LoadCasesRoofLive;
                case LoadCaseCategory.Seismic: return BuiltInCategory.OST_LoadCasesSeismic;
                case LoadCaseCategory.Snow: return BuiltInCategory.OST_LoadCasesSnow;
                case LoadCaseCategory.Temperature: return BuiltInCategory.OST_LoadCasesTemperature;
                case LoadCaseCategory.Wind: return BuiltInCategory.OST_LoadCasesWind;
                default: return BuiltInCategory.OST_LoadCasesAccidental;
            }
        }

        public override string Name
        {
            get => base.Name;
            set => get_Parameter(BuiltInParameter.LOAD_CASE_NAME).Set(value);
        }

        public static LoadCase Create(Document document, string name, ElementId natureId, LoadCaseCategory category)
        {
            if (string.IsNullOrEmpty(name) || document.Elements.OfType<LoadCase>().Any(c => c.Name == name))
                throw new Exceptions.ArgumentException("The load case name " + name + " is empty or already in use.");
            if (!(document.GetElement(natureId) is LoadNature))
                throw new Exceptions.ArgumentException("The load nature does not exist.");
            var loadCase = document.AddElement(new LoadCase { LoadCaseCategory = category });
            loadCase.SetNameRaw(name);
            loadCase.SetRaw(BuiltInParameter.LOAD_CASE_NAME, name);
            loadCase.SetRaw(BuiltInParameter.LOAD_CASE_NATURE, natureId);
            return loadCase;
        }

        internal override bool OnParameterChanged(Parameter parameter)
        {
            if (parameter.BuiltIn == BuiltInParameter.LOAD_CASE_NAME)
            {
                string name = parameter.AsString();
                if (string.IsNullOrEmpty(name) || Document.Elements.OfType<LoadCase>().Any(c => c != this && c.Name == name))
                    return false;
                SetNameRaw(name);
            }
            else if (parameter.BuiltIn == BuiltInParameter.LOAD_CASE_NATURE)
                return Document.GetElement(parameter.AsElementId()) is LoadNature;
            return true;
        }

        internal override void WriteXml(XElement x) => x.Add(new XAttribute("category", LoadCaseCategory.ToString()));

        internal override void ReadXml(XElement x)
        {
            LoadCaseCategory = (LoadCaseCategory)Enum.Parse(typeof(LoadCaseCategory), (string)x.Attribute("category") ?? "Dead");
            SetRaw(BuiltInParameter.LOAD_CASE_NAME, Name);
        }
    }

    public class LoadComponent
    {
        public LoadComponent(ElementId loadCaseOrCombinationId, double factor)
        {
            LoadCaseOrCombinationId = loadCaseOrCombinationId;
            Factor = factor;
        }

        public ElementId LoadCaseOrCombinationId { get; set; }

        public double Factor { get; set; }
    }

    public class LoadCombination : Element
    {
        private List<LoadComponent> _components = new List<LoadComponent>();
        private List<ElementId> _usages = new List<ElementId>();
        private LoadCombinationState _state;
        private LoadCombinationType _type;

        internal LoadCombination() { }

        public static LoadCombination Create(Document document, string name, LoadCombinationType type, LoadCombinationState state)
        {
            if (string.IsNullOrEmpty(name) || name.Contains(":") || document.Elements.OfType<LoadCombination>().Any(c => c.Name == name))
                throw new Exceptions.ArgumentException("The load combination name " + name + " is not valid or already in use.");
            var combination = document.AddElement(new LoadCombination { _type = type, _state = state });
            combination.SetNameRaw(name);
            return combination;
        }

        public LoadCombinationState State
        {
            get => _state;
            set
            {
                CheckModifiable();
                _state = value;
            }
        }

        /// <summary>The components whose case or combination is still in the document.</summary>
        private IEnumerable<LoadComponent> ExistingComponents() => _components.Where(c => Document.GetElement(c.LoadCaseOrCombinationId) != null);

        public IList<LoadComponent> GetComponents() => ExistingComponents().Select(c => new LoadComponent(c.LoadCaseOrCombinationId, c.Factor)).ToList();

        public IList<ElementId> GetCaseAndCombinationIds() => ExistingComponents().Select(c => c.LoadCaseOrCombinationId).ToList();

        public void SetComponents(IList<LoadComponent> components)
        {
            CheckModifiable();
            foreach (LoadComponent c in components)
            {
                Element e = Document.GetElement(c.LoadCaseOrCombinationId);
                if (!(e is LoadCase) && !(e is LoadCombination) || e == this)
                    throw new Exceptions.ArgumentException("A component is neither a load case nor another combination.");
            }
            _components = components.Select(c => new LoadComponent(c.LoadCaseOrCombinationId, c.Factor)).ToList();
        }

        public void SetUsageIds(IList<ElementId> usageIds)
        {
            CheckModifiable();
            _usages = new List<ElementId>(usageIds);
        }

        internal override void WriteXml(XElement x)
        {
            x.Add(new XAttribute("state", _state.ToString()), new XAttribute("type", _type.ToString()));
            foreach (LoadComponent c in _components)
                x.Add(new XElement("Component", new XAttribute("case", c.LoadCaseOrCombinationId.Value), new XAttribute("factor", Num(c.Factor))));
            foreach (ElementId u in _usages)
                x.Add(new XElement("Usage", new XAttribute("id", u.Value)));
        }

        internal override void ReadXml(XElement x)
        {
            _state = (LoadCombinationState)Enum.Parse(typeof(LoadCombinationState), (string)x.Attribute("state") ?? "UltimateMax");
            _type = (LoadCombinationType)Enum.Parse(typeof(LoadCombinationType), (string)x.Attribute("type") ?? "Combination");
            _components = x.Elements("Component").Select(c => new LoadComponent(IdAttr(c, "case"), DblAttr(c, "factor", 1.0))).ToList();
            _usages = x.Elements("Usage").Select(u => IdAttr(u, "id")).ToList();
        }
    }

    public class LoadBase : Element
    {
        private LoadOrientTo _orientTo = LoadOrientTo.Project;

        internal LoadBase()
        {
            AddParameter(BuiltInParameter.LOAD_CASE_ID, StorageType.ElementId, ElementId.InvalidElementId);
            AddParameter(BuiltInParameter.LOAD_IS_REACTION, StorageType.Integer, 0);
        }

        internal ElementId HostId { get; set; } = ElementId.InvalidElementId;
        internal ElementId TypeId { get; set; } = ElementId.InvalidElementId;

        /// <summary>The host element; InvalidElementId for a free load.</summary>
        public ElementId HostElementId => HostId;

        public bool IsHosted => HostId != ElementId.InvalidElementId;

        /// <summary>
        /// Read-only in this stub, unlike Revit, where LoadBase.LoadCaseId can also be set. Here a
        /// load's case changes only through its LOAD_CASE_ID parameter.
        /// </summary>
        public ElementId LoadCaseId => GetId(BuiltInParameter.LOAD_CASE_ID);

        public string LoadCaseName => Document.GetElement(LoadCaseId)?.Name ?? "";

        public override ElementId GetTypeId() => TypeId;

        public LoadOrientTo OrientTo
        {
            get => _orientTo;
            set
            {
                CheckModifiable();
                if (!IsOrientToPermitted(value))
                    throw new Exceptions.ArgumentException("The load cannot be oriented to " + value + ".");
                _orientTo = value;
            }
        }

        /// <summary>A reaction load (brought back from an analysis, not applied by the user).</summary>
        public bool IsReaction
        {
            get => GetInt(BuiltInParameter.LOAD_IS_REACTION) != 0;
            set
            {
                CheckModifiable();
                SetRaw(BuiltInParameter.LOAD_IS_REACTION, value ? 1 : 0);
            }
        }

        public bool IsOrientToPermitted(LoadOrientTo orientTo) => orientTo != LoadOrientTo.HostLocalCoordinateSystem || IsHosted;

        /// <summary>Hosting, case and type every created load gets.</summary>
        internal void Init(Document document, ElementId hostId, ElementId typeId, string name)
        {
            HostId = hostId ?? ElementId.InvalidElementId;
            TypeId = typeId ?? ElementId.InvalidElementId;
            SetNameRaw(name);
            LoadCase first = document.Elements.OfType<LoadCase>().FirstOrDefault();
            if (first != null)
                SetRaw(BuiltInParameter.LOAD_CASE_ID, first.Id);
        }

        internal override bool OnParameterChanged(Parameter parameter)
        {
            if (parameter.BuiltIn == BuiltInParameter.LOAD_CASE_ID)
                return Document.GetElement(parameter.AsElementId()) is LoadCase;
            return true;
        }

        internal override bool DependsOn(ISet<long> deletedIds) => deletedIds.Contains(HostId.Value) || deletedIds.Contains(LoadCaseId.Value);

        internal XYZ Vector(BuiltInParameter x, BuiltInParameter y, BuiltInParameter z) => new XYZ(GetDouble(x), GetDouble(y), GetDouble(z));

        internal void SetVector(XYZ v, BuiltInParameter x, BuiltInParameter y, BuiltInParameter z)
        {
            v = v ?? XYZ.Zero;
            SetRaw(x, v.X);
            SetRaw(y, v.Y);
            SetRaw(z, v.Z);
        }

        internal override void WriteXml(XElement x) =>
            x.Add(new XAttribute("host", HostId.Value), new XAttribute("type", TypeId.Value), new XAttribute("orientTo", _orientTo.ToString()));

        internal override void ReadXml(XElement x)
        {
            HostId = IdAttr(x, "host");
            TypeId = IdAttr(x, "type");
            _orientTo = (LoadOrientTo)Enum.Parse(typeof(LoadOrientTo), (string)x.Attribute("orientTo") ?? "Project");
        }

        internal static CurveLoop HostContour(Document document, ElementId hostId) => (document.GetElement(hostId) as AnalyticalPanel)?.GetOuterContour();
    }

    public class PointLoad : LoadBase
    {
        private XYZ _point = XYZ.Zero;

        internal PointLoad()
        {
            AddParameter(BuiltInParameter.LOAD_FORCE_FX, StorageType.Double, 0.0);
            AddParameter(BuiltInParameter.LOAD_FORCE_FY, StorageType.Double, 0.0);
            AddParameter(BuiltInParameter.LOAD_FORCE_FZ, StorageType.Double, 0.0);
            AddParameter(BuiltInParameter.LOAD_MOMENT_MX, StorageType.Double, 0.0);
            AddParameter(BuiltInParameter.LOAD_MOMENT_MY, StorageType.Double, 0.0);
            AddParameter(BuiltInParameter.LOAD_MOMENT_MZ, StorageType.Double, 0.0);
        }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_PointLoads;

        public XYZ Point => _point;

        /// <summary>
        /// Read-only in this stub, unlike Revit, where PointLoad.ForceVector can also be set. Here
        /// the force changes only through its LOAD_FORCE parameters.
        /// </summary>
        public XYZ ForceVector => Vector(BuiltInParameter.LOAD_FORCE_FX, BuiltInParameter.LOAD_FORCE_FY, BuiltInParameter.LOAD_FORCE_FZ);

        /// <summary>
        /// Read-only in this stub, unlike Revit, where PointLoad.MomentVector can also be set. Here
        /// the moment changes only through its LOAD_MOMENT parameters.
        /// </summary>
        public XYZ MomentVector => Vector(BuiltInParameter.LOAD_MOMENT_MX, BuiltInParameter.LOAD_MOMENT_MY, BuiltInParameter.LOAD_MOMENT_MZ);

        /// <summary>Point on the member's curve, or in the panel's contour.</summary>
        public static bool IsPointInsideHostBoundaries(Document document, ElementId hostId, XYZ point)
        {
            Element host = document.GetElement(hostId);
            if (host is AnalyticalMember member)
                return GeometryUtil.IsOnCurve(member.GetCurve(), point);
            if (host is AnalyticalPanel panel)
                return GeometryUtil.IsInsideLoop(panel.GetOuterContour(), point);
            return false;
        }

        public static PointLoad Create(Document document, ElementId hostElemId, XYZ point, XYZ forceVector, XYZ momentVector, PointLoadType symbol)
        {
            if (!IsPointInsideHostBoundaries(document, hostElemId, point))
                throw new Exceptions.ArgumentException("The point is not on the host.");
            var load = document.AddElement(new PointLoad { _point = point });
            load.Init(document, hostElemId, symbol?.Id, "Point Load");
            load.SetVector(forceVector, BuiltInParameter.LOAD_FORCE_FX, BuiltInParameter.LOAD_FORCE_FY, BuiltInParameter.LOAD_FORCE_FZ);
            load.SetVector(momentVector, BuiltInParameter.LOAD_MOMENT_MX, BuiltInParameter.LOAD_MOMENT_MY, BuiltInParameter.LOAD_MOMENT_MZ);
            return load;
        }

        internal override void WriteXml(XElement x)
        {
            base.WriteXml(x);
            x.Add(new XAttribute("point", _point.ToText()));
        }

        internal override void ReadXml(XElement x)
        {
            base.ReadXml(x);
            _point = XYZ.Parse((string)x.Attribute("point") ?? "0 0 0");
        }
    }

    public class LineLoad : LoadBase
    {
        private Curve _curve;
        private int _edgeIndex = -1;
        private bool _onWholeMember;

        internal LineLoad()
        {
            AddParameter(BuiltInParameter.LOAD_IS_UNIFORM, StorageType.Integer, 1);
            foreach (BuiltInParameter p in Forces1.Concat(Forces2).Concat(Moments1).Concat(Moments2))
                AddParameter(p, StorageType.Double, 0.0);
        }

        private static readonly BuiltInParameter[] Forces1 = { BuiltInParameter.LOAD_LINEAR_FORCE_FX1, BuiltInParameter.LOAD_LINEAR_FORCE_FY1, BuiltInParameter.LOAD_LINEAR_FORCE_FZ1 };
        private static readonly BuiltInParameter[] Forces2 = { BuiltInParameter.LOAD_LINEAR_FORCE_FX2, BuiltInParameter.LOAD_LINEAR_FORCE_FY2, BuiltInParameter.LOAD_LINEAR_FORCE_FZ2 };
        private static readonly BuiltInParameter[] Moments1 = { BuiltInParameter.LOAD_LINEAR_MOMENT_MX1, BuiltInParameter.LOAD_LINEAR_MOMENT_MY1, BuiltInParameter.LOAD_LINEAR_MOMENT_MZ1 };
        private static readonly BuiltInParameter[] Moments2 = { BuiltInParameter.LOAD_LINEAR_MOMENT_MX2, BuiltInParameter.LOAD_LINEAR_MOMENT_MY2, BuiltInParameter.LOAD_LINEAR_MOMENT_MZ2 };

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_LineLoads;

        public bool IsProjected
        {
            get => _projected;
            set
            {
                CheckModifiable();
                _projected = value;
            }
        }

        private bool _projected;

        public bool IsUniform => GetInt(BuiltInParameter.LOAD_IS_UNIFORM) != 0;

        /// <summary>True when the load follows its host (a whole member, or an edge of a panel).</summary>
        public bool IsConstrainedOnHost => _onWholeMember || _edgeIndex >= 0;

        public Curve GetCurve()
        {
            Element host = Document.GetElement(HostId);
            if (_onWholeMember && host is AnalyticalMember member)
                return member.GetCurve();
            if (_edgeIndex >= 0 && host is AnalyticalPanel panel)
                return panel.GetEdge(_edgeIndex) ?? _curve;
            return _curve;
        }

        public void SetCurve(Curve curve)
        {
            CheckModifiable();
            if (IsConstrainedOnHost)
                throw new Exceptions.InvalidOperationException("The load follows its host; its curve cannot be set.");
            if (IsHosted && !IsCurveInsideHostBoundaries(Document, HostId, curve))
                throw new Exceptions.ArgumentException("The curve is not on the host.");
            _curve = curve.Clone();
        }

        public XYZ StartPoint => GetCurve().GetEndPoint(0);

        public XYZ EndPoint => GetCurve().GetEndPoint(1);

        /// <summary>
        /// Read-only in this stub, unlike Revit, where LineLoad.ForceVector1 can also be set. Here
        /// it changes only through its parameters.
        /// </summary>
        public XYZ ForceVector1 => Vector(Forces1[0], Forces1[1], Forces1[2]);

        /// <summary>
        /// Read-only in this stub, unlike Revit, where LineLoad.MomentVector1 can also be set. Here
        /// it changes only through its parameters.
        /// </summary>
        public XYZ MomentVector1 => Vector(Moments1[0], Moments1[1], Moments1[2]);

        public XYZ ForceVector2
        {
            get => IsUniform ? ForceVector1 : Vector(Forces2[0], Forces2[1], Forces2[2]);
            set => SetEnd2(value, Forces2, ForceVector1);
        }

        public XYZ MomentVector2
        {
            get => IsUniform ? MomentVector1 : Vector(Moments2[0], Moments2[1], Moments2[2]);
            set => SetEnd2(value, Moments2, MomentVector1);
        }

        /// <summary>Setting an end-2 value other than end 1 makes the load non-uniform.</summary>
        private void SetEnd2(XYZ value, BuiltInParameter[] ps, XYZ end1)
        {
            CheckModifiable();
            if (IsUniform)
            {
                SetVector(ForceVector1, Forces2[0], Forces2[1], Forces2[2]);
                SetVector(MomentVector1, Moments2[0], Moments2[1], Moments2[2]);
            }
            SetVector(value, ps[0], ps[1], ps[2]);
            if (!value.IsAlmostEqualTo(end1))
                SetRaw(BuiltInParameter.LOAD_IS_UNIFORM, 0);
        }

        internal override bool OnParameterChanged(Parameter parameter)
        {
            // keeps the end-2 values equal to end 1 while the load is uniform
            if (IsUniform && (Forces1.Contains(parameter.BuiltIn) || Moments1.Contains(parameter.BuiltIn)))
            {
                int i = Array.IndexOf(Forces1, parameter.BuiltIn);
                if (i >= 0) SetRaw(Forces2[i], parameter.AsDouble());
                i = Array.IndexOf(Moments1, parameter.BuiltIn);
                if (i >= 0) SetRaw(Moments2[i], parameter.AsDouble());
            }
            return base.OnParameterChanged(parameter);
        }

        public static bool IsCurveInsideHostBoundaries(Document document, ElementId hostElemId, Curve curve) =>
            PointLoad.IsPointInsideHostBoundaries(document, hostElemId, curve.GetEndPoint(0)) &&
            PointLoad.IsPointInsideHostBoundaries(document, hostElemId, curve.GetEndPoint(1));

        private static LineLoad New(Document document, ElementId hostId, XYZ force, XYZ moment, LineLoadType type, Curve curve, int edge, bool wholeMember)
        {
            var load = document.AddElement(new LineLoad { _curve = curve.Clone(), _edgeIndex = edge, _onWholeMember = wholeMember });
            load.Init(document, hostId, type?.Id, "Line Load");
            load.SetVector(force, Forces1[0], Forces1[1], Forces1[2]);
            load.SetVector(force, Forces2[0], Forces2[1], Forces2[2]);
            load.SetVector(moment, Moments1[0], Moments1[1], Moments1[2]);
            load.SetVector(moment, Moments2[0], Moments2[1], Moments2[2]);
            return load;
        }

        /// <summary>A load along a curve lying on the host.</summary>
        public static LineLoad Create(Document document, ElementId hostElemId, Curve curve, XYZ forceVector, XYZ momentVector, LineLoadType symbol)
        {
            if (!IsCurveInsideHostBoundaries(document, hostElemId, curve))
                throw new Exceptions.ArgumentException("The curve is not on the host.");
            return New(document, hostElemId, forceVector, momentVector, symbol, curve, -1, false);
        }

        /// <summary>A load along a whole analytical member.</summary>
        public static LineLoad Create(Document document, ElementId hostElemId, XYZ forceVector, XYZ momentVector, LineLoadType symbol)
        {
            if (!(document.GetElement(hostElemId) is AnalyticalMember member))
                throw new Exceptions.ArgumentException("The host is not an analytical member.");
            return New(document, hostElemId, forceVector, momentVector, symbol, member.GetCurve(), -1, true);
        }

        /// <summary>A load along an edge of an analytical panel.</summary>
        public static LineLoad Create(Document document, ElementId hostElemId, int curveIndex, XYZ forceVector, XYZ momentVector, LineLoadType symbol)
        {
            Curve edge = (document.GetElement(hostElemId) as AnalyticalPanel)?.GetEdge(curveIndex);
            if (edge == null)
                throw new Exceptions.ArgumentException("The host has no such edge.");
            return New(document, hostElemId, forceVector, momentVector, symbol, edge, curveIndex, false);
        }

        internal override void WriteXml(XElement x)
        {
            base.WriteXml(x);
            x.Add(new XAttribute("edge", _edgeIndex), new XAttribute("wholeMember", _onWholeMember), new XAttribute("projected", _projected));
            if (_curve != null)
                x.Add(_curve.ToXml());
        }

        internal override void ReadXml(XElement x)
        {
            base.ReadXml(x);
            _edgeIndex = (int?)x.Attribute("edge") ?? -1;
            _onWholeMember = (bool?)x.Attribute("wholeMember") ?? false;
            _projected = (bool?)x.Attribute("projected") ?? false;
            XElement c = x.Elements().FirstOrDefault(Curve.IsCurve);
            _curve = c == null ? null : Curve.FromXml(c);
        }
    }

    public class AreaLoad : LoadBase
    {
        private List<CurveLoop> _loops = new List<CurveLoop>();
        private bool _wholeHost;
        private int _refPoints = 1;

        internal AreaLoad()
        {
            foreach (BuiltInParameter p in Forces)
                AddParameter(p, StorageType.Double, 0.0);
        }

        private static readonly BuiltInParameter[] Forces =
        {
            BuiltInParameter.LOAD_AREA_FORCE_FX1, BuiltInParameter.LOAD_AREA_FORCE_FY1, BuiltInParameter.LOAD_AREA_FORCE_FZ1,
            BuiltInParameter.LOAD_AREA_FORCE_FX2, BuiltInParameter.LOAD_AREA_FORCE_FY2, BuiltInParameter.LOAD_AREA_FORCE_FZ2,
            BuiltInParameter.LOAD_AREA_FORCE_FX3, BuiltInParameter.LOAD_AREA_FORCE_FY3, BuiltInParameter.LOAD_AREA_FORCE_FZ3
        };

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_AreaLoads;

        /// <summary>
        /// Only ReadXml sets this in the stub, unlike Revit, where AreaLoad.IsProjected has a
        /// public setter.
        /// </summary>
        public bool IsProjected { get; private set; }

        /// <summary>1 for a uniform load, 3 when the load varies over three reference points.</summary>
        public int NumRefPoints => _refPoints;

        /// <summary>
        /// Read-only in this stub, unlike Revit, where AreaLoad.ForceVector1 can also be set. Here
        /// the force changes only through its LOAD_AREA_FORCE parameters.
        /// </summary>
        public XYZ ForceVector1 => Vector(Forces[0], Forces[1], Forces[2]);
        public XYZ ForceVector2 => _refPoints > 1 ? Vector(Forces[3], Forces[4], Forces[5]) : ForceVector1;
        public XYZ ForceVector3 => _refPoints > 2 ? Vector(Forces[6], Forces[7], Forces[8]) : ForceVector1;

        /// <summary>The reference points are the first vertices of the first loop.</summary>
        public XYZ GetRefPoint(int index)
        {
            if (index < 0 || index >= _refPoints)
                throw new Exceptions.ArgumentException("No reference point " + index);
            return GetLoops()[0].Points()[index];
        }

        public IList<CurveLoop> GetLoops()
        {
            if (_wholeHost)
            {
                CurveLoop contour = HostContour(Document, HostId);
                if (contour != null)
                    return new List<CurveLoop> { contour };
            }
            return _loops.Select(CurveLoop.CreateViaCopy).ToList();
        }

        public static bool IsCurveLoopsInsideHostBoundaries(Document document, ElementId hostElemId, IList<CurveLoop> loops)
        {
            CurveLoop contour = HostContour(document, hostElemId);
            return contour != null && loops.All(l => l.Points().All(p => GeometryUtil.IsInsideLoop(contour, p)));
        }

        private static AreaLoad New(Document document, ElementId hostId, IList<CurveLoop> loops, XYZ force, AreaLoadType type, bool wholeHost)
        {
            var load = document.AddElement(new AreaLoad { _loops = loops.Select(CurveLoop.CreateViaCopy).ToList(), _wholeHost = wholeHost });
            load.Init(document, hostId, type?.Id, "Area Load");
            for (int i = 0; i < 3; i++)
                load.SetVector(force, Forces[3 * i], Forces[3 * i + 1], Forces[3 * i + 2]);
            return load;
        }

        /// <summary>A uniform load over the whole panel.</summary>
        public static AreaLoad Create(Document document, ElementId hostElemId, XYZ forceVector, AreaLoadType symbol)
        {
            CurveLoop contour = HostContour(document, hostElemId) ?? throw new Exceptions.ArgumentException("The host is not an analytical panel.");
            return New(document, hostElemId, new List<CurveLoop> { contour }, forceVector, symbol, true);
        }

        /// <summary>A uniform load over loops lying in the panel.</summary>
        public static AreaLoad Create(Document document, ElementId hostElemId, IList<CurveLoop> loops, XYZ forceVector, AreaLoadType symbol)
        {
            if (loops == null || loops.Count == 0 || !IsCurveLoopsInsideHostBoundaries(document, hostElemId, loops))
                throw new Exceptions.ArgumentException("The loops are not inside the host.");
            return New(document, hostElemId, loops, forceVector, symbol, false);
        }

        /// <summary>A uniform load over free loops (no host).</summary>
        public static AreaLoad Create(Document document, IList<CurveLoop> loops, XYZ forceVector, AreaLoadType symbol)
        {
            if (loops == null || loops.Count == 0 || loops.Any(l => l.IsOpen() || !l.HasPlane()))
                throw new Exceptions.ArgumentException("The loops are not closed and flat.");
            return New(document, ElementId.InvalidElementId, loops, forceVector, symbol, false);
        }

        internal override void WriteXml(XElement x)
        {
            base.WriteXml(x);
            x.Add(new XAttribute("wholeHost", _wholeHost), new XAttribute("refPoints", _refPoints), new XAttribute("projected", IsProjected));
            foreach (CurveLoop loop in _loops)
                x.Add(loop.ToXml("Loop"));
        }

        internal override void ReadXml(XElement x)
        {
            base.ReadXml(x);
            _wholeHost = (bool?)x.Attribute("wholeHost") ?? false;
            _refPoints = (int?)x.Attribute("refPoints") ?? 1;
            IsProjected = (bool?)x.Attribute("projected") ?? false;
            _loops = x.Elements("Loop").Select(CurveLoop.FromXml).ToList();
        }
    }
}
