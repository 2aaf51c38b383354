// Stand-in for the CAD host's model elements: levels, grids, family instances, walls, floors, project information, sketch and reference planes, locations.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Autodesk.Revit.DB.Structure;

namespace Autodesk.Revit.DB
{
    /// <summary>Where an element sits; changing it moves the element.</summary>
    public class Location
    {
        internal Location(Element owner)
        {
            Owner = owner;
        }

        internal Element Owner { get; }

        public virtual bool Move(XYZ translation) => false;

        public virtual bool Rotate(Line axis, double angle) => false;

        /// <summary>The rotation by an angle about a (vertical or any) axis through a point.</summary>
        internal static Transform RotationAbout(Line axis, double angle)
        {
            XYZ u = axis.Direction, o = axis.Origin;
            double c = Math.Cos(angle), s = Math.Sin(angle);
            XYZ R(XYZ v) => v * c + u.CrossProduct(v) * s + u * (u.DotProduct(v) * (1 - c));
            var t = new Transform(R(XYZ.BasisX), R(XYZ.BasisY), R(XYZ.BasisZ), XYZ.Zero);
            t.Origin = o - t.OfVector(o);
            return t;
        }
    }

    public class LocationPoint : Location
    {
        private readonly Func<XYZ> _get;
        private readonly Action<XYZ> _set;

        internal LocationPoint(Element owner, Func<XYZ> get, Action<XYZ> set) : base(owner)
        {
            _get = get;
            _set = set;
        }

        public XYZ Point
        {
            get => _get();
            set
            {
                if (_set == null)
                    throw new Exceptions.InvalidOperationException("The location cannot be changed.");
                Owner?.CheckModifiable();
                _set(value);
            }
        }

        public override bool Move(XYZ translation)
        {
            if (_set == null) return false;
            Point = Point + translation;
            return true;
        }

        public override bool Rotate(Line axis, double angle)
        {
            if (_set == null) return false;
            Point = RotationAbout(axis, angle).OfPoint(Point);
            if (Owner is FamilyInstance fi)
                fi.Rotation += angle;
            return true;
        }
    }

    public class LocationCurve : Location
    {
        private readonly Func<Curve> _get;
        private readonly Action<Curve> _set;

        internal LocationCurve(Element owner, Func<Curve> get, Action<Curve> set) : base(owner)
        {
            _get = get;
            _set = set;
        }

        public Curve Curve
        {
            get => _get();
            set
            {
                if (_set == null)
                    throw new Exceptions.InvalidOperationException("The location cannot be changed.");
                if (value == null)
                    throw new Exceptions.ArgumentException("The curve is null.");
                Owner?.CheckModifiable();
                _set(value);
            }
        }

        public override bool Move(XYZ translation)
        {
            if (_set == null) return false;
            Curve = GeometryUtil.Translated(Curve, translation);
            return true;
        }

        public override bool Rotate(Line axis, double angle)
        {
            if (_set == null) return false;
            Curve = Curve.CreateTransformed(RotationAbout(axis, angle));
            return true;
        }
    }

    public class ProjectInfo : Element
    {
        internal ProjectInfo() { }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_ProjectInformation;
    }

    public class DesignOption : Element
    {
        internal DesignOption() { }

        public bool IsPrimary { get; private set; }

        internal override void WriteXml(XElement x) => x.Add(new XAttribute("primary", IsPrimary));

        internal override void ReadXml(XElement x) => IsPrimary = (bool?)x.Attribute("primary") ?? false;
    }

    public class Level : Element
    {
        private double _elevation;

        internal Level()
        {
            AddParameter(BuiltInParameter.LEVEL_IS_STRUCTURAL, StorageType.Integer, 1);
            AddParameter(BuiltInParameter.LEVEL_IS_BUILDING_STORY, StorageType.Integer, 1);
        }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_Levels;

        public double Elevation
        {
            get => _elevation;
            set
            {
                CheckModifiable();
                _elevation = value;
            }
        }

        /// <summary>Elevation above the project base point (the stand-in's base point is at zero).</summary>
        public double ProjectElevation => _elevation;

        /// <summary>Level names are unique in a document.</summary>
        public override string Name { get => base.Name; set => SetUniqueName<Level>(value, "level"); }

        public static Level Create(Document document, double elevation)
        {
            var level = document.AddElement(new Level { _elevation = elevation });
            level.SetNameRaw(NextFreeName<Level>(document, "Level "));
            return level;
        }

