/*
 * Defines the XML-serialized schema for panels. A panel holds face and hole contours. Each contour
 * is an ordered ring of node ids plus curves whose tessellation node ids replace a straight edge.
 * Panel flattens its faces through Contour.GetNodesWithTessellation into one node-id sequence,
 * then resolves those ids against the model's node table to build a bounding box. Contour also
 * compares node rings regardless of start node and direction, and clones itself through Curve.Copy
 * so the clone's lists are separate from the original's.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace Autodesk.SMX.Core.Schema
{
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace = "http://autodesk.smx.0.2.com", IsNullable = true)]
    public class Panel : Element
    {
        private ObservableCollection<Contour> facesField;

        private ObservableCollection<Contour> holesField;

        private long panelSectionIdField;

        private PanelStructuralType structuralTypeField;

        private AnalyzeAs analyzeAsField;

        private string nameField;

        private string localDirectionXField;

        private bool selectedField;

        /// <summary>
        /// Face and hole lists start empty so callers can add to them without null checks; -1,
        /// Unknown, Undefined and false match the DefaultValue attributes, so XmlSerializer leaves
        /// those attributes out while they are unchanged.
        /// </summary>
        public Panel()
        {
            this.facesField = new ObservableCollection<Contour>();
            this.holesField = new ObservableCollection<Contour>();
            this.panelSectionIdField = -1L;
            this.structuralTypeField = PanelStructuralType.Unknown;
            this.analyzeAsField = AnalyzeAs.Undefined;
            this.selectedField = false;
        }

        /// <summary>
        /// Order makes faces come before holes in the written XML, and no face item may be null.
        /// </summary>
        [System.Xml.Serialization.XmlArrayAttribute(Order = 1)]
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable = false)]
        public ObservableCollection<Contour> Faces
        {
            get { return this.facesField; }
            set { this.facesField = value; }
        }

        [System.Xml.Serialization.XmlArrayAttribute(Order = 2)]
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable = false)]
        public ObservableCollection<Contour> Holes
        {
            get { return this.holesField; }
            set { this.holesField = value; }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(-1)]
        public long PanelSectionId
        {
            get { return this.panelSectionIdField; }
            set { this.panelSectionIdField = value; }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(PanelStructuralType.Unknown)]
        public PanelStructuralType StructuralType
        {
            get { return this.structuralTypeField; }
            set { this.structuralTypeField = value; }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(AnalyzeAs.Undefined)]
        public AnalyzeAs AnalyzeAs
        {
            get { return this.analyzeAsField; }
            set { this.analyzeAsField = value; }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string Name
        {
            get { return this.nameField; }
            set { this.nameField = value; }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string LocalDirectionX
        {
            get { return this.localDirectionXField; }
            set { this.localDirectionXField = value; }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(false)]
        public bool Selected
        {
            get { return this.selectedField; }
            set { this.selectedField = value; }
        }

        /// <summary>
        /// Gets all nodes of the faces, curved edges replaced by their tessellation. (ID)
        /// </summary>
        public IEnumerable<long> GetAllFacesNodesWithTessallation()
        {
            // Faces are concatenated in list order; a node shared by two faces appears once per
            // face, so the sequence can hold duplicates.
            return Faces.SelectMany(face => face.GetNodesWithTessellation());
        }

        /// <summary>
        /// Gets the Box3D containing all face nodes found in the model, missing ones are skipped, cannot return null.
        /// </summary>
        public Box3D GetBox3D(SMXModel smx)
        {
            // Ids absent from NodesById are filtered out before the indexer runs, so the lookup
            // cannot throw; each remaining node becomes a point through Node2Point3D.
            return new Box3D(GetAllFacesNodesWithTessallation()
                .Where(nodeId => smx.NodesById.ContainsKey(nodeId))
                .Select(nodeId => SMXModel.Node2Point3D(smx.NodesById[nodeId])));
        }
    }

    /// <summary>
    /// Nodes is the ordered ring of corner ids, and Curves lists curved edges that
    /// GetNodesWithTessellation matches by their start node.
    /// </summary>
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    public class Contour
    {
        private ObservableCollection<long> nodesField;

        private ObservableCollection<Curve> curvesField;

        public Contour()
        {
            this.nodesField = new ObservableCollection<long>();
            this.curvesField = new ObservableCollection<Curve>();
        }

        [System.Xml.Serialization.XmlArrayAttribute(Order = 0)]
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable = false)]
        public ObservableCollection<Curve> Curves
        {
            get { return this.curvesField; }
            set { this.curvesField = value; }
        }

        /// <summary>
        /// Written as a single XML attribute holding the list of ids rather than as child elements.
        /// </summary>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public ObservableCollection<long> Nodes
        {
            get { return this.nodesField; }
            set { this.nodesField = value; }
        }

        /// <summary>
        /// Nodes of the contour in order; a curved edge starting at a node is replaced by its tessellation without its last node.
        /// </summary>
        public IEnumerable<long> GetNodesWithTessellation()
        {
            // Example: Nodes [1,2,3] with a curve starting at 2 tessellated as [2,7,8,3] gives
            // [1,2,7,8,3]; the curve's last id is dropped, and 3 is then added as the next contour
            // node.
            var result = new List<long>();
            foreach (long node in Nodes)
            {
                // Curves can be null, for instance while SmxEmptyNodesCleaner has nulled empty
                // lists; only the first curve that starts at this node and has a non-empty
                // tessellation is used.
                Curve curve = Curves == null ? null : Curves.FirstOrDefault(c => c.StartNode == node && c.Tessellation != null && c.Tessellation.Count > 0);
                if (curve == null)
                    result.Add(node);
                else
                    result.AddRange(curve.Tessellation.Take(curve.Tessellation.Count - 1));
            }
            return result;
        }

        /// <summary>
        /// True when both contours run through the same nodes in the same cycle, whatever the start node and direction.
        /// </summary>
        public bool EqualNodes(Contour other)
        {
            var a = Nodes.ToList();
            var b = other.Nodes.ToList();
            if (a.Count != b.Count) return false;
            if (a.Count == 0) return true;
            // b is aligned where it first holds a's first node, so with a repeated node id only
            // that one alignment is tried.
            int shift = b.IndexOf(a[0]);
            if (shift < 0) return false;
            bool forward = true, backward = true;
            for (int i = 0; i < a.Count; i++)
            {
                // Example: a=[1,2,3] and b=[2,3,1] give shift 2, and b[2], b[0], b[1] read 1,2,3,
                // so forward holds; for b=[3,2,1] the backward walk b[2], b[1], b[0] matches
                // instead.
                forward &= a[i] == b[(shift + i) % b.Count];
                // Adding b.Count before the modulo keeps the index non-negative while walking b
                // backwards.
                backward &= a[i] == b[(shift - i + b.Count) % b.Count];
            }
            return forward || backward;
        }

        public object Clone()
        {
            // Both the node list and each curve are copied, so editing the clone's lists or curve
            // tessellations leaves this contour unchanged.
            return new Contour
            {
                Nodes = new ObservableCollection<long>(Nodes),
                Curves = new ObservableCollection<Curve>(Curves.Select(c => c.Copy()))
            };
        }
    }

    /// <summary>
    /// XmlInclude lets the serializer read and write CurveArc objects wherever a Curve is expected.
    /// </summary>
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(CurveArc))]
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    public class Curve
    {
        private long startNodeField;

        private long endNodeField;

        private ObservableCollection<long> tessellationField;

        public Curve()
        {
            this.tessellationField = new ObservableCollection<long>();
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long StartNode
        {
            get { return this.startNodeField; }
            set { this.startNodeField = value; }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long EndNode
        {
            get { return this.endNodeField; }
            set { this.endNodeField = value; }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public ObservableCollection<long> Tessellation
        {
            get { return this.tessellationField; }
            set { this.tessellationField = value; }
        }

        internal Curve Copy()
        {
            // MemberwiseClone copies the start and end ids and any fields of a derived type such
            // as CurveArc; the tessellation list is then replaced so the copy does not share the
            // original's list.
            var copy = (Curve)MemberwiseClone();
            if (Tessellation != null) copy.Tessellation = new ObservableCollection<long>(Tessellation);
            return copy;
        }
    }
}
