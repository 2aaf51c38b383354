// Stand-in for the CAD host's Document: the element store of one model, its transactions, deletion with dependants, model-file load/save.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Autodesk.Revit.ApplicationServices;

namespace Autodesk.Revit.DB
{
    public class Document
    {
        private readonly SortedDictionary<long, Element> _elements = new SortedDictionary<long, Element>();
        private long _nextId = 1;

        internal Document(Application application)
        {
            Application = application;
            Create = new Creation.Document(this);
            Settings = new Settings(this);
            ParameterBindings = new BindingMap(this);
        }

        public Application Application { get; }

        public Creation.Document Create { get; }

        public Settings Settings { get; }

        public BindingMap ParameterBindings { get; }

        /// <summary>The finished results packages (kept outside transactions, saved with the model file).</summary>
        internal List<XElement> ResultsPackages { get; } = new List<XElement>();

        public DisplayUnit DisplayUnitSystem { get; internal set; } = DisplayUnit.METRIC;

        /// <summary>
        /// Fixed to false in this stub; Revit returns true for a family document.
        /// </summary>
        public bool IsFamilyDocument => false;

        public string PathName { get; private set; } = "";

        public string Title => string.IsNullOrEmpty(PathName) ? "Project" : System.IO.Path.GetFileNameWithoutExtension(PathName);

        public ProjectInfo ProjectInformation => _elements.Values.OfType<ProjectInfo>().FirstOrDefault();

        /// <summary>True while a transaction is open.</summary>
        public bool IsModifiable => ActiveTransaction != null;

        internal Transaction ActiveTransaction { get; set; }

        /// <summary>Set while the model file fills the document: changes need no transaction then.</summary>
        internal bool Loading { get; set; }

        internal IEnumerable<Element> Elements => _elements.Values;

        public Element GetElement(ElementId id)
        {
            if (id == null)
                return null;
            _elements.TryGetValue(id.Value, out Element e);
            return e;
        }

        public ICollection<ElementId> Delete(ElementId elementId) => Delete(new List<ElementId> { elementId });

        /// <summary>Deletes the elements and everything that depends on them (openings of a panel, loads and supports on a host, ...).</summary>
        public ICollection<ElementId> Delete(ICollection<ElementId> elementIds)
        {
            CheckModifiable();
            var deleted = new HashSet<long>();
            foreach (ElementId id in elementIds)
            {
                if (!_elements.ContainsKey(id.Value))
                    throw new Exceptions.ArgumentException("The element " + id + " is not in the document.");
                if (_elements[id.Value] is ProjectInfo)
                    throw new Exceptions.ArgumentException("The project information cannot be deleted.");
                deleted.Add(id.Value);
            }
            bool grew = true;
            while (grew)
            {
                grew = false;
                foreach (Element e in _elements.Values)
                {
                    if (!deleted.Contains(e.Id.Value) && e.DependsOn(deleted))
                    {
                        deleted.Add(e.Id.Value);
                        grew = true;
                    }
                }
            }
            foreach (long id in deleted)
            {
                _elements[id].IsValidObject = false;
                _elements.Remove(id);
            }
            deleted.UnionWith(Hub.RemoveOrphans(this));
            return deleted.Select(id => new ElementId(id)).ToList();
        }

        public void Regenerate()
        {
            Hub.EnsureForAllMembers(this);
        }

        /// <summary>Joins touching elements' geometry; the stand-in's elements carry no solids to join, so this regenerates.</summary>
        public void AutoJoinElements() => Regenerate();

        /// <summary>Writes views as drawings (format: DrawingExport in Export.cs).</summary>
        public bool Export(string folder, string name, ICollection<ElementId> views, DWGExportOptions options) =>
            DrawingExport.Export(this, folder, name, views, options);

