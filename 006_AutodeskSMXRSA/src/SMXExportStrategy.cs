/*
 * Builds an SMX model from the current RSA project. Both public ExportToSmx overloads set the
 * selection mode in Settings and then run one shared pipeline. The pipeline loads session maps and
 * any embedded SMX from RSA parameters, then exports nodes, bars, panels, supports, loads, rigid
 * links and levels into SmxOutput. Finally it records the selection and merges foreign attributes
 * and unknown elements from the embedded model. An ExceptionProcessAbort anywhere in that pipeline
 * makes the export return null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RobotOM;
using Autodesk.SMX.Core;

namespace Autodesk.SMX.RSA {
	using Generator;
	using ElementUtils;

	internal class SMXExportStrategy : SMXStrategy {
		internal SessionData SessionData { get; private set; }
		internal SMX.Core.Model EmbededSmx { get; private set; }
		internal SMX.Core.Model SmxOutput { get; private set; }
		internal ExportSettings Settings { get; private set; }

		public SMXExportStrategy(RobotAccess robotAccess, IObserver observer)
				: base(robotAccess, observer) {
			Sections.InitContentGenerator();
			this.Settings = new ExportSettings();
		}
		public SMX.Core.Model ExportToSmx() {
			Settings.SelectionMode = ExportSettings.ExportSelectionMode.ExportAll;

			return ExportToSmxInternal();
		}
		private SMX.Core.Model ExportToSmxInternal() {
			try {
				InitDataFromParams();

				SmxOutput = new SMX.Core.Model();

				// export nodes
				Nodes.ExportNodesToSmx();

				// export bars
				Bars.ExportBarsToSmx();
				// export panels
				Panels.ExportPanelsToSmx();

				// export supports
				Supports.ExportSupportsToSmx();
				// export loads
				Loads.ExportLoadsToSmx();

				// export rigid links
				RigidLinks.ExportRigidLinksToSmx();

				// export levels
				Levels.ExportLevelsToSmx();

				// For a selection, node numbers become node ids through
				// RobotNodes.GenerateNodeRobotId and object numbers become their plain decimal
				// strings; exporting all takes every RobotId present in the output.
				if (this.Settings.SelectionMode == ExportSettings.ExportSelectionMode.ExportSelectionOnly) {
					SmxOutput.Data.Selection = true;
					ExternalSmxParams.SetRobotSelection(SmxOutput, GetSelectionFromRsa(SmxOutput, Settings.NodesSelection, Settings.ObjectsSelection));
				} else { // Export all
					SmxOutput.Data.Selection = false;
					ExternalSmxParams.SetRobotSelection(SmxOutput, SmxOutput.GetFullSelection(ExternalSmxParams.AttrNameRobotId));
				}

				// merge foreign stuff
				SmxOutput.Data.ForeignIdName = ExternalSmxParams.AttrNameRobotId;
				// ForeignIdName is assigned on the line above because the merge is keyed on that
				// attribute name.
				SmxOutput.MergeForeignAttribsAndElemsFrom(EmbededSmx, SmxOutput.Data.ForeignIdName, mergeUnknownElements: true);

				return SmxOutput;
			} catch (SMX.Core.ExceptionProcessAbort) {
				return null;
			}
		}

		//creates selection strings from robot Ids
		private IEnumerable<string> GetSelectionFromRsa(SMX.Core.Model SmxOutput, IEnumerable<long> robotNodesNumbers, IEnumerable<long> robotObjectsNumbers) {
			return robotNodesNumbers.Select(numberInt => RobotNodes.GenerateNodeRobotId(numberInt))
									.Concat(robotObjectsNumbers.Select(n => n.ToString()))
									.ToList(); //ToList to avoid dulicated calculations when returning eg. resultList.Count()
		}

		public SMX.Core.Model ExportToSmx(List<long> nodesSelection, List<long> objectsSelection) {
			Settings.SelectionMode = ExportSettings.ExportSelectionMode.ExportSelectionOnly;
			Settings.SetSelection(nodesSelection, objectsSelection);

			return ExportToSmxInternal();
		}

		/// <summary>
		/// When stored session data exists, its bar, object, edge, object-node and load maps are
		/// kept, while the section, thickness, material, node and load-case maps are replaced with
		/// empty ones; with no stored data, every map starts empty.
		/// </summary>
		private void InitDataFromParams() {
			SessionData = GetSessionDataFromParams();
			if (SessionData == null) {
				SessionData = new SessionData();
			} else {
				SessionData.SectionsMap = new SectionsMap();
				SessionData.ThicknessMap = new ThicknessMap();
				SessionData.MaterialsMap = new MaterialsMap();
				SessionData.NodesIdMap = new IdMapNTo1();
				SessionData.LoadCasesIdMap = new IdMap1To1();
			}

			// A missing embedded model becomes an empty one, so the later merge always has a
			// source.
			EmbededSmx = GetEmbededSmxFromParams();
			if (EmbededSmx == null) {
				EmbededSmx = new SMX.Core.Model();
			}
		}
	}
}
