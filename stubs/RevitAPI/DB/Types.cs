// Stand-in for the CAD host's element types and families: ElementType, Family, FamilySymbol, HostObjAttributes (wall/floor types with layers), Material and its structural asset, view types.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Autodesk.Revit.DB.Structure;

namespace Autodesk.Revit.DB
{
    public class ElementType : Element
    {
        internal ElementType() { }

        /// <summary>A copy of this type under a new name (the name must be free among the types of its kind).</summary>
        public virtual ElementType Duplicate(string name)
        {
            CheckModifiable();
            if (string.IsNullOrEmpty(name))
                throw new Exceptions.ArgumentException("The name is empty.");
            if (Document.Elements.OfType<ElementType>().Any(t => t.GetType() == GetType() && t.Category?.Id == Category?.Id && t.Name == name))
                throw new Exceptions.ArgumentException("The name " + name + " is already in use.");
            var copy = (ElementType)Activator.CreateInstance(GetType(), true);
            XElement state = ToXml();
            Document.AddElement(copy);
            copy.FromXml(state);
            copy.SetNameRaw(name);
            return copy;
        }
    }

    public class Family : Element
    {
        internal Family()
        {
            AddParameter(BuiltInParameter.FAMILY_STRUCT_MATERIAL_TYPE, StorageType.Integer, (int)StructuralMaterialType.Undefined);
            AddParameter(BuiltInParameter.STRUCTURAL_MATERIAL_TYPE, StorageType.Integer, (int)StructuralMaterialType.Undefined);
        }

        internal BuiltInCategory FamilyBuiltInCategory { get; set; } = BuiltInCategory.INVALID;

        public Category FamilyCategory => Document.Settings.Categories.Find(FamilyBuiltInCategory);

        public StructuralMaterialType StructuralMaterialType => (StructuralMaterialType)GetInt(BuiltInParameter.FAMILY_STRUCT_MATERIAL_TYPE);

        public ISet<ElementId> GetFamilySymbolIds() =>
            new HashSet<ElementId>(Document.Elements.OfType<FamilySymbol>().Where(s => s.FamilyId == Id).Select(s => s.Id));

        internal override bool OnParameterChanged(Parameter parameter)
        {
            // the two material-type parameters are one value
            if (parameter.BuiltIn == BuiltInParameter.FAMILY_STRUCT_MATERIAL_TYPE)
                SetRaw(BuiltInParameter.STRUCTURAL_MATERIAL_TYPE, parameter.AsInteger());
            else if (parameter.BuiltIn == BuiltInParameter.STRUCTURAL_MATERIAL_TYPE)
                SetRaw(BuiltInParameter.FAMILY_STRUCT_MATERIAL_TYPE, parameter.AsInteger());
            return true;
        }

        internal override void WriteXml(XElement x) => x.Add(new XAttribute("category", FamilyBuiltInCategory.ToString()));

        internal override void ReadXml(XElement x)
        {
            FamilyBuiltInCategory = (BuiltInCategory)Enum.Parse(typeof(BuiltInCategory), (string)x.Attribute("category") ?? "INVALID");
            SetRaw(BuiltInParameter.STRUCTURAL_MATERIAL_TYPE, GetInt(BuiltInParameter.FAMILY_STRUCT_MATERIAL_TYPE));
        }
    }

    public class FamilySymbol : ElementType
    {
        internal FamilySymbol() { }

        internal ElementId FamilyId { get; set; } = ElementId.InvalidElementId;

        public Family Family => Document.GetElement(FamilyId) as Family;

        public override Category Category => Family?.FamilyCategory;

        public bool IsActive { get; private set; }

        /// <summary>Footing types keep their width and length under plain names.</summary>
        internal override Parameter BuiltInAlias(BuiltInParameter parameterId)
        {
            if (Category?.Id.Value != (long)BuiltInCategory.OST_StructuralFoundation)
                return null;
            if (parameterId == BuiltInParameter.FOOTING_WIDTH)
                return LookupParameter("Width");
            if (parameterId == BuiltInParameter.FOOTING_LENGTH)
                return LookupParameter("Length");
            return null;
        }

        public void Activate()
        {
            if (!IsActive)
            {
                CheckModifiable();
                IsActive = true;
            }
        }

        internal override bool DependsOn(ISet<long> deletedIds) => deletedIds.Contains(FamilyId.Value);

        internal override void WriteXml(XElement x)
        {
            x.Add(new XAttribute("family", FamilyId.Value));
            if (IsActive)
                x.Add(new XAttribute("active", "true"));
        }

