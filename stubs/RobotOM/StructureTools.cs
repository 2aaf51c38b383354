// Stand-in for the analysis host's structure tools: the geometry analyser that corrects bar ends, and the merge of another structure into the project's.
using System;
using System.Collections.Generic;
using System.Linq;

namespace RobotOM
{
    /// <summary>
    /// Corrects the geometry of bars: a bar end within the size of a node given between StartCollectInfo and
    /// StopCollectInfo is joined to that node (tied to it by a rigid link when CanUseRigidLinks, else moved onto it when
    /// CanExtendBars); with CanExtendBars another bar end closer than Precision to a node is moved onto that node; with
    /// CanEliminateIsolatedNodes the nodes no bar or rigid link uses and no support holds are then removed.
    /// </summary>
    public partial class RobotStructureGeoAnalyser
    {
        private readonly RobotProject _project;
        private readonly Dictionary<int, double> _sizes = new Dictionary<int, double>();
        private bool _collecting;

        internal RobotStructureGeoAnalyser(RobotProject project) { _project = project; }

        public bool CanExtendBars { get; set; }
        public bool CanUseRigidLinks { get; set; }
        public bool CanEliminateIsolatedNodes { get; set; }

        /// <summary>The distance [m] under which a bar end and a node are joined.</summary>
        public double Precision { get; set; } = RobotStructure.NodeTolerance;

        public void StartCollectInfo()
        {
            _sizes.Clear();
            _collecting = true;
        }

        /// <summary>Gives a node a size (a radius [m]) within which bar ends join it.</summary>
        public void SetNodeSize(int node, double radius)
        {
            if (_collecting)
                _sizes[node] = radius;
        }

        public void StopCollectInfo() => _collecting = false;

        /// <summary>Corrects the bars of a selection text, or all bars for "all".</summary>
        public void Correct(string bars)
        {
            var structure = (RobotStructure)_project.Structure;
            var selection = new RobotSelection(IRobotObjectType.I_OT_BAR);
            bool all = string.Equals((bars ?? "").Trim(), "all", StringComparison.OrdinalIgnoreCase);
            if (!all)
                selection.FromText(bars);
            var links = new Dictionary<int, RobotSelection>();
            foreach (RobotBar bar in structure.Bars.Items.Where(b => !b.IsSuperBar && (all || selection.Contains(b.Number))))
            {
                foreach (bool start in new[] { true, false })
                {
                    RobotNode end = structure.Nodes.Find(start ? bar.StartNode : bar.EndNode);
                    int other = start ? bar.EndNode : bar.StartNode;
                    if (end == null)
                        continue;
                    RobotNode sized = _sizes.Select(s => new { Node = structure.Nodes.Find(s.Key), Radius = s.Value })
                        .Where(s => s.Node != null && s.Node != end && s.Node.DistanceTo(end.X, end.Y, end.Z) <= s.Radius)
                        .OrderBy(s => s.Node.DistanceTo(end.X, end.Y, end.Z)).Select(s => s.Node).FirstOrDefault();
                    RobotNode target = sized;
                    if (sized != null && CanUseRigidLinks)
                    {
                        if (!links.TryGetValue(sized.Number, out RobotSelection slaves))
                            links[sized.Number] = slaves = new RobotSelection(IRobotObjectType.I_OT_NODE);
                        slaves.AddOne(end.Number);
                        continue;
                    }
                    if (sized == null)
                        target = structure.Nodes.Items.Where(n => n != end && n.DistanceTo(end.X, end.Y, end.Z) <= Precision)
                            .OrderBy(n => n.DistanceTo(end.X, end.Y, end.Z)).FirstOrDefault();
                    if (target != null && CanExtendBars && target.Number != other)
                    {
                        if (start)
                            bar.StartNode = target.Number;
                        else
                            bar.EndNode = target.Number;
                    }
                }
            }
            RobotNodeRigidLinkServer rigidLinks = structure.Nodes.RigidLinks;
            foreach (KeyValuePair<int, RobotSelection> link in links)
            {
                RobotNodeRigidLinkDef existing = Enumerable.Range(1, rigidLinks.Count).Select(rigidLinks.Get).FirstOrDefault(l => l.Master == link.Key);
                link.Value.FromText((existing?.Slaves ?? "") + " " + link.Value.ToText());
                rigidLinks.Set(link.Key, link.Value.ToText(), existing?.Label ?? "");
            }
            if (CanEliminateIsolatedNodes)
            {
                IRobotCollection separated = structure.Nodes.GetSeparatedNodes();
                for (int i = 1; i <= separated.Count; i++)
                {
                    var node = (RobotNode)separated.Get(i);
                    if (node.HasLabel(IRobotLabelType.I_LT_SUPPORT) == 0)
                        structure.Nodes.Delete(node.Number);
                }
            }
        }
    }

    /// <summary>A structure read from a project file, to be merged into the project's structure.</summary>
    public partial class RobotStructureMergeData
    {
        internal RobotStructure Structure { get; private set; }

        public void LoadStructure(string fileName)
        {
            ProjectFile.Load(fileName, out _, out RobotStructure structure);
            Structure = structure;
        }
    }

