// Stand-in for the CAD host's Element: id, name, category, parameters, pin state, extensible-storage entities, model-file state.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Autodesk.Revit.DB.ExtensibleStorage;

namespace Autodesk.Revit.DB
{
    public class Element
    {
        private readonly Dictionary<BuiltInParameter, Parameter> _builtIn = new Dictionary<BuiltInParameter, Parameter>();
        private readonly List<Parameter> _named = new List<Parameter>();
        private readonly Dictionary<Guid, Entity> _entities = new Dictionary<Guid, Entity>();
        private string _name = "";
        private bool _pinned;

        internal Element()
        {
        }

        public Document Document { get; internal set; }

        public ElementId Id { get; internal set; } = ElementId.InvalidElementId;

        public bool IsValidObject { get; internal set; } = true;

        /// <summary>Category the element belongs to by its class; types and instances of families take their family's.</summary>
        internal virtual BuiltInCategory DefaultCategory => BuiltInCategory.INVALID;

        public virtual Category Category => Document?.Settings.Categories.Find(DefaultCategory);

        public virtual string Name
        {
            get => _name;
            set
            {
                CheckModifiable();
                _name = value ?? "";
            }
        }

        internal void SetNameRaw(string name) => _name = name ?? "";

        /// <summary>Renames the element; the name must be free among the document's elements of type T.</summary>
        internal void SetUniqueName<T>(string name, string kind) where T : Element
        {
            if (Document.Elements.OfType<T>().Any(e => e != this && e.Name == name))
                throw new Exceptions.ArgumentException("The " + kind + " name " + name + " is already in use.");
            CheckModifiable();
            _name = name ?? "";
        }

        /// <summary>The first name "prefix n" no element of type T bears, counting on from their number.</summary>
        internal static string NextFreeName<T>(Document document, string prefix) where T : Element
        {
            int n = document.Elements.OfType<T>().Count();
            while (document.Elements.OfType<T>().Any(e => e.Name == prefix + n))
                n++;
            return prefix + n;
        }

        public bool Pinned
        {
            get => _pinned;
            set
            {
                CheckModifiable();
                _pinned = value;
            }
        }

        public ParameterSet Parameters
        {
            get
            {
                AddBoundParameters();
                return new ParameterSet(_builtIn.Values.Concat(_named));
            }
        }

        public Parameter get_Parameter(BuiltInParameter parameterId)
        {
            if (!_builtIn.TryGetValue(parameterId, out Parameter p))
                p = BuiltInAlias(parameterId);
            return p;
        }

        /// <summary>The shared parameter of the given GUID.</summary>
        public Parameter get_Parameter(Guid guid)
        {
            AddBoundParameters();
            return guid == Guid.Empty ? null : _named.FirstOrDefault(p => (p.Definition as ExternalDefinition)?.GUID == guid);
        }

        // the indexed-property forms the VB parts call
        public Parameter Parameter(BuiltInParameter parameterId) => get_Parameter(parameterId);

        public Parameter Parameter(Guid guid) => get_Parameter(guid);

        public Parameter LookupParameter(string name) => Parameters.FirstOrDefault(p => p.Definition.Name == name);

        /// <summary>A built-in parameter an element class keeps under another parameter (see PropertySetElement).</summary>
        internal virtual Parameter BuiltInAlias(BuiltInParameter parameterId) => null;

        /// <summary>Gives the element the shared parameters its document binds to its category.</summary>
        private void AddBoundParameters()
        {
            if (Document == null)
                return;
            foreach (BindingMap.Entry b in Document.ParameterBindings.For(Category))
                if (!_named.Any(p => (p.Definition as ExternalDefinition)?.GUID == b.Definition.GUID))
                    _named.Add(new Parameter(this, b.Definition, Definition.StorageOf(b.Definition.GetDataType()), null, false));
        }

        public virtual ElementId GetTypeId() => ElementId.InvalidElementId;

        public virtual Location Location => null;

        /// <summary>The level the element is placed on (invalid when it has none).</summary>
        public virtual ElementId LevelId => ElementId.InvalidElementId;

        internal ElementId DesignOptionId { get; set; } = ElementId.InvalidElementId;

        public DesignOption DesignOption => Document?.GetElement(DesignOptionId) as DesignOption;

        /// <summary>
        /// The base element's geometry is always empty in this stub, unlike Revit, which returns
        /// the geometry modelled for the element.
        /// </summary>
        public virtual GeometryElement get_Geometry(Options options) => new GeometryElement();