        internal override void ReadXml(XElement x)
        {
            FamilyId = IdAttr(x, "family");
            IsActive = (bool?)x.Attribute("active") ?? false;
        }
    }

    public enum MaterialFunctionAssignment
    {
        None,
        Structure,
        Substrate,
        Insulation,
        Finish1,
        Finish2,
        Membrane,
        StructuralDeck
    }

    public class CompoundStructureLayer
    {
        public CompoundStructureLayer(double width, MaterialFunctionAssignment function, ElementId materialId)
        {
            Width = width;
            Function = function;
            MaterialId = materialId ?? ElementId.InvalidElementId;
        }

        public double Width { get; set; }
        public MaterialFunctionAssignment Function { get; set; }
        public ElementId MaterialId { get; set; }

        internal CompoundStructureLayer Copy() => new CompoundStructureLayer(Width, Function, MaterialId);
    }

    /// <summary>The layers of a wall or floor type; a copy until given back with SetCompoundStructure.</summary>
    public class CompoundStructure
    {
        private readonly List<CompoundStructureLayer> _layers;

        private CompoundStructure(IEnumerable<CompoundStructureLayer> layers)
        {
            _layers = layers.Select(l => l.Copy()).ToList();
        }

        public IList<CompoundStructureLayer> GetLayers() => _layers.Select(l => l.Copy()).ToList();

        public int LayerCount => _layers.Count;

        public double GetWidth() => _layers.Sum(l => l.Width);

        public void SetLayerWidth(int layerIdx, double width)
        {
            if (width < 0)
                throw new Exceptions.ArgumentException("Negative layer width.");
            _layers[layerIdx].Width = width;
        }

        public void SetMaterialId(int layerIdx, ElementId materialId) => _layers[layerIdx].MaterialId = materialId;

        internal CompoundStructure Copy() => new CompoundStructure(_layers);

        internal XElement ToXml() => new XElement("Layers", _layers.Select(l => new XElement("Layer",
            new XAttribute("width", Element.Num(l.Width)), new XAttribute("function", l.Function.ToString()), new XAttribute("material", l.MaterialId.Value))));

        internal static CompoundStructure FromXml(XElement x) => x == null ? null : new CompoundStructure(x.Elements("Layer").Select(l =>
            new CompoundStructureLayer(Element.DblAttr(l, "width"),
                (MaterialFunctionAssignment)Enum.Parse(typeof(MaterialFunctionAssignment), (string)l.Attribute("function") ?? "Structure"),
                Element.IdAttr(l, "material"))));
    }

    public class HostObjAttributes : ElementType
    {
        private CompoundStructure _structure;

        internal HostObjAttributes() { }

        public CompoundStructure GetCompoundStructure() => _structure?.Copy();

        public void SetCompoundStructure(CompoundStructure structure)
        {
            CheckModifiable();
            _structure = structure?.Copy();
        }

        internal override void WriteXml(XElement x)
        {
            if (_structure != null)
                x.Add(_structure.ToXml());
        }

        internal override void ReadXml(XElement x) => _structure = CompoundStructure.FromXml(x.Element("Layers"));
    }

    public enum WallKind
    {
        Basic,
        Curtain,
        Stacked
    }

    public class WallType : HostObjAttributes
    {
        internal WallType() { }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_Walls;

        public WallKind Kind { get; private set; } = WallKind.Basic;

        internal override void WriteXml(XElement x)
        {
            base.WriteXml(x);
            x.Add(new XAttribute("kind", Kind.ToString()));
        }

        internal override void ReadXml(XElement x)
        {
            base.ReadXml(x);
            Kind = (WallKind)Enum.Parse(typeof(WallKind), (string)x.Attribute("kind") ?? "Basic");
        }
    }

    public class FloorType : HostObjAttributes
    {
        internal FloorType() { }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_Floors;

        public bool IsFoundationSlab { get; private set; }

        internal override void WriteXml(XElement x)
        {
            base.WriteXml(x);
            x.Add(new XAttribute("foundationSlab", IsFoundationSlab));
        }

        internal override void ReadXml(XElement x)
        {
            base.ReadXml(x);
            IsFoundationSlab = (bool?)x.Attribute("foundationSlab") ?? false;
        }
    }

