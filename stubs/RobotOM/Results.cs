// Stand-in for the analysis host's results: a store of result values read with the project file (there is no solver), its queries, node results, single-value access and required reinforcement.
using System;
using System.Collections.Generic;
using System.Linq;

namespace RobotOM
{
    /// <summary>What a stored result belongs to.</summary>
    public enum RobotResultKind { Bar, Node, Panel }

    /// <summary>
    /// One stored result point: values by result id for a bar at a relative position along it (0 start, 1 end), for a
    /// node, or for a panel at one of its nodes, in one case (case 0 for results of no case, such as required
    /// reinforcement).
    /// </summary>
    public partial class RobotResultRecord
    {
        public RobotResultKind Kind { get; set; }
        public int Element { get; set; }
        public int Case { get; set; }
        public int Node { get; set; }
        public double Position { get; set; }
        public Dictionary<int, double> Values { get; private set; } = new Dictionary<int, double>();
    }

    /// <summary>
    /// The results of the structure. Result ids: 0-2 node coordinates (from the structure), 109-114 reactions,
    /// 141-146 node displacements, 147-149 bar displacements, 165-170 bar forces, 171-177 bar stresses; at panel nodes
    /// 141-143 displacements, 483-485 and 510-511 stresses, 492-494 forces, 501-503 moments, 519-520 shear forces,
    /// 581-584 required reinforcement (case 0); for bars (case 0) 919 and 920 required reinforcement top and bottom
    /// and 1947 a further value, with 1160 the number of such points and 1918 a point's position [m] computed.
    /// </summary>
    public partial class RobotResultServer
    {
        internal const int PointCountId = 1160, PointPositionId = 1918;

        private List<RobotResultRecord> _records = new List<RobotResultRecord>();
        [NonSerialized]
        internal RobotStructure Owner;

        /// <returns>-1 when there are results, 0 when not.</returns>
        public int Available => _records.Count > 0 ? -1 : 0;

        public RobotNodeResultServer Nodes => new RobotNodeResultServer(this);

        /// <summary>Single values of bars, point by point.</summary>
        public RobotUniversalResultAccess Any => new RobotUniversalResultAccess(this);

        /// <summary>
        /// Fills the row set with the rows of a query, all in one batch. Ids 0-2 alone ask for node coordinates (a row
        /// per node); with a bar division count set, rows are bar points (per bar and case that have any asked value:
        /// that many points evenly from start to end, values interpolated along the bar); otherwise rows are panel
        /// nodes (per panel, case and node that have any asked value). A case selection set on the query keeps only
        /// its cases.
        /// </summary>
        public IRobotResultQueryReturnType Query(RobotResultQueryParams query, RobotResultRowSet rowSet)
        {
            List<int> ids = Enumerable.Range(1, query.ResultIds.Count).Select(query.ResultIds.Get).ToList();
            RobotSelection cases = query.Selection.Get(IRobotObjectType.I_OT_CASE);
            Func<RobotResultRecord, bool> wanted = r => r.Values.Keys.Any(ids.Contains) && (cases == null || cases.Contains(r.Case));
            var rows = new List<RobotResultRow>();
            if (ids.All(id => id >= 0 && id <= 2))
            {
                foreach (RobotNode node in Owner.Nodes.Items)
                    rows.Add(new RobotResultRow(ids, new Dictionary<int, double> { { 0, node.X }, { 1, node.Y }, { 2, node.Z } })
                        .With(IRobotResultParamType.I_RPT_NODE, node.Number));
            }
            else if (query.GetParam(IRobotResultParamType.I_RPT_BAR_DIV_COUNT) is object count)
            {
                int points = Math.Max(2, Convert.ToInt32(count));
                foreach (var group in _records.Where(r => r.Kind == RobotResultKind.Bar && wanted(r))
                    .GroupBy(r => Tuple.Create(r.Element, r.Case)).OrderBy(g => g.Key.Item1).ThenBy(g => g.Key.Item2))
                {
                    RobotBar bar = Owner.Bars.Find(group.Key.Item1);
                    RobotNode start = bar == null ? null : Owner.Nodes.Find(bar.StartNode), end = bar == null ? null : Owner.Nodes.Find(bar.EndNode);
                    if (start == null || end == null)
                        continue;
                    List<RobotResultRecord> stored = group.OrderBy(r => r.Position).ToList();
                    for (int k = 0; k < points; k++)
                    {
                        double x = (double)k / (points - 1);
                        var values = new Dictionary<int, double>();
                        foreach (int id in ids)
                            if (Interpolate(stored, id, x, out double v))
                                values[id] = v;
                        double[] at = { start.X + x * (end.X - start.X), start.Y + x * (end.Y - start.Y), start.Z + x * (end.Z - start.Z) };
                        rows.Add(new RobotResultRow(ids, values).With(IRobotResultParamType.I_RPT_BAR, bar.Number)
                            .With(IRobotResultParamType.I_RPT_LOAD_CASE, group.Key.Item2).With(IRobotResultParamType.I_RPT_RESULT_POINT_COORDINATES, at));
                    }
                }
            }
            else
            {
                foreach (RobotResultRecord r in _records.Where(r => r.Kind == RobotResultKind.Panel && wanted(r))
                    .OrderBy(r => r.Element).ThenBy(r => r.Case).ThenBy(r => r.Node))
                    rows.Add(new RobotResultRow(ids, r.Values).With(IRobotResultParamType.I_RPT_PANEL, r.Element)
                        .With(IRobotResultParamType.I_RPT_NODE, r.Node).With(IRobotResultParamType.I_RPT_LOAD_CASE, r.Case));
            }
            rowSet.Rows = rows;
            return IRobotResultQueryReturnType.I_RQRT_DONE;
        }

