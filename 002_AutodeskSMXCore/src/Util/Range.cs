using System.Collections.Generic;
using System.Linq;

namespace Autodesk.SMX.Core
{
    /// <summary>
    /// A set of disjoint intervals on a line, starting as one interval, from which parts are removed.
    /// </summary>
    public class Range
    {
        /// <summary>
        /// One interval of a Range.
        /// </summary>
        public class SimpleRange
        {
            public SimpleRange(double start, double end)
            {
                Start = start;
                End = end;
            }

            public double Start { get; }

            public double End { get; }
        }

        readonly List<SimpleRange> _ranges = new List<SimpleRange>();

        public Range(double start, double end)
        {
            AddIfNotEmpty(_ranges, start, end);
        }

        /// <summary>
        /// The remaining intervals in increasing order; none is shorter than Geometry.Eps.
        /// </summary>
        public IEnumerable<SimpleRange> SimpleRanges
        {
            get { return _ranges.ToList(); }
        }

        public void RemoveRange(double from, double to)
        {
            var remaining = new List<SimpleRange>();
            foreach (var range in _ranges)
            {
                if (to <= range.Start || from >= range.End)
                {
                    remaining.Add(range);
                    continue;
                }
                AddIfNotEmpty(remaining, range.Start, from);
                AddIfNotEmpty(remaining, to, range.End);
            }
            _ranges.Clear();
            _ranges.AddRange(remaining);
        }

        static void AddIfNotEmpty(List<SimpleRange> ranges, double start, double end)
        {
            if (end - start > Geometry.Eps) ranges.Add(new SimpleRange(start, end));
        }
    }
}