    /// <summary>Type of a wall foundation: a strip of a width (or toe and heel) and a thickness.</summary>
    public class WallFoundationType : ElementType
    {
        internal WallFoundationType()
        {
            foreach (string name in new[] { "Width", "Heel", "Toe", "Foundation Thickness" })
                AddNamedParameter(name, StorageType.Double, 0.0, SpecTypeId.Length);
        }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_StructuralFoundation;

        internal override Parameter BuiltInAlias(BuiltInParameter parameterId)
        {
            switch (parameterId)
            {
                case BuiltInParameter.CONTINUOUS_FOOTING_WIDTH: return LookupParameter("Width");
                case BuiltInParameter.CONTINUOUS_FOOTING_HEEL: return LookupParameter("Heel");
                case BuiltInParameter.CONTINUOUS_FOOTING_TOE: return LookupParameter("Toe");
                default: return null;
            }
        }

        /// <summary>A one-foot piece of the strip: across its width, from its thickness below up to zero.</summary>
        public override GeometryElement get_Geometry(Options options)
        {
            double width = LookupParameter("Width").AsDouble();
            if (width <= 0)
                width = LookupParameter("Heel").AsDouble() + LookupParameter("Toe").AsDouble();
            double thickness = LookupParameter("Foundation Thickness").AsDouble();
            if (width <= 0 || thickness <= 0)
                return new GeometryElement();
            var outline = new List<XYZ> { new XYZ(-width / 2, 0, -thickness), new XYZ(width / 2, 0, -thickness), new XYZ(width / 2, 1, -thickness), new XYZ(-width / 2, 1, -thickness) };
            return new GeometryElement(Solid.Extrusion(outline, new XYZ(0, 0, thickness)));
        }
    }

    public class Material : Element
    {
        internal Material() { }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_Materials;

        public ElementId StructuralAssetId { get; set; } = ElementId.InvalidElementId;

        /// <summary>A new material of a free name, with an empty structural asset of its own.</summary>
        public static ElementId Create(Document document, string name)
        {
            if (document.Elements.OfType<Material>().Any(m => m.Name == name))
                throw new Exceptions.ArgumentException("The material name " + name + " is already in use.");
            var material = document.AddElement(new Material());
            material.SetNameRaw(name);
            var asset = document.AddElement(new PropertySetElement());
            asset.SetNameRaw(name);
            material.StructuralAssetId = asset.Id;
            return material.Id;
        }

        /// <summary>A copy of the material under a new name, with a copy of its structural asset.</summary>
        public Material Duplicate(string name)
        {
            CheckModifiable();
            if (string.IsNullOrEmpty(name))
                throw new Exceptions.ArgumentException("The name is empty.");
            if (Document.Elements.OfType<Material>().Any(m => m.Name == name))
                throw new Exceptions.ArgumentException("The material name " + name + " is already in use.");
            var copy = Document.AddElement(new Material());
            copy.FromXml(ToXml());
            copy.SetNameRaw(name);
            if (Document.GetElement(StructuralAssetId) is PropertySetElement asset)
            {
                var assetCopy = Document.AddElement(new PropertySetElement());
                assetCopy.FromXml(asset.ToXml());
                assetCopy.SetNameRaw(name);
                copy.StructuralAssetId = assetCopy.Id;
            }
            return copy;
        }

        internal override void WriteXml(XElement x) => x.Add(new XAttribute("asset", StructuralAssetId.Value));

        internal override void ReadXml(XElement x) => StructuralAssetId = IdAttr(x, "asset");
    }

    public enum StructuralAssetClass
    {
        Undefined,
        Basic,
        Generic,
        Metal,
        Concrete,
        Wood,
    }

    /// <summary>Structural properties of a material (values in internal units).</summary>
    public class StructuralAsset
    {
        public StructuralAsset(string name, StructuralAssetClass assetClass)
        {
            Name = name;
            StructuralAssetClass = assetClass;
        }

        public string Name { get; set; }
        public StructuralAssetClass StructuralAssetClass { get; set; }
        public double YoungModulus { get; set; }
        public double PoissonRatio { get; set; }
        public double ShearModulus { get; set; }
        public double Density { get; set; }
        public double ThermalExpansionCoefficient { get; set; }
        public double MinimumYieldStress { get; set; }
        public double MinimumTensileStrength { get; set; }
        public double ConcreteCompression { get; set; }
        public double DampingRatio { get; set; }

        internal static readonly string[] PropertyNames =
        {
            nameof(YoungModulus), nameof(PoissonRatio), nameof(ShearModulus), nameof(Density), nameof(ThermalExpansionCoefficient),
            nameof(MinimumYieldStress), nameof(MinimumTensileStrength), nameof(ConcreteCompression), nameof(DampingRatio)
        };
    }

