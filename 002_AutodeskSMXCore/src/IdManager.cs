/*
 * Keeps a set of used ids and a cursor that FreeId moves forward past them. Only Reset empties the
 * set and moves the cursor back to 1.
 */
using System.Collections.Generic;

namespace Autodesk.SMX.Core
{
    /// <summary>
    /// Hands out unused positive ids for one id space of the model.
    /// </summary>
    public class IdManager
    {
        private readonly HashSet<long> _usedIds = new HashSet<long>();
        private long _nextCandidate = 1;

        public void RegisterIds(IEnumerable<long> ids)
        {
            foreach (long id in ids)
                RegisterId(id);
        }

        public void RegisterId(long id)
        {
            _usedIds.Add(id);
        }

        public long FreeId
        {
            get
            {
                // Reading FreeId does not register the result: with 1 and 2 used it gives 3, and
                // it gives 3 again until RegisterId(3).
                while (_usedIds.Contains(_nextCandidate))
                    _nextCandidate++;
                return _nextCandidate;
            }
        }

        public void Reset()
        {
            _usedIds.Clear();
            _nextCandidate = 1;
        }
    }
}