        /// <summary>The value of an id at a relative position, linear between the stored points that have it.</summary>
        private static bool Interpolate(List<RobotResultRecord> points, int id, double x, out double value)
        {
            List<RobotResultRecord> with = points.Where(p => p.Values.ContainsKey(id)).ToList();
            value = 0;
            if (with.Count == 0)
                return false;
            RobotResultRecord before = with.LastOrDefault(p => p.Position <= x) ?? with[0];
            RobotResultRecord after = with.FirstOrDefault(p => p.Position >= x) ?? with[with.Count - 1];
            double a = before.Values[id], b = after.Values[id];
            value = after.Position - before.Position < 1e-12 ? a : a + (b - a) * (x - before.Position) / (after.Position - before.Position);
            return true;
        }

        internal double NodeValue(int node, int caseNumber, int id) =>
            _records.FirstOrDefault(r => r.Kind == RobotResultKind.Node && r.Element == node && r.Case == caseNumber && r.Values.ContainsKey(id))?.Values[id] ?? 0;

        /// <summary>The points of a bar's results of no case (required reinforcement), along the bar.</summary>
        internal List<RobotResultRecord> BarPoints(int bar) =>
            _records.Where(r => r.Kind == RobotResultKind.Bar && r.Element == bar && r.Case == 0).OrderBy(r => r.Position).ToList();

        /// <summary>The bars or panels with a value of no case of any of the ids.</summary>
        internal RobotSelection ElementsWith(RobotResultKind kind, params int[] ids)
        {
            var selection = new RobotSelection(kind == RobotResultKind.Bar ? IRobotObjectType.I_OT_BAR : IRobotObjectType.I_OT_OBJECT);
            foreach (RobotResultRecord r in _records.Where(r => r.Kind == kind && r.Case == 0 && r.Values.Keys.Any(ids.Contains)))
                selection.AddOne(r.Element);
            return selection;
        }
    }

    /// <summary>What a result query asks for: result ids (1-based), parameters and the cases to read.</summary>
    public partial class RobotResultQueryParams
    {
        private readonly Dictionary<IRobotResultParamType, object> _params = new Dictionary<IRobotResultParamType, object>();

        public RobotNumbersArray ResultIds { get; } = new RobotNumbersArray(new int[0]);

        public RobotMultiSelection Selection { get; } = new RobotMultiSelection();

        /// <summary>Sets a parameter; values are kept as given (layer, smoothing and axes settings change no stored value).</summary>
        public void SetParam(IRobotResultParamType type, object value) => _params[type] = value;

        internal object GetParam(IRobotResultParamType type) => _params.TryGetValue(type, out object v) ? v : null;
    }