    /// <summary>The element holding a material's structural asset; its values are parameters of the element.</summary>
    public class PropertySetElement : Element
    {
        /// <summary>Built-in parameters that are the asset's named values under another name.</summary>
        private static readonly Dictionary<BuiltInParameter, string> Aliases = new Dictionary<BuiltInParameter, string>
        {
            [BuiltInParameter.ASSET_YOUNG_MODULUS_X] = nameof(StructuralAsset.YoungModulus),
            [BuiltInParameter.ASSET_POISSON_RATIO_XY] = nameof(StructuralAsset.PoissonRatio),
            [BuiltInParameter.ASSET_SHEAR_MODULUS_XY] = nameof(StructuralAsset.ShearModulus),
            [BuiltInParameter.ASSET_THERMAL_EXPANSION_X] = nameof(StructuralAsset.ThermalExpansionCoefficient),
            [BuiltInParameter.ASSET_DENSITY] = nameof(StructuralAsset.Density),
            [BuiltInParameter.ASSET_MINIMUM_YIELD_STRESS] = nameof(StructuralAsset.MinimumYieldStress),
            [BuiltInParameter.ASSET_MINIMUM_TENSILE_STRENGTH] = nameof(StructuralAsset.MinimumTensileStrength),
            [BuiltInParameter.ASSET_CONCRETE_COMPRESSION] = nameof(StructuralAsset.ConcreteCompression),
            [BuiltInParameter.ASSET_CLASS] = "StructuralAssetClass",
            [BuiltInParameter.ASSET_ASSET_CLASS] = "StructuralAssetClass"
        };

        internal PropertySetElement()
        {
            AddNamedParameter("StructuralAssetClass", StorageType.Integer, (int)StructuralAssetClass.Undefined);
            foreach (string name in StructuralAsset.PropertyNames)
                AddNamedParameter(name, StorageType.Double, 0.0);
            foreach (BuiltInParameter bip in Enum.GetValues(typeof(BuiltInParameter)))
            {
                if (!bip.ToString().StartsWith("ASSET_", StringComparison.Ordinal) || Aliases.ContainsKey(bip))
                    continue;
                if (bip == BuiltInParameter.ASSET_BEHAVIOR || bip == BuiltInParameter.ASSET_BEHAVIOR_NUMBER || bip == BuiltInParameter.ASSET_MATERIAL_TYPE)
                    AddParameter(bip, StorageType.Integer, bip == BuiltInParameter.ASSET_MATERIAL_TYPE ? 0 : 1);
                else if (bip == BuiltInParameter.ASSET_WOOD_SPECIES || bip == BuiltInParameter.ASSET_MATERIAL_GRADE || bip == BuiltInParameter.ASSET_TYPE_NAME)
                    AddParameter(bip, StorageType.String, "");
                else
                    AddParameter(bip, StorageType.Double, 0.0);
            }
        }

        internal override Parameter BuiltInAlias(BuiltInParameter parameterId) =>
            Aliases.TryGetValue(parameterId, out string name) ? LookupParameter(name) : null;

        public StructuralAsset GetStructuralAsset()
        {
            var asset = new StructuralAsset(Name, (StructuralAssetClass)LookupParameter("StructuralAssetClass").AsInteger());
            foreach (string name in StructuralAsset.PropertyNames)
                typeof(StructuralAsset).GetProperty(name).SetValue(asset, LookupParameter(name).AsDouble());
            return asset;
        }

        public void SetStructuralAsset(StructuralAsset asset)
        {
            CheckModifiable();
            SetNameRaw(asset.Name);
            LookupParameter("StructuralAssetClass").SetRaw((int)asset.StructuralAssetClass);
            foreach (string name in StructuralAsset.PropertyNames)
                LookupParameter(name).SetRaw((double)typeof(StructuralAsset).GetProperty(name).GetValue(asset));
        }
    }

    public enum ViewFamily
    {
        Invalid,
        FloorPlan,
        CeilingPlan,
        Elevation,
        ThreeDimensional,
        StructuralPlan,
        Section
    }

    public class ViewFamilyType : ElementType
    {
        internal ViewFamilyType() { }

        public ViewFamily ViewFamily { get; private set; } = ViewFamily.FloorPlan;

        internal override void WriteXml(XElement x) => x.Add(new XAttribute("viewFamily", ViewFamily.ToString()));