        public GeometryElement Geometry(Options options) => get_Geometry(options);

        public virtual BoundingBoxXYZ get_BoundingBox(View view) => get_Geometry(new Options()).GetBoundingBox();

        #region extensible storage
        /// <summary>
        /// A null schema gives an empty entity in this stub, unlike Revit, which throws an
        /// ArgumentNullException.
        /// </summary>
        public Entity GetEntity(Schema schema)
        {
            if (schema != null && _entities.TryGetValue(schema.GUID, out Entity e))
                return new Entity(e);
            return new Entity();
        }

        public void SetEntity(Entity entity)
        {
            if (entity == null || !entity.IsValid())
                throw new Exceptions.ArgumentException("The entity is not valid.");
            CheckModifiable();
            _entities[entity.SchemaGUID] = new Entity(entity);
        }

        public bool DeleteEntity(Schema schema)
        {
            // A null schema has no check of its own here and fails only when its GUID is read,
            // unlike Revit, which throws an ArgumentNullException for it.
            CheckModifiable();
            return _entities.Remove(schema.GUID);
        }

        #endregion

        #region parameters of the stand-in's classes
        internal Parameter AddParameter(BuiltInParameter bip, StorageType type, object initial, bool readOnly = false, ForgeTypeId dataType = null)
        {
            var p = new Parameter(this, new InternalDefinition(ParameterNames.Get(bip), dataType ?? DefaultDataType(type), bip), type, initial, readOnly);
            _builtIn[bip] = p;
            return p;
        }

        internal Parameter AddNamedParameter(string name, StorageType type, object initial, ForgeTypeId dataType = null)
        {
            Parameter p = LookupParameter(name);
            if (p != null)
                return p;
            p = new Parameter(this, new ExternalDefinition(name, dataType ?? DefaultDataType(type)), type, initial, false);
            _named.Add(p);
            return p;
        }

        private static ForgeTypeId DefaultDataType(StorageType type)
        {
            switch (type)
            {
                case StorageType.Double: return SpecTypeId.Number;
                case StorageType.Integer: return SpecTypeId.Int.Integer;
                case StorageType.String: return SpecTypeId.String.Text;
                default: return SpecTypeId.Reference.Element;
            }
        }

        internal double GetDouble(BuiltInParameter bip) => get_Parameter(bip)?.AsDouble() ?? 0.0;
        internal int GetInt(BuiltInParameter bip) => get_Parameter(bip)?.AsInteger() ?? 0;
        internal ElementId GetId(BuiltInParameter bip) => get_Parameter(bip)?.AsElementId() ?? ElementId.InvalidElementId;
        internal void SetRaw(BuiltInParameter bip, object value) => get_Parameter(bip).SetRaw(value);

        /// <summary>Called after a parameter was set through the API; false undoes the change.</summary>
        internal virtual bool OnParameterChanged(Parameter parameter) => true;

        /// <summary>Sets a preset parameter to the preset its component parameters match (presets.Length when none: user defined).</summary>
        internal void MatchPreset(BuiltInParameter preset, BuiltInParameter[] components, int[][] presets)
        {
            int[] values = components.Select(GetInt).ToArray();
            int match = Array.FindIndex(presets, p => p.SequenceEqual(values));
            SetRaw(preset, match < 0 ? presets.Length : match);
        }

        /// <summary>After a change of a preset parameter or of one of its components, brings the other side in step; false for a preset out of range.</summary>
        internal bool FollowPreset(BuiltInParameter changed, BuiltInParameter preset, BuiltInParameter[] components, int[][] presets)
        {
            if (changed == preset)
            {
                int value = GetInt(preset);
                if (value < 0 || value > presets.Length)
                    return false;
                if (value < presets.Length)
                    for (int i = 0; i < components.Length; i++)
                        SetRaw(components[i], presets[value][i]);
            }
            else if (components.Contains(changed))
                MatchPreset(preset, components, presets);
            return true;
        }
        #endregion

        #region document bookkeeping
        /// <summary>Throws unless the element may be changed now (valid, and a transaction open on its document).</summary>
        internal void CheckModifiable()
        {
            if (!IsValidObject)
                throw new Exceptions.InvalidObjectException();
            Document?.CheckModifiable();
        }

        /// <summary>True when the element must go when an element of the given ids is deleted.</summary>
        internal virtual bool DependsOn(ISet<long> deletedIds) => false;