        internal override void WriteXml(XElement x) => x.Add(new XAttribute("elevation", Num(_elevation)));

        internal override void ReadXml(XElement x) => _elevation = DblAttr(x, "elevation");
    }

    public class Grid : Element
    {
        private double? _bottom;
        private double? _top;

        internal Grid() { }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_Grids;

        public Curve Curve { get; private set; }

        public bool IsCurved => Curve is Arc;

        /// <summary>Grid names are unique in a document.</summary>
        public override string Name { get => base.Name; set => SetUniqueName<Grid>(value, "grid"); }

        public static Grid Create(Document document, Line line)
        {
            var grid = document.AddElement(new Grid { Curve = line });
            grid.SetNameRaw(NextFreeName<Grid>(document, ""));
            return grid;
        }

        /// <summary>Heights the grid spans: its own extent if set, else from the lowest to the highest level (or the curve's height).</summary>
        internal double Bottom => _bottom ?? Document.Elements.OfType<Level>().Select(l => (double?)l.Elevation).Min() ?? Curve.GetEndPoint(0).Z;

        internal double Top => _top ?? Document.Elements.OfType<Level>().Select(l => (double?)l.Elevation).Max() ?? Curve.GetEndPoint(0).Z;

        /// <summary>The box of the grid's curve over the heights it spans.</summary>
        public override BoundingBoxXYZ get_BoundingBox(View view)
        {
            IList<XYZ> pts = Curve.Tessellate();
            return BoundingBoxXYZ.Of(pts.Select(p => new XYZ(p.X, p.Y, Bottom)).Concat(pts.Select(p => new XYZ(p.X, p.Y, Top))));
        }

        internal override void WriteXml(XElement x)
        {
            x.Add(Curve.ToXml());
            if (_bottom.HasValue)
                x.Add(new XAttribute("bottom", Num(_bottom.Value)));
            if (_top.HasValue)
                x.Add(new XAttribute("top", Num(_top.Value)));
        }

        internal override void ReadXml(XElement x)
        {
            Curve = Curve.FromXml(x.Elements().First(Curve.IsCurve));
            _bottom = x.Attribute("bottom") == null ? (double?)null : DblAttr(x, "bottom");
            _top = x.Attribute("top") == null ? (double?)null : DblAttr(x, "top");
        }
    }

    public class Instance : Element
    {
        internal Instance() { }

        public virtual Transform GetTransform() => Transform.Identity;
    }

    /// <summary>A placed family type: by a point (columns, footings) or by a curve (beams, braces).</summary>
    public class FamilyInstance : Instance
    {
        private XYZ _point;
        private Curve _curve;

        internal FamilyInstance()
        {
            AddParameter(BuiltInParameter.FAMILY_BASE_LEVEL_PARAM, StorageType.ElementId, ElementId.InvalidElementId);
            AddParameter(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM, StorageType.ElementId, ElementId.InvalidElementId);
            AddParameter(BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM, StorageType.Double, 0.0);
            AddParameter(BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM, StorageType.Double, 0.0);
            AddParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM, StorageType.ElementId, ElementId.InvalidElementId, false, SpecTypeId.Reference.Material);
            AddParameter(BuiltInParameter.ALL_MODEL_MARK, StorageType.String, "");
            AddParameter(BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM, StorageType.ElementId, ElementId.InvalidElementId);
            AddParameter(BuiltInParameter.INSTANCE_STRUCT_USAGE_PARAM, StorageType.Integer, (int)StructuralInstanceUsage.Automatic);
            AddParameter(BuiltInParameter.STRUCTURAL_BEND_DIR_ANGLE, StorageType.Double, 0.0, false, SpecTypeId.Angle);
        }

        private StructuralType _structuralType = StructuralType.NonStructural;

