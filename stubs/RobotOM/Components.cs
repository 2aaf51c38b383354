// Stand-in for the analysis host's design components (concrete beam, column, footing and slab designs on levels) and steel connections.
using System;
using System.Collections.Generic;
using System.Linq;

namespace RobotOM
{
    public interface IRobotProjectComponent
    {
        object Data { get; }
    }

    /// <summary>A design component of the project: its type, name, level and design data.</summary>
    public partial class RobotProjectComponent : IRobotProjectComponent
    {
        public IRobotProjectComponentType Type { get; internal set; }
        public string Name { get; internal set; } = "";
        public string Level { get; internal set; } = "";

        /// <summary>The design (IRConcrBeam, IRConcrColumn, IRConcrFooting or IRConcrSlab by type).</summary>
        public object Data { get; internal set; }
    }

    /// <summary>The design components of the project, by level; the standard level always exists.</summary>
    public partial class RobotProjectComponentMngr
    {
        private List<RobotProjectComponent> _components = new List<RobotProjectComponent>();
        [NonSerialized]
        internal RobotStructure Owner;

        public string StdLevelName => "Standard level";

        private List<string> Levels => new[] { StdLevelName }.Concat(_components.Select(c => c.Level)).Distinct().ToList();

        public int LevelCount() => Levels.Count;

        /// <summary>The name of a level, 1-based (1 is the standard level).</summary>
        public string GetLevelName(int index) => Levels[index - 1];

        /// <summary>A new component with an empty design on a level (a new level when none has that name).</summary>
        public RobotProjectComponent Create(IRobotProjectComponentType type, string name, string level)
        {
            RConcrMember data;
            switch (type)
            {
                case IRobotProjectComponentType.I_PCT_CBEAM: data = new RConcrBeam(); break;
                case IRobotProjectComponentType.I_PCT_CCOLUMN: data = new RConcrColumn(); break;
                case IRobotProjectComponentType.I_PCT_CFOOTING: data = new RConcrFooting(); break;
                default: data = new RConcrSlab(); break;
            }
            data.Name = name;
            data.Manager = this;
            var component = new RobotProjectComponent { Type = type, Name = name, Level = string.IsNullOrEmpty(level) ? StdLevelName : level, Data = data };
            _components.Add(component);
            return component;
        }

        /// <summary>The components of a type on a level.</summary>
        public IRobotCollection Get(IRobotProjectComponentType type, string level) =>
            new RobotCollection(_components.Where(c => c.Type == type && c.Level == level));

        internal void Attach(RobotStructure owner)
        {
            Owner = owner;
            _components.ForEach(c => ((RConcrMember)c.Data).Manager = this);
        }
    }

    /// <summary>A concrete design of structure elements (bars, nodes or objects by kind), given by their numbers.</summary>
    public abstract partial class RConcrMember
    {
        [NonSerialized]
        internal RobotProjectComponentMngr Manager;
        private List<int> _numbers = new List<int>();

        public string Name { get; set; } = "";

        public int StructureUserNoCount => _numbers.Count;

        /// <summary>The number of the designed element of an index, 1-based.</summary>
        public int StructureUserNo(int index) => _numbers[index - 1];

        /// <summary>The design is the project's own object, so nothing else is to be written.</summary>
        public void Save() { }

        /// <summary>Designs the elements of a selection text; false (and nothing changed) when one does not exist.</summary>
        internal bool CreateFrom(string numbersText, Func<RobotStructure, int, bool> exists)
        {
            var selection = new RobotSelection(IRobotObjectType.I_OT_BAR);
            selection.FromText(numbersText);
            List<int> numbers = Enumerable.Range(1, selection.Count).Select(selection.Get).ToList();
            if (numbers.Count == 0 || !numbers.All(n => exists(Manager.Owner, n)))
                return false;
            _numbers = numbers;
            return true;
        }
    }

    public interface IRConcrBeam
    {
        string Name { get; set; }
        int StructureUserNoCount { get; }
        int StructureUserNo(int index);
        bool CreateFromBars(string bars);
        void Save();
    }