        /// <summary>Writes the element's whole state to the model file.</summary>
        internal XElement ToXml()
        {
            var x = new XElement("Element",
                new XAttribute("class", GetType().Name),
                new XAttribute("id", Id.Value),
                new XAttribute("name", _name));
            if (_pinned)
                x.Add(new XAttribute("pinned", "true"));
            if (DesignOptionId != ElementId.InvalidElementId)
                x.Add(new XAttribute("designOption", DesignOptionId.Value));
            WriteXml(x);
            foreach (Parameter p in _builtIn.Values)
                x.Add(new XElement("P", new XAttribute("n", p.BuiltIn.ToString()), p.HasValue ? new XAttribute("v", p.ValueToText()) : null));
            foreach (Parameter p in _named)
                x.Add(new XElement("P", new XAttribute("name", p.Definition.Name), new XAttribute("type", p.StorageType.ToString()),
                    p.Definition is ExternalDefinition e && e.GUID != Guid.Empty ? new object[] { new XAttribute("guid", e.GUID), new XAttribute("dataType", e.GetDataType().TypeId) } : null,
                    p.HasValue ? new XAttribute("v", p.ValueToText()) : null));
            foreach (Entity e in _entities.Values)
                x.Add(e.ToXml());
            return x;
        }

        /// <summary>Restores the element's whole state from the model file (also used by a rollback).</summary>
        internal void FromXml(XElement x)
        {
            _name = (string)x.Attribute("name") ?? "";
            _pinned = (bool?)x.Attribute("pinned") ?? false;
            DesignOptionId = new ElementId((long?)x.Attribute("designOption") ?? -1L);
            _entities.Clear();
            _named.RemoveAll(n => (n.Definition as ExternalDefinition)?.GUID != Guid.Empty);
            ReadXmlFirst(x);
            foreach (XElement p in x.Elements("P"))
            {
                string bipName = (string)p.Attribute("n");
                if (bipName != null)
                {
                    if (Enum.TryParse(bipName, out BuiltInParameter bip) && _builtIn.TryGetValue(bip, out Parameter param))
                        param.ValueFromText((string)p.Attribute("v"));
                }
                else if (p.Attribute("guid") != null)
                {
                    var guid = Guid.Parse((string)p.Attribute("guid"));
                    Parameter shared = _named.FirstOrDefault(n => (n.Definition as ExternalDefinition)?.GUID == guid);
                    if (shared == null)
                    {
                        var definition = new ExternalDefinition((string)p.Attribute("name"), new ForgeTypeId((string)p.Attribute("dataType")), guid, null);
                        _named.Add(shared = new Parameter(this, definition, Definition.StorageOf(definition.GetDataType()), null, false));
                    }
                    shared.ValueFromText((string)p.Attribute("v"));
                }
                else
                {
                    var type = (StorageType)Enum.Parse(typeof(StorageType), (string)p.Attribute("type") ?? "Double");
                    AddNamedParameter((string)p.Attribute("name"), type, null).ValueFromText((string)p.Attribute("v"));
                }
            }
            foreach (XElement e in x.Elements("Entity"))
            {
                Entity entity = Entity.FromXml(e);
                _entities[entity.SchemaGUID] = entity;
            }
            ReadXml(x);
        }

        internal virtual void WriteXml(XElement x)
        {
        }

        /// <summary>State read before the parameters (state that decides which parameters the element has).</summary>
        internal virtual void ReadXmlFirst(XElement x)
        {
        }

        internal virtual void ReadXml(XElement x)
        {
        }

        internal static ElementId IdAttr(XElement x, string name) => new ElementId((long?)x.Attribute(name) ?? -1L);

        internal static double DblAttr(XElement x, string name, double defaultValue = 0.0)
        {
            string s = (string)x.Attribute(name);
            return s == null ? defaultValue : double.Parse(s, CultureInfo.InvariantCulture);
        }

        internal static string Num(double value) => value.ToString("R", CultureInfo.InvariantCulture);
        #endregion

        public override string ToString() => GetType().Name + " " + Id + " '" + Name + "'";
    }

