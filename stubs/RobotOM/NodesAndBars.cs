// Stand-in for the analysis host's nodes, bars and rigid links (node/bar servers, RobotNode, RobotBar).
using System;
using System.Collections.Generic;
using System.Linq;

namespace RobotOM
{
    /// <summary>An element that carries labels: per label type the name of a label of the structure.</summary>
    public abstract partial class RobotLabelledElement
    {
        [NonSerialized]
        internal RobotStructure Owner;

        private Dictionary<IRobotLabelType, string> _labels = new Dictionary<IRobotLabelType, string>();

        /// <summary>The id that stays with the element for its life in the structure (0 for parts that have none).</summary>
        public int UniqueId { get; internal set; }

        /// <summary>Sets the label of a type; an empty name removes it.</summary>
        public void SetLabel(IRobotLabelType type, string name)
        {
            if (string.IsNullOrEmpty(name))
                _labels.Remove(type);
            else
                _labels[type] = name;
        }

        /// <returns>-1 when a label of this type is set, 0 when not.</returns>
        public int HasLabel(IRobotLabelType type) => _labels.ContainsKey(type) ? -1 : 0;

        /// <summary>The label definition (its stored data, or default data when the name is not stored).</summary>
        public IRobotLabel GetLabel(IRobotLabelType type) =>
            _labels.TryGetValue(type, out string name) ? Owner.Labels.GetOrDefault(type, name) : null;

        public string GetLabelName(IRobotLabelType type) => _labels.TryGetValue(type, out string name) ? name : "";

        public void RemoveLabel(IRobotLabelType type) => _labels.Remove(type);

        internal IEnumerable<KeyValuePair<IRobotLabelType, string>> Labels => _labels;
    }

    public interface IRobotNode
    {
        int Number { get; }
        double X { get; }
        double Y { get; }
        double Z { get; }
    }

    /// <summary>What nodes, bars and objects have in common.</summary>
    public interface IRobotDataObject
    {
        int Number { get; }
    }

    public partial class RobotNode : RobotLabelledElement, IRobotNode, IRobotDataObject
    {
        private RobotNode() { }

        internal RobotNode(int number, double x, double y, double z)
        {
            Number = number;
            X = x;
            Y = y;
            Z = z;
        }

        public int Number { get; internal set; }
        public double X { get; set; }
        public double Y { get; set; }
        public double Z { get; set; }

        /// <summary>Supports computed by a solver; there is none here.</summary>
        public bool HasCalcSupport => false;

        /// <summary>Nodes made by a solver; there are none here.</summary>
        public bool IsCalc => false;

        internal double DistanceTo(double x, double y, double z) =>
            Math.Sqrt((X - x) * (X - x) + (Y - y) * (Y - y) + (Z - z) * (Z - z));
    }

    public partial class RobotNodeServer
    {
        private List<RobotNode> _nodes = new List<RobotNode>();
        [NonSerialized]
        private RobotStructure _owner;

        public RobotNodeRigidLinkServer RigidLinks { get; private set; } = new RobotNodeRigidLinkServer();

        internal IEnumerable<RobotNode> Items => _nodes;

        internal void Attach(RobotStructure owner)
        {
            _owner = owner;
            _nodes.ForEach(n => { n.Owner = owner; owner.EnsureUniqueId(n); });
        }

        internal RobotNode Find(int number) => _nodes.FirstOrDefault(n => n.Number == number);

        /// <summary>Puts a node in; one replacing a node of its number keeps that node's unique id.</summary>
        internal void Put(RobotNode node)
        {
            node.UniqueId = Find(node.Number)?.UniqueId ?? node.UniqueId;
            _nodes.RemoveAll(n => n.Number == node.Number);
            node.Owner = _owner;
            _owner.EnsureUniqueId(node);
            _nodes.Add(node);
            _nodes.Sort((a, b) => a.Number.CompareTo(b.Number));
        }

