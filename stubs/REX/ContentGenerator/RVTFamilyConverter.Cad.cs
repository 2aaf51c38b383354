// Replacement of the extension framework's content-generator converter between its families and the CAD host's family types and materials.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.DB.Structure;
using REX.ContentGenerator.Families;

namespace REX.ContentGenerator.Converters
{
    /// <summary>
    /// Reads families off the CAD document's section types and materials, and makes types and materials from families.
    /// What the host itself cannot hold (database record, shape, characteristics without an asset field) is kept in an
    /// extensible-storage entity on the type or material; section types of the model file may give their shape by the
    /// parameters "Section Shape" (an ESectionType name) and h, b, tw, tf, d, t (feet).
    /// </summary>
    public class RVTFamilyConverter
    {
        private const double Foot = 0.3048;
        private const double StressToHost = Foot;                       // Pa -> kg/(ft*s^2)
        private const double DensityToHost = Foot * Foot * Foot;          // kg/m^3 -> kg/ft^3
        private static readonly Guid DataSchemaGuid = new Guid("5D0C7A4E-2B61-4F3A-9C1E-8A7F3B2D6E10");
        private static readonly string[] DimensionNames = { "h", "b", "tw", "tf", "d", "t" };

        private readonly Document _document;
        private readonly REXFamilyConverter _converter = new REXFamilyConverter();

        public RVTFamilyConverter(Document document, bool exportChangesToLibrary)
        {
            _document = document;
        }

        public RVTFamilyConverter(Autodesk.Revit.UI.ExternalCommandData commandData, bool exportChangesToLibrary)
            : this(commandData?.Application?.ActiveUIDocument?.Document, exportChangesToLibrary) { }

        /// <summary>Maps sections of the document to database sections.</summary>
        public Common.ContentMapper ContentMapper { get; } = new Common.ContentMapper();

        /// <summary>Registers the converter's storage schema, so reading and writing families need no schema lookup later.</summary>
        public void InitGlobal() => DataSchema();

        #region stored family data
        private static Schema DataSchema()
        {
            Schema schema = Schema.Lookup(DataSchemaGuid);
            if (schema != null)
                return schema;
            var builder = new SchemaBuilder(DataSchemaGuid);
            builder.SetSchemaName("ContentGeneratorData");
            builder.AddSimpleField("Category", typeof(string));
            builder.AddMapField("Data", typeof(string), typeof(string));
            return builder.Finish();
        }

        private static Dictionary<string, string> ReadData(Element element, out ECategoryType? category)
        {
            category = null;
            Schema schema = Schema.Lookup(DataSchemaGuid);
            Entity entity = schema == null ? null : element.GetEntity(schema);
            if (entity == null || !entity.IsValid())
                return new Dictionary<string, string>();
            category = (ECategoryType)Enum.Parse(typeof(ECategoryType), entity.Get<string>("Category"));
            return new Dictionary<string, string>(entity.Get<IDictionary<string, string>>("Data"));
        }

        private static void WriteData(Element element, ECategoryType category, IDictionary<string, string> data)
        {
            var entity = new Entity(DataSchema());
            entity.Set("Category", category.ToString());
            entity.Set<IDictionary<string, string>>("Data", data);
            element.SetEntity(entity);
        }

        private static string Num(double v) => v.ToString("R", CultureInfo.InvariantCulture);

        private static double Num(IDictionary<string, string> data, string key) =>
            data.TryGetValue(key, out string s) ? double.Parse(s, CultureInfo.InvariantCulture) : 0.0;

        private static void CopyProperties(object source, IDictionary<string, string> data, string prefix)
        {
            foreach (var p in source.GetType().GetProperties().Where(p => p.PropertyType == typeof(double)))
                data[prefix + p.Name] = Num((double)p.GetValue(source));
        }

        private static void ReadProperties(object target, IDictionary<string, string> data, string prefix)
        {
            foreach (var p in target.GetType().GetProperties().Where(p => p.PropertyType == typeof(double) && p.CanWrite))
                if (data.ContainsKey(prefix + p.Name))
                    p.SetValue(target, Num(data, prefix + p.Name));
        }
        #endregion