    /// <summary>Selections of several element types.</summary>
    public partial class RobotMultiSelection
    {
        private readonly Dictionary<IRobotObjectType, RobotSelection> _selections = new Dictionary<IRobotObjectType, RobotSelection>();

        public void Set(IRobotObjectType type, RobotSelection selection) => _selections[type] = selection;

        internal RobotSelection Get(IRobotObjectType type) => _selections.TryGetValue(type, out RobotSelection s) ? s : null;
    }

    public interface IRobotResultRow
    {
        object GetParam(IRobotResultParamType type);
        double GetValue(int resultId);
    }

    /// <summary>A row of a query: its parameters (element, node, case, point) and the asked values it has.</summary>
    public partial class RobotResultRow : IRobotResultRow
    {
        private readonly Dictionary<IRobotResultParamType, object> _params = new Dictionary<IRobotResultParamType, object>();
        private readonly Dictionary<int, double> _values;

        internal RobotResultRow(IEnumerable<int> ids, IDictionary<int, double> values)
        {
            _values = ids.Where(values.ContainsKey).Distinct().ToDictionary(id => id, id => values[id]);
        }

        internal RobotResultRow With(IRobotResultParamType type, object value)
        {
            _params[type] = value;
            return this;
        }

        public object GetParam(IRobotResultParamType type) =>
            _params.TryGetValue(type, out object v) ? v : throw new ArgumentException("The row has no parameter " + type + ".");

        /// <summary>The value of an asked result id; an id the row has no value for raises an error.</summary>
        public double GetValue(int resultId) =>
            _values.TryGetValue(resultId, out double v) ? v : throw new ArgumentException("The row has no value of result " + resultId + ".");
    }

    /// <summary>The rows of the last query, walked with MoveFirst and MoveNext.</summary>
    public partial class RobotResultRowSet
    {
        private int _current = -1;
        private List<RobotResultRow> _rows = new List<RobotResultRow>();

        internal List<RobotResultRow> Rows
        {
            set
            {
                _rows = value;
                _current = -1;
            }
        }

        /// <summary>The row at the cursor; it follows the cursor, so a row taken once reads each row MoveNext reaches.</summary>
        public IRobotResultRow CurrentRow => _current >= 0 && _current < _rows.Count ? new Cursor(this) : null;

        private sealed class Cursor : IRobotResultRow
        {
            private readonly RobotResultRowSet _set;

            internal Cursor(RobotResultRowSet set) => _set = set;

            public object GetParam(IRobotResultParamType type) => _set._rows[_set._current].GetParam(type);

            public double GetValue(int resultId) => _set._rows[_set._current].GetValue(resultId);
        }

        public bool MoveFirst() => (_current = 0) < _rows.Count;

        public bool MoveNext() => ++_current < _rows.Count;
    }

    public partial class RobotNodeResultServer
    {
        internal RobotNodeResultServer(RobotResultServer results)
        {
            Reactions = new RobotReactionServer(results);
            Displacements = new RobotNodeDisplacementServer(results);
        }

        public IRobotReactionServer Reactions { get; }
        public IRobotNodeDisplacementServer Displacements { get; }
    }

    public interface IRobotReactionServer
    {
        IRobotReactionData Value(int node, int caseNumber);
    }

    public interface IRobotNodeDisplacementServer
    {
        IRobotDisplacementData Value(int node, int caseNumber);
    }

    public interface IRobotReactionData
    {
        double FX { get; }
        double FY { get; }
        double FZ { get; }
        double MX { get; }
        double MY { get; }
        double MZ { get; }
    }

    public interface IRobotDisplacementData
    {
        double UX { get; }
        double UY { get; }
        double UZ { get; }
        double RX { get; }
        double RY { get; }
        double RZ { get; }
    }

    /// <summary>Support reactions of a node in a case (ids 109-114; 0 where none is stored).</summary>
    public partial class RobotReactionServer : IRobotReactionServer
    {
        private readonly RobotResultServer _results;

        internal RobotReactionServer(RobotResultServer results) { _results = results; }

        public IRobotReactionData Value(int node, int caseNumber)
        {
            Func<int, double> v = id => _results.NodeValue(node, caseNumber, id);
            return new RobotReactionData { FX = v(109), FY = v(110), FZ = v(111), MX = v(112), MY = v(113), MZ = v(114) };
        }
    }

