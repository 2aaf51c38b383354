// Stand-in for the CAD host's boundary conditions: point supports at member ends, line supports on panel edges, area supports on panels (or free ones from the model file).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB.Structure
{
    public class BoundaryConditions : Element
    {
        private static readonly BuiltInParameter[] Directions =
        {
            BuiltInParameter.BOUNDARY_DIRECTION_X, BuiltInParameter.BOUNDARY_DIRECTION_Y, BuiltInParameter.BOUNDARY_DIRECTION_Z,
            BuiltInParameter.BOUNDARY_DIRECTION_ROT_X, BuiltInParameter.BOUNDARY_DIRECTION_ROT_Y, BuiltInParameter.BOUNDARY_DIRECTION_ROT_Z
        };

        private static readonly BuiltInParameter[] PointSprings =
        {
            BuiltInParameter.BOUNDARY_RESTRAINT_X, BuiltInParameter.BOUNDARY_RESTRAINT_Y, BuiltInParameter.BOUNDARY_RESTRAINT_Z,
            BuiltInParameter.BOUNDARY_RESTRAINT_ROT_X, BuiltInParameter.BOUNDARY_RESTRAINT_ROT_Y, BuiltInParameter.BOUNDARY_RESTRAINT_ROT_Z
        };

        private static readonly BuiltInParameter[] LineSprings =
        {
            BuiltInParameter.BOUNDARY_LINEAR_RESTRAINT_X, BuiltInParameter.BOUNDARY_LINEAR_RESTRAINT_Y,
            BuiltInParameter.BOUNDARY_LINEAR_RESTRAINT_Z, BuiltInParameter.BOUNDARY_LINEAR_RESTRAINT_ROT_X
        };

        private static readonly BuiltInParameter[] AreaSprings =
        {
            BuiltInParameter.BOUNDARY_AREA_RESTRAINT_X, BuiltInParameter.BOUNDARY_AREA_RESTRAINT_Y, BuiltInParameter.BOUNDARY_AREA_RESTRAINT_Z
        };

        /// <summary>Presets of BOUNDARY_PARAM_PRESET: 0 fixed, 1 pinned, 2 roller, 3 user (directions as set).</summary>
        private static readonly int[][] Presets =
        {
            new[] { 0, 0, 0, 0, 0, 0 },
            new[] { 0, 0, 0, 1, 1, 1 },
            new[] { 1, 1, 0, 1, 1, 1 }
        };

        private ElementId _hostId = ElementId.InvalidElementId;
        private Reference.Kind _hostRef = Reference.Kind.Element;
        private int _edgeIndex = -1;
        private XYZ _point;
        private Curve _curve;
        private List<CurveLoop> _loops;

        internal BoundaryConditions()
        {
            AddParameter(BuiltInParameter.BOUNDARY_CONDITIONS_TYPE, StorageType.Integer, 0, true);
            AddParameter(BuiltInParameter.BOUNDARY_PARAM_PRESET, StorageType.Integer, 0);
            foreach (BuiltInParameter p in Directions)
                AddParameter(p, StorageType.Integer, 0);
            foreach (BuiltInParameter p in PointSprings.Concat(LineSprings).Concat(AreaSprings))
                AddParameter(p, StorageType.Double, 0.0);
        }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_BoundaryConditions;

        internal BoundaryConditionsType Kind => (BoundaryConditionsType)GetInt(BuiltInParameter.BOUNDARY_CONDITIONS_TYPE);

        public ElementId HostElementId => _hostId;

        /// <summary>Point of a point support: the member end it sits on.</summary>
        public XYZ Point
        {
            get
            {
                if (Kind != BoundaryConditionsType.Point)
                    throw new Exceptions.InvalidOperationException("Not a point boundary condition.");
                if (Document.GetElement(_hostId) is AnalyticalMember member && _hostRef != Reference.Kind.Element)
                    return member.GetCurve().GetEndPoint(_hostRef == Reference.Kind.EndPoint ? 1 : 0);
                return _point;
            }
        }

        /// <summary>Curve of a line support: the panel edge or member it sits on; null for other kinds.</summary>
        public Curve GetCurve()
        {
            if (Kind != BoundaryConditionsType.Line)
                return null;
            Element host = Document.GetElement(_hostId);
            if (host is AnalyticalPanel panel && _edgeIndex >= 0)
                return panel.GetEdge(_edgeIndex) ?? _curve;
            if (host is AnalyticalMember member)
                return member.GetCurve();
            return _curve;
        }

        /// <summary>Loops of an area support: the outline of its panel.</summary>
        public IList<CurveLoop> GetLoops()
        {
            if (Kind != BoundaryConditionsType.Area)
                throw new Exceptions.InvalidOperationException("Not an area boundary condition.");
            if (Document.GetElement(_hostId) is AnalyticalPanel panel)
                return new List<CurveLoop> { panel.GetOuterContour() };
            return (_loops ?? new List<CurveLoop>()).Select(CurveLoop.CreateViaCopy).ToList();
        }

        internal static BoundaryConditions Create(Document document, Reference reference, BoundaryConditionsType kind,
            TranslationRotationValue[] directions, double[] springs)
        {
            Element host = document.GetElement(reference?.ElementId);
            var bc = new BoundaryConditions { _hostId = host?.Id ?? ElementId.InvalidElementId, _hostRef = reference?.RefKind ?? Reference.Kind.Element };
            switch (kind)
            {
                case BoundaryConditionsType.Point:
                    if (!(host is AnalyticalMember) || (reference.RefKind != Reference.Kind.StartPoint && reference.RefKind != Reference.Kind.EndPoint))
                        throw new Exceptions.ArgumentException("A point boundary condition needs the end of an analytical member.");
                    break;
                case BoundaryConditionsType.Line:
                    if (host is AnalyticalPanel && reference.EdgeIndex >= 0)
                        bc._edgeIndex = reference.EdgeIndex;
                    else if (!(host is AnalyticalMember))
                        throw new Exceptions.ArgumentException("A line boundary condition needs a panel edge or an analytical member.");
                    bc._curve = reference.Curve?.Clone();
                    break;
                case BoundaryConditionsType.Area:
                    if (!(host is AnalyticalPanel))
                        throw new Exceptions.ArgumentException("An area boundary condition needs an analytical panel.");
                    break;
            }
            document.AddElement(bc);
            bc.SetNameRaw(kind + " Boundary Condition");
            bc.SetRaw(BuiltInParameter.BOUNDARY_CONDITIONS_TYPE, (int)kind);
            BuiltInParameter[] springParams = kind == BoundaryConditionsType.Point ? PointSprings : kind == BoundaryConditionsType.Line ? LineSprings : AreaSprings;
            for (int i = 0; i < directions.Length; i++)
            {
                bc.SetRaw(Directions[i], (int)directions[i]);
                bc.SetRaw(springParams[i], springs[i]);
            }
            bc.MatchPreset(BuiltInParameter.BOUNDARY_PARAM_PRESET, Directions, Presets);
            return bc;
        }

        internal override bool OnParameterChanged(Parameter parameter)
        {
            if (Directions.Contains(parameter.BuiltIn) && (parameter.AsInteger() < 0 || parameter.AsInteger() > 2))
                return false;
            return FollowPreset(parameter.BuiltIn, BuiltInParameter.BOUNDARY_PARAM_PRESET, Directions, Presets);
        }

        internal override bool DependsOn(ISet<long> deletedIds) => deletedIds.Contains(_hostId.Value);

        internal override void WriteXml(XElement x)
        {
            x.Add(new XAttribute("host", _hostId.Value), new XAttribute("hostRef", _hostRef.ToString()), new XAttribute("edge", _edgeIndex));
            if (_point != null)
                x.Add(new XAttribute("point", _point.ToText()));
            if (_curve != null)
                x.Add(_curve.ToXml());
            foreach (CurveLoop loop in _loops ?? new List<CurveLoop>())
                x.Add(loop.ToXml("Loop"));
        }

        internal override void ReadXml(XElement x)
        {
            _hostId = IdAttr(x, "host");
            _hostRef = (Reference.Kind)Enum.Parse(typeof(Reference.Kind), (string)x.Attribute("hostRef") ?? "Element");
            _edgeIndex = (int?)x.Attribute("edge") ?? -1;
            string p = (string)x.Attribute("point");
            _point = p == null ? null : XYZ.Parse(p);
            XElement c = x.Elements().FirstOrDefault(Curve.IsCurve);
            _curve = c == null ? null : Curve.FromXml(c);
            _loops = x.Elements("Loop").Select(CurveLoop.FromXml).ToList();
        }
    }
}