    public interface IRConcrColumn
    {
        string Name { get; set; }
        int StructureUserNoCount { get; }
        int StructureUserNo(int index);
        bool CreateFromBars(string bars);
        void Save();
    }

    public interface IRConcrFooting
    {
        string Name { get; set; }
        int StructureUserNoCount { get; }
        int StructureUserNo(int index);
        bool CreateFromNodes(string nodes);
        void Save();
    }

    public interface IRConcrSlab
    {
        string Name { get; set; }
        int StructureUserNoCount { get; }
        int StructureUserNo(int index);
        bool CreateFromObjects(string objects);
        void Save();
    }

    public partial class RConcrBeam : RConcrMember, IRConcrBeam
    {
        public bool CreateFromBars(string bars) => CreateFrom(bars, (s, n) => s.Bars.Find(n) != null);
    }

    public partial class RConcrColumn : RConcrMember, IRConcrColumn
    {
        public bool CreateFromBars(string bars) => CreateFrom(bars, (s, n) => s.Bars.Find(n) != null);
    }

    public partial class RConcrFooting : RConcrMember, IRConcrFooting
    {
        public bool CreateFromNodes(string nodes) => CreateFrom(nodes, (s, n) => s.Nodes.Find(n) != null);
    }

    public partial class RConcrSlab : RConcrMember, IRConcrSlab
    {
        public bool CreateFromObjects(string objects) => CreateFrom(objects, (s, n) => s.Objects.Find(n) != null);
    }

    public interface IRJointConnectionInfo
    {
        IRJointConnectionDefType DefType { get; }
        IRJointConnectionType Type { get; }
        string Name { get; }
        int Node { get; }
        IRobotNumbersArray Elements { get; }
    }

    public interface IRJointConnectionServer
    {
        int Count { get; }
        IRobotNumbersArray GetAllNumbers();
        IRJointConnectionInfo GetInfo(int number);
        void Delete(int number);
    }

    /// <summary>A steel connection: how it is defined, its type, its node and the bars it joins.</summary>
    public partial class RobotJointConnection : IRJointConnectionInfo
    {
        private List<int> _elements = new List<int>();

        public int Number { get; set; }
        public IRJointConnectionDefType DefType { get; set; }
        public IRJointConnectionType Type { get; set; }
        public string Name { get; set; } = "";
        public int Node { get; set; }
        public IRobotNumbersArray Elements => new RobotNumbersArray(_elements);

        internal void SetElements(IEnumerable<int> bars) => _elements = bars.ToList();
    }

    /// <summary>The steel connections of the project (read with the project file), by number.</summary>
    public partial class RobotJointConnectionServer : IRJointConnectionServer
    {
        private List<RobotJointConnection> _connections = new List<RobotJointConnection>();

        public int Count => _connections.Count;

        public IRobotNumbersArray GetAllNumbers() => new RobotNumbersArray(_connections.Select(c => c.Number));

        public IRJointConnectionInfo GetInfo(int number) => _connections.FirstOrDefault(c => c.Number == number);

        public void Delete(int number) => _connections.RemoveAll(c => c.Number == number);

        /// <summary>
        /// A new joint-only connection joining bars at a node; its type is the one whose name reads as the type name given
        /// (case, spaces and underscores aside, e.g. "Knee bolted"). Returns its number, one above the largest; 0 for an unknown type.
        /// </summary>
        public int Create(string typeName, string name, int node, int[] bars)
        {
            string key = (typeName ?? "").Replace(" ", "").Replace("_", "").ToUpperInvariant();
            IRJointConnectionType? type = Enum.GetValues(typeof(IRJointConnectionType)).Cast<IRJointConnectionType?>()
                .FirstOrDefault(t => t.ToString().Substring(6).Replace("_", "") == key);
            if (type == null)
                return 0;
            var connection = new RobotJointConnection
            {
                Number = _connections.Select(c => c.Number).DefaultIfEmpty(0).Max() + 1,
                DefType = IRJointConnectionDefType.I_JCDT_JOINTONLY,
                Type = type.Value,
                Name = name ?? "",
                Node = node,
            };
            connection.SetElements(bars);
            _connections.Add(connection);
            return connection.Number;
        }
    }
}