    /// <summary>Displacements of a node in a case (ids 141-146; 0 where none is stored).</summary>
    public partial class RobotNodeDisplacementServer : IRobotNodeDisplacementServer
    {
        private readonly RobotResultServer _results;

        internal RobotNodeDisplacementServer(RobotResultServer results) { _results = results; }

        public IRobotDisplacementData Value(int node, int caseNumber)
        {
            Func<int, double> v = id => _results.NodeValue(node, caseNumber, id);
            return new RobotDisplacementData { UX = v(141), UY = v(142), UZ = v(143), RX = v(144), RY = v(145), RZ = v(146) };
        }
    }

    public partial class RobotReactionData : IRobotReactionData
    {
        public double FX { get; internal set; }
        public double FY { get; internal set; }
        public double FZ { get; internal set; }
        public double MX { get; internal set; }
        public double MY { get; internal set; }
        public double MZ { get; internal set; }
    }

    public partial class RobotDisplacementData : IRobotDisplacementData
    {
        public double UX { get; internal set; }
        public double UY { get; internal set; }
        public double UZ { get; internal set; }
        public double RX { get; internal set; }
        public double RY { get; internal set; }
        public double RZ { get; internal set; }
    }

    /// <summary>
    /// One value of a bar's results of no case: set the result id, the bar and the point (1-based along the bar), then
    /// read it. Id 1160 is the bar's number of points, 1918 the point's distance from the bar's start [m].
    /// </summary>
    public partial class RobotUniversalResultAccess
    {
        private readonly RobotResultServer _results;

        internal RobotUniversalResultAccess(RobotResultServer results) { _results = results; }

        public int ResultId { get; set; }
        public int Bar { get; set; }
        public int CalcPoint { get; set; } = 1;

        public bool Available => TryValue(out _);

        /// <summary>The value, 0 when it is not available.</summary>
        public double ResultValue => TryValue(out double v) ? v : 0;

        private bool TryValue(out double value)
        {
            value = 0;
            List<RobotResultRecord> points = _results.BarPoints(Bar);
            if (ResultId == RobotResultServer.PointCountId)
            {
                value = points.Count;
                return points.Count > 0;
            }
            if (CalcPoint < 1 || CalcPoint > points.Count)
                return false;
            RobotResultRecord point = points[CalcPoint - 1];
            if (ResultId == RobotResultServer.PointPositionId)
            {
                RobotBar bar = _results.Owner.Bars.Find(Bar);
                RobotNode start = bar == null ? null : _results.Owner.Nodes.Find(bar.StartNode), end = bar == null ? null : _results.Owner.Nodes.Find(bar.EndNode);
                if (start == null || end == null)
                    return false;
                value = point.Position * end.DistanceTo(start.X, start.Y, start.Z);
                return true;
            }
            return point.Values.TryGetValue(ResultId, out value);
        }
    }

    /// <summary>The concrete design engine: which members and panels have required reinforcement (from the results).</summary>
    public partial class RobotConcrReinfEngine
    {
        private readonly RobotStructure _structure;

        internal RobotConcrReinfEngine(RobotStructure structure) { _structure = structure; }

        public RobotMemberRequiredReinf MemberRequiredReinf => new RobotMemberRequiredReinf(_structure);
        public RobotSlabRequiredReinf SlabRequiredReinf => new RobotSlabRequiredReinf(_structure);
    }

    public partial class RobotMemberRequiredReinf
    {
        private readonly RobotStructure _structure;

        internal RobotMemberRequiredReinf(RobotStructure structure) { _structure = structure; }

        /// <summary>The bars with required reinforcement (values 919 or 920).</summary>
        public RobotSelection GetCalculatedMembers() => _structure.Results.ElementsWith(RobotResultKind.Bar, 919, 920);
    }

    public partial class RobotSlabRequiredReinf
    {
        private readonly RobotStructure _structure;

        internal RobotSlabRequiredReinf(RobotStructure structure) { _structure = structure; }

        /// <summary>The panels with required reinforcement (values 581-584).</summary>
        public RobotSelection GetCalculatedPanels() => _structure.Results.ElementsWith(RobotResultKind.Panel, 581, 582, 583, 584);
    }
}