    /// <summary>Display names of the built-in parameters (what Definition.Name shows).</summary>
    internal static class ParameterNames
    {
        public static string Get(BuiltInParameter bip)
        {
            switch (bip)
            {
                case BuiltInParameter.STRUCTURAL_MATERIAL_PARAM: return "Structural Material";
                case BuiltInParameter.LEVEL_IS_STRUCTURAL: return "Structural";
                case BuiltInParameter.LEVEL_IS_BUILDING_STORY: return "Building Story";
                case BuiltInParameter.HUB_ANALYTICAL_NODE: return "Analytical Node";
                case BuiltInParameter.LOAD_CASE_ID: return "Load Case";
                case BuiltInParameter.LOAD_CASE_NAME: return "Name";
                case BuiltInParameter.LOAD_CASE_NATURE: return "Nature";
                case BuiltInParameter.ALL_MODEL_MARK: return "Mark";
                case BuiltInParameter.FAMILY_BASE_LEVEL_PARAM: return "Base Level";
                case BuiltInParameter.FAMILY_TOP_LEVEL_PARAM: return "Top Level";
                case BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM: return "Base Offset";
                case BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM: return "Top Offset";
                case BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM: return "Reference Level";
                case BuiltInParameter.INSTANCE_STRUCT_USAGE_PARAM: return "Structural Usage";
                case BuiltInParameter.STRUCTURAL_BEND_DIR_ANGLE: return "Cross-Section Rotation";
                case BuiltInParameter.BEAM_START_LEVEL_OFFSET: return "Start Level Offset";
                case BuiltInParameter.BEAM_END_LEVEL_OFFSET: return "End Level Offset";
                case BuiltInParameter.COLUMN_ANALYTICAL_TOP_PROJECTION: return "Top Vertical Projection";
                case BuiltInParameter.COLUMN_ANALYTICAL_BOTTOM_PROJECTION: return "Bottom Vertical Projection";
                case BuiltInParameter.WALL_ANALYTICAL_VERTICAL_PROJECTION: return "Vertical Projection";
                case BuiltInParameter.WALL_KEY_REF_PARAM: return "Location Line";
                case BuiltInParameter.FLOOR_HEIGHTABOVELEVEL_PARAM: return "Height Offset From Level";
                case BuiltInParameter.ANALYTICAL_BEAM_START_RELEASE_TYPE: return "Start Release";
                case BuiltInParameter.ANALYTICAL_BEAM_END_RELEASE_TYPE: return "End Release";
                case BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_TYPE: return "Bottom Release";
                case BuiltInParameter.STRUCTURAL_TOP_RELEASE_TYPE: return "Top Release";
                default:
                    // member release components: "Start Fx" ... "Bottom Mz"
                    int r = (int)bip;
                    string[] ends = { "Start", "End" }, columnEnds = { "Top", "Bottom" }, comps = { "Fx", "Fy", "Fz", "Mx", "My", "Mz" };
                    if (r <= (int)BuiltInParameter.ANALYTICAL_BEAM_START_RELEASE_FORCE_X && r >= (int)BuiltInParameter.ANALYTICAL_BEAM_END_RELEASE_MOMENT_Z)
                        return ends[((int)BuiltInParameter.ANALYTICAL_BEAM_START_RELEASE_FORCE_X - r) / 6] + " " + comps[((int)BuiltInParameter.ANALYTICAL_BEAM_START_RELEASE_FORCE_X - r) % 6];
                    if (r <= (int)BuiltInParameter.STRUCTURAL_TOP_RELEASE_FX && r >= (int)BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_MZ)
                        return columnEnds[((int)BuiltInParameter.STRUCTURAL_TOP_RELEASE_FX - r) / 6] + " " + comps[((int)BuiltInParameter.STRUCTURAL_TOP_RELEASE_FX - r) % 6];
                    string name = bip.ToString().ToLowerInvariant().Replace('_', ' ');
                    return CultureInfo.InvariantCulture.TextInfo.ToTitleCase(name);
            }
        }
    }

    public class Category
    {
        private readonly Document _document;

        internal Category(Document document, BuiltInCategory builtIn, string name)
        {
            _document = document;
            BuiltInCategory = builtIn;
            Name = name;
            Id = new ElementId((long)builtIn);
        }

        internal BuiltInCategory BuiltInCategory { get; }

        public ElementId Id { get; }

        public string Name { get; }

        internal ElementId MaterialId { get; set; } = ElementId.InvalidElementId;

        public Material Material
        {
            get => _document.GetElement(MaterialId) as Material;
            set
            {
                _document.CheckModifiable();
                MaterialId = value?.Id ?? ElementId.InvalidElementId;
            }
        }
    }

    public class Categories : IEnumerable<Category>
    {
        private readonly Document _document;
        private readonly Dictionary<BuiltInCategory, Category> _items = new Dictionary<BuiltInCategory, Category>();

