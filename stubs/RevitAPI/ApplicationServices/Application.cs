// Stand-in for the CAD host's Application: opens model files into documents, creates new ones; shared-parameter file objects (none is ever open).
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace Autodesk.Revit.ApplicationServices
{
    public class Application
    {
        public Application()
        {
            Create = new Creation.Application();
        }

        public Creation.Application Create { get; }

        public string VersionNumber => "2027";

        public string SubVersionNumber => "2027.0";

        public string VersionName => "CAD host stand-in 2027";

        public string SharedParametersFilename { get; set; } = "";

        /// <summary>The stand-in has no shared-parameter files.</summary>
        public DefinitionFile OpenSharedParameterFile() => null;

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
    public class DefinitionFile
    {
        internal DefinitionFile() { }

        public DefinitionGroups Groups { get; } = new DefinitionGroups();
    }

    public class DefinitionGroups
    {
        private readonly List<DefinitionGroup> _groups = new List<DefinitionGroup>();

        internal DefinitionGroups() { }

        public DefinitionGroup get_Item(string name) => _groups.FirstOrDefault(g => g.Name == name);

        public DefinitionGroup Create(string name)
        {
            var g = new DefinitionGroup(name);
            _groups.Add(g);
            return g;
        }
    }

    public class DefinitionGroup
    {
        internal DefinitionGroup(string name)
        {
            Name = name;
        }

        public string Name { get; }

        public Definitions Definitions { get; } = new Definitions();
    }

    public class Definitions
    {
        private readonly List<Definition> _items = new List<Definition>();

        internal Definitions() { }

        public Definition get_Item(string name) => _items.FirstOrDefault(d => d.Name == name);

        public Definition Create(ExternalDefinitionCreationOptions options)
        {
            var d = new ExternalDefinition(options.Name, options.Type);
            _items.Add(d);
            return d;
        }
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

    public class BindingMap
    {
        private readonly Dictionary<Definition, Binding> _items = new Dictionary<Definition, Binding>();

        internal BindingMap() { }

        public Binding this[Definition key] => _items.TryGetValue(key, out Binding b) ? b : null;

        public bool Insert(Definition key, Binding item, BuiltInParameterGroup parameterGroup)
        {
            if (_items.ContainsKey(key))
                return false;
            _items.Add(key, item);
            return true;
        }
    }
}