        /// <summary>Adds (or moves) a node.</summary>
        public void Create(int number, double x, double y, double z) => Put(new RobotNode(number, x, y, z));

        public IRobotCollection GetAll() => new RobotLabelCollection(_nodes);

        public IRobotNode Get(int number) => Find(number);

        /// <returns>1 when a node has this number, 0 when not.</returns>
        public int Exist(int number) => Find(number) != null ? 1 : 0;

        /// <returns>The number of the node of a unique id, 0 when there is none.</returns>
        public int FindWithId(int uniqueId) => _nodes.FirstOrDefault(n => n.UniqueId == uniqueId)?.Number ?? 0;

        /// <summary>The nodes of a selection that exist.</summary>
        public IRobotCollection GetMany(RobotSelection selection) => new RobotLabelCollection(_nodes.Where(n => selection.Contains(n.Number)));

        /// <summary>Sets a label on the nodes of a selection.</summary>
        public void SetLabel(RobotSelection selection, IRobotLabelType type, string name) =>
            _nodes.Where(n => selection.Contains(n.Number)).ToList().ForEach(n => n.SetLabel(type, name));

        public void Delete(int number) => _nodes.RemoveAll(n => n.Number == number);

        /// <summary>Nodes no bar ends on and no rigid link uses.</summary>
        public IRobotCollection GetSeparatedNodes()
        {
            var used = new HashSet<int>(_owner.Bars.Items.SelectMany(b => new[] { b.StartNode, b.EndNode }));
            used.UnionWith(RigidLinks.UsedNodes());
            return new RobotCollection(_nodes.Where(n => !used.Contains(n.Number)));
        }

        /// <summary>Bars ending at any of the nodes of a selection text.</summary>
        public IRobotNumbersArray GetConnectedBars(string nodesText)
        {
            var nodes = new RobotSelection(IRobotObjectType.I_OT_NODE);
            nodes.FromText(nodesText);
            return new RobotNumbersArray(_owner.Bars.Items
                .Where(b => !b.IsSuperBar && (nodes.Contains(b.StartNode) || nodes.Contains(b.EndNode))).Select(b => b.Number));
        }
    }

    public partial class RobotNodeRigidLinkDef
    {
        public int Master { get; set; }
        public string Slaves { get; set; }
        public string Label { get; set; }
    }

    /// <summary>Rigid links: a master node and its slave nodes (a selection text), 1-based.</summary>
    public partial class RobotNodeRigidLinkServer
    {
        private List<RobotNodeRigidLinkDef> _links = new List<RobotNodeRigidLinkDef>();

        public int Count => _links.Count;

        public RobotNodeRigidLinkDef Get(int index) => _links[index - 1];

        /// <summary>Links the slaves to the master (replacing the master's earlier link).</summary>
        public void Set(int master, string slaves, string label)
        {
            _links.RemoveAll(l => l.Master == master);
            _links.Add(new RobotNodeRigidLinkDef { Master = master, Slaves = slaves, Label = label });
        }

        public void Remove(int index) => _links.RemoveAt(index - 1);

        internal IEnumerable<int> UsedNodes()
        {
            var selection = new RobotSelection(IRobotObjectType.I_OT_NODE);
            foreach (RobotNodeRigidLinkDef link in _links)
            {
                yield return link.Master;
                selection.FromText(link.Slaves);
                for (int i = 1; i <= selection.Count; i++)
                    yield return selection.Get(i);
            }
        }
    }

    public interface IRobotBar
    {
        int Number { get; }
        int HasLabel(IRobotLabelType type);
        void SetLabel(IRobotLabelType type, string name);
        void GetLCS(RobotGeoPoint3D axisX, RobotGeoPoint3D axisY, RobotGeoPoint3D axisZ);
    }

    /// <summary>An end of a bar: its node and the labels set at that end (brackets).</summary>
    public partial class RobotBarEnd : RobotLabelledElement
    {
        [NonSerialized]
        private RobotBar _bar;
        private bool _isStart;

