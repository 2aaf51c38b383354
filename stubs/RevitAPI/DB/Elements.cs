// Stand-in for the CAD host's model elements: levels, grids, family instances, walls, floors, project information, sketch and reference planes, locations.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Autodesk.Revit.DB.Structure;

namespace Autodesk.Revit.DB
{
    public class Location
    {
    }

    public class LocationPoint : Location
    {
        internal LocationPoint(XYZ point)
        {
            Point = point;
        }

        public XYZ Point { get; }
    }

    public class LocationCurve : Location
    {
        internal LocationCurve(Curve curve)
        {
            Curve = curve;
        }

        public Curve Curve { get; }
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
        public override string Name
        {
            get => base.Name;
            set
            {
                if (Document.Elements.OfType<Level>().Any(l => l != this && l.Name == value))
                    throw new Exceptions.ArgumentException("The level name " + value + " is already in use.");
                base.Name = value;
            }
        }

        public static Level Create(Document document, double elevation)
        {
            var level = document.AddElement(new Level { _elevation = elevation });
            int n = document.Elements.OfType<Level>().Count();
            while (document.Elements.OfType<Level>().Any(l => l.Name == "Level " + n))
                n++;
            level.SetNameRaw("Level " + n);
            return level;
        }

        internal override void WriteXml(XElement x) => x.Add(new XAttribute("elevation", Num(_elevation)));

        internal override void ReadXml(XElement x) => _elevation = DblAttr(x, "elevation");
    }

    public class Grid : Element
    {
        internal Grid() { }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_Grids;

        public Curve Curve { get; private set; }

        public bool IsCurved => Curve is Arc;

        public static Grid Create(Document document, Line line) => document.AddElement(new Grid { Curve = line });

        public static Grid Create(Document document, Arc arc) => document.AddElement(new Grid { Curve = arc });

        internal override void WriteXml(XElement x) => x.Add(Curve.ToXml());

        internal override void ReadXml(XElement x) => Curve = Curve.FromXml(x.Elements().First(Curve.IsCurve));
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
        }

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

        public StructuralType StructuralType { get; internal set; } = StructuralType.NonStructural;

        public StructuralInstanceUsage StructuralUsage { get; set; } = StructuralInstanceUsage.Automatic;

        public ElementId LevelId => GetId(BuiltInParameter.FAMILY_BASE_LEVEL_PARAM);

        public override Location Location => _curve != null ? (Location)new LocationCurve(_curve) : new LocationPoint(_point ?? XYZ.Zero);

        public override Transform GetTransform()
        {
            if (_curve == null)
                return Transform.CreateTranslation(_point ?? XYZ.Zero);
            XYZ x = (_curve.GetEndPoint(1) - _curve.GetEndPoint(0)).Normalize();
            XYZ y = (Math.Abs(x.Z) > 0.999 ? XYZ.BasisY : XYZ.BasisZ).CrossProduct(x).Normalize();
            return new Transform(x, y, x.CrossProduct(y), _curve.GetEndPoint(0));
        }

        public GeometryElement GetOriginalGeometry(Options options) => new GeometryElement();

        public ICollection<ElementId> GetSubComponentIds() => new List<ElementId>();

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
        }

        internal override void ReadXml(XElement x)
        {
            SymbolId = IdAttr(x, "symbol");
            StructuralType = (StructuralType)Enum.Parse(typeof(StructuralType), (string)x.Attribute("structuralType") ?? "NonStructural");
            StructuralUsage = (StructuralInstanceUsage)Enum.Parse(typeof(StructuralInstanceUsage), (string)x.Attribute("usage") ?? "Automatic");
            XElement c = x.Elements().FirstOrDefault(Curve.IsCurve);
            _curve = c == null ? null : Curve.FromXml(c);
            string p = (string)x.Attribute("point");
            _point = p == null ? null : XYZ.Parse(p);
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

    public class Wall : HostObject
    {
        private Curve _locationCurve;

        internal Wall()
        {
            AddParameter(BuiltInParameter.WALL_BASE_CONSTRAINT, StorageType.ElementId, ElementId.InvalidElementId);
            AddParameter(BuiltInParameter.WALL_HEIGHT_TYPE, StorageType.ElementId, ElementId.InvalidElementId);
            AddParameter(BuiltInParameter.WALL_BASE_OFFSET, StorageType.Double, 0.0);
            AddParameter(BuiltInParameter.WALL_TOP_OFFSET, StorageType.Double, 0.0);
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

        public override Location Location => _locationCurve == null ? null : new LocationCurve(_locationCurve);

        /// <summary>A wall from its profile: the location line is the lowest edge of the profile.</summary>
        public static Wall Create(Document document, IList<Curve> profile, ElementId wallTypeId, ElementId levelId, bool structural)
        {
            if (!(document.GetElement(wallTypeId) is WallType))
                throw new Exceptions.ArgumentException("The wall type does not exist.");
            Curve bottom = profile.OrderBy(c => c.GetEndPoint(0).Z + c.GetEndPoint(1).Z).First();
            var wall = document.AddElement(new Wall { TypeId = wallTypeId, _locationCurve = bottom });
            wall.SetRaw(BuiltInParameter.WALL_BASE_CONSTRAINT, levelId);
            return wall;
        }

        internal override void WriteXml(XElement x)
        {
            base.WriteXml(x);
            if (_locationCurve != null)
                x.Add(_locationCurve.ToXml());
        }

        internal override void ReadXml(XElement x)
        {
            base.ReadXml(x);
            XElement c = x.Elements().FirstOrDefault(Curve.IsCurve);
            _locationCurve = c == null ? null : Curve.FromXml(c);
        }
    }

    public class Floor : HostObject
    {
        private List<CurveLoop> _loops = new List<CurveLoop>();

        internal Floor() { }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_Floors;

        internal ElementId LevelId { get; set; } = ElementId.InvalidElementId;

        public FloorType FloorType
        {
            get => Document.GetElement(TypeId) as FloorType;
            set
            {
                CheckModifiable();
                TypeId = value?.Id ?? throw new Exceptions.ArgumentException("The floor type is null.");
            }
        }

        public static Floor Create(Document document, IList<CurveLoop> profile, ElementId floorTypeId, ElementId levelId)
        {
            if (!(document.GetElement(floorTypeId) is FloorType))
                throw new Exceptions.ArgumentException("The floor type does not exist.");
            return document.AddElement(new Floor { TypeId = floorTypeId, LevelId = levelId, _loops = profile.ToList() });
        }

        public static Floor Create(Document document, IList<CurveLoop> profile, ElementId floorTypeId, ElementId levelId, bool structural, Line slopeArrow, double slope) =>
            Create(document, profile, floorTypeId, levelId);

        internal override void WriteXml(XElement x)
        {
            base.WriteXml(x);
            x.Add(new XAttribute("level", LevelId.Value));
            foreach (CurveLoop loop in _loops)
                x.Add(loop.ToXml("Loop"));
        }

        internal override void ReadXml(XElement x)
        {
            base.ReadXml(x);
            LevelId = IdAttr(x, "level");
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

        public Plane GetPlane() => _plane;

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

        public Plane GetPlane() => Plane.CreateByThreePoints(BubbleEnd, FreeEnd, ThirdPoint);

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
