// Stand-in for the analysis host's structure object: element servers, the structure cache, selections, ext-params.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace RobotOM
{
    public interface IRobotStructure
    {
        IRobotProjectType Type { get; }
        RobotNodeServer Nodes { get; }
        RobotBarServer Bars { get; }
        RobotObjObjectServer Objects { get; }
        RobotLabelServer Labels { get; }
        RobotCaseServer Cases { get; }
        RobotStoreyMngr Storeys { get; }
        RobotExtParams ExtParams { get; }
        RobotSelectionFactory Selections { get; }
        RobotStructureCache CreateCache();
        RobotStructureApplyInfo ApplyCache(RobotStructureCache cache);
    }

    /// <summary>
    /// The in-memory structure: nodes, bars and objects (bars and objects share one numbering), labels, cases with
    /// their load records, storeys, ext-param schemas, groups, the project's axis grids, backgrounds, design components
    /// and connections, and the results read with it. Nodes, bars, objects, cases and load records carry unique ids.
    /// </summary>
    public partial class RobotStructure : IRobotStructure
    {
        /// <summary>Distance under which two nodes are one node [m].</summary>
        internal const double NodeTolerance = 1e-4;

        private int _lastUniqueId;

        private RobotStructure() { }

        internal RobotStructure(IRobotProjectType type)
        {
            Type = type;
            Nodes = new RobotNodeServer();
            Bars = new RobotBarServer();
            Objects = new RobotObjObjectServer();
            Labels = new RobotLabelServer();
            Cases = new RobotCaseServer();
            Storeys = new RobotStoreyMngr();
            ExtParams = new RobotExtParams();
            Labels.Seed();
            Attach();
        }

        public IRobotProjectType Type { get; private set; }
        public RobotNodeServer Nodes { get; private set; }
        public RobotBarServer Bars { get; private set; }
        public RobotObjObjectServer Objects { get; private set; }
        public RobotLabelServer Labels { get; private set; }
        public RobotCaseServer Cases { get; private set; }
        public RobotStoreyMngr Storeys { get; private set; }
        public RobotExtParams ExtParams { get; private set; }
        [field: NonSerialized]
        public RobotSelectionFactory Selections { get; private set; }
        public RobotResultServer Results { get; private set; } = new RobotResultServer();
        public RobotGroupServer Groups { get; private set; } = new RobotGroupServer();
        public RobotGroupObjectServer GroupObjects { get; private set; } = new RobotGroupObjectServer();
        internal RobotStructuralAxisGridMngr AxisGrids { get; private set; } = new RobotStructuralAxisGridMngr();
        internal RobotBackgroundMngr Backgrounds { get; private set; } = new RobotBackgroundMngr();
        internal RobotProjectComponentMngr Components { get; private set; } = new RobotProjectComponentMngr();
        internal RobotJointConnectionServer Connections { get; private set; } = new RobotJointConnectionServer();

        public RobotStructureCache CreateCache() => new RobotStructureCache(this);

        public RobotStructureApplyInfo ApplyCache(RobotStructureCache cache) => cache.Apply();

        /// <summary>Links the servers and their elements back to this structure (after creation or loading).</summary>
        internal void Attach()
        {
            Selections = new RobotSelectionFactory(this);
            Nodes.Attach(this);
            Bars.Attach(this);
            Objects.Attach(this);
            Cases.Attach(this);
            Results.Owner = this;
            Components.Attach(this);
            AxisGrids.Attach();
        }

        /// <summary>The next number free for a bar or an object.</summary>
        internal int FreeElementNumber() =>
            Math.Max(Bars.Items.Select(b => b.Number).DefaultIfEmpty(0).Max(), Objects.Items.Select(o => o.Number).DefaultIfEmpty(0).Max()) + 1;

        internal bool ElementNumberUsed(int number) => Bars.Find(number) != null || Objects.Find(number) != null;

        /// <summary>Unique ids (of nodes, bars, objects, cases, load records) are never given again in the structure.</summary>
        internal int NewUniqueId() => ++_lastUniqueId;

        /// <summary>Gives an element loaded without a unique id (or a new one) its id.</summary>
        internal void EnsureUniqueId(RobotLabelledElement element)
        {
            if (element.UniqueId == 0)
                element.UniqueId = NewUniqueId();
        }
    }

    /// <summary>Nodes and bars gathered to be added in one go; nodes are merged by position.</summary>
    public partial class RobotStructureCache
    {
        private readonly RobotStructure _structure;
        private readonly List<RobotNode> _nodes = new List<RobotNode>();
        private readonly List<RobotBar> _bars = new List<RobotBar>();

        internal RobotStructureCache(RobotStructure structure) { _structure = structure; }

        public void AddNode(int number, double x, double y, double z)
        {
            _nodes.RemoveAll(n => n.Number == number);
            _nodes.Add(new RobotNode(number, x, y, z));
        }

        /// <returns>The number of the node at this position, in the structure or in the cache; a new node when none is.</returns>
        public int EnsureNodeExist(double x, double y, double z)
        {
            RobotNode found = _structure.Nodes.Items.Concat(_nodes).FirstOrDefault(n => n.DistanceTo(x, y, z) <= RobotStructure.NodeTolerance);
            if (found != null)
                return found.Number;
            int number = _structure.Nodes.Items.Concat(_nodes).Select(n => n.Number).DefaultIfEmpty(0).Max() + 1;
            _nodes.Add(new RobotNode(number, x, y, z));
            return number;
        }

        public void AddBar(int number, int startNode, int endNode, string sectionName, string materialName, double gamma)
        {
            var bar = new RobotBar(number, startNode, endNode) { Gamma = gamma };
            bar.SetLabel(IRobotLabelType.I_LT_BAR_SECTION, sectionName);
            bar.SetLabel(IRobotLabelType.I_LT_MATERIAL, materialName);
            _bars.Add(bar);
        }

        /// <summary>Adds the cached nodes, then the cached bars; a bar whose number is taken or whose nodes are missing or equal fails.</summary>
        internal RobotStructureApplyInfo Apply()
        {
            foreach (RobotNode node in _nodes)
                _structure.Nodes.Put(node);
            var status = new List<int>();
            foreach (RobotBar bar in _bars)
            {
                bool ok = !_structure.ElementNumberUsed(bar.Number) && bar.StartNode != bar.EndNode
                    && _structure.Nodes.Find(bar.StartNode) != null && _structure.Nodes.Find(bar.EndNode) != null;
                if (ok)
                    _structure.Bars.Put(bar);
                status.Add(ok ? bar.Number : 0);
            }
            _nodes.Clear();
            _bars.Clear();
            return new RobotStructureApplyInfo(status);
        }
    }

    public partial class RobotStructureApplyInfo
    {
        internal RobotStructureApplyInfo(List<int> bars) { Bars = new RobotNumbersArray(bars); }

        /// <summary>Per cached bar: its number when added, 0 when it failed.</summary>
        public IRobotNumbersArray Bars { get; }
    }

    public interface IRobotCollection
    {
        int Count { get; }
        object Get(int index);
    }

    /// <summary>A 1-based read-only collection.</summary>
    public partial class RobotCollection : IRobotCollection
    {
        private readonly List<object> _items;

        internal RobotCollection(IEnumerable<object> items) { _items = items.ToList(); }

        public int Count => _items.Count;
        public object Get(int index) => index >= 1 && index <= _items.Count ? _items[index - 1] : null;
    }

    /// <summary>A collection of labelled elements (nodes, bars, objects) or of labels.</summary>
    public partial class RobotLabelCollection : RobotCollection
    {
        internal RobotLabelCollection(IEnumerable<object> items) : base(items) { }
    }

    /// <summary>Old-to-new number pairs.</summary>
    public partial class RobotNumbersDictionary
    {
        private readonly Dictionary<int, int> _pairs = new Dictionary<int, int>();

        public void Set(int key, int value) => _pairs[key] = value;

        internal bool TryGet(int key, out int value) => _pairs.TryGetValue(key, out value);
    }

    public interface IRobotNumbersArray
    {
        int Count { get; }
        int Get(int index);
    }

    /// <summary>A 1-based array of numbers.</summary>
    public partial class RobotNumbersArray : IRobotNumbersArray
    {
        private readonly List<int> _items;

        internal RobotNumbersArray(IEnumerable<int> items) { _items = items.ToList(); }

        public int Count => _items.Count;
        public int Get(int index) => _items[index - 1];

        /// <summary>Sets the number of items; new ones are 0.</summary>
        public void SetSize(int size)
        {
            while (_items.Count < size)
                _items.Add(0);
            if (_items.Count > size)
                _items.RemoveRange(size, _items.Count - size);
        }

        public void Set(int index, int value) => _items[index - 1] = value;
    }

    public interface IRobotNamesArray
    {
        int Count { get; }
        string Get(int index);
    }

    public partial class RobotNamesArray : IRobotNamesArray
    {
        private readonly List<string> _items;

        internal RobotNamesArray(IEnumerable<string> items) { _items = items.ToList(); }

        public int Count => _items.Count;
        public string Get(int index) => _items[index - 1];
    }

    /// <summary>
    /// Makes selections, and holds the current ones (what the user selected): one of nodes, one of cases and one of bars
    /// and objects, which share their numbering (also asked for as the raw type -2).
    /// </summary>
    public partial class RobotSelectionFactory
    {
        private readonly RobotStructure _owner;
        private readonly Dictionary<int, RobotSelection> _current = new Dictionary<int, RobotSelection>();

        internal RobotSelectionFactory(RobotStructure owner) { _owner = owner; }

        public RobotSelection Create(IRobotObjectType type) => new RobotSelection(type);

        private static int Kind(IRobotObjectType type) =>
            type == IRobotObjectType.I_OT_NODE || type == IRobotObjectType.I_OT_CASE ? (int)type : (int)IRobotObjectType.I_OT_OBJECT;

        /// <summary>The current selection of a type; changing it changes what is selected.</summary>
        public RobotSelection Get(IRobotObjectType type)
        {
            if (!_current.TryGetValue(Kind(type), out RobotSelection selection))
                _current[Kind(type)] = selection = new RobotSelection(type);
            return selection;
        }

        /// <summary>A selection of all elements of a type.</summary>
        public RobotSelection CreateFull(IRobotObjectType type)
        {
            var selection = new RobotSelection(type);
            IEnumerable<int> numbers;
            switch (type)
            {
                case IRobotObjectType.I_OT_NODE: numbers = _owner.Nodes.Items.Select(n => n.Number); break;
                case IRobotObjectType.I_OT_BAR: numbers = _owner.Bars.Items.Select(b => b.Number); break;
                case IRobotObjectType.I_OT_OBJECT: numbers = _owner.Objects.Items.Select(o => o.Number); break;
                case IRobotObjectType.I_OT_CASE: numbers = _owner.Cases.Items.Select(c => c.Number); break;
                default: numbers = _owner.Bars.Items.Select(b => b.Number).Concat(_owner.Objects.Items.Select(o => o.Number)); break;
            }
            foreach (int n in numbers)
                selection.AddOne(n);
            return selection;
        }

        /// <summary>A predefined selection: the nodes that carry a support label.</summary>
        public RobotSelection CreatePredefined(IRobotPredefinedSelection kind)
        {
            var selection = new RobotSelection(IRobotObjectType.I_OT_NODE);
            foreach (RobotNode node in _owner.Nodes.Items.Where(n => n.HasLabel(IRobotLabelType.I_LT_SUPPORT) != 0))
                selection.AddOne(node.Number);
            return selection;
        }
    }

    /// <summary>A sorted set of element numbers; as text "1 2 5to8".</summary>
    public partial class RobotSelection
    {
        private IRobotObjectType _type;
        private List<int> _numbers = new List<int>();

        private RobotSelection() { }

        internal RobotSelection(IRobotObjectType type) { _type = type; }

        public IRobotObjectType Type => _type;
        public int Count => _numbers.Count;
        public int Get(int index) => _numbers[index - 1];

        public void AddOne(int number)
        {
            int i = _numbers.BinarySearch(number);
            if (i < 0)
                _numbers.Insert(~i, number);
        }

        public void Clear() => _numbers.Clear();

        public bool Contains(int number) => _numbers.BinarySearch(number) >= 0;

        /// <summary>Adds the numbers of another selection.</summary>
        public void Add(RobotSelection other)
        {
            for (int i = 1; i <= other.Count; i++)
                AddOne(other.Get(i));
        }

        /// <summary>Keeps only the numbers also in the other selection.</summary>
        public void And(RobotSelection other) => _numbers.RemoveAll(n => !other.Contains(n));

        public string ToText()
        {
            var parts = new List<string>();
            for (int i = 0; i < _numbers.Count;)
            {
                int j = i;
                while (j + 1 < _numbers.Count && _numbers[j + 1] == _numbers[j] + 1)
                    j++;
                parts.Add(j - i >= 2 ? _numbers[i] + "to" + _numbers[j]
                    : string.Join(" ", _numbers.Skip(i).Take(j - i + 1)));
                i = j + 1;
            }
            return string.Join(" ", parts);
        }

        /// <summary>Replaces the content by the numbers of a text such as "1 2 5to8".</summary>
        public void FromText(string text)
        {
            _numbers.Clear();
            foreach (string token in (text ?? "").Split(new[] { ' ', ',', ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string[] range = token.Split(new[] { "to" }, StringSplitOptions.None);
                int last = int.Parse(range[range.Length - 1], CultureInfo.InvariantCulture);
                for (int n = int.Parse(range[0], CultureInfo.InvariantCulture); n <= last; n++)
                    AddOne(n);
            }
        }
    }

    public interface IRobotParamServer
    {
        RobotParamSchemaServer Schemas { get; }
    }

    public partial class RobotExtParams : IRobotParamServer
    {
        public RobotParamSchemaServer Schemas { get; private set; } = new RobotParamSchemaServer();
    }

    /// <summary>Named schemas of extra project parameters.</summary>
    public partial class RobotParamSchemaServer
    {
        private List<RobotParamSchema> _schemas = new List<RobotParamSchema>();

        public bool Exist(string name) => GetByName(name) != null;

        public RobotParamSchema GetByName(string name) => _schemas.FirstOrDefault(s => s.Name == name);

        public RobotParamSchema Create(string name)
        {
            RobotParamSchema schema = GetByName(name);
            if (schema == null)
                _schemas.Add(schema = new RobotParamSchema(name));
            return schema;
        }

        public void RemoveByName(string name) => _schemas.RemoveAll(s => s.Name == name);
    }

    public interface IRobotParamSchema
    {
        RobotParamSchemaDef Def { get; }
        bool GetParam(int index, string name, out string value);
        void SetParam(int index, string name, string value);
    }

    /// <summary>Text parameters of a schema, each under an index (a unique id, 0 for the project) and a name.</summary>
    public partial class RobotParamSchema : IRobotParamSchema
    {
        private Dictionary<string, string> _values = new Dictionary<string, string>();

        private RobotParamSchema() { }

        internal RobotParamSchema(string name) { Name = name; }

        public string Name { get; private set; }

        /// <summary>The definitions of the schema's parameters.</summary>
        public RobotParamSchemaDef Def { get; private set; } = new RobotParamSchemaDef();

        /// <returns>False when no value is set for the index and name.</returns>
        public bool GetParam(int index, string name, out string value) => _values.TryGetValue(index + "|" + name, out value);

        public void SetParam(int index, string name, string value) => _values[index + "|" + name] = value;
    }

    /// <summary>The parameter definitions of a schema, one per name.</summary>
    public partial class RobotParamSchemaDef
    {
        private List<RobotParamDefClass> _params = new List<RobotParamDefClass>();

        /// <summary>Adds a definition, replacing the one of the same name.</summary>
        public void AddParam(IRobotParamDef definition)
        {
            _params.RemoveAll(p => p.Name == definition.Name);
            _params.Add(new RobotParamDefClass
            {
                Name = definition.Name, ValueType = definition.ValueType, GuiReadOnly = definition.GuiReadOnly, GuiVisible = definition.GuiVisible,
            });
        }
    }

    public interface IRobotParamDef
    {
        string Name { get; set; }
        IRobotParamValueType ValueType { get; set; }
        bool GuiReadOnly { get; set; }
        bool GuiVisible { get; set; }
    }

    /// <summary>A parameter definition: its name, value type and how the user interface shows it.</summary>
    public partial class RobotParamDefClass : IRobotParamDef
    {
        public string Name { get; set; } = "";
        public IRobotParamValueType ValueType { get; set; }
        public bool GuiReadOnly { get; set; }
        public bool GuiVisible { get; set; } = true;
    }
}
