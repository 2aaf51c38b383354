/*
 * Holds whether an export covers everything or only a selection, plus the selected node and object
 * numbers; SetSelection copies both sequences into new hash sets, so duplicate numbers collapse
 * and later changes to the caller's lists have no effect.
 */
using System.Collections.Generic;

namespace Autodesk.SMX.RSA
{
	internal class ExportSettings {
		internal enum ExportSelectionMode {
			ExportAll,
			ExportSelectionOnly,
		}

		public ExportSelectionMode SelectionMode { get; set; }
		public HashSet<long> ObjectsSelection { get; set; }
		public HashSet<long> NodesSelection { get; set; }

		internal void SetSelection(IEnumerable<long> nodesSelection, IEnumerable<long> objectsSelection) {
			ObjectsSelection = new HashSet<long>(objectsSelection);
			NodesSelection = new HashSet<long>(nodesSelection);

		}
	}
}