        /// <summary>The parameters of a structural kind: releases at the member ends, level offsets of beams, projections of columns.</summary>
        private void AddStructuralParameters()
        {
            if (_structuralType == StructuralType.Column)
            {
                AddParameter(BuiltInParameter.COLUMN_ANALYTICAL_TOP_PROJECTION, StorageType.ElementId, new ElementId(-1L));
                AddParameter(BuiltInParameter.COLUMN_ANALYTICAL_BOTTOM_PROJECTION, StorageType.ElementId, new ElementId(-1L));
                AddReleaseParameters(BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_TYPE, (int)BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_FX);
                AddReleaseParameters(BuiltInParameter.STRUCTURAL_TOP_RELEASE_TYPE, (int)BuiltInParameter.STRUCTURAL_TOP_RELEASE_FX);
            }
            else if (_structuralType == StructuralType.Beam || _structuralType == StructuralType.Brace)
            {
                AddParameter(BuiltInParameter.BEAM_START_LEVEL_OFFSET, StorageType.Double, 0.0);
                AddParameter(BuiltInParameter.BEAM_END_LEVEL_OFFSET, StorageType.Double, 0.0);
                AddReleaseParameters(BuiltInParameter.ANALYTICAL_BEAM_START_RELEASE_TYPE, (int)BuiltInParameter.ANALYTICAL_BEAM_START_RELEASE_FORCE_X);
                AddReleaseParameters(BuiltInParameter.ANALYTICAL_BEAM_END_RELEASE_TYPE, (int)BuiltInParameter.ANALYTICAL_BEAM_END_RELEASE_FORCE_X);
            }
        }

        /// <summary>A release type (0 fixed, 1 pinned, 2 bending moment, 3 user defined) and its six components (1 released).</summary>
        private void AddReleaseParameters(BuiltInParameter type, int firstComponent)
        {
            if (get_Parameter(type) != null)
                return;
            AddParameter(type, StorageType.Integer, 0);
            for (int i = 0; i < 6; i++)
                AddParameter((BuiltInParameter)(firstComponent - i), StorageType.Integer, 0);
        }

        /// <summary>Components follow a release type other than user defined, and the type follows its components.</summary>
        internal override bool OnParameterChanged(Parameter parameter)
        {
            int[][] presets = { new[] { 0, 0, 0, 0, 0, 0 }, new[] { 0, 0, 0, 1, 1, 1 }, new[] { 0, 0, 0, 0, 1, 1 } };
            var types = new[] { (BuiltInParameter.ANALYTICAL_BEAM_START_RELEASE_TYPE, (int)BuiltInParameter.ANALYTICAL_BEAM_START_RELEASE_FORCE_X), (BuiltInParameter.ANALYTICAL_BEAM_END_RELEASE_TYPE, (int)BuiltInParameter.ANALYTICAL_BEAM_END_RELEASE_FORCE_X),
                (BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_TYPE, (int)BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_FX), (BuiltInParameter.STRUCTURAL_TOP_RELEASE_TYPE, (int)BuiltInParameter.STRUCTURAL_TOP_RELEASE_FX) };
            return types.All(t => FollowPreset(parameter.BuiltIn, t.Item1, Enumerable.Range(0, 6).Select(i => (BuiltInParameter)(t.Item2 - i)).ToArray(), presets));
        }

        internal override void ReadXmlFirst(XElement x) =>
            StructuralType = (StructuralType)Enum.Parse(typeof(StructuralType), (string)x.Attribute("structuralType") ?? "NonStructural");

        internal ElementId SymbolId { get; set; } = ElementId.InvalidElementId;

        public FamilySymbol Symbol
        {
            get => Document.GetElement(SymbolId) as FamilySymbol;
            set
            {
                CheckModifiable();
                if (value == null || value.Category?.Id != Category?.Id)
                    throw new Exceptions.ArgumentException("The type is not of the instance's category.");
                SymbolId = value.Id;
            }
        }

        public override ElementId GetTypeId() => SymbolId;

        public override Category Category => Symbol?.Category;

        /// <summary>An instance is named by its type.</summary>
        public override string Name { get => Symbol?.Name ?? base.Name; set => base.Name = value; }

        public StructuralType StructuralType
        {
            get => _structuralType;
            internal set
            {
                _structuralType = value;
                AddStructuralParameters();
            }
        }

        public StructuralInstanceUsage StructuralUsage
        {
            get => (StructuralInstanceUsage)GetInt(BuiltInParameter.INSTANCE_STRUCT_USAGE_PARAM);
            set
            {
                CheckModifiable();
                SetRaw(BuiltInParameter.INSTANCE_STRUCT_USAGE_PARAM, (int)value);
            }
        }

        public override ElementId LevelId
        {
            get
            {
                ElementId id = GetId(BuiltInParameter.FAMILY_BASE_LEVEL_PARAM);
                return id != ElementId.InvalidElementId ? id : GetId(BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM);
            }
        }