        #region materials of families and types
        private static EMaterial MaterialOf(StructuralMaterialType type)
        {
            switch (type)
            {
                case StructuralMaterialType.Steel: return EMaterial.eSteelS235;
                case StructuralMaterialType.Concrete:
                case StructuralMaterialType.PrecastConcrete: return EMaterial.eConcrete;
                case StructuralMaterialType.Wood: return EMaterial.WOOD;
                case StructuralMaterialType.Other:
                case StructuralMaterialType.Aluminum: return EMaterial.eAluminium;
                default: return EMaterial.eNone;
            }
        }

        private static StructuralMaterialType MaterialOf(EMaterial material)
        {
            switch (material)
            {
                case EMaterial.eSteelS235: return StructuralMaterialType.Steel;
                case EMaterial.eConcrete: return StructuralMaterialType.Concrete;
                case EMaterial.WOOD: return StructuralMaterialType.Wood;
                case EMaterial.eAluminium: return StructuralMaterialType.Other;
                default: return StructuralMaterialType.Undefined;
            }
        }

        private static StructuralAssetClass AssetClassOf(EMaterial material)
        {
            switch (material)
            {
                case EMaterial.eSteelS235:
                case EMaterial.eAluminium: return StructuralAssetClass.Metal;
                case EMaterial.eConcrete: return StructuralAssetClass.Concrete;
                case EMaterial.WOOD: return StructuralAssetClass.Wood;
                default: return StructuralAssetClass.Generic;
            }
        }

        private static EMaterial MaterialOf(StructuralAssetClass assetClass)
        {
            switch (assetClass)
            {
                case StructuralAssetClass.Metal: return EMaterial.eSteelS235;
                case StructuralAssetClass.Concrete: return EMaterial.eConcrete;
                case StructuralAssetClass.Wood: return EMaterial.WOOD;
                default: return EMaterial.eNone;
            }
        }

        private static BuiltInCategory CategoryOf(EElementType type) =>
            type == EElementType.eStructColumn ? BuiltInCategory.OST_StructuralColumns : BuiltInCategory.OST_StructuralFraming;

        private static EElementType ElementTypeOf(Element symbol) =>
            symbol.Category?.Id.Value == (long)BuiltInCategory.OST_StructuralColumns ? EElementType.eStructColumn : EElementType.eStructBeam;
        #endregion

        /// <summary>Materials are material families; a section type is a database one when stored so or named as a database section, else parametric.</summary>
        public ECategoryType GetCertifiedCategoryOfElement(Element element)
        {
            if (element is Material)
                return ECategoryType.MATERIAL_BASED;
            FamilySymbol symbol = (element as FamilyInstance)?.Symbol ?? element as FamilySymbol;
            if (symbol == null)
                return ECategoryType.MATERIAL_BASED;
            ReadData(symbol, out ECategoryType? stored);
            if (stored.HasValue)
                return stored.Value;
            return string.IsNullOrEmpty(_converter.GetNameForAlias(symbol.Name, ECategoryType.eDB_System)) ? ECategoryType.eParametric : ECategoryType.eDB_System;
        }

        /// <summary>The family a section type (or instance) or a material stands for; null when it is not one of that category.</summary>
        public REXFamilyType GetFamily(Element element, ECategoryType category)
        {
            if (category == ECategoryType.Section)
            {
                category = GetCertifiedCategoryOfElement(element);
                if (category == ECategoryType.MATERIAL_BASED)
                    return null;
            }
            if (element is Material material)
                return category == ECategoryType.MATERIAL_BASED ? MaterialFamily(material) : null;
            FamilySymbol symbol = (element as FamilyInstance)?.Symbol ?? element as FamilySymbol;
            if (symbol == null)
                return null;
            Dictionary<string, string> data = ReadData(symbol, out ECategoryType? stored);
            EMaterial materialType = MaterialOf(symbol.Family?.StructuralMaterialType ?? StructuralMaterialType.Undefined);
            if (category == ECategoryType.eDB_System)
            {
                REXFamilyType_DBSection family;
                if (stored == ECategoryType.eDB_System)
                {
                    family = new REXFamilyType_DBSection { Certified = true };
                    family.Parameters.DBName = data["DBName"];
                    family.Parameters.Description.NAME = data["NAME"];
                    family.Parameters.Description.NAME_REVIT = data["NAME_REVIT"];
                    ReadProperties(family.Parameters.Description, data, "");
                }
                else
                    family = _converter.GetFamilyDBSection(ElementTypeOf(symbol), materialType, symbol.Name);
                if (family == null)
                    return null;
                family.TypeName = symbol.Name;
                family.Material = materialType;
                family.ElementType = ElementTypeOf(symbol);
                return family;
            }
            if (category == ECategoryType.eParametric)
            {
                var family = new REXFamilyType_ParamSection { TypeName = symbol.Name, Material = materialType, ElementType = ElementTypeOf(symbol) };
                if (stored == ECategoryType.eParametric)
                {
                    family.Certified = true;
                    family.Parameters.SectionType = (ESectionType)Enum.Parse(typeof(ESectionType), data["SectionType"]);
                    family.Parameters.Tapered = data.TryGetValue("Tapered", out string tapered) && tapered == "True";
                    ReadProperties(family.Parameters.Dimensions, data, "Start.");
                    ReadProperties(family.Parameters.DimensionsEnd, data, "End.");
                }
                else
                {
                    family.Parameters.SectionType = SectionOf(symbol, out Dictionary<string, double> dims);
                    foreach (var d in dims)
                        typeof(REXSectionParamDimensions).GetProperty(d.Key).SetValue(family.Parameters.Dimensions, d.Value * Foot);
                }
                family.Parameters.CalculataMainAxisAndCharacteristics();
                family.Description = new REXSectionParamDescription { Angle = Num(data, "Angle") };
                return family;
            }
            return null;
        }