        internal Categories(Document document)
        {
            _document = document;
        }

        public Category this[BuiltInCategory category] => Find(category) ?? throw new Exceptions.ArgumentException("No category " + category);

        internal Category Find(BuiltInCategory category)
        {
            if (category == BuiltInCategory.INVALID || !Enum.IsDefined(typeof(BuiltInCategory), category))
                return null;
            if (!_items.TryGetValue(category, out Category c))
            {
                c = new Category(_document, category, CategoryName(category));
                _items.Add(category, c);
            }
            return c;
        }

        private static string CategoryName(BuiltInCategory category)
        {
            switch (category)
            {
                case BuiltInCategory.OST_ProjectInformation: return "Project Information";
                case BuiltInCategory.OST_StructuralFraming: return "Structural Framing";
                case BuiltInCategory.OST_StructuralColumns: return "Structural Columns";
                case BuiltInCategory.OST_StructuralFoundation: return "Structural Foundations";
                case BuiltInCategory.OST_AreaReferenceLabels: return "Area Reference Labels";
                case BuiltInCategory.OST_AnalyticalMember: return "Analytical Members";
                case BuiltInCategory.OST_AnalyticalPanel: return "Analytical Panels";
                case BuiltInCategory.OST_AnalyticalOpening: return "Analytical Openings";
                case BuiltInCategory.OST_LinksAnalytical: return "Analytical Links";
                case BuiltInCategory.OST_AnalyticalNodes: return "Analytical Nodes";
                case BuiltInCategory.OST_BoundaryConditions: return "Boundary Conditions";
                case BuiltInCategory.OST_PointLoads: return "Point Loads";
                case BuiltInCategory.OST_LineLoads: return "Line Loads";
                case BuiltInCategory.OST_AreaLoads: return "Area Loads";
                case BuiltInCategory.OST_LoadCases: return "Structural Load Cases";
                case BuiltInCategory.OST_Loads: return "Structural Loads";
                case BuiltInCategory.OST_CurtainWallMullions: return "Curtain Wall Mullions";
                case BuiltInCategory.OST_CurtainWallPanels: return "Curtain Panels";
                case BuiltInCategory.OST_CurtainGridsWall: return "Curtain Wall Grids";
                case BuiltInCategory.OST_IOSModelGroups: return "Model Groups";
                case BuiltInCategory.OST_ShaftOpening: return "Openings";
                case BuiltInCategory.OST_StructuralFramingSystem: return "Structural Beam Systems";
                case BuiltInCategory.OST_StructuralTruss: return "Structural Trusses";
                case BuiltInCategory.OST_StructConnections: return "Structural Connections";
                case BuiltInCategory.OST_LoadCasesDead: return "Dead Loads";
                case BuiltInCategory.OST_LoadCasesLive: return "Live Loads";
                case BuiltInCategory.OST_LoadCasesRoofLive: return "Roof Live Loads";
                case BuiltInCategory.OST_LoadCasesSeismic: return "Seismic Loads";
                case BuiltInCategory.OST_LoadCasesSnow: return "Snow Loads";
                case BuiltInCategory.OST_LoadCasesTemperature: return "Temperature Loads";
                case BuiltInCategory.OST_LoadCasesWind: return "Wind Loads";
                case BuiltInCategory.OST_LoadCasesAccidental: return "Accidental Loads";
                default: return category.ToString().Substring(4);
            }
        }

        /// <summary>Every category the stand-in knows.</summary>
        public IEnumerator<Category> GetEnumerator() =>
            Enum.GetValues(typeof(BuiltInCategory)).Cast<BuiltInCategory>().Distinct().Select(Find).Where(c => c != null).ToList().GetEnumerator();

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class CategorySet : IEnumerable<Category>
    {
        internal List<Category> Items { get; } = new List<Category>();

        public bool Insert(Category category)
        {
            if (category == null || Contains(category)) return false;
            Items.Add(category);
            return true;
        }

        public bool Contains(Category category) => category != null && Items.Any(c => c.Id == category.Id);

        public void Clear() => Items.Clear();

        internal CategorySet Copy()
        {
            var copy = new CategorySet();
            copy.Items.AddRange(Items);
            return copy;
        }

        public IEnumerator<Category> GetEnumerator() => Items.ToList().GetEnumerator();

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class Settings
    {
        internal Settings(Document document)
        {
            Categories = new Categories(document);
        }

        public Categories Categories { get; }
    }
}
