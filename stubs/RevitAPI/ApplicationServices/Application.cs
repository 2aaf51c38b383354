// Stand-in for the CAD host's Application: opens model files into documents, creates new ones; shared-parameter file objects (none is ever open).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Autodesk.Revit.DB;

namespace Autodesk.Revit.ApplicationServices
{
    /// <summary>The language of the host's user interface.</summary>
    public enum LanguageType
    {
        English_USA,
        German,
        Spanish,
        French,
        Italian,
        Dutch,
        Chinese_Simplified,
        Chinese_Traditional,
        Japanese,
        Korean,
        Russian,
        Czech,
        Polish,
        Hungarian,
        Brazilian_Portuguese,
    }

    public class Application
    {
        public Application()
        {
            Create = new Creation.Application();
        }

        public Creation.Application Create { get; }

        /// <summary>
        /// A fixed "2027" in this stub; the host reports the version that is actually running.
        /// </summary>
        public string VersionNumber => "2027";

        public string VersionName => "CAD host stand-in 2027";

        public string VersionBuild => "2027.0.0.0";

        /// <summary>The named folders families are loaded from: the stand-in host has none.</summary>
        public IDictionary<string, string> GetLibraryPaths() => new Dictionary<string, string>();

        /// <summary>
        /// Settable in this stub; the host's Language is read-only and reflects the interface
        /// language it runs in.
        /// </summary>
        public LanguageType Language { get; set; } = LanguageType.English_USA;

        public string SharedParametersFilename { get; set; } = "";

        /// <summary>The shared-parameter file named by SharedParametersFilename (format: DefinitionFile); null when there is none.</summary>
        public DefinitionFile OpenSharedParameterFile()
        {
            if (string.IsNullOrEmpty(SharedParametersFilename) || !System.IO.File.Exists(SharedParametersFilename))
                return null;
            return new DefinitionFile(SharedParametersFilename);
        }

        /// <summary>Fills a new document from a model file (format: ModelFile.cs).</summary>
        public Document OpenDocumentFile(string fileName)
        {
            Document document = ModelFile.Load(this, System.Xml.Linq.XDocument.Load(fileName));
            document.SetPathName(fileName);
            return document;
        }

        /// <summary>A new document: the content of the template model file, or only the project information when there is none.</summary>
        public Document NewProjectDocument(string templateFileName)
        {
            if (string.IsNullOrEmpty(templateFileName))
                return ModelFile.Load(this, new System.Xml.Linq.XDocument(new System.Xml.Linq.XElement(ModelFile.RootName)));
            return ModelFile.Load(this, System.Xml.Linq.XDocument.Load(templateFileName));
        }
    }
}

namespace Autodesk.Revit.DB
{
    /// <summary>
    /// A shared-parameter file: groups of parameter definitions (name, GUID, data type) that models bind to categories.
    /// The stand-in's file is plain XML:
    ///   &lt;SharedParameters&gt;&lt;Group name="RM Link"&gt;&lt;Param name="RM User Number" guid="..." type="spec:int"/&gt;...&lt;/Group&gt;...&lt;/SharedParameters&gt;
    /// type is a data type id of SpecTypeId ("spec:int", "spec:number", "spec:text", "spec:length", "spec:angle", "spec:reference.material", ...).
    /// Definitions created through the API are written back to the file.
    /// </summary>
    public class DefinitionFile
    {
        internal DefinitionFile(string path)
        {
            Filename = path;
            Groups = new DefinitionGroups(this);
            XElement root = XDocument.Load(path).Root;
            if (root == null || root.Name.LocalName != "SharedParameters")
                throw new Exceptions.InvalidOperationException("Not a shared parameter file: " + path);
            foreach (XElement g in root.Elements("Group"))
            {
                DefinitionGroup group = Groups.Add((string)g.Attribute("name"));
                foreach (XElement d in g.Elements("Param"))
                    group.Definitions.Add(new ExternalDefinition((string)d.Attribute("name"), new ForgeTypeId((string)d.Attribute("type") ?? "spec:text"),
                        Guid.Parse((string)d.Attribute("guid")), group));
            }
        }

        public string Filename { get; }

        public DefinitionGroups Groups { get; }

        internal void Save() =>
            new XDocument(new XElement("SharedParameters", Groups.Select(g => new XElement("Group", new XAttribute("name", g.Name),
                g.Definitions.Cast<ExternalDefinition>().Select(d => new XElement("Param", new XAttribute("name", d.Name),
                    new XAttribute("guid", d.GUID.ToString()), new XAttribute("type", d.GetDataType().TypeId))))))).Save(Filename);
    }

    public class DefinitionGroups : IEnumerable<DefinitionGroup>
    {
        private readonly DefinitionFile _file;
        private readonly List<DefinitionGroup> _groups = new List<DefinitionGroup>();

        internal DefinitionGroups(DefinitionFile file)
        {
            _file = file;
        }

        public DefinitionGroup get_Item(string name) => _groups.FirstOrDefault(g => g.Name == name);

        public DefinitionGroup Create(string name)
        {
            if (get_Item(name) != null)
                throw new Exceptions.ArgumentException("The group " + name + " already exists.");
            DefinitionGroup g = Add(name);
            _file.Save();
            return g;
        }