    public partial class RobotStructure
    {
        /// <summary>
        /// Merges another structure (an earlier state of this one) into this one. The dictionary maps unique ids of the
        /// other's bars, objects, cases and load records to unique ids here: one mapped to a nonzero id is that element
        /// here, one mapped to 0 is left out (this structure has its own version of it), and one not in the dictionary
        /// was added on the other side and is copied in with new numbers and unique ids, its nodes joined by position
        /// and its labels copied where missing. Copied records load the elements their elements became here.
        /// </summary>
        public void Merge(RobotStructureMergeData data, RobotNumbersDictionary old2New)
        {
            RobotStructure other = data.Structure;
            var elements = new Dictionary<int, int>();
            var copiedObjects = new List<RobotObjObject>();
            foreach (RobotLabelledElement e in other.Bars.Items.Where(b => !b.IsSuperBar).Cast<RobotLabelledElement>().Concat(other.Objects.Items))
            {
                int number = e is RobotBar b ? b.Number : ((RobotObjObject)e).Number;
                if (old2New.TryGet(e.UniqueId, out int id))
                {
                    int here = id == 0 ? 0 : Math.Max(Bars.FindWithId(id), Objects.FindWithId(id));
                    if (here > 0)
                        elements[number] = here;
                    continue;
                }
                elements[number] = FreeElementNumber();
                if (e is RobotBar bar)
                {
                    RobotBar copy = ProjectFile.Copy(bar);
                    copy.Number = elements[number];
                    copy.UniqueId = 0;
                    copy.StartNode = NodeAt(other.Nodes.Find(bar.StartNode));
                    copy.EndNode = NodeAt(other.Nodes.Find(bar.EndNode));
                    Bars.Put(copy);
                }
                else
                {
                    RobotObjObject copy = ProjectFile.Copy((RobotObjObject)e);
                    copy.Number = elements[number];
                    copy.UniqueId = 0;
                    Objects.Put(copy);
                    copiedObjects.Add(copy);
                }
                foreach (KeyValuePair<IRobotLabelType, string> label in e.Labels)
                    if (!Labels.IsAvailable(label.Key, label.Value) && other.Labels.IsAvailable(label.Key, label.Value))
                        Labels.Store(other.Labels.Get(label.Key, label.Value));
            }
            foreach (RobotObjObject o in copiedObjects.Where(o => o.Host != 0))
                o.Host = elements.TryGetValue(o.Host, out int host) ? host : 0;

            var cases = new Dictionary<int, int>();
            foreach (RobotCase c in other.Cases.Items.OrderBy(c => c is RobotSimpleCase ? 0 : 1))
            {
                if (old2New.TryGet(c.UniqueId, out int id))
                {
                    int here = id == 0 ? 0 : Cases.FindWithId(id);
                    if (here > 0)
                        cases[c.Number] = here;
                    continue;
                }
                RobotCase copy = ProjectFile.Copy(c);
                copy.Number = Cases.FreeNumber;
                (copy as RobotSimpleCase)?.Records.Clear();
                if (copy is RobotCaseCombination combination)
                {
                    var factors = new RobotCaseFactorMngr();
                    for (int i = 1; i <= combination.CaseFactors.Count; i++)
                        if (cases.TryGetValue(combination.CaseFactors.Get(i).CaseNumber, out int caseHere))
                            factors.New(caseHere, combination.CaseFactors.Get(i).Factor);
                    combination.CaseFactors = factors;
                }
                cases[c.Number] = Cases.Add(copy).Number;
            }

            foreach (RobotSimpleCase c in other.Cases.Items.OfType<RobotSimpleCase>())
            {
                if (!cases.TryGetValue(c.Number, out int caseHere) || !(Cases.Get(caseHere) is RobotSimpleCase target))
                    continue;
                foreach (RobotLoadRecordBase record in c.Records.Items.Where(r => !old2New.TryGet(r.UniqueId, out _)))
                {
                    RobotLoadRecordBase copy = ProjectFile.Copy(record);
                    copy.UniqueId = NewUniqueId();
                    copy.Objects.Clear();
                    for (int i = 1; i <= record.Objects.Count; i++)
                    {
                        int n = record.Objects.Get(i);
                        if (record.Objects.Type == IRobotObjectType.I_OT_NODE)
                            copy.Objects.AddOne(NodeAt(other.Nodes.Find(n)));
                        else if (elements.TryGetValue(n, out int here))
                            copy.Objects.AddOne(here);
                    }
                    if (copy.Objects.Count > 0 || record.Objects.Count == 0)
                        target.Records.Add(copy);
                }
            }
        }

        /// <summary>The number of the node here at a node's position, a new node when there is none.</summary>
        private int NodeAt(RobotNode node)
        {
            if (node == null)
                return 0;
            RobotNode found = Nodes.Items.FirstOrDefault(n => n.DistanceTo(node.X, node.Y, node.Z) <= NodeTolerance);
            if (found != null)
                return found.Number;
            int number = Nodes.Items.Select(n => n.Number).DefaultIfEmpty(0).Max() + 1;
            RobotNode copy = ProjectFile.Copy(node);
            copy.Number = number;
            copy.UniqueId = 0;
            Nodes.Put(copy);
            return number;
        }
    }
}
