using System.Collections.Generic;

namespace Autodesk.SMX.RSA {
	using RobotOM;
	using SMX.Core;

	public class SMXExporter : RobotAccess {
		internal SMXExportStrategy ExportStrategy { get { return (SMXExportStrategy)_strategy; } }

		public SMXExporter(RobotApplication robotApp, IObserver observer)
				: base(robotApp) {
			_strategy = new SMXExportStrategy(this, observer);
		}

		/// <summary>
		/// Exports to SMX all robot nodes and objects.
		/// </summary>
		/// <returns>Exported SMX model.</returns>
		public SMX.Core.Model ExportToSmx() {
			return ExportStrategy.ExportToSmx();
		}
		/// <summary>
		/// Exports selected robot nodes and objects to SMX.
		/// </summary>
		/// <param name="nodesSelection">Numbers of the selected robot nodes.</param>
		/// <param name="objectsSelection">Numbers of the selected robot objects.</param>
		/// <returns>Exported SMX model.</returns>
		public SMX.Core.Model ExportToSmx(List<long> nodesSelection, List<long> objectsSelection) {
			return ExportStrategy.ExportToSmx(nodesSelection, objectsSelection);
		}
	}
}
