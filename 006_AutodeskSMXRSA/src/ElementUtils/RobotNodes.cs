/*
 * Creates Robot nodes for the SMX nodes that supports, rigid links and bars reference during
 * import, and creates SMX nodes for Robot nodes during export. Every imported node goes through
 * EnsureRsaNode, which offsets the SMX coordinates. It places the node at a user-requested number
 * when that number is unmapped in the session, or otherwise at the node the structure cache
 * returns for those coordinates. It then records the SMX-to-Robot mapping and tags the SMX node
 * with an "n:<number>" Robot id. One import entry point walks whole model tables; the other
 * handles only entities of non-remove transfer actions, catching errors per action.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;
using RobotOM;

namespace Autodesk.SMX.RSA.ElementUtils {
	class RobotNodes : RobotBaseUtil {
		/// <summary>
		/// CacheNumbers starts empty and is appended to on every EnsureRsaNode call, so a node
		/// referenced several times appears several times.
		/// </summary>
		public RobotNodes(SMXStrategy strategy) : base(strategy) { this.CacheNumbers = new List<long>(); }

		public List<long> CacheNumbers { get; set; }

		/// <summary>
		/// Progress advances once per support or link, not per node, so a line support with many
		/// nodes counts once. Nodes referenced only by bars or area supports are not created here.
		/// </summary>
		internal void ImportRobotNodesFromSmx(RobotOM.RobotStructureCache cache, Dictionary<long, long> userNodesId) {
			SMXModel model = Import.SmxInput.Data;
			MessageStartElementsProcess(typeof(Autodesk.SMX.Core.Schema.Node), model.PointSupports.Count + model.LineSupports.Count + model.RigidLinks.Count);
			foreach (PointSupport ps in model.PointSupports) {
				MessageProcessElement(typeof(Autodesk.SMX.Core.Schema.Node), "");
				this.EnsureRsaNode(cache, ps.Node, userNodesId);
			}
			foreach (LineSupport ls in model.LineSupports) {
				MessageProcessElement(typeof(Autodesk.SMX.Core.Schema.Node), "");
				foreach (long nId in ls.Nodes) { this.EnsureRsaNode(cache, nId, userNodesId); }
			}
			foreach (Autodesk.SMX.Core.Schema.RigidLink rl in model.RigidLinks) {
				MessageProcessElement(typeof(Autodesk.SMX.Core.Schema.Node), "");
				this.EnsureRsaNode(cache, rl.StartNode, userNodesId);
				this.EnsureRsaNode(cache, rl.EndNode, userNodesId);
			}
			MessageEndElementsProcess(typeof(Autodesk.SMX.Core.Schema.Node));
		}

		internal void EnsureRobotNodesFromSmxActions(TransferPlan plan, RobotOM.RobotStructureCache cache, Dictionary<long, long> userNodesId) {
			SMXModel model = Import.SmxInput.Data;
			// Remove actions need no nodes, so they are dropped before grouping by table; bar
			// actions are taken from the full list but only of the Register kind.
			IEnumerable<TransferAction> nonRemoveActions = plan.Actions.Where(a=>(a.Kind != TransferAction.ActionKind.Remove));

			List<TransferAction> psActions = nonRemoveActions.Where(a=>(a.AffectedTable == ETable.PointSupports)).ToList();
			List<TransferAction> lsActions = nonRemoveActions.Where(a => (a.AffectedTable == ETable.LineSupports)).ToList();
			List<TransferAction> asActions = nonRemoveActions.Where(a => (a.AffectedTable == ETable.AreaSupports)).ToList();
			List<TransferAction> rlActions = nonRemoveActions.Where(a => (a.AffectedTable == ETable.RigidLinks)).ToList();
			List<TransferAction> barActions = plan.Actions.Where(a => (a.AffectedTable == ETable.Bars) && (a.Kind == TransferAction.ActionKind.Register)).ToList();

			MessageStartElementsProcess(typeof(Autodesk.SMX.Core.Schema.Node), psActions.Count + lsActions.Count + asActions.Count+rlActions.Count+ barActions.Count);
			foreach (TransferAction tAction in psActions) {
				// Each action has its own try block, so a failure goes to HandleImportException
				// and the remaining actions still run.
				try {
					MessageProcessElement(typeof(Autodesk.SMX.Core.Schema.Node), "");
					foreach (PointSupport ps in plan.getIncomingEntities<Autodesk.SMX.Core.Schema.PointSupport>(tAction)) {
						this.EnsureRsaNode(cache, ps.Node, userNodesId);
					}
				} catch (Exception e) {
					Import.HandleImportException(plan, tAction, e);
				}
			}
			foreach (TransferAction tAction in lsActions) {
				try {
					MessageProcessElement(typeof(Autodesk.SMX.Core.Schema.Node), "");
					foreach (LineSupport ls in plan.getIncomingEntities<Autodesk.SMX.Core.Schema.LineSupport>(tAction)) {
						foreach (long nId in ls.Nodes) { this.EnsureRsaNode(cache, nId, userNodesId); }
					}
				} catch (Exception e) {
					Import.HandleImportException(plan, tAction, e);
				}
			}
			foreach (TransferAction tAction in asActions) {
				try {
					MessageProcessElement(typeof(Autodesk.SMX.Core.Schema.Node), "");
					foreach (AreaSupport asup in plan.getIncomingEntities<Autodesk.SMX.Core.Schema.AreaSupport>(tAction)) {
						foreach (long nId in asup.Contour.Nodes) { this.EnsureRsaNode(cache, nId, userNodesId); }
					}
				} catch (Exception e) {
					Import.HandleImportException(plan, tAction, e);
				}
			}
			foreach (TransferAction tAction in rlActions) {
				try {
					MessageProcessElement(typeof(Autodesk.SMX.Core.Schema.Node), "");
					foreach (Autodesk.SMX.Core.Schema.RigidLink rl in plan.getIncomingEntities<Autodesk.SMX.Core.Schema.RigidLink>(tAction)) {
						this.EnsureRsaNode(cache, rl.StartNode, userNodesId);
						this.EnsureRsaNode(cache, rl.EndNode, userNodesId);
					}
				} catch (Exception e) {
					Import.HandleImportException(plan, tAction, e);
				}
			}
			foreach (TransferAction tAction in barActions) {
				try {
					MessageProcessElement(typeof(Autodesk.SMX.Core.Schema.Node), "");
					foreach (Autodesk.SMX.Core.Schema.Bar bar in plan.getIncomingEntities<Autodesk.SMX.Core.Schema.Bar>(tAction)) {
						// Called through Import.Nodes rather than this, so bar node numbers are
						// appended to the CacheNumbers of the object held there.
						Import.Nodes.EnsureRsaNode(cache, bar.StartNode, userNodesId);
						Import.Nodes.EnsureRsaNode(cache, bar.EndNode, userNodesId);
					}
				} catch (Exception e) {
					Import.HandleImportException(plan, tAction, e);
				}
			}
			MessageEndElementsProcess(typeof(Autodesk.SMX.Core.Schema.Node));
		}

		/// <summary>
		/// Returns the Robot node number used for an SMX node id; the id is looked up in the
		/// input's NodesById.
		/// </summary>
		internal long EnsureRsaNode(RobotOM.RobotStructureCache cache, long smxNodeId, Dictionary<long, long> userNodesId) {
			Autodesk.SMX.Core.Schema.Node n = Import.SmxInput.Data.NodesById[smxNodeId];
			long id;
			long nodeNumber;
			// A missing entry becomes 0, which fails the positive check below and so falls to the
			// coordinate lookup.
			if(!userNodesId.TryGetValue(n.Id, out nodeNumber)) { nodeNumber = 0; }
			double[] pos = {n.X, n.Y, n.Z};
			RobotBaseUtil.OffsetWithVector(n, Import.OffsetVector, ref pos);

			// A requested number is used only when no SMX node is already mapped to it. Example:
			// requested 5 with 5 unmapped adds node 5 at the offset position; if 5 is already
			// mapped, EnsureNodeExist returns a number for those coordinates instead.
			if ((nodeNumber > 0) && (!Import.SessionData.NodesIdMap.ByNativeId.ContainsKey(nodeNumber))) {
				id = nodeNumber;
				// Convert.ToInt32 throws OverflowException for numbers above Int32.MaxValue.
				int nodeIndex = Convert.ToInt32(nodeNumber);
				cache.AddNode(nodeIndex, pos[0], pos[1], pos[2]);
				this.CacheNumbers.Add(id);
			}else {
				id = cache.EnsureNodeExist(pos[0], pos[1], pos[2]);
				this.CacheNumbers.Add(id);
			}
			// The mapping and the Robot id are written on every call, including repeated calls for
			// the same SMX node.
			Import.SessionData.NodesIdMap.AddMap(smxNodeId, id);
			ExternalSmxParams.SetSmxRobotId(n, GenerateNodeRobotId(id));

			return id;
		}

		/// <summary>
		/// Example: 12 gives "n:12"; DecodeNodeNumberFromRobotId reverses it.
		/// </summary>
		public static string GenerateNodeRobotId(long rsaNodeNumber) {
			return "n:" + rsaNodeNumber.ToString();
		}

		/// <summary>
		/// Returns null for null, for strings that don't split into exactly two parts on ':', or
		/// when the second part isn't an int; the prefix is not checked. Examples: "n:12" gives 12,
		/// while "n:1:2" and "n:x" give null.
		/// </summary>
		public static Int32? DecodeNodeNumberFromRobotId(string robotId) {
			if (robotId == null) { return (null); }
			string[] chunks = robotId.Split(':');
			int nodeNum;
			if ((chunks.Length == 2) && int.TryParse(chunks[1], out nodeNum)) {
				return (nodeNum);
			}
			return (null);
		}

		/// <summary>
		/// The model's EnsureNode receives the node's point and may return an existing SMX node
		/// there; that node's Robot id is then set from this Robot node's number.
		/// </summary>
		internal Autodesk.SMX.Core.Schema.Node EnsureSmxNode(Autodesk.SMX.Core.Schema.SMXModel smxModel, RobotOM.RobotNode rsaNode) {
			Autodesk.SMX.Core.Schema.Node n = smxModel.EnsureNode(RobotBaseUtil.Node2Point3D(rsaNode));
			ExternalSmxParams.SetSmxRobotId(n, GenerateNodeRobotId(rsaNode.Number));
			return (n);
		}
		internal void ExportNodesToSmx() {
			SessionData session = Export.SessionData;
			Autodesk.SMX.Core.Model mdl = Export.SmxOutput;
			// With ExportAll every node is taken, otherwise only nodes whose numbers are in
			// NodesSelection. The list is materialized so the progress count and the loop see the
			// same nodes.
			IEnumerable<RobotNode> nodes = RobotBaseUtil.RobotCollection2Enumerable<RobotNode>(Export.Structure.Nodes.GetAll()).Where(nodeRsa => ((Export.Settings.SelectionMode == ExportSettings.ExportSelectionMode.ExportAll) || (Export.Settings.NodesSelection.Contains(nodeRsa.Number))));
			List<RobotNode> nodesL = nodes.ToList();
			MessageStartElementsProcess(typeof(Autodesk.SMX.Core.Schema.Node), nodesL.Count);
			foreach (RobotNode nodeRsa in nodesL) {
				// Same steps as EnsureSmxNode, applied to the export output model.
				Autodesk.SMX.Core.Schema.Node nodeSmx = mdl.Data.EnsureNode(RobotBaseUtil.Node2Point3D(nodeRsa));
				ExternalSmxParams.SetSmxRobotId(nodeSmx, GenerateNodeRobotId(nodeRsa.Number));
			}
			MessageEndElementsProcess(typeof(Autodesk.SMX.Core.Schema.Node));
		}

	}
}