        internal RobotBarEnd Of(RobotBar bar, bool isStart)
        {
            _bar = bar;
            _isStart = isStart;
            Owner = bar.Owner;
            return this;
        }

        public int Node => _isStart ? _bar.StartNode : _bar.EndNode;
    }

    public partial class RobotBar : RobotLabelledElement, IRobotBar, IRobotDataObject
    {
        private string _nameTemplate = "";
        private List<int> _simpleBars = new List<int>();

        private RobotBar() { }

        internal RobotBar(int number, int startNode, int endNode)
        {
            Number = number;
            StartNode = startNode;
            EndNode = endNode;
        }

        private RobotBarEnd _start = new RobotBarEnd(), _end = new RobotBarEnd();

        public int Number { get; internal set; }
        public int StartNode { get; set; }
        public int EndNode { get; set; }
        public IRobotObjectStructuralType StructuralType { get; set; } = IRobotObjectStructuralType.I_OST_BAR_GENERAL;
        public double Gamma { get; set; }
        public RobotBarEnd Start => _start.Of(this, true);
        public RobotBarEnd End => _end.Of(this, false);

        /// <summary>A bar left out of the calculation.</summary>
        public bool InactiveBar { get; set; }

        /// <summary>Whether the shear deformation of the bar is taken into account.</summary>
        public bool ShearForces { get; set; }

        /// <summary>A bar working in tension or compression only (0: both).</summary>
        public IRobotBarTensionCompression TensionCompression { get; set; }

        /// <summary>A bar carrying axial forces only.</summary>
        public bool TrussBar { get; set; }

        /// <summary>The name made from the template: %n is the number, %t the element type.</summary>
        public string Name => _nameTemplate.Replace("%n", Number.ToString()).Replace("%t", "Bar");

        public string NameTemplate
        {
            get => _nameTemplate;
            set => _nameTemplate = value ?? "";
        }

        public bool IsSuperBar { get; private set; }

        /// <summary>For a superbar, its simple bars in order.</summary>
        public RobotSelection GetSimpleBars()
        {
            var selection = new RobotSelection(IRobotObjectType.I_OT_BAR);
            _simpleBars.ForEach(selection.AddOne);
            return selection;
        }

        internal void MakeSuperBar(IEnumerable<int> simpleBars)
        {
            IsSuperBar = true;
            _simpleBars = simpleBars.ToList();
        }

        /// <summary>
        /// The local axes as unit vectors: x from start to end node, y horizontal (global Y for a vertical bar), z = x × y.
        /// </summary>
        public void GetLCS(RobotGeoPoint3D axisX, RobotGeoPoint3D axisY, RobotGeoPoint3D axisZ)
        {
            RobotNode start = Owner.Nodes.Find(StartNode), end = Owner.Nodes.Find(EndNode);
            double[] x = Vec.Unit(new[] { end.X - start.X, end.Y - start.Y, end.Z - start.Z });
            double[] y = Vec.Cross(new[] { 0.0, 0.0, 1.0 }, x);
            y = Vec.Length(y) < 1e-9 ? new[] { 0.0, 1.0, 0.0 } : Vec.Unit(y);
            double[] z = Vec.Cross(x, y);
            axisX.Set(x[0], x[1], x[2]);
            axisY.Set(y[0], y[1], y[2]);
            axisZ.Set(z[0], z[1], z[2]);
        }
    }

    public partial class RobotBarServer
    {
        private List<RobotBar> _bars = new List<RobotBar>();
        [NonSerialized]
        private RobotStructure _owner;

        internal IEnumerable<RobotBar> Items => _bars;

        internal void Attach(RobotStructure owner)
        {
            _owner = owner;
            _bars.ForEach(b => { b.Owner = owner; owner.EnsureUniqueId(b); });
        }