        /// <summary>Whether the instance was mirrored (its type drawn reflected).</summary>
        public bool Mirrored { get; internal set; }

        /// <summary>The instance this one is a part of (nested families), or null.</summary>
        public Element SuperComponent => Document.GetElement(SuperComponentId) as FamilyInstance;

        internal ElementId SuperComponentId { get; set; } = ElementId.InvalidElementId;

        /// <summary>The material kind of the instance's family.</summary>
        public StructuralMaterialType StructuralMaterialType => Symbol?.Family?.StructuralMaterialType ?? StructuralMaterialType.Undefined;

        /// <summary>A column placed along a curve that is not vertical.</summary>
        public bool IsSlantedColumn => StructuralType == StructuralType.Column && _curve != null &&
            Math.Abs((Placed.GetEndPoint(1) - Placed.GetEndPoint(0)).Normalize().Z) < 1 - 1e-9;

        /// <summary>The curve as placed: a straight beam's or brace's ends are raised by its start and end level offsets.</summary>
        private Curve Placed => Offset(_curve, 1);

        private Curve Offset(Curve c, double sign)
        {
            double start = GetDouble(BuiltInParameter.BEAM_START_LEVEL_OFFSET), end = GetDouble(BuiltInParameter.BEAM_END_LEVEL_OFFSET);
            return c is Line && (start != 0 || end != 0)
                ? Line.CreateBound(c.GetEndPoint(0) + new XYZ(0, 0, sign * start), c.GetEndPoint(1) + new XYZ(0, 0, sign * end)) : c;
        }

        /// <summary>The direction the instance faces: the local y of its placement.</summary>
        public XYZ FacingOrientation => GetTransform().BasisY;

        public override Location Location => _curve != null
            ? (Location)new LocationCurve(this, () => Placed, c => _curve = Offset(c, -1))
            : new LocationPoint(this, () => _point ?? XYZ.Zero, p => _point = p);

        /// <summary>Rotation of a point-placed instance about the vertical (radians).</summary>
        internal double Rotation { get; set; }

        public override Transform GetTransform()
        {
            if (_curve == null)
                return new Transform(new XYZ(Math.Cos(Rotation), Math.Sin(Rotation), 0), new XYZ(-Math.Sin(Rotation), Math.Cos(Rotation), 0), XYZ.BasisZ, _point ?? XYZ.Zero);
            XYZ x = (Placed.GetEndPoint(1) - Placed.GetEndPoint(0)).Normalize();
            XYZ y = (Math.Abs(x.Z) > 0.999 ? XYZ.BasisY : XYZ.BasisZ).CrossProduct(x).Normalize();
            // the section axes turn about the curve by the cross-section rotation, in the left-hand sense
            double a = -GetDouble(BuiltInParameter.STRUCTURAL_BEND_DIR_ANGLE);
            XYZ z = x.CrossProduct(y);
            return new Transform(x, y * Math.Cos(a) + z * Math.Sin(a), z * Math.Cos(a) - y * Math.Sin(a), Placed.GetEndPoint(0));
        }

        /// <summary>
        /// This stub always returns empty geometry, unlike Revit, which returns the instance's
        /// geometry as it was before joins, cuts and similar changes.
        /// </summary>
        public GeometryElement GetOriginalGeometry(Options options) => new GeometryElement();

        public ICollection<ElementId> GetSubComponentIds() =>
            Document.Elements.OfType<FamilyInstance>().Where(f => f.SuperComponentId == Id).Select(f => f.Id).ToList();

        internal static FamilyInstance Create(Document document, FamilySymbol symbol, Level level, StructuralType structuralType, XYZ point, Curve curve)
        {
            if (symbol == null)
                throw new Exceptions.ArgumentException("The family type is null.");
            if (!symbol.IsActive)
                throw new Exceptions.ArgumentException("The family type is not active.");
            var fi = document.AddElement(new FamilyInstance { SymbolId = symbol.Id, StructuralType = structuralType, _point = point, _curve = curve });
            if (level != null)
                fi.SetRaw(BuiltInParameter.FAMILY_BASE_LEVEL_PARAM, level.Id);
            return fi;
        }

        internal override bool DependsOn(ISet<long> deletedIds) => deletedIds.Contains(SymbolId.Value);

