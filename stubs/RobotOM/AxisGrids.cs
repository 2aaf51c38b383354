// Stand-in for the analysis host's structural axis grids (grid manager, cartesian grids, axis sequences).
using System;
using System.Collections.Generic;
using System.Linq;

namespace RobotOM
{
    public interface IRobotStructuralAxisGrid
    {
        IRobotStructuralAxisGridType Type { get; }
    }

    public interface IRobotStructuralAxisGridMngr
    {
        int Count { get; }
        IRobotStructuralAxisGrid Get(int index);
    }

    /// <summary>The axis grids of the project, 1-based; their names are unique.</summary>
    public partial class RobotStructuralAxisGridMngr : IRobotStructuralAxisGridMngr
    {
        private List<RobotStructuralAxisGridCartesian> _grids = new List<RobotStructuralAxisGridCartesian>();

        public int Count => _grids.Count;

        public IRobotStructuralAxisGrid Get(int index) => index >= 1 && index <= _grids.Count ? _grids[index - 1] : null;

        /// <returns>The 1-based index of the grid of that name, 0 when there is none.</returns>
        public int FindByName(string name) => _grids.FindIndex(g => g.Name == name) + 1;

        public void Delete(int index) => _grids.RemoveAt(index - 1);

        /// <summary>A new empty grid; it joins the project when saved.</summary>
        public IRobotStructuralAxisGrid Create(IRobotStructuralAxisGridType type, string name) =>
            new RobotStructuralAxisGridCartesian { Name = name, Manager = this };

        internal void Attach() => _grids.ForEach(g => g.Manager = this);

        /// <summary>Stores a grid, in place of the grid of its name.</summary>
        internal void Put(RobotStructuralAxisGridCartesian grid)
        {
            int index = FindByName(grid.Name);
            if (index > 0)
                _grids[index - 1] = grid;
            else
                _grids.Add(grid);
        }
    }

    /// <summary>A cartesian grid: X, Y and Z axes, turned by an angle [rad] about one global axis.</summary>
    public partial class RobotStructuralAxisGridCartesian : IRobotStructuralAxisGrid
    {
        [NonSerialized]
        internal RobotStructuralAxisGridMngr Manager;

        public IRobotStructuralAxisGridType Type => IRobotStructuralAxisGridType.I_SAGT_CARTESIAN;
        public string Name { get; set; } = "";
        public double RotationAngle { get; set; }
        public IRobotGeoCoordinateAxis RotationAxis { get; set; } = IRobotGeoCoordinateAxis.I_GCA_Z;

        /// <summary>Whether the storey levels count as Z axes.</summary>
        public bool IncludeStoreysInZ { get; set; }

        public RobotStructuralAxisSequenceList X { get; private set; } = new RobotStructuralAxisSequenceList();
        public RobotStructuralAxisSequenceList Y { get; private set; } = new RobotStructuralAxisSequenceList();
        public RobotStructuralAxisSequenceList Z { get; private set; } = new RobotStructuralAxisSequenceList();

        /// <summary>Stores the grid in the project (in place of the grid of its name).</summary>
        public void Save() => Manager.Put(this);
    }

    /// <summary>
    /// Axes along one direction: a start position followed by sequences of equal steps. The axes are the start and the
    /// end of every step, so an axis list has no axis until a sequence is added. Axes are named by their number unless
    /// given a label.
    /// </summary>
    public partial class RobotStructuralAxisSequenceList
    {
        private List<RobotStructuralAxisSequence> _sequences = new List<RobotStructuralAxisSequence>();
        private Dictionary<int, string> _labels = new Dictionary<int, string>();

        public double StartPosition { get; set; }

        public int AxisCount => _sequences.Count == 0 ? 0 : 1 + _sequences.Sum(s => s.Count);

        public void Clear()
        {
            _sequences.Clear();
            _labels.Clear();
            StartPosition = 0;
        }

        /// <summary>Adds count axes, each step further than the one before.</summary>
        public void AddSequence(double step, int count) => _sequences.Add(new RobotStructuralAxisSequence { Step = step, Count = count });

        public void SetAxisLabel(int index, string name) => _labels[index] = name;

        /// <summary>The name and position of the axis of an index; no axis here is auxiliary.</summary>
        public void GetAxis(int index, out string name, out double position, out bool auxiliary)
        {
            List<double> positions = Positions().ToList();
            if (index < 1 || index > positions.Count)
                throw new ArgumentOutOfRangeException(nameof(index));
            position = positions[index - 1];
            name = _labels.TryGetValue(index, out string label) ? label : index.ToString();
            auxiliary = false;
        }

        private IEnumerable<double> Positions()
        {
            if (_sequences.Count == 0)
                yield break;
            double position = StartPosition;
            yield return position;
            foreach (RobotStructuralAxisSequence sequence in _sequences)
                for (int i = 0; i < sequence.Count; i++)
                    yield return position += sequence.Step;
        }
    }

    public partial class RobotStructuralAxisSequence
    {
        public double Step { get; set; }
        public int Count { get; set; }
    }
}