        internal RobotBar Find(int number) => _bars.FirstOrDefault(b => b.Number == number);

        /// <summary>Puts a bar in; one replacing a bar of its number keeps that bar's unique id.</summary>
        internal void Put(RobotBar bar)
        {
            bar.UniqueId = Find(bar.Number)?.UniqueId ?? bar.UniqueId;
            _bars.RemoveAll(b => b.Number == bar.Number);
            bar.Owner = _owner;
            _owner.EnsureUniqueId(bar);
            _bars.Add(bar);
            _bars.Sort((a, b) => a.Number.CompareTo(b.Number));
        }

        /// <summary>Adds a bar between two existing nodes.</summary>
        public void Create(int number, int startNode, int endNode) => Put(new RobotBar(number, startNode, endNode));

        public IRobotCollection GetAll() => new RobotLabelCollection(_bars);

        public IRobotBar Get(int number) => Find(number);

        /// <returns>1 when a bar has this number, 0 when not.</returns>
        public int Exist(int number) => Find(number) != null ? 1 : 0;

        /// <returns>The number of the bar of a unique id, 0 when there is none.</returns>
        public int FindWithId(int uniqueId) => _bars.FirstOrDefault(b => b.UniqueId == uniqueId)?.Number ?? 0;

        /// <summary>The bars of a selection that exist.</summary>
        public IRobotCollection GetMany(RobotSelection selection) => new RobotLabelCollection(_bars.Where(b => selection.Contains(b.Number)));

        /// <summary>Sets a label on the bars of a selection.</summary>
        public void SetLabel(RobotSelection selection, IRobotLabelType type, string name) =>
            _bars.Where(b => selection.Contains(b.Number)).ToList().ForEach(b => b.SetLabel(type, name));

        /// <summary>Sets the structural type of the bars of a selection text.</summary>
        public void SetStructuralType(string barsText, IRobotObjectStructuralType type)
        {
            var selection = new RobotSelection(IRobotObjectType.I_OT_BAR);
            selection.FromText(barsText);
            _bars.Where(b => selection.Contains(b.Number)).ToList().ForEach(b => b.StructuralType = type);
        }

        public int FreeNumber => _owner.FreeElementNumber();

        public void Delete(int number) => _bars.RemoveAll(b => b.Number == number);

        public void DeleteMany(RobotSelection selection) => _bars.RemoveAll(b => selection.Contains(b.Number));

        /// <summary>Makes a superbar over simple bars given as a selection text; it runs from the first to the last.</summary>
        public void CreateSuperBar(int number, string simpleBarsText)
        {
            var selection = new RobotSelection(IRobotObjectType.I_OT_BAR);
            selection.FromText(simpleBarsText);
            List<RobotBar> simple = Enumerable.Range(1, selection.Count).Select(i => Find(selection.Get(i))).Where(b => b != null).ToList();
            if (simple.Count == 0 || _owner.ElementNumberUsed(number))
                return;
            var bar = new RobotBar(number, simple[0].StartNode, simple[simple.Count - 1].EndNode);
            bar.MakeSuperBar(simple.Select(b => b.Number));
            Put(bar);
        }

        public void BeginMultiOperation() { }

        public void EndMultiOperation() { }
    }

    internal static class Vec
    {
        internal static double Length(double[] v) => Math.Sqrt(v[0] * v[0] + v[1] * v[1] + v[2] * v[2]);

        internal static double[] Unit(double[] v)
        {
            double l = Length(v);
            return l == 0 ? v : new[] { v[0] / l, v[1] / l, v[2] / l };
        }

        internal static double[] Cross(double[] a, double[] b) =>
            new[] { a[1] * b[2] - a[2] * b[1], a[2] * b[0] - a[0] * b[2], a[0] * b[1] - a[1] * b[0] };

        internal static double Dot(double[] a, double[] b) => a[0] * b[0] + a[1] * b[1] + a[2] * b[2];
    }
}