        private REXFamilyType_Material MaterialFamily(Material material)
        {
            Dictionary<string, string> data = ReadData(material, out ECategoryType? stored);
            var family = new REXFamilyType_Material { TypeName = material.Name, Certified = stored.HasValue };
            family.Parameters.NAME = data.TryGetValue("NAME", out string name) ? name : material.Name;
            family.Parameters.DBName = data.TryGetValue("DBName", out string db) ? db : "";
            family.Parameters.Description.THERM = (int)Num(data, "THERM");
            ReadProperties(family.Parameters.Characteristics, data, "");
            var asset = _document.GetElement(material.StructuralAssetId) as PropertySetElement;
            family.Material = data.TryGetValue("Material", out string m) ? (EMaterial)Enum.Parse(typeof(EMaterial), m) : EMaterial.eNone;
            if (asset != null)
            {
                StructuralAsset a = asset.GetStructuralAsset();
                if (family.Material == EMaterial.eNone)
                    family.Material = MaterialOf(a.StructuralAssetClass);
                // the host's own values win over the stored ones
                REXMaterialCharacteristics c = family.Parameters.Characteristics;
                c.E = a.YoungModulus / StressToHost;
                c.NU = a.PoissonRatio;
                c.KIRCHOFF = a.ShearModulus / StressToHost;
                c.RO = a.Density / DensityToHost;
                c.LX = a.ThermalExpansionCoefficient;
                c.RE = a.MinimumYieldStress / StressToHost;
                c.RT = a.MinimumTensileStrength / StressToHost;
                c.CS = a.ConcreteCompression / StressToHost;
                c.DAMPCOEF = a.DampingRatio;
            }
            return family;
        }

        public Element GetElement(REXFamilyType family) => GetElement(family, family.CategoryType);

        /// <summary>The type or material of the family: the one of its name, else a new one (a section type copies one of its category).</summary>
        public Element GetElement(REXFamilyType family, ECategoryType category)
        {
            if (family is REXFamilyType_Material materialFamily)
                return MaterialElement(materialFamily);
            BuiltInCategory bic = CategoryOf(family.ElementType);
            StructuralMaterialType materialType = MaterialOf(family.Material);
            List<FamilySymbol> symbols = new FilteredElementCollector(_document).OfClass(typeof(FamilySymbol)).Cast<FamilySymbol>()
                .Where(s => s.Category?.Id.Value == (long)bic).ToList();
            FamilySymbol existing = symbols.FirstOrDefault(s => s.Name == family.TypeName && s.Family.StructuralMaterialType == materialType)
                ?? symbols.FirstOrDefault(s => s.Name == family.TypeName);
            if (existing != null)
                return existing;
            FamilySymbol pattern = symbols.FirstOrDefault(s => s.Family.StructuralMaterialType == materialType) ?? symbols.FirstOrDefault();
            if (pattern == null)
                return null;
            var symbol = (FamilySymbol)pattern.Duplicate(family.TypeName);
            var data = new Dictionary<string, string>();
            if (family is REXFamilyType_DBSection db)
            {
                data["DBName"] = db.Parameters.DBName;
                data["NAME"] = db.Parameters.Description.NAME;
                data["NAME_REVIT"] = db.Parameters.Description.NAME_REVIT;
                CopyProperties(db.Parameters.Description, data, "");
                WriteData(symbol, ECategoryType.eDB_System, data);
            }
            else if (family is REXFamilyType_ParamSection ps)
            {
                data["SectionType"] = ps.Parameters.SectionType.ToString();
                data["Tapered"] = ps.Parameters.Tapered.ToString();
                data["Angle"] = Num((ps.Description as REXSectionParamDescription)?.Angle ?? 0.0);
                CopyProperties(ps.Parameters.Dimensions, data, "Start.");
                CopyProperties(ps.Parameters.DimensionsEnd, data, "End.");
                WriteData(symbol, ECategoryType.eParametric, data);
                foreach (string n in DimensionNames)
                    symbol.LookupParameter(n)?.Set((double)typeof(REXSectionParamDimensions).GetProperty(n).GetValue(ps.Parameters.Dimensions) / Foot);
            }
            return symbol;
        }