        #region families
        /// <summary>
        /// Loads the family of a family file: a model file (format: ModelFile.cs) holding one Family and its FamilySymbols.
        /// False when a family of that name is in the document already.
        /// </summary>
        public bool LoadFamily(string filename)
        {
            XElement file = ReadFamilyFile(filename, out XElement familyX);
            if (Elements.OfType<Family>().Any(f => f.Name == (string)familyX.Attribute("name")))
                return false;
            Family family = CopyFamily(familyX);
            foreach (XElement s in SymbolsOf(file, familyX))
                CopySymbol(s, family);
            return true;
        }

        /// <summary>Loads one type of the family of a family file (and the family when it is missing); the name is matched exactly, else ignoring case.</summary>
        public bool LoadFamilySymbol(string filename, string name, out FamilySymbol symbol)
        {
            symbol = null;
            XElement file = ReadFamilyFile(filename, out XElement familyX);
            List<XElement> symbols = SymbolsOf(file, familyX).ToList();
            XElement symbolX = symbols.FirstOrDefault(s => (string)s.Attribute("name") == name)
                ?? symbols.FirstOrDefault(s => string.Equals((string)s.Attribute("name"), name, StringComparison.OrdinalIgnoreCase));
            if (symbolX == null)
                return false;
            Family family = Elements.OfType<Family>().FirstOrDefault(f => f.Name == (string)familyX.Attribute("name")) ?? CopyFamily(familyX);
            symbol = Elements.OfType<FamilySymbol>().FirstOrDefault(s => s.FamilyId == family.Id && s.Name == (string)symbolX.Attribute("name"))
                ?? CopySymbol(symbolX, family);
            return true;
        }

        private static XElement ReadFamilyFile(string filename, out XElement familyX)
        {
            if (!System.IO.File.Exists(filename))
                throw new Exceptions.ArgumentException("The family file " + filename + " does not exist.");
            XElement root = XDocument.Load(filename).Root;
            familyX = root?.Elements("Element").FirstOrDefault(e => (string)e.Attribute("class") == nameof(Family))
                ?? throw new Exceptions.InvalidOperationException("The file " + filename + " holds no family.");
            return root;
        }

        private static IEnumerable<XElement> SymbolsOf(XElement file, XElement familyX) =>
            file.Elements("Element").Where(e => (string)e.Attribute("class") == nameof(FamilySymbol) && (string)e.Attribute("family") == (string)familyX.Attribute("id"));

        private Family CopyFamily(XElement familyX)
        {
            var family = AddElement(new Family());
            family.FromXml(familyX);
            return family;
        }

        private FamilySymbol CopySymbol(XElement symbolX, Family family)
        {
            var symbol = AddElement(new FamilySymbol());
            var x = new XElement(symbolX);
            x.SetAttributeValue("family", family.Id.Value);
            symbol.FromXml(x);
            return symbol;
        }
        #endregion

        internal void CheckModifiable()
        {
            if (!Loading && ActiveTransaction == null)
                throw new Exceptions.ModificationOutsideTransactionException();
        }

        internal T AddElement<T>(T element) where T : Element
        {
            CheckModifiable();
            element.Document = this;
            element.Id = new ElementId(_nextId++);
            _elements.Add(element.Id.Value, element);
            return element;
        }

        /// <summary>Adds an element read from the model file under its own id.</summary>
        internal void AddLoaded(Element element, long id)
        {
            if (_elements.ContainsKey(id))
                throw new FormatException("Two elements with the id " + id);
            element.Document = this;
            element.Id = new ElementId(id);
            _elements.Add(id, element);
            _nextId = Math.Max(_nextId, id + 1);
        }

        #region transactions
        internal sealed class Snapshot
        {
            public long NextId;
            public List<KeyValuePair<Element, XElement>> States;
            public Dictionary<BuiltInCategory, ElementId> CategoryMaterials;
            public List<BindingMap.Entry> Bindings;
        }

        internal Snapshot TakeSnapshot() => new Snapshot
        {
            NextId = _nextId,
            States = _elements.Values.Select(e => new KeyValuePair<Element, XElement>(e, e.ToXml())).ToList(),
            CategoryMaterials = Settings.Categories.ToDictionary(c => c.BuiltInCategory, c => c.MaterialId),
            Bindings = ParameterBindings.Entries.ToList()
        };