        internal override void WriteXml(XElement x)
        {
            x.Add(new XAttribute("symbol", SymbolId.Value), new XAttribute("structuralType", StructuralType.ToString()),
                new XAttribute("usage", StructuralUsage.ToString()));
            if (_curve != null)
                x.Add(_curve.ToXml());
            else if (_point != null)
                x.Add(new XAttribute("point", _point.ToText()));
            if (Rotation != 0)
                x.Add(new XAttribute("rotation", Num(Rotation)));
            if (Mirrored)
                x.Add(new XAttribute("mirrored", "true"));
            if (SuperComponentId != ElementId.InvalidElementId)
                x.Add(new XAttribute("superComponent", SuperComponentId.Value));
        }

        internal override void ReadXml(XElement x)
        {
            SymbolId = IdAttr(x, "symbol");
            StructuralType = (StructuralType)Enum.Parse(typeof(StructuralType), (string)x.Attribute("structuralType") ?? "NonStructural");
            if (x.Attribute("usage") != null)
                SetRaw(BuiltInParameter.INSTANCE_STRUCT_USAGE_PARAM, (int)Enum.Parse(typeof(StructuralInstanceUsage), (string)x.Attribute("usage")));
            XElement c = x.Elements().FirstOrDefault(Curve.IsCurve);
            _curve = c == null ? null : Curve.FromXml(c);
            string p = (string)x.Attribute("point");
            _point = p == null ? null : XYZ.Parse(p);
            Rotation = DblAttr(x, "rotation");
            Mirrored = (bool?)x.Attribute("mirrored") ?? false;
            SuperComponentId = IdAttr(x, "superComponent");
        }
    }

    public class HostObject : Element
    {
        internal HostObject() { }

        internal ElementId TypeId { get; set; } = ElementId.InvalidElementId;

        public override ElementId GetTypeId() => TypeId;

        internal override bool DependsOn(ISet<long> deletedIds) => deletedIds.Contains(TypeId.Value);

        internal override void WriteXml(XElement x) => x.Add(new XAttribute("type", TypeId.Value));

        internal override void ReadXml(XElement x) => TypeId = IdAttr(x, "type");
    }

    /// <summary>Which line of a wall its location curve is (WALL_KEY_REF_PARAM).</summary>
    public enum WallLocationLine
    {
        WallCenterline = 0,
        CoreCenterline = 1,
        FinishFaceExterior = 2,
        FinishFaceInterior = 3,
    }

    public class Wall : HostObject
    {
        private Curve _locationCurve;
        private CurveLoop _profile;

        internal Wall()
        {
            AddParameter(BuiltInParameter.WALL_BASE_CONSTRAINT, StorageType.ElementId, ElementId.InvalidElementId);
            AddParameter(BuiltInParameter.WALL_HEIGHT_TYPE, StorageType.ElementId, ElementId.InvalidElementId);
            AddParameter(BuiltInParameter.WALL_BASE_OFFSET, StorageType.Double, 0.0);
            AddParameter(BuiltInParameter.WALL_TOP_OFFSET, StorageType.Double, 0.0);
            AddParameter(BuiltInParameter.WALL_KEY_REF_PARAM, StorageType.Integer, (int)WallLocationLine.WallCenterline);
            AddParameter(BuiltInParameter.ALL_MODEL_MARK, StorageType.String, "");
        }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_Walls;

        public WallType WallType
        {
            get => Document.GetElement(TypeId) as WallType;
            set
            {
                CheckModifiable();
                TypeId = value?.Id ?? throw new Exceptions.ArgumentException("The wall type is null.");
            }
        }

        public override Location Location => _locationCurve == null ? null : new LocationCurve(this, () => _locationCurve, c => _locationCurve = c);

        public override ElementId LevelId => GetId(BuiltInParameter.WALL_BASE_CONSTRAINT);

        /// <summary>The grid of a curtain wall; null for other walls.</summary>
        public CurtainGrid CurtainGrid => WallType?.Kind == WallKind.Curtain ? new CurtainGrid(this) : null;

        /// <summary>Thickness: the sum of the type's layers.</summary>
        public double Width => WallType?.GetCompoundStructure()?.GetWidth() ?? 0.0;

        /// <summary>A wall from its profile: the location line is the lowest edge of the profile.</summary>
        public static Wall Create(Document document, IList<Curve> profile, ElementId wallTypeId, ElementId levelId, bool structural)
        {
            // The structural argument is never read in this stub, unlike Revit, which uses it to
            // make the new wall structural or not.
            if (!(document.GetElement(wallTypeId) is WallType))
                throw new Exceptions.ArgumentException("The wall type does not exist.");
            var wall = document.AddElement(new Wall { TypeId = wallTypeId });
            wall.SetBoundary(CurveLoop.Create(profile));
            wall.SetRaw(BuiltInParameter.WALL_BASE_CONSTRAINT, levelId);
            return wall;
        }

        /// <summary>Replaces the wall's outline; its location line becomes the lowest edge, as for a wall made from a profile.</summary>
        public void SetBoundary(CurveLoop boundary)
        {
            CheckModifiable();
            _profile = CurveLoop.CreateViaCopy(boundary);
            _locationCurve = _profile.OrderBy(c => c.GetEndPoint(0).Z + c.GetEndPoint(1).Z).First().Clone();
        }

        /// <summary>
        /// The outline of the wall in its plane: the profile it was made from, else its location line between its base
        /// (base level and offset) and its top (top level and offset); none without a top above the base.
        /// </summary>
        public IList<CurveLoop> GetLoops()
        {
            if (_profile != null)
                return new List<CurveLoop> { CurveLoop.CreateViaCopy(_profile) };
            double bottom = ((Document.GetElement(LevelId) as Level)?.Elevation ?? 0.0) + GetDouble(BuiltInParameter.WALL_BASE_OFFSET);
            if (_locationCurve == null || !(Document.GetElement(GetId(BuiltInParameter.WALL_HEIGHT_TYPE)) is Level top) ||
                top.Elevation + GetDouble(BuiltInParameter.WALL_TOP_OFFSET) <= bottom)
                return new List<CurveLoop>();
            XYZ p0 = _locationCurve.GetEndPoint(0);
            Curve lower = GeometryUtil.Translated(_locationCurve, new XYZ(0, 0, bottom - p0.Z));
            Curve upper = GeometryUtil.Reversed(GeometryUtil.Translated(_locationCurve, new XYZ(0, 0, top.Elevation + GetDouble(BuiltInParameter.WALL_TOP_OFFSET) - p0.Z)));
            return new List<CurveLoop> { CurveLoop.Create(new List<Curve> { lower, Line.CreateBound(lower.GetEndPoint(1), upper.GetEndPoint(0)), upper,
                Line.CreateBound(upper.GetEndPoint(1), lower.GetEndPoint(0)) }) };
        }

        internal override void WriteXml(XElement x)
        {
            base.WriteXml(x);
            if (_locationCurve != null)
                x.Add(_locationCurve.ToXml());
            if (_profile != null)
                x.Add(_profile.ToXml("Loop"));
        }

        internal override void ReadXml(XElement x)
        {
            base.ReadXml(x);
            XElement c = x.Elements().FirstOrDefault(Curve.IsCurve);
            _locationCurve = c == null ? null : Curve.FromXml(c);
            XElement loop = x.Element("Loop");
            _profile = loop == null ? null : CurveLoop.FromXml(loop);
        }
    }

    public class CeilingAndFloor : HostObject
    {
        internal CeilingAndFloor() { }
    }

    public class Floor : CeilingAndFloor
    {
        private List<CurveLoop> _loops = new List<CurveLoop>();

        internal Floor()
        {
            // which face of the floor its level refers to: 0 top, 1 structural, 2 bottom (the VB part reads it as a code)
            AddParameter(BuiltInParameter.FLOOR_HEIGHTABOVELEVEL_PARAM, StorageType.Integer, 0);
            AddParameter(BuiltInParameter.ALL_MODEL_MARK, StorageType.String, "");
        }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_Floors;

        internal ElementId FloorLevelId { get; set; } = ElementId.InvalidElementId;

        public override ElementId LevelId => FloorLevelId;

        /// <summary>Direction of the span of a one-way floor, in the XY plane (radians).</summary>
        public double SpanDirectionAngle
        {
            get => _spanDirectionAngle;
            set
            {
                CheckModifiable();
                _spanDirectionAngle = value;
            }
        }

        private double _spanDirectionAngle;

        public FloorType FloorType
        {
            get => Document.GetElement(TypeId) as FloorType;
            set
            {
                CheckModifiable();
                TypeId = value?.Id ?? throw new Exceptions.ArgumentException("The floor type is null.");
            }
        }

        internal IEnumerable<CurveLoop> Loops => _loops;

        /// <summary>The floor's outline loops: its boundary first, then the holes in it.</summary>
        public IList<CurveLoop> GetLoops() => _loops.Select(CurveLoop.CreateViaCopy).ToList();

        /// <summary>Replaces the floor's boundary; its holes stay.</summary>
        public void SetBoundary(CurveLoop boundary)
        {
            CheckModifiable();
            _loops[0] = CurveLoop.CreateViaCopy(boundary);
        }

        public static Floor Create(Document document, IList<CurveLoop> profile, ElementId floorTypeId, ElementId levelId)
        {
            if (!(document.GetElement(floorTypeId) is FloorType))
                throw new Exceptions.ArgumentException("The floor type does not exist.");
            return document.AddElement(new Floor { TypeId = floorTypeId, FloorLevelId = levelId, _loops = profile.ToList() });
        }

        /// <summary>
        /// The structural flag, slope arrow and slope are dropped in this stub, so the floor is
        /// made flat, unlike Revit, which slopes the floor along the arrow by the given slope and
        /// sets its structural flag.
        /// </summary>
        public static Floor Create(Document document, IList<CurveLoop> profile, ElementId floorTypeId, ElementId levelId, bool structural, Line slopeArrow, double slope) =>
            Create(document, profile, floorTypeId, levelId);

        internal override void WriteXml(XElement x)
        {
            base.WriteXml(x);
            x.Add(new XAttribute("level", FloorLevelId.Value));
            if (_spanDirectionAngle != 0)
                x.Add(new XAttribute("spanDirection", Num(_spanDirectionAngle)));
            foreach (CurveLoop loop in _loops)
                x.Add(loop.ToXml("Loop"));
        }

        internal override void ReadXml(XElement x)
        {
            base.ReadXml(x);
            FloorLevelId = IdAttr(x, "level");
            _spanDirectionAngle = DblAttr(x, "spanDirection");
            _loops = x.Elements("Loop").Select(CurveLoop.FromXml).ToList();
        }
    }

    public class WallFoundation : HostObject
    {
        internal WallFoundation() { }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_StructuralFoundation;
    }

    public class SketchPlane : Element
    {
        private Plane _plane;

        internal SketchPlane() { }

        public static SketchPlane Create(Document document, Plane plane) => document.AddElement(new SketchPlane { _plane = plane });

        internal override void WriteXml(XElement x) =>
            x.Add(new XAttribute("origin", _plane.Origin.ToText()), new XAttribute("normal", _plane.Normal.ToText()));

        internal override void ReadXml(XElement x) =>
            _plane = Plane.CreateByNormalAndOrigin(XYZ.Parse((string)x.Attribute("normal")), XYZ.Parse((string)x.Attribute("origin")));
    }

    public class ReferencePlane : Element
    {
        internal ReferencePlane() { }

        internal XYZ BubbleEnd { get; set; }
        internal XYZ FreeEnd { get; set; }
        internal XYZ ThirdPoint { get; set; }

        internal override void WriteXml(XElement x) =>
            x.Add(new XAttribute("p0", BubbleEnd.ToText()), new XAttribute("p1", FreeEnd.ToText()), new XAttribute("p2", ThirdPoint.ToText()));

        internal override void ReadXml(XElement x)
        {
            BubbleEnd = XYZ.Parse((string)x.Attribute("p0"));
            FreeEnd = XYZ.Parse((string)x.Attribute("p1"));
            ThirdPoint = XYZ.Parse((string)x.Attribute("p2"));
        }
    }

    public class ReferencePoint : Element
    {
        internal ReferencePoint()
        {
            AddParameter(BuiltInParameter.HUB_ANALYTICAL_NODE, StorageType.Integer, 0, true);
        }

        internal ElementId HubId { get; set; } = ElementId.InvalidElementId;

        public XYZ Position { get; private set; } = XYZ.Zero;

        public ElementId GetHubId() => HubId;

        internal override void WriteXml(XElement x) => x.Add(new XAttribute("hub", HubId.Value), new XAttribute("position", Position.ToText()));

        internal override void ReadXml(XElement x)
        {
            HubId = IdAttr(x, "hub");
            Position = XYZ.Parse((string)x.Attribute("position") ?? "0 0 0");
        }
    }
}