        /// <summary>The dimensions (feet) the section type has, and its shape: the one "Section Shape" names, else the one its dimensions give.</summary>
        internal static ESectionType SectionOf(FamilySymbol symbol, out Dictionary<string, double> dims)
        {
            dims = DimensionNames.Where(n => symbol.LookupParameter(n) != null).ToDictionary(n => n, n => symbol.LookupParameter(n).AsDouble());
            string shape = symbol.LookupParameter("Section Shape")?.AsString();
            return !string.IsNullOrEmpty(shape) && Enum.TryParse(shape, out ESectionType s) ? s
                : dims.ContainsKey("d") ? (dims.ContainsKey("t") ? ESectionType.eCHS : ESectionType.eCircular)
                : dims.ContainsKey("h") && dims.ContainsKey("b") ? (dims.ContainsKey("tw") && dims.ContainsKey("tf") ? ESectionType.eIShape : ESectionType.eRectangular)
                : ESectionType.eUNKNOWN;
        }

        private Element MaterialElement(REXFamilyType_Material family)
        {
            var material = new FilteredElementCollector(_document).OfClass(typeof(Material)).Cast<Material>().FirstOrDefault(m => m.Name == family.TypeName)
                ?? (Material)_document.GetElement(Material.Create(_document, family.TypeName));
            var data = new Dictionary<string, string>
            {
                ["NAME"] = family.Parameters.NAME ?? "",
                ["DBName"] = family.Parameters.DBName ?? "",
                ["THERM"] = family.Parameters.Description.THERM.ToString(CultureInfo.InvariantCulture),
                ["Material"] = family.Material.ToString()
            };
            CopyProperties(family.Parameters.Characteristics, data, "");
            WriteData(material, ECategoryType.MATERIAL_BASED, data);
            Element asset = _document.GetElement(material.StructuralAssetId);
            if (asset != null)
                ApplyCharacteristic2PropertySet(family.Parameters.Characteristics, asset, family.Material);
            return material;
        }

        /// <summary>The description brought up to date: a material record keeps its values, nothing is derived from it.</summary>
        public object Recalculate(object description, bool fromDatabase, ECategoryType category, bool keepUserValues) => description;

        /// <summary>Writes a material's characteristics into a structural asset (host units).</summary>
        public void ApplyCharacteristic2PropertySet(object characteristics, Element propertySet, EMaterial material)
        {
            var c = characteristics as REXMaterialCharacteristics;
            var asset = propertySet as PropertySetElement;
            if (c == null || asset == null)
                return;
            StructuralAsset a = asset.GetStructuralAsset();
            a.StructuralAssetClass = AssetClassOf(material);
            a.YoungModulus = c.E * StressToHost;
            a.PoissonRatio = c.NU;
            a.ShearModulus = c.KIRCHOFF * StressToHost;
            a.Density = c.RO * DensityToHost;
            a.ThermalExpansionCoefficient = c.LX;
            a.MinimumYieldStress = c.RE * StressToHost;
            a.MinimumTensileStrength = c.RT * StressToHost;
            a.ConcreteCompression = c.CS * StressToHost;
            a.DampingRatio = c.DAMPCOEF;
            asset.SetStructuralAsset(a);
        }
    }
}