        /// <summary>Puts the document back as it was: created elements become invalid, deleted ones come back with their state.</summary>
        internal void Restore(Snapshot snapshot)
        {
            ParameterBindings.Restore(snapshot.Bindings);
            var kept = new HashSet<Element>(snapshot.States.Select(s => s.Key));
            foreach (Element e in _elements.Values.Where(e => !kept.Contains(e)))
                e.IsValidObject = false;
            _elements.Clear();
            Loading = true;
            try
            {
                foreach (var state in snapshot.States)
                {
                    state.Key.IsValidObject = true;
                    state.Key.FromXml(state.Value);
                    _elements.Add(state.Key.Id.Value, state.Key);
                }
            }
            finally
            {
                Loading = false;
            }
            foreach (Category c in Settings.Categories)
                c.MaterialId = snapshot.CategoryMaterials.TryGetValue(c.BuiltInCategory, out ElementId m) ? m : ElementId.InvalidElementId;
            _nextId = snapshot.NextId;
        }
        #endregion

        #region model file
        /// <summary>Writes the model to a model file (format: see ModelFile.cs).</summary>
        public void SaveAs(string path)
        {
            if (ActiveTransaction != null)
                throw new Exceptions.InvalidOperationException("The document cannot be saved while a transaction is open.");
            // XElement.Save overwrites a file already at the path, whereas Revit's SaveAs(string)
            // throws when the file exists.
            ModelFile.Save(this).Save(path);
            PathName = path;
        }

        public void Save()
        {
            if (string.IsNullOrEmpty(PathName))
                throw new Exceptions.InvalidOperationException("The document has no file yet; use SaveAs.");
            SaveAs(PathName);
        }

        internal void SetPathName(string path) => PathName = path ?? "";
        #endregion
    }

    /// <summary>
    /// Revit's TransactionStatus also has values such as Pending and Error, which this stub lacks.
    /// </summary>
    public enum TransactionStatus
    {
        Uninitialized,
        Started,
        RolledBack,
        Committed,
    }

    /// <summary>A change set of a document: everything done between Start and RollBack is undone.</summary>
    public class Transaction : IDisposable
    {
        private readonly Document _document;
        private Document.Snapshot _snapshot;
        private TransactionStatus _status = TransactionStatus.Uninitialized;
        private string _name;

        public Transaction(Document document) : this(document, null) { }

        public Transaction(Document document, string name)
        {
            _document = document ?? throw new Exceptions.ArgumentException("The document is null.");
            _name = name;
        }

        public void SetName(string name) => _name = name;

        public bool HasStarted() => _status == TransactionStatus.Started;

        public TransactionStatus Start()
        {
            if (string.IsNullOrEmpty(_name))
                throw new Exceptions.InvalidOperationException("The transaction has no name.");
            if (_status != TransactionStatus.Uninitialized)
                throw new Exceptions.InvalidOperationException("The transaction was already started.");
            if (_document.ActiveTransaction != null)
                throw new Exceptions.InvalidOperationException("Another transaction is already open on the document.");
            _snapshot = _document.TakeSnapshot();
            _document.ActiveTransaction = this;
            _status = TransactionStatus.Started;
            return _status;
        }

        public TransactionStatus Commit()
        {
            // Commit here only closes the transaction and drops the snapshot. Revit regenerates
            // the document and processes failures on commit, and may then report a status other
            // than Committed.
            CheckStarted();
            _document.ActiveTransaction = null;
            _snapshot = null;
            _status = TransactionStatus.Committed;
            return _status;
        }

        public TransactionStatus RollBack()
        {
            CheckStarted();
            _document.ActiveTransaction = null;
            _document.Restore(_snapshot);
            _snapshot = null;
            _status = TransactionStatus.RolledBack;
            return _status;
        }

        private void CheckStarted()
        {
            if (_status != TransactionStatus.Started)
                throw new Exceptions.InvalidOperationException("The transaction is not open.");
        }

        public void Dispose()
        {
            if (_status == TransactionStatus.Started)
                RollBack();
        }
    }
}
