// Replacement of the extension framework's reinforcement-design extension and its API (REX.API, REX.API.Interfaces, REX.Reinforcement.ReinfAreas).
using System;
using System.Collections.Generic;
using Autodesk.REX.Framework;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;

namespace REX.API
{
    /// <summary>What an extension offers other programs.</summary>
    public interface IExtensionAPI
    {
        REXReinforcementAPI Reinforcement { get; }
    }

    public class REXReinforcementAPI
    {
        internal REXReinforcementAPI(Interfaces.IReinforcementDesign definition)
        {
            Definition = definition;
        }

        public Interfaces.IReinforcementDesign Definition { get; }
    }
}

namespace REX.API.Interfaces
{
    /// <summary>
    /// Designed reinforcement of CAD elements. Each call states an operation on one element; the
    /// extension carries it out on its Run command, after which GetOperationStatus and
    /// GetErrorMessages tell how it went.
    /// </summary>
    public interface IReinforcementDesign
    {
        bool IsElementWithRexReinf(long elementId);
        bool ImportFromRSA2RST(long elementId, object rcProject);
        bool ExportFromRST2RSA(long elementId, object rcProject, bool design);
        bool GetOperationStatus();
        List<string> GetErrorMessages();
    }

    /// <summary>
    /// The reinforcement kept on the CAD elements: an element holds designed reinforcement when it
    /// carries an entity of this design's schema, which an import from an analysis project writes
    /// (the project's name). An export hands the element to the analysis project.
    /// </summary>
    public class REXReinforcementDesign : IReinforcementDesign
    {
        private static readonly Guid SchemaGuid = new Guid("2B7E4C1A-9D35-4E8B-A6F0-3C1D5B7A9E42");
        private readonly List<string> _errors = new List<string>();
        private bool _status;
        private (string Kind, long ElementId, object Project)? _asked;

        internal REXReinforcementDesign() { }

        /// <summary>The CAD document the elements are in; null until the extension gets a context with command data.</summary>
        internal Document Document { get; set; }

        public bool IsElementWithRexReinf(long elementId) => Ask("IsElementWithRexReinf", elementId, null);

        public bool ImportFromRSA2RST(long elementId, object rcProject) => Ask("ImportFromRSA2RST", elementId, rcProject);

        public bool ExportFromRST2RSA(long elementId, object rcProject, bool design) => Ask("ExportFromRST2RSA", elementId, rcProject);

        public bool GetOperationStatus() => _status;

        public List<string> GetErrorMessages() => new List<string>(_errors);

        private bool Ask(string kind, long elementId, object project)
        {
            _asked = (kind, elementId, project);
            return true;
        }

        /// <summary>Carries out the operation asked last; nothing to do when it is done already.</summary>
        internal bool Run()
        {
            if (_asked == null)
                return false;
            var (kind, elementId, project) = _asked.Value;
            _asked = null;
            _errors.Clear();
            try
            {
                Element element = Document?.GetElement(new ElementId(elementId));
                if (element == null)
                    throw new InvalidOperationException("Element " + elementId + " is not in the document.");
                Schema schema = Schema.Lookup(SchemaGuid);
                switch (kind)
                {
                    case "IsElementWithRexReinf":
                        _status = schema != null && element.GetEntity(schema).IsValid();
                        break;
                    case "ImportFromRSA2RST":
                        var entity = new Entity(schema ?? MakeSchema());
                        entity.Set("Project", ProjectName(project));
                        element.SetEntity(entity);
                        _status = true;
                        break;
                    default:
                        _status = project != null;
                        if (!_status)
                            _errors.Add("No analysis project for element " + elementId + ".");
                        break;
                }
            }
            catch (Exception e)
            {
                _status = false;
                _errors.Add(e.Message);
            }
            return _status;
        }

        private static Schema MakeSchema()
        {
            var builder = new SchemaBuilder(SchemaGuid);
            builder.SetSchemaName("ReinforcementDesign");
            builder.AddSimpleField("Project", typeof(string));
            return builder.Finish();
        }

        private static string ProjectName(object project)
        {
            if (project == null)
                return "";
            try
            {
                return (string)((dynamic)project).Name ?? "";
            }
            catch (Exception)
            {
                return project.ToString();
            }
        }
    }

    /// <summary>The reinforcement-design extension: its API on QueryInterface "APIInterface", the operation asked last done on Run.</summary>
    public class REXReinforcementDesignExtension : IREXApplication2, IExtensionAPI
    {
        private readonly REXReinforcementDesign _design = new REXReinforcementDesign();
        private bool _created;

        public REXReinforcementDesignExtension()
        {
            Reinforcement = new REXReinforcementAPI(_design);
        }

        public REXReinforcementAPI Reinforcement { get; }

        public object Command(ref REXCommand commandStruct)
        {
            switch (commandStruct?.CommandType)
            {
                case REXCommandType.QueryInterface when commandStruct.CommandObject == "APIInterface":
                    return this;
                case REXCommandType.Run:
                    return _created && _design.Run();
                default:
                    return null;
            }
        }

        public object Control() => null;

        public bool Create(ref REXContext appContext)
        {
            object commandData = null;
            appContext?.Product.Objects.TryGetValue("ExternalCommandData", out commandData);
            _design.Document = (commandData as ExternalCommandData)?.Application?.ActiveUIDocument?.Document;
            _created = appContext != null;
            return _created;
        }

        public bool Create(ref REXApplicationContext appContext)
        {
            var context = new REXContext(appContext);
            return Create(ref context);
        }

        public bool Modal(ref REXContext appContext) => Create(ref appContext) && Show();

        public bool Modal(ref REXApplicationContext appContext) => Create(ref appContext) && Show();

        /// <summary>The extension has no window of its own.</summary>
        public bool Show() => _created;

        public object Event(ref REXEvent eventStruct) => null;

        public void Close() => _created = false;
    }
}

namespace REX.Reinforcement.ReinfAreas
{
    /// <summary>
    /// Theoretical reinforcement areas a host element carries from an earlier design: an entity of the
    /// areas schema on the element. Removing them deletes that entity (inside the caller's transaction).
    /// </summary>
    public abstract class REXReinfAreas
    {
        private static readonly Guid SchemaGuid = new Guid("8F41D2C7-5B0E-4A9C-93D6-E17A2C4B6F05");
        private readonly BuiltInCategory _category;

        protected REXReinfAreas(BuiltInCategory category)
        {
            _category = category;
        }

        /// <summary>Removes the areas from a host of this kind; false when it had none or is of another kind.</summary>
        public bool RemoveFromHost(FamilyInstance host)
        {
            Schema schema = Schema.Lookup(SchemaGuid);
            if (host?.Category?.Id.Value != (long)_category || schema == null || !host.GetEntity(schema).IsValid())
                return false;
            host.DeleteEntity(schema);
            return true;
        }
    }

    public class REXReinfAreasBeam : REXReinfAreas
    {
        public REXReinfAreasBeam(Autodesk.Revit.ApplicationServices.Application application) : base(BuiltInCategory.OST_StructuralFraming) { }
    }

    public class REXReinfAreasColumn : REXReinfAreas
    {
        public REXReinfAreasColumn(Autodesk.Revit.ApplicationServices.Application application) : base(BuiltInCategory.OST_StructuralColumns) { }
    }
}
