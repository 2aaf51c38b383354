/*
 * Holds the id correspondence tables between SMX and RSA that are kept from one session to the
 * next, and serializes them to and from XML with XmlSerializer. Each map is an IndexedTable of
 * small records with value equality, plus indexes for looking up by the SMX id or by the RSA
 * label. NodeEdgeInfo pairs an SMX node with one edge of an RSA object. The section, thickness and
 * material maps pair SMX ids with RSA label names. SessionData groups all the maps and creates
 * each one empty on construction.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using Autodesk.SMX.Core;
using System.Xml.Serialization;
using Autodesk.SMX.Core.Schema;

namespace Autodesk.SMX.RSA {
	/// <summary>
	/// One edge of an RSA object; -1 in either field means unset. The hash packs both fields, e.g.
	/// object 12, edge 3 gives 12*1000+3 = 12003, while Equals compares the two fields directly.
	/// </summary>
	[Serializable]
	public class EdgeInfo {
		public EdgeInfo() { }
		public EdgeInfo(EdgeInfo other) {
			ObjectRsaId = other.ObjectRsaId;
			EdgeIndexFrom1 = other.EdgeIndexFrom1;
		}
		public override int GetHashCode() { return Convert.ToInt32(ObjectRsaId) * 1000 + EdgeIndexFrom1; }
		public override bool Equals(object obj) {
			if (!(obj is EdgeInfo)) { return false; }

			var other = (EdgeInfo)obj;
			return ObjectRsaId == other.ObjectRsaId && EdgeIndexFrom1 == other.EdgeIndexFrom1;
		}
		public long ObjectRsaId = -1;
		public int EdgeIndexFrom1 = -1; 
	}

	[Serializable]
	public class NodeEdgeInfo {
		public NodeEdgeInfo() { }
		public NodeEdgeInfo(long smxNodeId, EdgeInfo rsaEdgeInfo) {
			SmxNodeId = smxNodeId;
			// Stores a copy, so later changes to the caller's EdgeInfo cannot alter this entry's
			// hash or equality after it is added to a table.
			RsaEdgeInfo = new EdgeInfo(rsaEdgeInfo);
		}
		/// <summary>
		/// Example: node 5 on an edge whose hash is 12003 gives 5 + 1000*12003 = 12003005.
		/// </summary>
		public override int GetHashCode() { return Convert.ToInt32(SmxNodeId) + 1000*RsaEdgeInfo.GetHashCode(); }
		public override bool Equals(object obj) {
			if (!(obj is NodeEdgeInfo)) { return false; }
			var other = (NodeEdgeInfo)obj;
			return SmxNodeId == other.SmxNodeId && RsaEdgeInfo.Equals(other.RsaEdgeInfo);
		}

		public EdgeInfo RsaEdgeInfo;
		public long SmxNodeId = -1; 
	}

	/// <summary>
	/// The index by SMX node is non-unique, so one node may be linked to several RSA edges.
	/// </summary>
	[Serializable]
	public class SmxNodes2RsaEdges : IndexedTable<NodeEdgeInfo>, IEnumerable<NodeEdgeInfo> {

		public IndexedTableNonuniqueAccess<NodeEdgeInfo> BySmxId { get; private set; }

		public SmxNodes2RsaEdges() {
			BySmxId = AddNonuniqueIndex(nodeEdgeInfo => nodeEdgeInfo.SmxNodeId);
		}

		public void AddMap(long smxNodeId, EdgeInfo rsaEdgeInfo) {
			var item = new NodeEdgeInfo(smxNodeId, rsaEdgeInfo);
			// An identical node and edge pair already present is ignored; the check relies on
			// NodeEdgeInfo's value equality.
			if (_elements.Contains(item)) {
				return;
			}
			Add(item);
		}

		/// <summary>
		/// Both enumerators hand out _elements directly, so foreach yields the stored NodeEdgeInfo
		/// items themselves.
		/// </summary>
		public new IEnumerator<NodeEdgeInfo> GetEnumerator() {
			return _elements.GetEnumerator();
		}

		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() {
			return _elements.GetEnumerator();
		}
	}

	/// <summary>
	/// Maps an SMX section and bar structural type to an RSA section label; the defaults are -1,
	/// Collinear and an empty label.
	/// </summary>
	[Serializable]
	public class SectionsMapElem {
		public long SmxSectionId = -1;
		public BarStructuralType SmxBarStructuralType = BarStructuralType.Collinear;
		public string RsaSectionLabelName = "";
		public override bool Equals(object obj) {
			if (!(obj is SectionsMapElem)) { return false; }
			var other = (SectionsMapElem)obj;
			return SmxSectionId == other.SmxSectionId && SmxBarStructuralType == other.SmxBarStructuralType && RsaSectionLabelName == other.RsaSectionLabelName;
		}
		public override int GetHashCode() {
			return Convert.ToInt32(SmxSectionId) + (100 * SmxBarStructuralType.GetHashCode()) + (10000 * RsaSectionLabelName.GetHashCode());
		}
	}

	/// <summary>
	/// Both indexes are non-unique: one SMX section can carry several entries that differ by
	/// structural type, and the same label can appear more than once.
	/// </summary>
	[Serializable]
	public class SectionsMap : IndexedTable<SectionsMapElem>, IEnumerable<SectionsMapElem> {
		public IndexedTableNonuniqueAccess<SectionsMapElem> BySmxSectionId { get; private set; }
		public IndexedTableNonuniqueAccess<SectionsMapElem> ByRsaLabel { get; private set; }

		public SectionsMap() {
			BySmxSectionId = AddNonuniqueIndex(sectionsMapElem => sectionsMapElem.SmxSectionId);
			ByRsaLabel = this.AddNonuniqueIndex(sectionsMapElem => sectionsMapElem.RsaSectionLabelName);
		}
		internal void AddMap(long smxSectionId, BarStructuralType smxBarStructuralType, string rsaSectionLabelName) {
			Add(new SectionsMapElem() {
				SmxSectionId = smxSectionId,
				SmxBarStructuralType = smxBarStructuralType,
				RsaSectionLabelName = rsaSectionLabelName,
			});
		}
		/// <summary>
		/// Gathers all entries for the SMX id, then takes the first whose structural type matches;
		/// a section mapped only for Collinear returns false when asked for any other type.
		/// </summary>
		internal bool TryGetBySmx(long smxSectionId, BarStructuralType smxBarStructuralType, out string rsaSectionLabelName) {
			rsaSectionLabelName = null;
			var sections = BySmxSectionId[smxSectionId];
			if (sections == null || sections.Count() == 0) {
				return false;
			}

			var section = sections.FirstOrDefault(m => m.SmxBarStructuralType == smxBarStructuralType);
			if(section == null) {
				return false;
			}

			rsaSectionLabelName = section.RsaSectionLabelName;
			return true;
		}
		/// <summary>
		/// Takes the first entry for the label and ignores any others; when nothing matches, the
		/// outputs stay at -1 and Collinear and the method returns false.
		/// </summary>
		internal bool TryGetByRsa(string rsaSectionLabelName, out long smxSectionId, out BarStructuralType smxBarStructuralType) {
			smxSectionId = -1;
			smxBarStructuralType = BarStructuralType.Collinear;
			var section = ByRsaLabel[rsaSectionLabelName];
			if (section == null || section.Count() == 0) {
				return false;
			}

			var sectionMapElem = section.FirstOrDefault();
			if (sectionMapElem == null) {
				return false;
			}

			smxSectionId = sectionMapElem.SmxSectionId;
			smxBarStructuralType = sectionMapElem.SmxBarStructuralType;

			return true;
		}

		public new IEnumerator<SectionsMapElem> GetEnumerator() {
			return _elements.GetEnumerator();
		}

		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() {
			return _elements.GetEnumerator();
		}
	}

	[Serializable]
	public class ThicknessMapElem {
		public long SmxPanelSectionId = -1;
		public string RsaThicknessLabelName = "";
		public override bool Equals(object obj) {
			if (!(obj is ThicknessMapElem)) { return false; }
			var other = (ThicknessMapElem)obj;
			return SmxPanelSectionId == other.SmxPanelSectionId && RsaThicknessLabelName == other.RsaThicknessLabelName;
		}
		public override int GetHashCode() {
			return Convert.ToInt32(SmxPanelSectionId) + (10000 * RsaThicknessLabelName.GetHashCode());
		}
	}

	/// <summary>
	/// The SMX panel section id is a unique index, so each id maps to one label, while labels may
	/// repeat across ids.
	/// </summary>
	[Serializable]
	public class ThicknessMap : IndexedTable<ThicknessMapElem>, IEnumerable<ThicknessMapElem> {
		public IndexedTableUniqueAccess<ThicknessMapElem> BySmxPanelSectionId { get; private set; }
		public IndexedTableNonuniqueAccess<ThicknessMapElem> ByRsaLabel { get; private set; }

		public ThicknessMap() {
			BySmxPanelSectionId = this.AddUniqueIndex(thicknessMapElem => thicknessMapElem.SmxPanelSectionId);
			ByRsaLabel = this.AddNonuniqueIndex(thicknessMapElem => thicknessMapElem.RsaThicknessLabelName);
		}

		internal void AddMap(long smxPanelSectionId, string rsaThicknessLabelName) {
			Add(new ThicknessMapElem() {
				SmxPanelSectionId = smxPanelSectionId,
				RsaThicknessLabelName = rsaThicknessLabelName,
			});
		}

		/// <summary>
		/// On a miss the label comes back as an empty string, not null.
		/// </summary>
		internal bool TryGetBySmxPanelSectionId(long panelSectionId, out string thicknessLabelName) {
			if (BySmxPanelSectionId.ContainsKey(panelSectionId)) {
				thicknessLabelName = BySmxPanelSectionId[panelSectionId].RsaThicknessLabelName;
				return true;
			} else {
				thicknessLabelName = "";
				return false;
			}
		}

		/// <summary>
		/// Success is judged by the found id being non-negative, so an entry stored with a negative
		/// id reports false even though it exists.
		/// </summary>
		internal bool TryGetByRsaLabel(string thicknessLabelName, out long panelSectionId) {
			panelSectionId = -1;

			if (ByRsaLabel.ContainsKey(thicknessLabelName)) {
				var thicknessMapElems = ByRsaLabel[thicknessLabelName];
				if (thicknessMapElems.Count() > 0) {
					panelSectionId = thicknessMapElems.FirstOrDefault().SmxPanelSectionId;
				}
			}
			return panelSectionId >= 0;
		}

		public new IEnumerator<ThicknessMapElem> GetEnumerator() {
			return _elements.GetEnumerator();
		}

		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() {
			return _elements.GetEnumerator();
		}
	}

	[Serializable]
	public class MaterialsMapElem {
		public long SmxMaterialId = -1;
		public string RsaMaterialLabelName = "";
		public override bool Equals(object obj) {
			if (!(obj is MaterialsMapElem)) { return false; }
			var other = (MaterialsMapElem)obj;
			return SmxMaterialId == other.SmxMaterialId && RsaMaterialLabelName == other.RsaMaterialLabelName;
		}
		public override int GetHashCode() {
			return Convert.ToInt32(SmxMaterialId) + (10000 * RsaMaterialLabelName.GetHashCode());
		}
	}

	/// <summary>
	/// Same shape as ThicknessMap: unique by SMX material id and non-unique by RSA label.
	/// </summary>
	[Serializable]
	public class MaterialsMap : IndexedTable<MaterialsMapElem>, IEnumerable<MaterialsMapElem> {
		public IndexedTableUniqueAccess<MaterialsMapElem> BySmxMaterialId { get; private set; }
		public IndexedTableNonuniqueAccess<MaterialsMapElem> ByRsaLabel { get; private set; }

		public MaterialsMap() {
			BySmxMaterialId = this.AddUniqueIndex(materialsMapElem => materialsMapElem.SmxMaterialId);
			ByRsaLabel = this.AddNonuniqueIndex(materialsMapElem => materialsMapElem.RsaMaterialLabelName);
		}

		internal void AddMap(long smxMaterialId, string rsaMaterialLabelName) {
			Add(new MaterialsMapElem() {
				SmxMaterialId = smxMaterialId,
				RsaMaterialLabelName = rsaMaterialLabelName,
			});
		}

		/// <summary>
		/// A null lookup result is treated as no mapping, and the label output then stays null.
		/// </summary>
		internal bool TryGetBySmx(long smxMaterialId, out string rsaMaterialLabelName) {
			rsaMaterialLabelName = null;
			var material = BySmxMaterialId[smxMaterialId];
			if (material == null) {
				return false;
			}

			rsaMaterialLabelName = material.RsaMaterialLabelName;
			return true;
		}

		/// <summary>
		/// The first entry for the label wins; with no entry, the id stays at -1 and the method
		/// returns false.
		/// </summary>
		internal bool TryGetByRsa(string rsaMaterialLabelName, out long smxMaterialId) {
			smxMaterialId = -1;
			var materials =  ByRsaLabel[rsaMaterialLabelName];
			MaterialsMapElem material = null;
			if(materials != null) {
				material = materials.FirstOrDefault();
			} 
			if (material == null) {
				return false;
			}

			smxMaterialId = material.SmxMaterialId;
			return true;
		}

		public new IEnumerator<MaterialsMapElem> GetEnumerator() {
			return _elements.GetEnumerator();
		}

		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() {
			return _elements.GetEnumerator();
		}
	}

	/// <summary>
	/// All maps are public read/write properties, which is what XmlSerializer needs to write them
	/// out and read them back.
	/// </summary>
	[Serializable]
	public class SessionData {
		public IdMapNTo1 NodesIdMap { get; set; }
		public IdMap1ToN BarsIdMap { get; set; }
		public IdMap1ToN ObjectsIdMap { get; set; }
		public SmxNodes2RsaEdges SmxNodesOnRsaEdgesIdMap { get; set; }
		public IdMapNToN SmxNodesOnRsaObjectsIdMap { get; set; }

		public SectionsMap SectionsMap { get; set; }
		public ThicknessMap ThicknessMap { get; set; }
		public MaterialsMap MaterialsMap { get; set; }
		public IdMap1To1 LoadCasesIdMap { get; set; }
		public IdMap1ToN LoadsIdMap { get; set; }

		/// <summary>
		/// Every map starts empty and never null, so callers can add to any of them without
		/// checking first.
		/// </summary>
		public SessionData() {
			NodesIdMap = new IdMapNTo1();
			BarsIdMap = new IdMap1ToN();
			ObjectsIdMap = new IdMap1ToN();
			SmxNodesOnRsaEdgesIdMap = new SmxNodes2RsaEdges();
			SmxNodesOnRsaObjectsIdMap = new IdMapNToN();
			SectionsMap = new SectionsMap();
			ThicknessMap = new ThicknessMap();
			MaterialsMap = new MaterialsMap();

			LoadCasesIdMap = new IdMap1To1();
			LoadsIdMap = new IdMap1ToN();
		}

		/// <summary>
		/// Reverses ExportToXml. XmlSerializer throws InvalidOperationException when the text is
		/// not a valid SessionData document.
		/// </summary>
		internal static SessionData ImportFromXml(string xml) {
			using (var reader = new StringReader(xml)) {
				var serializer = new XmlSerializer(typeof(SessionData));
				return (SessionData)serializer.Deserialize(reader);
			}
		}

		internal string ExportToXml() {
			using (var strWriter = new StringWriter()) {
				// Serializes using the runtime type, so a derived instance is written as itself
				// rather than as SessionData.
				var serializer = new XmlSerializer(this.GetType());
				serializer.Serialize(strWriter, this);
				return strWriter.ToString();
			}
		}
	}        
}