        internal DefinitionGroup Add(string name)
        {
            var g = new DefinitionGroup(_file, name);
            _groups.Add(g);
            return g;
        }

        public IEnumerator<DefinitionGroup> GetEnumerator() => _groups.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class DefinitionGroup
    {
        internal DefinitionGroup(DefinitionFile file, string name)
        {
            Name = name;
            Definitions = new Definitions(file, this);
        }

        public string Name { get; }

        public Definitions Definitions { get; }
    }

    public class Definitions : IEnumerable<Definition>
    {
        private readonly DefinitionFile _file;
        private readonly DefinitionGroup _group;
        private readonly List<Definition> _items = new List<Definition>();

        internal Definitions(DefinitionFile file, DefinitionGroup group)
        {
            _file = file;
            _group = group;
        }

        public Definition get_Item(string name) => _items.FirstOrDefault(d => d.Name == name);

        public Definition Create(ExternalDefinitionCreationOptions options)
        {
            if (get_Item(options.Name) != null)
                throw new Exceptions.ArgumentException("The parameter " + options.Name + " already exists in the group.");
            // A fresh random GUID every time; the host's creation options can also carry a chosen
            // GUID, which this stub's options lack.
            var d = new ExternalDefinition(options.Name, options.Type, Guid.NewGuid(), _group);
            _items.Add(d);
            _file.Save();
            return d;
        }

        internal void Add(Definition definition) => _items.Add(definition);

        public IEnumerator<Definition> GetEnumerator() => _items.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>A set of parameter definitions.</summary>
    public class DefinitionSet : List<Definition>
    {
    }

    public class ExternalDefinitionCreationOptions
    {
        public ExternalDefinitionCreationOptions(string name, ForgeTypeId dataType)
        {
            Name = name;
            Type = dataType;
        }

        public string Name { get; }
        public ForgeTypeId Type { get; }
    }

    public class Binding
    {
    }

    public class InstanceBinding : Binding
    {
        internal InstanceBinding(CategorySet categories)
        {
            Categories = categories;
        }

        public CategorySet Categories { get; }
    }

    /// <summary>
    /// The shared parameters a document binds to categories: every element of a bound category carries the parameter.
    /// Definitions are told apart by their GUID.
    /// </summary>
    public class BindingMap : IEnumerable<Binding>
    {
        private readonly Document _document;
        private readonly List<Entry> _items = new List<Entry>();

        internal sealed class Entry
        {
            public ExternalDefinition Definition;
            public InstanceBinding Binding;
            public BuiltInParameterGroup Group;
        }

        internal BindingMap(Document document)
        {
            _document = document;
        }

        private Entry Find(Definition key) => key is ExternalDefinition e ? _items.FirstOrDefault(i => i.Definition.GUID == e.GUID) : null;

        public Binding this[Definition key] => Find(key)?.Binding;

        public bool Contains(Definition key) => Find(key) != null;

        public bool Insert(Definition key, Binding item) => Insert(key, item, BuiltInParameterGroup.PG_DATA);

        public bool Insert(Definition key, Binding item, BuiltInParameterGroup parameterGroup)
        {
            if (!(key is ExternalDefinition definition))
                throw new Exceptions.ArgumentException("Only shared parameter definitions can be bound.");
            // Only instance bindings are accepted here; the host's map also takes type bindings.
            if (!(item is InstanceBinding binding))
                throw new Exceptions.ArgumentException("The binding is not an instance binding.");
            _document.CheckModifiable();
            if (Find(key) != null)
                return false;
            _items.Add(new Entry { Definition = definition, Binding = new InstanceBinding(binding.Categories.Copy()), Group = parameterGroup });
            return true;
        }

        /// <summary>The definitions bound to a category.</summary>
        internal IEnumerable<Entry> For(Category category) =>
            category == null ? Enumerable.Empty<Entry>() : _items.Where(i => i.Binding.Categories.Items.Any(c => c.Id == category.Id));

        internal IEnumerable<Entry> Entries => _items;

        internal void Restore(IEnumerable<Entry> entries)
        {
            _items.Clear();
            _items.AddRange(entries);
        }

        internal XElement ToXml(Entry e) => new XElement("Binding", new XAttribute("name", e.Definition.Name), new XAttribute("guid", e.Definition.GUID.ToString()),
            new XAttribute("type", e.Definition.GetDataType().TypeId), new XAttribute("group", e.Group.ToString()),
            new XAttribute("categories", string.Join(" ", e.Binding.Categories.Items.Select(c => c.BuiltInCategory.ToString()))));

        internal void AddFromXml(XElement x)
        {
            var set = new CategorySet();
            foreach (string bic in ((string)x.Attribute("categories") ?? "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
                set.Insert(_document.Settings.Categories[(BuiltInCategory)Enum.Parse(typeof(BuiltInCategory), bic)]);
            _items.Add(new Entry
            {
                Definition = new ExternalDefinition((string)x.Attribute("name"), new ForgeTypeId((string)x.Attribute("type")), Guid.Parse((string)x.Attribute("guid")), null),
                Binding = new InstanceBinding(set),
                Group = (BuiltInParameterGroup)Enum.Parse(typeof(BuiltInParameterGroup), (string)x.Attribute("group") ?? "PG_DATA")
            });
        }

        public IEnumerator<Binding> GetEnumerator() => _items.Select(i => (Binding)i.Binding).ToList().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
