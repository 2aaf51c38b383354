/*
 * Moves structural supports between an SMX model and a Robot structure through RobotOM in three
 * ways: bulk import, export, and incremental transfer driven by a TransferPlan. Point, line and
 * area supports follow one pattern. A support type becomes a named Robot support label, and an
 * existing label with equal data is reused where one is found. That label is then set on a node,
 * an object edge or a whole object. Each placed support gets a string robot id ("ps:", "ls:" or
 * "as:" plus Robot numbers) stored through ExternalSmxParams, which the transfer update and delete
 * paths decode to find the Robot entity again. Import paths read node, edge and object maps from
 * Import.SessionData, so those must be filled before supports are processed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RobotOM;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;
using System.Windows.Media.Media3D;

namespace Autodesk.SMX.RSA.ElementUtils
{
	/// <summary>
	/// Reads Import state on the import and transfer paths and Export state on the export path.
	/// Label creation and lookup go through _strategy.Structure, and the progress messages and
	/// FEET2METERS come from RobotBaseUtil.
	/// </summary>
	internal class RobotSupports : RobotBaseUtil
	{
		public RobotSupports(SMXStrategy strategy) : base(strategy)
		{

		}

		#region Import

		/// <summary>
		/// Runs point, then line, then area. Each pass builds its own label table keyed by SMX type
		/// id and then applies it, so the passes share nothing but the Robot structure and the
		/// session maps.
		/// </summary>
		internal void ImportSupportsFromSmx()
		{
			ImportPointSupportsFromSmx();
			ImportLineSupportFromSmx();
			ImportAreaSupportFromSmx();
		}

		/// <summary>
		/// Works in two phases. First every PointSupportType becomes a Robot label name. Then each
		/// PointSupport puts the label of its type on the Robot node mapped from its SMX node.
		/// </summary>
		private void ImportPointSupportsFromSmx()
		{
			//
			// Create the labels first
			MessageStartElementsProcess(typeof(PointSupportType), Import.SmxInput.Data.PointSupportTypes.Count);

			// Maps SMX type id to Robot label name. EnsureNodeSupportLabel may return the name of
			// an existing equal label, so several type ids can share one name; a null name is
			// stored if the label or its data could not be obtained.
			Dictionary<long, string> nativeSupportLabels = new Dictionary<long, string>();
			foreach (PointSupportType pointSupportType in Import.SmxInput.Data.PointSupportTypes)
			{
				MessageProcessElement(typeof(PointSupportType), pointSupportType.Id);
				nativeSupportLabels.Add(pointSupportType.Id, EnsureNodeSupportLabel(pointSupportType));
			}

			// Create a support to be used on augmented footing nodes
			if (Import.SmxInput.Data.PointSupports.Any(ps => ps.Origin != BoundaryConditionOrigin.kUserDefined))
				nativeSupportLabels.Add(0, EnsureNodeSupportLabel(CreatePointSupportForFooting()));


			// Key 0 holds the footing label, built from a default PointSupportType, and is filled
			// only when at least one support is not kUserDefined. The fallback to key 0 below is
			// taken only for such supports, so the entry exists whenever it is read.
			MessageEndElementsProcess(typeof(PointSupportType));

			//
			// Now apply them on the nodes

			MessageStartElementsProcess(typeof(PointSupport), Import.SmxInput.Data.PointSupports.Count);

			foreach (PointSupport pointSupport in Import.SmxInput.Data.PointSupports)
			{
				MessageProcessElement(typeof(PointSupport), pointSupport.Id);

				// The support's own type id is tried first, then key 0 for footing-origin
				// supports. With neither, the support is skipped and gets no robot id. Example: a
				// kUserDefined support with type id 7, when the input has no type 7, is left out.
				string label = "";
				if (nativeSupportLabels.ContainsKey(pointSupport.PointSupportTypeId))
					label = nativeSupportLabels[pointSupport.PointSupportTypeId];
				else if (pointSupport.Origin != BoundaryConditionOrigin.kUserDefined) // Node support on augmented footings 
					label = nativeSupportLabels[0];
				else
					continue;

				// Maps the SMX node id to a Robot node number through NodesIdMap and narrows
				// NativeId with Convert.ToInt32. The node must already have been imported and
				// mapped.
				int rsaNodeNumber = Convert.ToInt32(Import.SessionData.NodesIdMap.BySmxId[pointSupport.Node].NativeId);
				RobotNode rsaNode = (RobotNode)Import.Structure.Nodes.Get(rsaNodeNumber);

				rsaNode.SetLabel(IRobotLabelType.I_LT_SUPPORT, label);

				// The id takes the form "ps:<node number>", e.g. "ps:15" for Robot node 15.
				// DeletePointSupportFromSmxAction does not decode this id; it decodes the node's
				// own robot id instead.
				ExternalSmxParams.SetSmxRobotId(pointSupport, GeneratePointSupportRobotId(rsaNodeNumber));
			}

			MessageEndElementsProcess(typeof(PointSupport));
		}

		/// <summary>
		/// Same two-phase layout as the point import, with one difference. Each LineSupport is a
		/// chain of SMX nodes, and the label is applied segment by segment on Robot object edges.
		/// </summary>
		private void ImportLineSupportFromSmx()
		{
			//
			// Create the labels first
			MessageStartElementsProcess(typeof(LineSupportType), Import.SmxInput.Data.LineSupportTypes.Count);

			Dictionary<long, string> nativeSupportLabels = new Dictionary<long, string>();
			foreach (LineSupportType lineSupportType in Import.SmxInput.Data.LineSupportTypes)
			{
				MessageProcessElement(typeof(LineSupportType), lineSupportType.Id);
				nativeSupportLabels.Add(lineSupportType.Id, EnsureLineSupportLabel(lineSupportType));
			}

			// Create a support to be used on augmented footing nodes
			if (Import.SmxInput.Data.LineSupports.Any(ps => ps.Origin != BoundaryConditionOrigin.kUserDefined))
				nativeSupportLabels.Add(0, EnsureLineSupportLabel(CreateLineSupportForFooting()));

			MessageEndElementsProcess(typeof(LineSupportType));

			//
			// Now apply them on RSA edges

			MessageStartElementsProcess(typeof(LineSupport), Import.SmxInput.Data.LineSupports.Count);

			foreach (LineSupport lineSupport in Import.SmxInput.Data.LineSupports)
			{
				MessageProcessElement(typeof(LineSupport), lineSupport.Id);

				string label = "";
				if (nativeSupportLabels.ContainsKey(lineSupport.LineSupportTypeId))
					label = nativeSupportLabels[lineSupport.LineSupportTypeId];
				else if (lineSupport.Origin != BoundaryConditionOrigin.kUserDefined) // Node support on augmented footings 
					label = nativeSupportLabels[0];
				else
					continue;

				var lineSupportNodes = lineSupport.Nodes;
				// Walks consecutive node pairs; the loop index points at the right node of each
				// pair. A support with nodes [a, b, c] gives segments (a,b) and (b,c), and a
				// support with one node or none gives no segment.
				for (int leftNodeIndexFrom0 = 1; leftNodeIndexFrom0 < lineSupportNodes.Count; leftNodeIndexFrom0++)
				{
					long leftSmxNodeId = lineSupportNodes[leftNodeIndexFrom0 - 1];
					long rightSmxNodeId = lineSupportNodes[leftNodeIndexFrom0];

					RobotObjEdge rsaEdge = null;
					Tuple<RobotObjObject, int> rsaEdgeInfo = null;
					// Equal consecutive ids would form a zero-length segment, so that pair gets no
					// edge, no label and no id.
					if (leftSmxNodeId != rightSmxNodeId)
					{
						// An existing edge is used only when both nodes are recorded on Robot
						// edges and share at least one EdgeInfo. Intersect relies on EdgeInfo
						// equality, and when several edges are shared the first is taken.
						if (Import.SessionData.SmxNodesOnRsaEdgesIdMap.BySmxId.ContainsKey(leftSmxNodeId) &&
							Import.SessionData.SmxNodesOnRsaEdgesIdMap.BySmxId.ContainsKey(rightSmxNodeId))
						{
							IEnumerable <EdgeInfo> edge = Import.SessionData.SmxNodesOnRsaEdgesIdMap.BySmxId[leftSmxNodeId]
								.Select(e => e.RsaEdgeInfo)
								.Intersect(Import.SessionData.SmxNodesOnRsaEdgesIdMap.BySmxId[rightSmxNodeId].Select(e => e.RsaEdgeInfo));

							if (edge.Count() > 0)
							{
								int rsaObjNumber = Convert.ToInt32(edge.First().ObjectRsaId);
								RobotObjObject rsaObj = (RobotObjObject)Import.Structure.Objects.Get(rsaObjNumber);
								int rsaEdgeIndex = edge.First().EdgeIndexFrom1;

								// EdgeIndexFrom1 goes straight into Edges.Get, so edge indexes are
								// 1-based here and in every "ls:" id.
								rsaEdge = (RobotObjEdge)rsaObj.Main.Edges.Get(rsaEdgeIndex);
								rsaEdgeInfo = new Tuple<RobotObjObject, int>(rsaObj, rsaEdgeIndex);
							}
						}

						// not found => create a straight segment
						if (rsaEdge == null)
						{
							// When no shared edge is found, a two-point polyline is created
							// between the node coordinates and its edge 1 carries the label. The
							// value returned by CreateRobotPolyline is used as an object number.
							int indexOfRsaEdge =   Import.Panels.CreateRobotPolyline(
								new Point3D[] {
										SMXModel.Node2Point3D(Import.SmxInput.Data.NodesById[leftSmxNodeId]),
										SMXModel.Node2Point3D(Import.SmxInput.Data.NodesById[rightSmxNodeId]) });

							RobotObjObject rsaObj = (RobotObjObject)Import.Structure.Objects.Get(indexOfRsaEdge);
							rsaEdge = (RobotObjEdge)rsaObj.Main.Edges.Get(1);
							rsaEdgeInfo = new Tuple<RobotObjObject, int>(rsaObj, 1);
						}

						if (rsaEdge != null)
						{
							rsaEdge.SetLabel(IRobotLabelType.I_LT_SUPPORT, label);

							// Sets an id of the form "ls:<object number>:<edge index>", e.g.
							// "ls:42:3" for edge 3 of object 42. This runs once per segment of a
							// multi-segment support.
							if (rsaEdgeInfo !=  null)
								ExternalSmxParams.SetSmxRobotId(lineSupport, GenerateLineSupportRobotId(rsaEdgeInfo.Item1.Number, rsaEdgeInfo.Item2));
						}
					}
				}
			}

			MessageEndElementsProcess(typeof(LineSupport));
		}

		/// <summary>
		/// Two-phase like the others. Each AreaSupport is matched to a Robot object through the SMX
		/// nodes of its contour, and the label goes on the whole object.
		/// </summary>
		private void ImportAreaSupportFromSmx()
		{
			//
			// Create the labels first
			MessageStartElementsProcess(typeof(AreaSupportType), Import.SmxInput.Data.AreaSupportTypes.Count);

			Dictionary<long, string> nativeSupportLabels = new Dictionary<long, string>();
			foreach (AreaSupportType areaSupportType in Import.SmxInput.Data.AreaSupportTypes)
			{
				MessageProcessElement(typeof(AreaSupportType), areaSupportType.Id);
				nativeSupportLabels.Add(areaSupportType.Id, EnsureAreaSupportLabel(areaSupportType));
			}

			// Create a support to be used on augmented footing nodes
			if (Import.SmxInput.Data.AreaSupports.Any(ps => ps.Origin != BoundaryConditionOrigin.kUserDefined))
				nativeSupportLabels.Add(0, EnsureAreaSupportLabel(CreateAreaSupportForFooting()));

			MessageEndElementsProcess(typeof(AreaSupportType));

			//
			// Now apply them on RSA panels

			MessageStartElementsProcess(typeof(AreaSupport), Import.SmxInput.Data.AreaSupports.Count);

			foreach (AreaSupport areaSupport in Import.SmxInput.Data.AreaSupports)
			{
				MessageProcessElement(typeof(AreaSupport), areaSupport.Id);

				string label = "";
				if (nativeSupportLabels.ContainsKey(areaSupport.AreaSupportTypeId))
					label = nativeSupportLabels[areaSupport.AreaSupportTypeId];
				else if (areaSupport.Origin != BoundaryConditionOrigin.kUserDefined) // Area support on augmented footings 
					label = nativeSupportLabels[0];
				else
					continue;

				RobotObjObject rsaAreaSupportObj = null;
				{
					// Uses the tessellated contour node ids. A support whose contour has no nodes
					// is skipped and gets no robot id.
					var contourNodes = areaSupport.Contour.GetNodesWithTessellation();
					if (contourNodes.Count() == 0)
						continue;

					// Candidates start as every Robot object number in SmxNodesOnRsaObjectsIdMap.
					// Intersecting with each contour node's objects leaves the objects that hold
					// all contour nodes. Example: objects {3, 8, 9}, node A on {3, 8} and node B
					// on {8} leave {8}. A node missing from the map contributes an empty list and
					// empties the set.
					IEnumerable<long> matchingRsaObjectsIds = new HashSet<long>(Import.SessionData.SmxNodesOnRsaObjectsIdMap.Select(e => e.NativeId));

					foreach (long contourSmxNodeId in contourNodes)
					{
						int contourNodeId = (int)contourSmxNodeId;

						IEnumerable<long> nodeRsaObjects = new List<long>();
						if (Import.SessionData.SmxNodesOnRsaObjectsIdMap.BySmxId.ContainsKey(contourNodeId))
							nodeRsaObjects = Import.SessionData.SmxNodesOnRsaObjectsIdMap.BySmxId[contourNodeId].Select(e => e.NativeId); 

						matchingRsaObjectsIds = matchingRsaObjectsIds.Intersect(nodeRsaObjects);
					}

					// When several objects remain, the first in enumeration order is used.
					if (matchingRsaObjectsIds.Count() > 0)
					{
						int rsaObjIndex = Convert.ToInt32(matchingRsaObjectsIds.First());
						rsaAreaSupportObj = (RobotObjObject)Import.Structure.Objects.Get(rsaObjIndex);
					}

					// Fallback when no object holds every contour node. Each object touching any
					// contour node is mapped back to its SMX panel, and every object whose panel
					// has a face intersecting the support contour is labelled. rsaAreaSupportObj
					// stays null, so the block after this one does not repeat the work.
					if (rsaAreaSupportObj == null)
					{
						// The Contains check drops duplicates while keeping the order in which
						// objects were first seen.
						List<long> uniquePanelsIds = new List<long>();
						foreach (long contourNodeId in contourNodes)
						{
							IEnumerable<long> rsaObjectsIds = new List<long>();
							if (Import.SessionData.SmxNodesOnRsaObjectsIdMap.BySmxId.ContainsKey(contourNodeId))
								rsaObjectsIds = Import.SessionData.SmxNodesOnRsaObjectsIdMap.BySmxId[contourNodeId].Select(e => e.NativeId); 

							foreach (long rsaObjectId in rsaObjectsIds)
							{
								if (!uniquePanelsIds.Contains(rsaObjectId))
									uniquePanelsIds.Add(rsaObjectId);
							}
						}

						foreach (long rsaObjectId in uniquePanelsIds)
						{
							long smxPanelId = 0;
							// Any exception from this lookup is treated as panel id 0, which the
							// following test skips.
							try
							{
								smxPanelId = Import.SessionData.ObjectsIdMap.ByNativeId[rsaObjectId].SmxId;
							}
							catch (Exception)
							{
								smxPanelId = 0;
							}

							if (smxPanelId > 0)
							{
								Panel smxPanel = Import.SmxInput.Data.PanelsById[smxPanelId];
								if (smxPanel != null)
								{
									for (int i = 0; i < smxPanel.Faces.Count; ++i)
									{
										var smxContour = smxPanel.Faces[i];
										if (smxContour == null)
											continue;

										// A non-empty intersection list counts as overlap. An
										// object is labelled and its id set once for each
										// overlapping face, and several objects can receive the
										// same label.
										if (Geometry.GetIntersectionsWithContour3D(
											smxContour.GetNodesWithTessellation(), 
											contourNodes, 
											false, false,
											Import.SmxInput.Data).Count > 0)
										{
											int rsaObjIndex = Convert.ToInt32(rsaObjectId);
											RobotObjObject rsaObj = (RobotObjObject)Import.Structure.Objects.Get(rsaObjIndex);
											if (rsaObj != null)
											{
												rsaObj.SetLabel(IRobotLabelType.I_LT_SUPPORT, label);

												ExternalSmxParams.SetSmxRobotId(areaSupport, GenerateAreaSupportRobotId(rsaObj.Number));
											}
										}
									}
								}
							}
						}
					}
				}

				// Reached only on the first path, where one object held every contour node.
				if (rsaAreaSupportObj != null)
				{
					rsaAreaSupportObj.SetLabel(IRobotLabelType.I_LT_SUPPORT, label);

					ExternalSmxParams.SetSmxRobotId(areaSupport, GenerateAreaSupportRobotId(rsaAreaSupportObj.Number));
				}
			}

			MessageEndElementsProcess(typeof(AreaSupport));
		}

		/// <summary>
		/// Returns a PointSupportType with only its constructor defaults. It serves as the footing
		/// template both for the key 0 label and as the fallback type in the transfer paths.
		/// </summary>
		private PointSupportType CreatePointSupportForFooting()
		{
			PointSupportType pointSupportType = new PointSupportType();

			return pointSupportType;
		}

		/// <summary>
		/// Line counterpart of CreatePointSupportForFooting: a type with constructor defaults only.
		/// </summary>
		private LineSupportType CreateLineSupportForFooting()
		{
			LineSupportType lineSupportType = new LineSupportType();

			return lineSupportType;
		}

		/// <summary>
		/// Area counterpart: a type with constructor defaults only; the transfer area path does not
		/// use it as a fallback.
		/// </summary>
		private AreaSupportType CreateAreaSupportForFooting()
		{
			AreaSupportType areaSupportType = new AreaSupportType();

			return areaSupportType;
		}

		/// <summary>
		/// Starts from the base name derived from the fixities. While IsAvailable reports true for
		/// a support label of that name, the label's data is read back as a PointSupportType and
		/// compared with the wanted type; a match returns that name with true. Otherwise
		/// NextLabelName gives the next candidate. The first name for which IsAvailable is false
		/// comes back with false, for EnsureNodeSupportLabel to create.
		/// </summary>
		private bool FindLabelMatchingNodeSupport(PointSupportType pointSupportType, out string foundOrFirstFree)
		{
			string labelBaseName = GetNodeSupportLabelBaseName(pointSupportType);

			while (Import.Structure.Labels.IsAvailable(IRobotLabelType.I_LT_SUPPORT, labelBaseName))
			{
				if (pointSupportType.CompareTo(GetNodeSupportTypeFromLabel(labelBaseName)))
				{
					foundOrFirstFree = labelBaseName;
					return true;
				}

				labelBaseName = RobotLabels.NextLabelName(labelBaseName);
			}

			foundOrFirstFree = labelBaseName;
			return false;
		}

		/// <summary>
		/// Same search as FindLabelMatchingNodeSupport, using line base names and a LineSupportType
		/// comparison.
		/// </summary>
		private bool FindLabelMatchingLineSupport(LineSupportType lineSupportType, out string foundOrFirstFree)
		{
			string labelBaseName = GetLineSupportLabelBaseName(lineSupportType);

			while (Import.Structure.Labels.IsAvailable(IRobotLabelType.I_LT_SUPPORT, labelBaseName))
			{
				if (lineSupportType.CompareTo(GetLineSupportTypeFromLabel(labelBaseName)))
				{
					foundOrFirstFree = labelBaseName;
					return true;
				}

				labelBaseName = RobotLabels.NextLabelName(labelBaseName);
			}

			foundOrFirstFree = labelBaseName;
			return false;
		}

		/// <summary>
		/// Same search as FindLabelMatchingNodeSupport, using area base names and an
		/// AreaSupportType comparison.
		/// </summary>
		private bool FindLabelMatchingAreaSupport(AreaSupportType areaSupportType, out string foundOrFirstFree)
		{
			string labelBaseName = GetAreaSupportLabelBaseName(areaSupportType);

			while (Import.Structure.Labels.IsAvailable(IRobotLabelType.I_LT_SUPPORT, labelBaseName))
			{
				if (areaSupportType.CompareTo(GetAreaSupportTypeFromLabel(labelBaseName)))
				{
					foundOrFirstFree = labelBaseName;
					return true;
				}

				labelBaseName = RobotLabels.NextLabelName(labelBaseName);
			}

			foundOrFirstFree = labelBaseName;
			return false;
		}

		/// <summary>
		/// Reads the support label of this name and converts its RobotNodeSupportData back to SMX.
		/// Returns null when the label or its data is missing.
		/// </summary>
		private PointSupportType GetNodeSupportTypeFromLabel(string name)
		{
			var label = _strategy.Structure.Labels.Get(IRobotLabelType.I_LT_SUPPORT, name);
			if (label == null)
				return null;

			var rsaPointSupportData = (RobotNodeSupportData)label.Data;
			if (rsaPointSupportData == null)
				return null;

			return CreateSmxPointSupportTypeFromRsa(rsaPointSupportData);
		}

		/// <summary>
		/// Undoes the writes in EnsureNodeSupportLabel. Fixity comes from GetSmxDegOfFreedom with
		/// the matching stiffness, K is copied as is, and H is multiplied by PI/180. Example:
		/// RXSpring 1.0 is written as HX ≈ 57.2958 and read back as 1.0.
		/// </summary>
		private PointSupportType CreateSmxPointSupportTypeFromRsa(RobotNodeSupportData supportData)
		{
			return new PointSupportType()
			{
				UX = GetSmxDegOfFreedom(supportData.UX, supportData.KX),
				UY = GetSmxDegOfFreedom(supportData.UY, supportData.KY),
				UZ = GetSmxDegOfFreedom(supportData.UZ, supportData.KZ),

				RX = GetSmxDegOfFreedom(supportData.RX, supportData.HX),
				RY = GetSmxDegOfFreedom(supportData.RY, supportData.HY),
				RZ = GetSmxDegOfFreedom(supportData.RZ, supportData.HZ),

				UXSpring = supportData.KX,
				UYSpring = supportData.KY,
				UZSpring = supportData.KZ,

				RXSpring = supportData.HX * Math.PI / 180, // inverted formula
				RYSpring = supportData.HY * Math.PI / 180, // see Robot's interop documentation
				RZSpring = supportData.HZ * Math.PI / 180, // "Spring stiffness of restrained elements for rotations [N-m/rad]"
			};
		}

		/// <summary>
		/// Line counterpart of GetNodeSupportTypeFromLabel; the label data is read through the same
		/// RobotNodeSupportData type.
		/// </summary>
		private LineSupportType GetLineSupportTypeFromLabel(string name)
		{
			var label = _strategy.Structure.Labels.Get(IRobotLabelType.I_LT_SUPPORT, name);

			if (label == null)
				return null;

			var rsaLinearSupportData = (RobotNodeSupportData)label.Data;
			if (rsaLinearSupportData == null)
				return null;

			return CreateSmxLinearSupportTypeFromRsa(rsaLinearSupportData);
		}

		/// <summary>
		/// Line variant of the conversion. H is also divided by FEET2METERS, undoing the
		/// multiplication in EnsureLineSupportLabel, so a value written through a label reads back
		/// unchanged. Translational stiffness K is copied unchanged in both directions.
		/// </summary>
		public LineSupportType CreateSmxLinearSupportTypeFromRsa(RobotNodeSupportData supportData)
		{
			return new LineSupportType()
			{
				UX = GetSmxDegOfFreedom(supportData.UX, supportData.KX),
				UY = GetSmxDegOfFreedom(supportData.UY, supportData.KY),
				UZ = GetSmxDegOfFreedom(supportData.UZ, supportData.KZ),

				RX = GetSmxDegOfFreedom(supportData.RX, supportData.HX),
				RY = GetSmxDegOfFreedom(supportData.RY, supportData.HY),
				RZ = GetSmxDegOfFreedom(supportData.RZ, supportData.HZ),

				UXSpring = supportData.KX,
				UYSpring = supportData.KY,
				UZSpring = supportData.KZ,

				RXSpring = supportData.HX / FEET2METERS * Math.PI / 180, // inverted formula
				RYSpring = supportData.HY / FEET2METERS * Math.PI / 180, // see Robot's interop documentation
				RZSpring = supportData.HZ / FEET2METERS * Math.PI / 180, // "Spring stiffness of restrained elements for rotations [N-m/rad]"
			};
		}

		/// <summary>
		/// Area counterpart of GetNodeSupportTypeFromLabel; returns null on a missing label or
		/// missing data.
		/// </summary>
		private AreaSupportType GetAreaSupportTypeFromLabel(string name)
		{
			var label = _strategy.Structure.Labels.Get(IRobotLabelType.I_LT_SUPPORT, name);

			if (label == null)
				return null;

			var rsaLinearSupportData = (RobotNodeSupportData)label.Data;
			if (rsaLinearSupportData == null)
				return null;

			return CreateSmxAreaSupportTypeFromRsa(rsaLinearSupportData);
		}

		/// <summary>
		/// Same conversion as the line variant, producing an AreaSupportType; the FEET2METERS
		/// division mirrors EnsureAreaSupportLabel.
		/// </summary>
		public AreaSupportType CreateSmxAreaSupportTypeFromRsa(RobotNodeSupportData supportData)
		{
			return new AreaSupportType()
			{
				UX = GetSmxDegOfFreedom(supportData.UX, supportData.KX),
				UY = GetSmxDegOfFreedom(supportData.UY, supportData.KY),
				UZ = GetSmxDegOfFreedom(supportData.UZ, supportData.KZ),

				RX = GetSmxDegOfFreedom(supportData.RX, supportData.HX),
				RY = GetSmxDegOfFreedom(supportData.RY, supportData.HY),
				RZ = GetSmxDegOfFreedom(supportData.RZ, supportData.HZ),

				UXSpring = supportData.KX,
				UYSpring = supportData.KY,
				UZSpring = supportData.KZ,

				RXSpring = supportData.HX / FEET2METERS * Math.PI / 180, // inverted formula
				RYSpring = supportData.HY / FEET2METERS * Math.PI / 180, // see Robot's interop documentation
				RZSpring = supportData.HZ / FEET2METERS * Math.PI / 180, // "Spring stiffness of restrained elements for rotations [N-m/rad]"
			};
		}

		/// <summary>
		/// Returns a label name for the type. An existing equal label is returned when
		/// FindLabelMatchingNodeSupport finds one. Otherwise a new label is created under the free
		/// name it returned, filled and stored. Returns null when Create or its Data yields null.
		/// </summary>
		private string EnsureNodeSupportLabel(PointSupportType pointSupportType)
		{
			if (FindLabelMatchingNodeSupport(pointSupportType, out string label))
				return label;

			var robotLabel = _strategy.Structure.Labels.Create(IRobotLabelType.I_LT_SUPPORT, label);
			if (robotLabel == null)
				return null;

			var rsaPointSupportData = (RobotNodeSupportData)robotLabel.Data;
			if (rsaPointSupportData == null)
				return null;

			// SetFixed gets 1 for kRigid and 0 for kReleased and kFlexible. A flexible direction
			// is therefore expressed only through its stiffness below.
			rsaPointSupportData.SetFixed(IRobotNodeSupportFixingDirection.I_NSFD_UX, GetRobotDegOfFreedom(pointSupportType.UX));
			rsaPointSupportData.SetFixed(IRobotNodeSupportFixingDirection.I_NSFD_UY, GetRobotDegOfFreedom(pointSupportType.UY));
			rsaPointSupportData.SetFixed(IRobotNodeSupportFixingDirection.I_NSFD_UZ, GetRobotDegOfFreedom(pointSupportType.UZ));
			rsaPointSupportData.SetFixed(IRobotNodeSupportFixingDirection.I_NSFD_RX, GetRobotDegOfFreedom(pointSupportType.RX));
			rsaPointSupportData.SetFixed(IRobotNodeSupportFixingDirection.I_NSFD_RY, GetRobotDegOfFreedom(pointSupportType.RY));
			rsaPointSupportData.SetFixed(IRobotNodeSupportFixingDirection.I_NSFD_RZ, GetRobotDegOfFreedom(pointSupportType.RZ));

			rsaPointSupportData.KX = pointSupportType.UXSpring;
			rsaPointSupportData.KY = pointSupportType.UYSpring;
			rsaPointSupportData.KZ = pointSupportType.UZSpring;

			// Converts rotational stiffness with 180/PI. CreateSmxPointSupportTypeFromRsa applies
			// the inverse, which keeps the data comparison in FindLabelMatchingNodeSupport
			// consistent with what is written here.
			rsaPointSupportData.HX = (pointSupportType.RXSpring * 180) / Math.PI;
			rsaPointSupportData.HY = (pointSupportType.RYSpring * 180) / Math.PI; // see Robot's interop documentation
			rsaPointSupportData.HZ = (pointSupportType.RZSpring * 180) / Math.PI; // "Spring stiffness of restrained elements for rotations [N-m/rad]"

			// Stores the label only after all its data is set; the name returned is the label's
			// own Name.
			_strategy.Structure.Labels.Store(robotLabel);

			return robotLabel.Name;
		}

		/// <summary>
		/// Works like EnsureNodeSupportLabel. In addition, rotational stiffness is scaled by
		/// FEET2METERS and the label is marked as an elastic linear support outside the global
		/// coordinate system.
		/// </summary>
		private string EnsureLineSupportLabel(LineSupportType lineSupportType)
		{
			if (FindLabelMatchingLineSupport(lineSupportType, out string label))
				return label;

			var robotLabel = _strategy.Structure.Labels.Create(IRobotLabelType.I_LT_SUPPORT, label);
			if (robotLabel == null)
				return null;

			var rsaLinearSupportData = (RobotNodeSupportData)robotLabel.Data;
			if (rsaLinearSupportData == null)
				return null;

			rsaLinearSupportData.SetFixed(IRobotNodeSupportFixingDirection.I_NSFD_UX, GetRobotDegOfFreedom(lineSupportType.UX));
			rsaLinearSupportData.SetFixed(IRobotNodeSupportFixingDirection.I_NSFD_UY, GetRobotDegOfFreedom(lineSupportType.UY));
			rsaLinearSupportData.SetFixed(IRobotNodeSupportFixingDirection.I_NSFD_UZ, GetRobotDegOfFreedom(lineSupportType.UZ));
			rsaLinearSupportData.SetFixed(IRobotNodeSupportFixingDirection.I_NSFD_RX, GetRobotDegOfFreedom(lineSupportType.RX));
			rsaLinearSupportData.SetFixed(IRobotNodeSupportFixingDirection.I_NSFD_RY, GetRobotDegOfFreedom(lineSupportType.RY));
			rsaLinearSupportData.SetFixed(IRobotNodeSupportFixingDirection.I_NSFD_RZ, GetRobotDegOfFreedom(lineSupportType.RZ));

			rsaLinearSupportData.KX = lineSupportType.UXSpring;
			rsaLinearSupportData.KY = lineSupportType.UYSpring;
			rsaLinearSupportData.KZ = lineSupportType.UZSpring;

			rsaLinearSupportData.HX = lineSupportType.RXSpring * FEET2METERS * 180 / Math.PI;
			rsaLinearSupportData.HY = lineSupportType.RYSpring * FEET2METERS * 180 / Math.PI; // see Robot's interop documentation '1D rotational spring' property.
			rsaLinearSupportData.HZ = lineSupportType.RZSpring * FEET2METERS * 180 / Math.PI; // see Robot's interop documentation '1D rotational spring' property.

			// These two flags are set only on newly created labels. A reused label returns early
			// and keeps its own settings.
			rsaLinearSupportData.ElasticLinear = true;
			rsaLinearSupportData.GlobalCoordSystem = false;

			_strategy.Structure.Labels.Store(robotLabel);

			return robotLabel.Name;
		}

		/// <summary>
		/// Works like EnsureLineSupportLabel, except that the new label is marked ElasticSurface
		/// rather than ElasticLinear.
		/// </summary>
		private string EnsureAreaSupportLabel(AreaSupportType areaSupportType)
		{
			if (FindLabelMatchingAreaSupport(areaSupportType, out string label))
				return label;

			var robotLabel = _strategy.Structure.Labels.Create(IRobotLabelType.I_LT_SUPPORT, label);
			if (robotLabel == null)
				return null;

			var rsaLinearSupportData = (RobotNodeSupportData)robotLabel.Data;
			if (rsaLinearSupportData == null)
				return null;

			rsaLinearSupportData.SetFixed(IRobotNodeSupportFixingDirection.I_NSFD_UX, GetRobotDegOfFreedom(areaSupportType.UX));
			rsaLinearSupportData.SetFixed(IRobotNodeSupportFixingDirection.I_NSFD_UY, GetRobotDegOfFreedom(areaSupportType.UY));
			rsaLinearSupportData.SetFixed(IRobotNodeSupportFixingDirection.I_NSFD_UZ, GetRobotDegOfFreedom(areaSupportType.UZ));
			rsaLinearSupportData.SetFixed(IRobotNodeSupportFixingDirection.I_NSFD_RX, GetRobotDegOfFreedom(areaSupportType.RX));
			rsaLinearSupportData.SetFixed(IRobotNodeSupportFixingDirection.I_NSFD_RY, GetRobotDegOfFreedom(areaSupportType.RY));
			rsaLinearSupportData.SetFixed(IRobotNodeSupportFixingDirection.I_NSFD_RZ, GetRobotDegOfFreedom(areaSupportType.RZ));

			rsaLinearSupportData.KX = areaSupportType.UXSpring;
			rsaLinearSupportData.KY = areaSupportType.UYSpring;
			rsaLinearSupportData.KZ = areaSupportType.UZSpring;

			rsaLinearSupportData.HX = areaSupportType.RXSpring * FEET2METERS * 180 / Math.PI;
			rsaLinearSupportData.HY = areaSupportType.RYSpring * FEET2METERS * 180 / Math.PI; // see Robot's interop documentation '1D rotational spring' property.
			rsaLinearSupportData.HZ = areaSupportType.RZSpring * FEET2METERS * 180 / Math.PI; // see Robot's interop documentation '1D rotational spring' property.

			rsaLinearSupportData.ElasticSurface = true;
			rsaLinearSupportData.GlobalCoordSystem = false;

			_strategy.Structure.Labels.Store(robotLabel);

			return robotLabel.Name;
		}

		/// <summary>
		/// Builds the fixed prefix plus "Pinned", "Fixed" or "Roller", tested in that order; other
		/// patterns get one letter per direction from BoundaryConditionSingleName. Example: UX
		/// released, UY rigid with spring 0, UZ flexible with spring 2000 and all rotations
		/// released give "fxefff". Named patterns ignore springs, so types that differ only in
		/// stiffness share a base name and are told apart by the label data comparison.
		/// </summary>
		private static string GetNodeSupportLabelBaseName(PointSupportType pointSupportType)
		{
			string label = "Revit BC ";
			if (IsPinnedPointBoundaryCondition(pointSupportType))
				label += "Pinned";
			else if (IsFixedPointBoundaryCondition(pointSupportType))
				label += "Fixed";
			else if (IsRollerPointBoundaryCondition(pointSupportType))
				label += "Roller";
			else
			{
				label += BoundaryConditionSingleName(pointSupportType.UX, pointSupportType.UXSpring);
				label += BoundaryConditionSingleName(pointSupportType.UY, pointSupportType.UYSpring);
				label += BoundaryConditionSingleName(pointSupportType.UZ, pointSupportType.UZSpring);
				label += BoundaryConditionSingleName(pointSupportType.RX, pointSupportType.RXSpring);
				label += BoundaryConditionSingleName(pointSupportType.RY, pointSupportType.RYSpring);
				label += BoundaryConditionSingleName(pointSupportType.RZ, pointSupportType.RZSpring);
			}

			return label;
		}

		/// <summary>
		/// Line names look only at UX, UY, UZ and RX. Pinned needs RX released and Fixed needs RX
		/// rigid, so types that differ only in RY or RZ share a base name.
		/// </summary>
		private static string GetLineSupportLabelBaseName(LineSupportType lineSupportType)
		{
			string label = "Revit BCLin ";
			if (IsPinnedLineBoundaryCondition(lineSupportType))
				label += "Pinned";
			else if (IsFixedLineBoundaryCondition(lineSupportType))
				label += "Fixed";
			else
			{
				label += BoundaryConditionSingleName(lineSupportType.UX, lineSupportType.UXSpring);
				label += BoundaryConditionSingleName(lineSupportType.UY, lineSupportType.UYSpring);
				label += BoundaryConditionSingleName(lineSupportType.UZ, lineSupportType.UZSpring);
				label += BoundaryConditionSingleName(lineSupportType.RX, lineSupportType.RXSpring);
			}

			return label;
		}

		/// <summary>
		/// Area names look only at UX, UY and UZ; "Pinned" is used when all three are rigid.
		/// </summary>
		private static string GetAreaSupportLabelBaseName(AreaSupportType areaSupportType)
		{
			string label = "Revit BCSur ";
			if (IsPinnedAreaBoundaryCondition(areaSupportType))
				label += "Pinned";
			else
			{
				label += BoundaryConditionSingleName(areaSupportType.UX, areaSupportType.UXSpring);
				label += BoundaryConditionSingleName(areaSupportType.UY, areaSupportType.UYSpring);
				label += BoundaryConditionSingleName(areaSupportType.UZ, areaSupportType.UZSpring);
			}

			return label;
		}

		private static bool IsRollerPointBoundaryCondition(PointSupportType pointSupportType)
		{
			return pointSupportType.UX == BoundaryConditionsDegreesOfFreedom.kReleased &&
				pointSupportType.UY == BoundaryConditionsDegreesOfFreedom.kReleased &&
				pointSupportType.UZ == BoundaryConditionsDegreesOfFreedom.kRigid &&
				pointSupportType.RX == BoundaryConditionsDegreesOfFreedom.kReleased &&
				pointSupportType.RY == BoundaryConditionsDegreesOfFreedom.kReleased &&
				pointSupportType.RZ == BoundaryConditionsDegreesOfFreedom.kReleased;
		}

		private static bool IsFixedPointBoundaryCondition(PointSupportType pointSupportType)
		{
			return pointSupportType.UX == BoundaryConditionsDegreesOfFreedom.kRigid &&
				pointSupportType.UY == BoundaryConditionsDegreesOfFreedom.kRigid &&
				pointSupportType.UZ == BoundaryConditionsDegreesOfFreedom.kRigid &&
				pointSupportType.RX == BoundaryConditionsDegreesOfFreedom.kRigid &&
				pointSupportType.RY == BoundaryConditionsDegreesOfFreedom.kRigid &&
				pointSupportType.RZ == BoundaryConditionsDegreesOfFreedom.kRigid;
		}

		private static bool IsPinnedPointBoundaryCondition(PointSupportType pointSupportType)
		{
			return pointSupportType.UX == BoundaryConditionsDegreesOfFreedom.kRigid &&
				pointSupportType.UY == BoundaryConditionsDegreesOfFreedom.kRigid &&
				pointSupportType.UZ == BoundaryConditionsDegreesOfFreedom.kRigid &&
				pointSupportType.RX == BoundaryConditionsDegreesOfFreedom.kReleased &&
				pointSupportType.RY == BoundaryConditionsDegreesOfFreedom.kReleased &&
				pointSupportType.RZ == BoundaryConditionsDegreesOfFreedom.kReleased;
		}

		private static bool IsFixedLineBoundaryCondition(LineSupportType lineSupportType)
		{
			return lineSupportType.UX == BoundaryConditionsDegreesOfFreedom.kRigid &&
				lineSupportType.UY == BoundaryConditionsDegreesOfFreedom.kRigid &&
				lineSupportType.UZ == BoundaryConditionsDegreesOfFreedom.kRigid &&
				lineSupportType.RX == BoundaryConditionsDegreesOfFreedom.kRigid;
		}

		private static bool IsPinnedLineBoundaryCondition(LineSupportType lineSupportType)
		{
			return lineSupportType.UX == BoundaryConditionsDegreesOfFreedom.kRigid &&
				lineSupportType.UY == BoundaryConditionsDegreesOfFreedom.kRigid &&
				lineSupportType.UZ == BoundaryConditionsDegreesOfFreedom.kRigid &&
				lineSupportType.RX == BoundaryConditionsDegreesOfFreedom.kReleased;
		}

		private static bool IsPinnedAreaBoundaryCondition(AreaSupportType areaSupportType)
		{
			return areaSupportType.UX == BoundaryConditionsDegreesOfFreedom.kRigid &&
				areaSupportType.UY == BoundaryConditionsDegreesOfFreedom.kRigid &&
				areaSupportType.UZ == BoundaryConditionsDegreesOfFreedom.kRigid;
		}

		/// <summary>
		/// Returns "f" for kReleased. Otherwise it returns "x" when the stiffness is exactly 0 and
		/// "e" when it is not, so a kFlexible direction with stiffness 0 also gives "x".
		/// </summary>
		private static string BoundaryConditionSingleName(BoundaryConditionsDegreesOfFreedom boundaryConditionsDegreesOfFreedom, double value)
		{
			if (boundaryConditionsDegreesOfFreedom == BoundaryConditionsDegreesOfFreedom.kReleased)
				return "f";

			if (value == 0)
				return "x";

			return "e";
		}


		/// <summary>
		/// Only kRigid maps to the Robot fixity flag 1; kReleased and kFlexible both map to 0.
		/// </summary>
		private int GetRobotDegOfFreedom(BoundaryConditionsDegreesOfFreedom boundaryConditionsDegreesOfFreedom)
		{
			if (boundaryConditionsDegreesOfFreedom == BoundaryConditionsDegreesOfFreedom.kRigid)
				return 1;
			return 0;
		}

		/// <summary>
		/// A non-zero Robot fixity gives kRigid regardless of stiffness. Otherwise a non-zero
		/// stiffness gives kFlexible, and zero gives kReleased. Example: (0, 1500) gives kFlexible,
		/// (1, 1500) gives kRigid, and (0, 0) gives kReleased.
		/// </summary>
		private BoundaryConditionsDegreesOfFreedom GetSmxDegOfFreedom(int robotDegreeOfFreedom, double spring)
		{
			if (robotDegreeOfFreedom != 0)
				return BoundaryConditionsDegreesOfFreedom.kRigid;

			if (spring != 0.0)
				return BoundaryConditionsDegreesOfFreedom.kFlexible;

			return BoundaryConditionsDegreesOfFreedom.kReleased;
		}

		#endregion

		#region Export

		/// <summary>
		/// Collects first, so the progress count is known. Qualifying Robot nodes carry a support
		/// label, are neither HasCalcSupport nor IsCalc, and have a robot id matching an SMX node.
		/// Each then gets an SMX support type via EnsurePointSupportType and a point support on
		/// that node, tagged "ps:&lt;node number&gt;".
		/// </summary>
		internal void ExportPointSupportsToSmx(SMX.Core.Model model)
		{
			var sessionData = Export.SessionData;

			var rsaNodes = RobotCollection2Enumerable<RobotNode>(Export.Structure.Nodes.GetAll());
			// Keys SMX nodes by robot id, so tagged nodes must have distinct robot ids for
			// ToDictionary to succeed.
			var nodesMap_SmxNodeId_Node = model.Data.Nodes
				.Where(n => ExternalSmxParams.GetSmxRobotId(n) != null)
				.ToDictionary(n => ExternalSmxParams.GetSmxRobotId(n));

			var supports = new List<Tuple<RobotNode, RobotNodeSupportData, Node>>();

			foreach (var rsaNode in rsaNodes)
			{
				// Builds the robot id with RobotNodes.GenerateNodeRobotId so it matches the
				// dictionary keys above.
				var rsaNodeRobotId = RobotNodes.GenerateNodeRobotId(rsaNode.Number);
				if (rsaNode.HasLabel(IRobotLabelType.I_LT_SUPPORT) != 0 && 
					!rsaNode.HasCalcSupport && !rsaNode.IsCalc &&
					nodesMap_SmxNodeId_Node.ContainsKey(rsaNodeRobotId))
				{
					var pointSupportData = (RobotNodeSupportData) rsaNode.GetLabel(IRobotLabelType.I_LT_SUPPORT).Data;
					if (pointSupportData != null)
					{
						supports.Add(Tuple.Create(rsaNode, pointSupportData, nodesMap_SmxNodeId_Node[rsaNodeRobotId]));
					}
				}
			}

			MessageStartElementsProcess(typeof(PointSupport), supports.Count());

			foreach (var support in supports)
			{
				var rsaNode = support.Item1;
				var rsaPointSupportData = support.Item2;
				var smxNode = support.Item3;

				MessageProcessElement(typeof(PointSupport), rsaNode.Number);

				PointSupportType smxPointSupportType = EnsureSmxNodeSupportLabel(model.Data, rsaPointSupportData);
				var smxPointSupport = EnsureSmxPointSupport(model.Data, smxNode, smxPointSupportType);
				ExternalSmxParams.SetSmxRobotId(smxPointSupport, GeneratePointSupportRobotId(rsaNode.Number));
			}

			MessageEndElementsProcess(typeof(PointSupport));
		}
		
		private string GeneratePointSupportRobotId(int rsaNodeNumber)
		{
			return $@"ps:{rsaNodeNumber}";
		}

		/// <summary>
		/// Adds a new point support on the node. It references the type id returned by
		/// EnsureSmxNodeSupportLabel.
		/// </summary>
		private PointSupport EnsureSmxPointSupport(SMXModel smxModel, Node smxNode, PointSupportType pointSupportType)
		{
			var smxSupport = smxModel.AddPointSupport(pointSupportType.Id, smxNode.Id);

			var smxSupportId = smxSupport.Id;

			return smxSupport;
		}

		/// <summary>
		/// Converts the label data to a PointSupportType and returns the type that the model's
		/// EnsurePointSupportType gives back for it. The new support references that returned type.
		/// </summary>
		private PointSupportType EnsureSmxNodeSupportLabel(SMXModel smxModel, RobotNodeSupportData rsaPointSupportData)
		{
			var labelPointSupportType = CreateSmxPointSupportTypeFromRsa(rsaPointSupportData);
			var newPointSupportType = smxModel.EnsurePointSupportType(labelPointSupportType);

			return newPointSupportType;
		}

		/// <summary>
		/// Walks every edge of every Robot object with PartsCount &gt; 0 and collects edges that
		/// carry a support label, with their 1-based index. Only edges whose path has exactly two
		/// points are exported. Each becomes a two-node SMX line support between nodes obtained
		/// from EnsureNode at the end points.
		/// </summary>
		internal void ExportLineSupportsToSmx(SMX.Core.Model model)
		{
			var supports = new List<Tuple<RobotObjObject, Tuple<RobotObjEdge, int>, RobotNodeSupportData>>();
			var rsaObjects = RobotCollection2Enumerable<RobotObjObject>(Export.Structure.Objects.GetAll());
			foreach (var rsaObject in rsaObjects)
			{
				if (rsaObject.PartsCount > 0)
				{
					// Each item pairs an edge with its index; that index becomes the last part of
					// the "ls:" id.
					var rsaLinearObjEdges = RobotCollection2EnumerableWithIndex<RobotObjEdge>(rsaObject.Main.Edges);
					foreach (var rsaLinearEdge in rsaLinearObjEdges)
					{
						if (rsaLinearEdge.Item1.HasLabel(IRobotLabelType.I_LT_SUPPORT) != 0)
						{
							supports.Add(Tuple.Create(rsaObject, rsaLinearEdge, (RobotNodeSupportData) rsaLinearEdge.Item1.GetLabel(IRobotLabelType.I_LT_SUPPORT).Data));
						}
					}
				}
			}

			MessageStartElementsProcess(typeof(LineSupport), supports.Count());

			foreach (var support in supports)
			{
				var rsaObject = support.Item1;
				var rsaEdge = support.Item2;
				var rsaLinearSupportData = support.Item3;

				// Not (yet) supported ...
				if (rsaEdge.Item1.Path.Count == 2)
				{
					// Reads the path points with 1-based indexes 1 and 2.
					var point0 = RobotGeoPoint3D2Point3D((RobotGeoPoint3D)rsaEdge.Item1.Path.Get(1));
					var point1 = RobotGeoPoint3D2Point3D((RobotGeoPoint3D)rsaEdge.Item1.Path.Get(2));

					var smxNode0 = model.Data.EnsureNode(point0);
					var smxNode1 = model.Data.EnsureNode(point1);


					var smxLineSupportType = EnsureSmxLineSupportType(model.Data, rsaLinearSupportData);
					var smxLineSupportTypeId = smxLineSupportType.Id;
					// The id written here has the form that DecodeRsaEdgeFromLineSupportRobotId
					// parses.
					var smxLineSupport = model.Data.AddLineSupport(smxLineSupportTypeId, new long[] { smxNode0.Id, smxNode1.Id });
					ExternalSmxParams.SetSmxRobotId(smxLineSupport, GenerateLineSupportRobotId(rsaObject.Number, rsaEdge.Item2));
				}
			}

			MessageEndElementsProcess(typeof(LineSupport));
		}

		private string GenerateLineSupportRobotId(int rsaObjNumber, int rsaEdgeIndex)
		{
			return $@"ls:{rsaObjNumber}:{rsaEdgeIndex}";
		}
		
		/// <summary>
		/// Splits on ':' and requires exactly three parts; the prefix is not checked. Each number
		/// is parsed on its own. "ls:12:3" gives 12 and 3, "ls:12:x" gives 12 and null, and "ls:12"
		/// gives null for both.
		/// </summary>
		private static void DecodeRsaEdgeFromLineSupportRobotId(string rsaLineSupportRobotId, out int? rsaObjNumber, out int? rsaObjEdgeIndex)
		{
			rsaObjNumber = null;
			rsaObjEdgeIndex = null;

			var ids = rsaLineSupportRobotId.Split(':');
			if (ids.Length == 3)
			{
				int objNumberAsInt = -1;
				int edgeNumberAsInt = -1;

				if (int.TryParse(ids[1], out objNumberAsInt))
					rsaObjNumber = objNumberAsInt;
				if (int.TryParse(ids[2], out edgeNumberAsInt))
					rsaObjEdgeIndex = edgeNumberAsInt;
			}
		}

		/// <summary>
		/// Converts label data with the line formulas and returns the type the model's
		/// EnsureLineSupportType gives back.
		/// </summary>
		private LineSupportType EnsureSmxLineSupportType(SMXModel smxModel, RobotNodeSupportData rsaLinearSupportData)
		{
			var labelLineSupportType = CreateSmxLinearSupportTypeFromRsa(rsaLinearSupportData);
			var newlineSupportType = smxModel.EnsureLineSupportType(labelLineSupportType);
			
			return newlineSupportType;
		}

		/// <summary>
		/// Converts label data with the area formulas and returns the type the model's
		/// EnsureAreaSupportType gives back.
		/// </summary>
		private AreaSupportType EnsureSmxAreaSupportType(SMXModel smxModel, RobotNodeSupportData rsaAreaSupportData)
		{
			var labelAreaSupportType = CreateSmxAreaSupportTypeFromRsa(rsaAreaSupportData);
			var newareaSupportType = smxModel.EnsureAreaSupportType(labelAreaSupportType);

			return newareaSupportType;
		}

		/// <summary>
		/// Collects objects with PartsCount &gt; 0 that carry a support label. Only those whose
		/// main geometry is a RobotGeoContour are exported, with the contour converted by
		/// Export.Panels and each tagged "as:&lt;object number&gt;".
		/// </summary>
		internal void ExportAreaSupportToSmx(SMX.Core.Model model)
		{
			var supports = new List<Tuple<RobotObjObject, RobotNodeSupportData>>();
			var rsaObjects = RobotCollection2Enumerable<RobotObjObject>(Export.Structure.Objects.GetAll());
			foreach (var rsaObj in rsaObjects)
			{
				if (rsaObj.PartsCount > 0)
				{
					if (rsaObj.HasLabel(IRobotLabelType.I_LT_SUPPORT) != 0)
					{
						supports.Add(Tuple.Create(rsaObj, (RobotNodeSupportData) rsaObj.GetLabel(IRobotLabelType.I_LT_SUPPORT).Data));
					}
				}
			}

			MessageStartElementsProcess(typeof(AreaSupport), supports.Count());

			foreach (var support in supports)
			{
				var rsaObject = support.Item1;
				var rsaAreaSupportData = support.Item2;

				// not (yet) supported ...
				if (rsaObject.Main.Geometry is RobotGeoContour)
				{
					var smxContour = Export.Panels.RsaContour2SmxContour((RobotGeoContour)rsaObject.Main.Geometry);

					var smxAreaSupportType = EnsureSmxAreaSupportType(model.Data, rsaAreaSupportData);
					var smxAreaSupportTypeId = smxAreaSupportType.Id;
					var smxAreaSupport = model.Data.AddAreaSupport(smxAreaSupportTypeId, smxContour);
					
					ExternalSmxParams.SetSmxRobotId(smxAreaSupport, GenerateAreaSupportRobotId(rsaObject.Number));
				}
			}

			MessageEndElementsProcess(typeof(AreaSupport));
		}

		private string GenerateAreaSupportRobotId(int rsaObjNumber)
		{
			return $@"as:{rsaObjNumber}";
		}

		/// <summary>
		/// Splits on ':' and needs exactly two parts. "as:42" gives 42, while any other part count
		/// or a non-integer second part gives null.
		/// </summary>
		public static int? DecodeRsaObjFromAreaSupportRobotId(string robotId)
		{
			var ids = robotId.Split(':');
			if (ids.Length == 2)
			{
				int objNumberAsInt = -1;

				if (int.TryParse(ids[1], out objNumberAsInt))
					return objNumberAsInt;
			}

			return null;
		}

		/// <summary>
		/// Runs the point, line and area exports in that order against Export.SmxOutput.
		/// </summary>
		internal void ExportSupportsToSmx()
		{
			var sessionData = Export.SessionData;
			var smxModel = Export.SmxOutput;

			ExportPointSupportsToSmx(smxModel);
			ExportLineSupportsToSmx(smxModel);
			ExportAreaSupportToSmx(smxModel);
		}
		#endregion

		#region Transfer
		/// <summary>
		/// Handles eInsert actions for the ePointSupport, eLineSupport and eSurfaceSupport tables,
		/// in that order.
		/// </summary>
		internal void InsertSupportsFromSmxActions(TransferPlan plan)
		{
			ImportPointSupportsFromSmxActions(plan);
			ImportLineSupportsFromSmxActions(plan);
			ImportAreaSupportsFromSmxActions(plan);
		}

		/// <summary>
		/// Runs each action in its own try/catch, so a failure goes to HandleImportException and
		/// the remaining actions still run.
		/// </summary>
		private void ImportPointSupportsFromSmxActions(TransferPlan plan)
		{
			var changes = plan.Actions
				.Where(a => a.AffectedTable == ETable.ePointSupport && a.Kind == TransferAction.ActionKind.eInsert)
				.ToList();

			MessageStartElementsProcess(typeof(PointSupport), changes.Count());

			foreach (var action in changes)
			{
				try 
				{
					SetPointSupportsOnExistingNodes(plan, action);
				}
				catch (Exception ex)
				{
					Import.HandleImportException(plan, action, ex);
				}
			}

			MessageEndElementsProcess(typeof(PointSupport));
		}

		/// <summary>
		/// Shared by insert and update. Every incoming point support in the action whose node is in
		/// NodesIdMap gets its type turned into a label, which is set on the mapped node. The
		/// footing default is used when the support is not kUserDefined or its type id is unknown.
		/// Supports on unmapped nodes, or with a null label, are skipped.
		/// </summary>
		private void SetPointSupportsOnExistingNodes(TransferPlan plan, TransferAction pointSupportAction)
		{
			var smxPointSupports = plan.getIncomingEntities<PointSupport>(pointSupportAction);
			foreach (var smxPointSupport in smxPointSupports)
			{
				if (Import.SessionData.NodesIdMap.BySmxId.ContainsKey(smxPointSupport.Node))
				{
					var pointSupportType = GetPointSupportTypeFromPointSupport(plan.IncomingModel, smxPointSupport);
					if (pointSupportType != null)
					{
						string label = EnsureNodeSupportLabel(pointSupportType);
						if (label != null)
						{
							int rsaNodeNumber = Convert.ToInt32(Import.SessionData.NodesIdMap.BySmxId[smxPointSupport.Node].NativeId);
							RobotNode rsaNode = (RobotNode)Import.Structure.Nodes.Get(rsaNodeNumber);

							rsaNode.SetLabel(IRobotLabelType.I_LT_SUPPORT, label);

							ExternalSmxParams.SetSmxRobotId(smxPointSupport, GeneratePointSupportRobotId(rsaNode.Number));
						}
					}
				}
			}
		}

		private void ImportLineSupportsFromSmxActions(TransferPlan plan)
		{
			var changes = plan.Actions
				.Where(a => a.AffectedTable == ETable.eLineSupport && a.Kind == TransferAction.ActionKind.eInsert)
				.ToList();

			MessageStartElementsProcess(typeof(LineSupport), changes.Count());

			foreach (var action in changes)
			{
				try
				{
					SetLineSupportsOnExistingElements(plan, action);
				}
				catch (Exception ex)
				{
					Import.HandleImportException(plan, action, ex);
				}
			}

			MessageEndElementsProcess(typeof(LineSupport));
		}

		/// <summary>
		/// Shared by insert and update. For eSet, the edge comes from decoding the base entity's
		/// native id as an "ls:" id. Otherwise the support needs exactly two distinct nodes, and
		/// EnsureRsaEdge finds or creates the edge. Any other node count leaves the support without
		/// an edge or id.
		/// </summary>
		private void SetLineSupportsOnExistingElements(TransferPlan plan, TransferAction lineSupportAction)
		{
			var smxLineSupport = (LineSupport)plan.getIncomingEntity(lineSupportAction);
			var lineSupportType = GetLineSupportTypeFromLineSupport(plan.IncomingModel, smxLineSupport);
			if (lineSupportType != null)
			{
				string label = EnsureLineSupportLabel(lineSupportType);

				Tuple<RobotObjObject, int> rsaEdgeInfo = null;
				if (lineSupportAction.Kind == TransferAction.ActionKind.eSet) // modified ...
				{
					var smxActionId = plan.getBaseEntityNativeId(lineSupportAction);

					rsaEdgeInfo = GetRsaObjWithEdgeIndexFromLineSupportRobotId(smxActionId);
				}
				else
				{
					var smxLineSupportNodes = smxLineSupport.Nodes;
					if (smxLineSupportNodes.Count == 2 &&
						smxLineSupportNodes[0] != smxLineSupportNodes[1])
					{
						rsaEdgeInfo = EnsureRsaEdge(smxLineSupportNodes[0], smxLineSupportNodes[1]);
					}
				}

				if (rsaEdgeInfo != null)
				{
					// The tuple's edge index is 1-based and goes straight into Edges.Get.
					RobotObjEdge rsaEdge = (RobotObjEdge)rsaEdgeInfo.Item1.Main.Edges.Get(rsaEdgeInfo.Item2);

					rsaEdge.SetLabel(IRobotLabelType.I_LT_SUPPORT, label);

					ExternalSmxParams.SetSmxRobotId(smxLineSupport, GenerateLineSupportRobotId(rsaEdgeInfo.Item1.Number, rsaEdgeInfo.Item2));
				}
			}
		}

		/// <summary>
		/// Footing-origin supports get the default type. User-defined ones get their type from the
		/// incoming model, or the default when the id is unknown. The result is therefore never
		/// null.
		/// </summary>
		private LineSupportType GetLineSupportTypeFromLineSupport(Model model, LineSupport lineSupport)
		{
			LineSupportType lineSupportType = null;
			if (lineSupport.Origin != BoundaryConditionOrigin.kUserDefined)
			{
				lineSupportType = CreateLineSupportForFooting();
			}
			else if (model.Data.LineSupportTypesById.ContainsKey(lineSupport.LineSupportTypeId))
			{
				lineSupportType = model.Data.LineSupportTypesById[lineSupport.LineSupportTypeId];
			}
			else
			{
				lineSupportType = CreateLineSupportForFooting();
			}

			return lineSupportType;
		}
		/// <summary>
		/// Point counterpart of GetLineSupportTypeFromLineSupport, with the same footing and
		/// unknown-id fallbacks; it never returns null.
		/// </summary>
		private PointSupportType GetPointSupportTypeFromPointSupport(Model model, PointSupport pointSupport)
		{
			PointSupportType pointSupportType = null;
			if (pointSupport.Origin != BoundaryConditionOrigin.kUserDefined)
			{
				pointSupportType = CreatePointSupportForFooting();
			}
			else if (model.Data.PointSupportTypesById.ContainsKey(pointSupport.PointSupportTypeId))
			{
				pointSupportType = model.Data.PointSupportTypesById[pointSupport.PointSupportTypeId];
			}
			else
			{
				pointSupportType = CreatePointSupportForFooting();
			}

			return pointSupportType;
		}

		/// <summary>
		/// Has no default type. An unknown type id yields null, and
		/// SetAreaSupportsOnExistingElements then does nothing.
		/// </summary>
		private AreaSupportType GetAreaSupportTypeFromAreaSupport(Model model, AreaSupport areaSupport)
		{
			AreaSupportType areaSupportType = null;
			if (model.Data.AreaSupportTypesById.ContainsKey(areaSupport.AreaSupportTypeId))
			{
				areaSupportType = model.Data.AreaSupportTypesById[areaSupport.AreaSupportTypeId];
			}

			return areaSupportType;
		}

		/// <summary>
		/// Uses the same lookup as ImportLineSupportFromSmx: the first edge shared by both nodes,
		/// else a new two-point polyline whose edge 1 is returned. When no edge is shared, both ids
		/// must exist in Import.SmxInput NodesById for their coordinates.
		/// </summary>
		private Tuple<RobotObjObject, int> EnsureRsaEdge(long edgeNode0, long edgeNode1)
		{
			Tuple<RobotObjObject, int> rsaEdgeInfo = null;
			if (Import.SessionData.SmxNodesOnRsaEdgesIdMap.BySmxId.ContainsKey(edgeNode0) &&
				Import.SessionData.SmxNodesOnRsaEdgesIdMap.BySmxId.ContainsKey(edgeNode1))
			{
				IEnumerable<EdgeInfo> edge = Import.SessionData.SmxNodesOnRsaEdgesIdMap.BySmxId[edgeNode0]
					.Select(e => e.RsaEdgeInfo)
					.Intersect(Import.SessionData.SmxNodesOnRsaEdgesIdMap.BySmxId[edgeNode1].Select(e => e.RsaEdgeInfo));

				if (edge.Count() > 0)
				{
					int rsaObjNumber = Convert.ToInt32(edge.First().ObjectRsaId);
					RobotObjObject rsaObj = (RobotObjObject)Import.Structure.Objects.Get(rsaObjNumber);
					int rsaEdgeIndex = edge.First().EdgeIndexFrom1;

					rsaEdgeInfo = Tuple.Create(rsaObj, rsaEdgeIndex);
				}
			}

			if (rsaEdgeInfo == null)
			{
				int indexOfRsaObj = Import.Panels.CreateRobotPolyline(
					new Point3D[] {
						SMXModel.Node2Point3D(Import.SmxInput.Data.NodesById[edgeNode0]),
						SMXModel.Node2Point3D(Import.SmxInput.Data.NodesById[edgeNode1])});

				rsaEdgeInfo = Tuple.Create((RobotObjObject)Import.Structure.Objects.Get(indexOfRsaObj), 1);
			}

			return rsaEdgeInfo;
		}

		/// <summary>
		/// Handles eInsert actions on eSurfaceSupport, one try/catch per action.
		/// </summary>
		private void ImportAreaSupportsFromSmxActions(TransferPlan plan)
		{
			var changes = plan.Actions
				.Where(a => a.AffectedTable == ETable.eSurfaceSupport && a.Kind == TransferAction.ActionKind.eInsert)
				.ToList();

			MessageStartElementsProcess(typeof(AreaSupport), changes.Count());

			foreach (var action in changes)
			{
				try
				{
					SetAreaSupportsOnExistingElements(plan, action);
				}
				catch (Exception ex)
				{
					Import.HandleImportException(plan, action, ex);
				}
			}

			MessageEndElementsProcess(typeof(AreaSupport));
		}

		/// <summary>
		/// Shared by insert and update. For eSet the object is decoded from the base entity's "as:"
		/// native id; otherwise EnsureRsaObjObject matches one from the contour. A null type or an
		/// unmatched object leaves Robot unchanged.
		/// </summary>
		private void SetAreaSupportsOnExistingElements(TransferPlan plan, TransferAction areaSupportAction)
		{
			var smxAreaSupport = (AreaSupport) plan.getIncomingEntity(areaSupportAction);
			var areaSupportType = GetAreaSupportTypeFromAreaSupport(plan.IncomingModel, smxAreaSupport);
			if (areaSupportType != null)
			{
				string label = EnsureAreaSupportLabel(areaSupportType);

				RobotObjObject rsaObject = null;
				if (areaSupportAction.Kind == TransferAction.ActionKind.eSet) // modified ...
				{
					var smxActionId = plan.getBaseEntityNativeId(areaSupportAction);

					rsaObject = GetRsaObjFromAreaSupportRobotId(smxActionId);
				}
				else
				{
					rsaObject = EnsureRsaObjObject(smxAreaSupport.Contour);
				}

				if (rsaObject != null)
				{
					rsaObject.SetLabel(IRobotLabelType.I_LT_SUPPORT, label);

					ExternalSmxParams.SetSmxRobotId(smxAreaSupport, GenerateAreaSupportRobotId(rsaObject.Number));
				}
			}
		}

		/// <summary>
		/// Uses the same matching as ImportAreaSupportFromSmx but returns only one object. That is
		/// the first object holding every contour node, else the first touching object whose panel
		/// has a face intersecting the contour, else null. No object is created.
		/// </summary>
		private RobotObjObject EnsureRsaObjObject(Contour contour)
		{
			var contourNodes = contour.GetNodesWithTessellation();
			if (contourNodes.Count() == 0)
				return null;

			IEnumerable<long> matchingRsaObjectsIds = new HashSet<long>(Import.SessionData.SmxNodesOnRsaObjectsIdMap.Select(e => e.NativeId));
			foreach (long contourSmxNodeId in contourNodes)
			{
				IEnumerable<long> nodeRsaObjects = new List<long>();
				if (Import.SessionData.SmxNodesOnRsaObjectsIdMap.BySmxId.ContainsKey(contourSmxNodeId))
					nodeRsaObjects = Import.SessionData.SmxNodesOnRsaObjectsIdMap.BySmxId[contourSmxNodeId].Select(e => e.NativeId);

				matchingRsaObjectsIds = matchingRsaObjectsIds.Intersect(nodeRsaObjects);
			}

			if (matchingRsaObjectsIds.Count() > 0)
			{
				int rsaObjIndex = Convert.ToInt32(matchingRsaObjectsIds.First());
				return (RobotObjObject)Import.Structure.Objects.Get(rsaObjIndex);
			}
			else
			{
				// The fallback order here follows HashSet enumeration, not the order nodes were
				// visited.
				HashSet<long> uniquePanelsIds = new HashSet<long>();
				foreach (long contourSmxNodeId in contourNodes)
				{
					IEnumerable<long> nodeRsaObjects = new List<long>();
					if (Import.SessionData.SmxNodesOnRsaObjectsIdMap.BySmxId.ContainsKey(contourSmxNodeId))
						nodeRsaObjects = Import.SessionData.SmxNodesOnRsaObjectsIdMap.BySmxId[contourSmxNodeId].Select(e => e.NativeId);

					foreach (long rsaObjectId in nodeRsaObjects)
					{
						uniquePanelsIds.Add(rsaObjectId);
					}
				}

				foreach (long rsaObjectIdAsLong in uniquePanelsIds)
				{
					int rsaObjectId = (int)rsaObjectIdAsLong;
					long smxPanelId = 0;
					try
					{
						smxPanelId = Import.SessionData.ObjectsIdMap.ByNativeId[rsaObjectId].SmxId;
					}
					catch (Exception)
					{
						smxPanelId = 0;
					}

					if (smxPanelId > 0)
					{
						Panel smxPanel = Import.SmxInput.Data.PanelsById[smxPanelId];
						if (smxPanel != null)
						{
							for (int i = 0; i < smxPanel.Faces.Count; ++i)
							{
								var smxContour = smxPanel.Faces[i];
								if (smxContour == null)
									continue;

								if (Geometry.GetIntersectionsWithContour3D(
									smxContour.GetNodesWithTessellation(),
									contourNodes,
									false, false,
									Import.SmxInput.Data).Count > 0)
								{
									int rsaObjIndex = Convert.ToInt32(rsaObjectId);
									return (RobotObjObject)Import.Structure.Objects.Get(rsaObjIndex);
								}
							}
						}
					}
				}

				return null;
			}
		}

		/// <summary>
		/// Handles eSet actions with the same Set* methods used for inserts. The line and area
		/// methods branch on eSet to find the Robot entity from the stored id, while the point
		/// method maps the node again.
		/// </summary>
		internal void UpdateSupportsFromSmxActions(TransferPlan plan)
		{
			UpdatePointSupportsFromSmxActions(plan);
			UpdateLineSupportsFromSmxActions(plan);
			UpdateAreaSupportsFromSmxActions(plan);
		}

		private void UpdatePointSupportsFromSmxActions(TransferPlan plan)
		{
			var changes = plan.Actions
				.Where(a => a.AffectedTable == ETable.ePointSupport && a.Kind == TransferAction.ActionKind.eSet)
				.ToList();

			MessageStartElementsProcess(typeof(PointSupport), changes.Count());

			foreach (var action in changes)
			{
				try
				{
					SetPointSupportsOnExistingNodes(plan, action);
				}
				catch (Exception ex)
				{
					Import.HandleImportException(plan, action, ex);
				}
			}

			MessageEndElementsProcess(typeof(PointSupport));
		}

		private void UpdateLineSupportsFromSmxActions(TransferPlan plan)
		{
			var changes = plan.Actions
				.Where(a => a.AffectedTable == ETable.eLineSupport && a.Kind == TransferAction.ActionKind.eSet)
				.ToList();

			MessageStartElementsProcess(typeof(LineSupport), changes.Count());

			foreach (var action in changes)
			{
				try
				{
					SetLineSupportsOnExistingElements(plan, action);
				}
				catch (Exception ex)
				{
					Import.HandleImportException(plan, action, ex);
				}
			}

			MessageEndElementsProcess(typeof(LineSupport));
		}

		private void UpdateAreaSupportsFromSmxActions(TransferPlan plan)
		{
			var changes = plan.Actions
				.Where(a => a.AffectedTable == ETable.eSurfaceSupport && a.Kind == TransferAction.ActionKind.eSet)
				.ToList();

			MessageStartElementsProcess(typeof(AreaSupport), changes.Count());

			foreach (var action in changes)
			{
				try
				{
					SetAreaSupportsOnExistingElements(plan, action);
				}
				catch (Exception ex)
				{
					Import.HandleImportException(plan, action, ex);
				}
			}

			MessageEndElementsProcess(typeof(AreaSupport));
		}

		/// <summary>
		/// Handles eDelete actions. Only the support label is removed from the Robot node, edge or
		/// object.
		/// </summary>
		internal void DeleteSupportsFromSmxActions(TransferPlan plan)
		{
			DeletePointSupportsFromSmxActions(plan);
			DeleteLineSupportsFromSmxActions(plan);
			DeleteAreaSupportsFromSmxActions(plan);
		}

		private void DeletePointSupportsFromSmxActions(TransferPlan plan)
		{
			var changes = plan.Actions
				.Where(a => a.AffectedTable == ETable.ePointSupport && a.Kind == TransferAction.ActionKind.eDelete)
				.ToList();

			MessageStartElementsProcess(typeof(PointSupport), changes.Count());

			foreach (var action in changes)
			{
				try
				{
					DeletePointSupportFromSmxAction(plan, action);
				}
				catch (Exception ex)
				{
					Import.HandleImportException(plan, action, ex);
				}
			}

			MessageEndElementsProcess(typeof(PointSupport));
		}

		/// <summary>
		/// Reads the base model and decodes the node number from the robot id of the supported
		/// node, not from the support's "ps:" id. A null decode leaves Robot unchanged.
		/// </summary>
		private void DeletePointSupportFromSmxAction(TransferPlan plan, TransferAction pointSupportAction)
		{
			var smxPointSupport = (PointSupport) plan.getBaseEntity(pointSupportAction);

			int? rsaNodeNumber = RobotNodes.DecodeNodeNumberFromRobotId(ExternalSmxParams.GetSmxRobotId(plan.BaseModel.Data.NodesById[smxPointSupport.Node]));
            if (rsaNodeNumber != null)
            {
                RobotNode rsaNode = (RobotNode)Import.Structure.Nodes.Get(rsaNodeNumber.Value);
                rsaNode.RemoveLabel(IRobotLabelType.I_LT_SUPPORT);
			}
        }

		private void DeleteLineSupportsFromSmxActions(TransferPlan plan)
		{
			var changes = plan.Actions
				.Where(a => a.AffectedTable == ETable.eLineSupport && a.Kind == TransferAction.ActionKind.eDelete)
				.ToList();

			MessageStartElementsProcess(typeof(LineSupport), changes.Count());

			foreach (var action in changes)
			{
				try
				{
					DeleteLineSupportFromSmxAction(plan, action);
				}
				catch (Exception ex)
				{
					Import.HandleImportException(plan, action, ex);
				}
			}

			MessageEndElementsProcess(typeof(LineSupport));
		}

		/// <summary>
		/// Decodes the "ls:" id stored on the base support. When it does not yield both numbers, no
		/// label is removed.
		/// </summary>
		private void DeleteLineSupportFromSmxAction(TransferPlan plan, TransferAction lineSupportAction)
		{
			var smxLineSupport = (LineSupport) plan.getBaseEntity(lineSupportAction);
			string smxLineSupportRobotId = ExternalSmxParams.GetSmxRobotId(smxLineSupport);

			var rsaObjEdge = GetRsaObjEdgeFromLineSupportRobotId(smxLineSupportRobotId);
			if (rsaObjEdge != null)
			{
				rsaObjEdge.RemoveLabel(IRobotLabelType.I_LT_SUPPORT);
			}
		}

		/// <summary>
		/// Resolves an "ls:" id to the edge itself; returns null when the id does not decode.
		/// </summary>
		private RobotObjEdge GetRsaObjEdgeFromLineSupportRobotId(string rsaLineSupportRobotId)
		{
			var rsaObjInfo = GetRsaObjWithEdgeIndexFromLineSupportRobotId(rsaLineSupportRobotId);
			if (rsaObjInfo != null)
			{
				return (RobotObjEdge)rsaObjInfo.Item1.Main.Edges.Get(rsaObjInfo.Item2);
			}

			return null;
		}

		/// <summary>
		/// Returns the object and its 1-based edge index when both parts decode, otherwise null.
		/// </summary>
		private Tuple<RobotObjObject, int> GetRsaObjWithEdgeIndexFromLineSupportRobotId(string rsaLineSupportRobotId)
		{
			DecodeRsaEdgeFromLineSupportRobotId(rsaLineSupportRobotId, out int? rsaObjNumber, out int? rsaObjEdgeIndex);

			if (rsaObjNumber != null && rsaObjEdgeIndex != null)
			{
				return Tuple.Create((RobotObjObject)Import.Structure.Objects.Get(rsaObjNumber.Value), rsaObjEdgeIndex.Value);
			}

			return null;
		}

		private void DeleteAreaSupportsFromSmxActions(TransferPlan plan)
		{
			var changes = plan.Actions
				.Where(a => a.AffectedTable == ETable.eSurfaceSupport && a.Kind == TransferAction.ActionKind.eDelete)
				.ToList();

			MessageStartElementsProcess(typeof(AreaSupport), changes.Count());

			foreach (var action in changes)
			{
				try
				{
					DeleteAreaSupportFromSmxAction(plan, action);
				}
				catch (Exception ex)
				{
					Import.HandleImportException(plan, action, ex);
				}
			}

			MessageEndElementsProcess(typeof(AreaSupport));
		}

		/// <summary>
		/// Decodes the "as:" id stored on the base support and removes the label from that object.
		/// An id that does not decode changes nothing.
		/// </summary>
		private void DeleteAreaSupportFromSmxAction(TransferPlan plan, TransferAction areaSupportAction)
		{
			var smxAreaSupport = (AreaSupport) plan.getBaseEntity(areaSupportAction);
			string smxAreaSupportRobotId = ExternalSmxParams.GetSmxRobotId(smxAreaSupport);

			var rsaObject = GetRsaObjFromAreaSupportRobotId(smxAreaSupportRobotId);
			if (rsaObject != null)
			{
				rsaObject.RemoveLabel(IRobotLabelType.I_LT_SUPPORT);
			}
		}

		/// <summary>
		/// Returns the Robot object for an "as:" id, or null when the id does not decode to a
		/// number.
		/// </summary>
		private RobotObjObject GetRsaObjFromAreaSupportRobotId(string rsaAreaSupportRobotId)
		{
			RobotObjObject rsaObject= null;

			int? rsaObjNumber = DecodeRsaObjFromAreaSupportRobotId(rsaAreaSupportRobotId);
			if (rsaObjNumber != null)
			{
				rsaObject = (RobotObjObject)Import.Structure.Objects.Get(rsaObjNumber.Value);
			}

			return rsaObject;
		}

		#endregion

	}
}
