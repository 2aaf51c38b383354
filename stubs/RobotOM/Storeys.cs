// Stand-in for the analysis host's storeys (storey manager and storeys).
using System;
using System.Collections.Generic;
using System.Linq;

namespace RobotOM
{
    /// <summary>A storey from its level (the top of the storey below, or the base level) up by its height.</summary>
    public partial class RobotStorey
    {
        [NonSerialized]
        internal RobotStoreyMngr Manager;

        public string Name { get; internal set; } = "";
        public double Height { get; set; }
        public double Level => Manager.LevelOf(this);
        public double TopLevel => Level + Height;
    }

    public interface IRobotStoreyMngr
    {
        int Count { get; }
    }

    /// <summary>Storeys stacked on the base level, 1-based from the lowest.</summary>
    public partial class RobotStoreyMngr : IRobotStoreyMngr
    {
        private List<RobotStorey> _storeys = new List<RobotStorey>();

        public double BaseLevel { get; set; }
        public int Count => _storeys.Count;

        /// <summary>The storey shown alone in views; nothing is shown here.</summary>
        public object FilterStorey { set { } }

        public RobotStorey Get(int index)
        {
            RobotStorey storey = _storeys[index - 1];
            storey.Manager = this;
            return storey;
        }

        internal double LevelOf(RobotStorey storey) => BaseLevel + _storeys.TakeWhile(s => s != storey).Sum(s => s.Height);

        /// <returns>The 1-based index of the storey of that name, 0 when there is none.</returns>
        public int Find(string name) => _storeys.FindIndex(s => s.Name == name) + 1;

        /// <summary>Deletes a storey; the one above it then starts where the deleted one started.</summary>
        public void Delete(int index)
        {
            RobotStorey storey = _storeys[index - 1];
            _storeys.RemoveAt(index - 1);
            if (index - 1 < _storeys.Count)
                _storeys[index - 1].Height += storey.Height;
        }

        public void DeleteAll() => _storeys.Clear();

        /// <summary>Adds a storey whose top is at the given level; the storey above it keeps its top.</summary>
        public void Create2(string name, double topLevel)
        {
            double top = BaseLevel;
            int index = 0;
            while (index < _storeys.Count && top + _storeys[index].Height <= topLevel)
                top += _storeys[index++].Height;
            var storey = new RobotStorey { Name = name, Height = topLevel - top, Manager = this };
            if (index < _storeys.Count)
                _storeys[index].Height -= storey.Height;
            _storeys.Insert(index, storey);
        }
    }
}