        internal override void ReadXml(XElement x) =>
            ViewFamily = (ViewFamily)Enum.Parse(typeof(ViewFamily), (string)x.Attribute("viewFamily") ?? "FloorPlan");
    }

    public enum ViewType
    {
        Undefined,
        FloorPlan,
        EngineeringPlan,
        AreaPlan,
        CeilingPlan,
        Elevation,
        Section,
        Detail,
        ThreeD,
        DraftingView,
    }

    /// <summary>A view of the model; its kind comes from its view family type, its direction from the model file (plans look down).</summary>
    public class View : Element
    {
        private XYZ _direction;
        private ViewType? _viewType;

        internal View() { }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_Views;

        internal ElementId TypeId { get; set; } = ElementId.InvalidElementId;

        public override ElementId GetTypeId() => TypeId;

        /// <summary>View names are unique in a document.</summary>
        public override string Name { get => base.Name; set => SetUniqueName<View>(value, "view"); }

        public ViewType ViewType
        {
            get
            {
                if (_viewType.HasValue)
                    return _viewType.Value;
                switch ((Document.GetElement(TypeId) as ViewFamilyType)?.ViewFamily ?? ViewFamily.Invalid)
                {
                    case ViewFamily.FloorPlan: return ViewType.FloorPlan;
                    case ViewFamily.StructuralPlan: return ViewType.EngineeringPlan;
                    case ViewFamily.CeilingPlan: return ViewType.CeilingPlan;
                    case ViewFamily.Elevation: return ViewType.Elevation;
                    case ViewFamily.Section: return ViewType.Section;
                    case ViewFamily.ThreeDimensional: return ViewType.ThreeD;
                    default: return ViewType.Undefined;
                }
            }
        }

        /// <summary>The direction towards the viewer.</summary>
        public XYZ ViewDirection => _direction ?? XYZ.BasisZ;

        public bool IsTemplate { get; private set; }

        /// <summary>The level a plan view shows; null for other views.</summary>
        public virtual Level GenLevel => null;

        internal override void WriteXml(XElement x)
        {
            x.Add(new XAttribute("type", TypeId.Value));
            if (_viewType.HasValue)
                x.Add(new XAttribute("viewType", _viewType.Value.ToString()));
            if (_direction != null)
                x.Add(new XAttribute("direction", _direction.ToText()));
            if (IsTemplate)
                x.Add(new XAttribute("template", "true"));
        }

        internal override void ReadXml(XElement x)
        {
            TypeId = IdAttr(x, "type");
            string vt = (string)x.Attribute("viewType");
            _viewType = vt == null ? (ViewType?)null : (ViewType)Enum.Parse(typeof(ViewType), vt);
            string d = (string)x.Attribute("direction");
            _direction = d == null ? null : XYZ.Parse(d);
            IsTemplate = (bool?)x.Attribute("template") ?? false;
        }
    }

    public class ViewPlan : View
    {
        internal ViewPlan() { }

        internal ElementId PlanLevelId { get; set; } = ElementId.InvalidElementId;

        public override ElementId LevelId => PlanLevelId;

        public override Level GenLevel => Document.GetElement(PlanLevelId) as Level;

        public static ViewPlan Create(Document document, ElementId viewFamilyTypeId, ElementId levelId)
        {
            var type = document.GetElement(viewFamilyTypeId) as ViewFamilyType;
            var level = document.GetElement(levelId) as Level;
            if (type == null || (type.ViewFamily != ViewFamily.FloorPlan && type.ViewFamily != ViewFamily.StructuralPlan && type.ViewFamily != ViewFamily.CeilingPlan))
                throw new Exceptions.ArgumentException("The view family type is not a plan type.");
            if (level == null)
                throw new Exceptions.ArgumentException("The level does not exist.");
            var plan = document.AddElement(new ViewPlan { TypeId = viewFamilyTypeId, PlanLevelId = levelId });
            string name = level.Name;
            for (int i = 1; document.Elements.OfType<View>().Any(v => v != plan && v.Name == name); i++)
                name = level.Name + " (" + i + ")";
            plan.SetNameRaw(name);
            return plan;
        }

        internal override bool DependsOn(ISet<long> deletedIds) => deletedIds.Contains(PlanLevelId.Value);

        internal override void WriteXml(XElement x)
        {
            base.WriteXml(x);
            x.Add(new XAttribute("level", PlanLevelId.Value));
        }

        internal override void ReadXml(XElement x)
        {
            base.ReadXml(x);
            PlanLevelId = IdAttr(x, "level");
        }
    }
}
