using System;
using System.Xml.Serialization;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;

#pragma warning disable
namespace Autodesk.SMX.Core.Schema
{
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Xsd2Code", "3.4.0.38968")]
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://autodesk.smx.0.2.com", IsNullable=true)]
    public class Level : Element {
        
        private string nameField;
        
        private double elevationField;
        
        private bool selectedField;
        
        private bool isStructuralField;
        
        private bool isBuildingStoryField;
        
        public Level() {
            this.selectedField = false;
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string Name {
            get {
                return this.nameField;
            }
            set {
                this.nameField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public double Elevation {
            get {
                return this.elevationField;
            }
            set {
                this.elevationField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(false)]
        public bool Selected
        {
            get {
                return this.selectedField;
            }
            set {
                this.selectedField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(false)]
        public bool Structural
        {
            get {
                return this.isStructuralField;
            }
            set {
                this.isStructuralField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(false)]
        public bool BuildingStory
        {
            get {
                return this.isBuildingStoryField;
            }
            set {
                this.isBuildingStoryField = value;
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("Xsd2Code", "3.4.0.38968")]
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://autodesk.smx.0.2.com", IsNullable=true)]
    public class Material : Element {
        
        private string nameField;
        
        private string databaseField;
        
        private MaterialType materialTypeField;
        
        private string rONameField;
        
        private double csField;
        
        private double dAMPCOEFField;
        
        private double eField;
        
        private double gMEANField;
        
        private double kIRCHOFFField;
        
        private double lxField;
        
        private double nuField;
        
        private double reField;
        
        private double rE_AXCOMPField;
        
        private double rE_AXTENSField;
        
        private double rE_BENDINGField;
        
        private double rE_SHEARField;
        
        private double rE_TRCOMPRField;
        
        private double rE_TRTENSField;
        
        private double roField;
        
        private double rtField;
        
        private int tHERMField;
        
        public Material() {
            this.databaseField = "";
            this.materialTypeField = MaterialType.UNKNOWN;
            this.rONameField = "";
            this.csField = 0D;
            this.dAMPCOEFField = 0D;
            this.eField = 0D;
            this.gMEANField = 0D;
            this.kIRCHOFFField = 0D;
            this.lxField = 0D;
            this.nuField = 0D;
            this.reField = 0D;
            this.rE_AXCOMPField = 0D;
            this.rE_AXTENSField = 0D;
            this.rE_BENDINGField = 0D;
            this.rE_SHEARField = 0D;
            this.rE_TRCOMPRField = 0D;
            this.rE_TRTENSField = 0D;
            this.roField = 0D;
            this.rtField = 0D;
            this.tHERMField = 0;
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string Name {
            get {
                return this.nameField;
            }
            set {
                this.nameField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute("")]
        public string Database {
            get {
                return this.databaseField;
            }
            set {
                this.databaseField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(MaterialType.UNKNOWN)]
        public MaterialType MaterialType {
            get {
                return this.materialTypeField;
            }
            set {
                this.materialTypeField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute("")]
        public string ROName {
            get {
                return this.rONameField;
            }
            set {
                this.rONameField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double CS {
            get {
                return this.csField;
            }
            set {
                this.csField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double DAMPCOEF {
            get {
                return this.dAMPCOEFField;
            }
            set {
                this.dAMPCOEFField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double E {
            get {
                return this.eField;
            }
            set {
                this.eField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double GMEAN {
            get {
                return this.gMEANField;
            }
            set {
                this.gMEANField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double KIRCHOFF {
            get {
                return this.kIRCHOFFField;
            }
            set {
                this.kIRCHOFFField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double LX {
            get {
                return this.lxField;
            }
            set {
                this.lxField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double NU {
            get {
                return this.nuField;
            }
            set {
                this.nuField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double RE {
            get {
                return this.reField;
            }
            set {
                this.reField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double RE_AXCOMP {
            get {
                return this.rE_AXCOMPField;
            }
            set {
                this.rE_AXCOMPField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double RE_AXTENS {
            get {
                return this.rE_AXTENSField;
            }
            set {
                this.rE_AXTENSField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double RE_BENDING {
            get {
                return this.rE_BENDINGField;
            }
            set {
                this.rE_BENDINGField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double RE_SHEAR {
            get {
                return this.rE_SHEARField;
            }
            set {
                this.rE_SHEARField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double RE_TRCOMPR {
            get {
                return this.rE_TRCOMPRField;
            }
            set {
                this.rE_TRCOMPRField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double RE_TRTENS {
            get {
                return this.rE_TRTENSField;
            }
            set {
                this.rE_TRTENSField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double RO {
            get {
                return this.roField;
            }
            set {
                this.roField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double RT {
            get {
                return this.rtField;
            }
            set {
                this.rtField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public int THERM {
            get {
                return this.tHERMField;
            }
            set {
                this.tHERMField = value;
            }
        }
    }

    [System.Xml.Serialization.XmlIncludeAttribute(typeof(SectionDB))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(SectionParam))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(SectionParamTapered))]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Xsd2Code", "3.4.0.38968")]
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://autodesk.smx.0.2.com", IsNullable=true)]
    public class Section : Element {
        
        private string nameField;
        
        private bool certifiedField;
        
        private MaterialType materialTypeField;
        
        private double uMinField;
        
        private double uMaxField;
        
        private double vMinField;
        
        private double vMaxField;
        
        public Section() {
            this.certifiedField = false;
            this.materialTypeField = MaterialType.UNKNOWN;
            this.uMinField = 0D;
            this.uMaxField = 0D;
            this.vMinField = 0D;
            this.vMaxField = 0D;
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string Name {
            get {
                return this.nameField;
            }
            set {
                this.nameField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(false)]
        public bool Certified {
            get {
                return this.certifiedField;
            }
            set {
                this.certifiedField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(MaterialType.UNKNOWN)]
        public MaterialType MaterialType {
            get {
                return this.materialTypeField;
            }
            set {
                this.materialTypeField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double UMin {
            get {
                return this.uMinField;
            }
            set {
                this.uMinField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double UMax {
            get {
                return this.uMaxField;
            }
            set {
                this.uMaxField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double VMin {
            get {
                return this.vMinField;
            }
            set {
                this.vMinField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double VMax {
            get {
                return this.vMaxField;
            }
            set {
                this.vMaxField = value;
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("Xsd2Code", "3.4.0.38968")]
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://autodesk.smx.0.2.com", IsNullable=true)]
    public class SectionDB : Section {
        
        private string databaseField;
        
        private string rONameRevitField;
        
        private string rONameField;
        
        private double rODim1Field;
        
        private double rODim2Field;
        
        private double rODim3Field;
        
        public SectionDB() {
            this.databaseField = "";
            this.rONameRevitField = "";
            this.rONameField = "";
            this.rODim1Field = 0D;
            this.rODim2Field = 0D;
            this.rODim3Field = 0D;
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute("")]
        public string Database {
            get {
                return this.databaseField;
            }
            set {
                this.databaseField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute("")]
        public string RONameRevit {
            get {
                return this.rONameRevitField;
            }
            set {
                this.rONameRevitField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute("")]
        public string ROName {
            get {
                return this.rONameField;
            }
            set {
                this.rONameField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double RODim1 {
            get {
                return this.rODim1Field;
            }
            set {
                this.rODim1Field = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double RODim2 {
            get {
                return this.rODim2Field;
            }
            set {
                this.rODim2Field = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double RODim3 {
            get {
                return this.rODim3Field;
            }
            set {
                this.rODim3Field = value;
            }
        }
    }

    [System.Xml.Serialization.XmlIncludeAttribute(typeof(SectionParamTapered))]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Xsd2Code", "3.4.0.38968")]
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://autodesk.smx.0.2.com", IsNullable=true)]
    public class SectionParam : Section {
        
        private SectionParamDimensions dimensionsField;
        
        private SectionParamCharacteristics characteristicsField;
        
        private SectionType sectionTypeField;
        
        public SectionParam() {
            this.characteristicsField = new SectionParamCharacteristics();
            this.dimensionsField = new SectionParamDimensions();
            this.sectionTypeField = SectionType.UNKNOWN;
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public SectionParamDimensions Dimensions {
            get {
                return this.dimensionsField;
            }
            set {
                this.dimensionsField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public SectionParamCharacteristics Characteristics {
            get {
                return this.characteristicsField;
            }
            set {
                this.characteristicsField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(SectionType.UNKNOWN)]
        public SectionType SectionType {
            get {
                return this.sectionTypeField;
            }
            set {
                this.sectionTypeField = value;
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("Xsd2Code", "3.4.0.38968")]
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://autodesk.smx.0.2.com", IsNullable=true)]
    public class SectionParamTapered : SectionParam {
        
        private SectionParamDimensions dimensionsEndField;
        
        private SectionParamCharacteristics characteristicsEndField;
        
        private double uMinEndField;
        
        private double uMaxEndField;
        
        private double vMinEndField;
        
        private double vMaxEndField;
        
        public SectionParamTapered() {
            this.characteristicsEndField = new SectionParamCharacteristics();
            this.dimensionsEndField = new SectionParamDimensions();
            this.uMinEndField = 0D;
            this.uMaxEndField = 0D;
            this.vMinEndField = 0D;
            this.vMaxEndField = 0D;
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public SectionParamDimensions DimensionsEnd {
            get {
                return this.dimensionsEndField;
            }
            set {
                this.dimensionsEndField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public SectionParamCharacteristics CharacteristicsEnd {
            get {
                return this.characteristicsEndField;
            }
            set {
                this.characteristicsEndField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double UMinEnd {
            get {
                return this.uMinEndField;
            }
            set {
                this.uMinEndField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double UMaxEnd {
            get {
                return this.uMaxEndField;
            }
            set {
                this.uMaxEndField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double VMinEnd {
            get {
                return this.vMinEndField;
            }
            set {
                this.vMinEndField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double VMaxEnd {
            get {
                return this.vMaxEndField;
            }
            set {
                this.vMaxEndField = value;
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("Xsd2Code", "3.4.0.38968")]
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://autodesk.smx.0.2.com", IsNullable=true)]
    public class PanelSection : Element {
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string Name { get; set; }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public double Thickness { get; set; }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long MaterialId { get; set; }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("Xsd2Code", "3.4.0.38968")]
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://autodesk.smx.0.2.com", IsNullable=true)]
    public class Node : Element {

        private double xField;

        private double yField;

        private double zField;

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public double X {
            get {
                return this.xField;
            }
            set {
                this.xField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public double Y {
            get {
                return this.yField;
            }
            set {
                this.yField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public double Z {
            get {
                return this.zField;
            }
            set {
                this.zField = value;
            }
        }

        /// <summary>
        /// Gets the Box3D containing point(X, Y, Z), cannot return null.
        /// </summary>
        public Box3D GetBox3D()
        {
            var point = GetPoint3D();
            return new Box3D(point, point);
        }

        /// <summary>
        /// Gets the Point3D of (X, Y, Z), cannot return null.
        /// </summary>
        public System.Windows.Media.Media3D.Point3D GetPoint3D()
        {
            return SMXModel.Node2Point3D(this);
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("Xsd2Code", "3.4.0.38968")]
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://autodesk.smx.0.2.com", IsNullable=true)]
    public class RigidLink : Element {

        private long startNodeField;

        private long endNodeField;

        private ObservableCollection<long> startReleasesField;

        private ObservableCollection<long> endReleasesField;

        private long startElementIdField;

        private long endElementIdField;

        private bool selectedField;

        public RigidLink()
        {
            this.endReleasesField = new ObservableCollection<long>();
            this.startReleasesField = new ObservableCollection<long>();
            this.startElementIdField = -1L;
            this.endElementIdField = -1;
            this.selectedField = false;
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long StartNode {
            get {
                return this.startNodeField;
            }
            set {
                this.startNodeField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long EndNode {
            get {
                return this.endNodeField;
            }
            set {
                this.endNodeField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public ObservableCollection<long> StartReleases {
            get {
                return this.startReleasesField;
            }
            set {
                this.startReleasesField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public ObservableCollection<long> EndReleases {
            get {
                return this.endReleasesField;
            }
            set {
                this.endReleasesField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(-1)]
        public long StartElementId {
            get {
                return this.startElementIdField;
            }
            set {
                this.startElementIdField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(-1)]
        public long EndElementId {
            get {
                return this.endElementIdField;
            }
            set {
                this.endElementIdField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(false)]
        public bool Selected
        {
            get {
                return this.selectedField;
            }
            set {
                this.selectedField = value;
            }
        }

        public static IEnumerable<HashSet<long>> FindRigidLinkedComponents(IEnumerable<RigidLink> rigidLinks)
        {
            var rigidLinkComponents = new Dictionary<long, HashSet<long>>();
            foreach (var rigidLink in rigidLinks)
            {
                // Create RL set from RL start node
                if (rigidLinkComponents.ContainsKey(rigidLink.StartNode) == false)
                    rigidLinkComponents.Add(rigidLink.StartNode, new HashSet<long> { rigidLink.StartNode });
                // Create RL set from RL end node
                if (rigidLinkComponents.ContainsKey(rigidLink.EndNode) == false)
                    rigidLinkComponents.Add(rigidLink.EndNode, new HashSet<long> { rigidLink.EndNode });

                var startNodeIdRigidBag = rigidLinkComponents[rigidLink.StartNode];
                var endNodeIdRigidBag = rigidLinkComponents[rigidLink.EndNode];

                // Find rigid set to be included in another
                if (startNodeIdRigidBag != endNodeIdRigidBag)
                {
                    var smallBag = startNodeIdRigidBag;
                    var bigBag = endNodeIdRigidBag;

                    if (smallBag.Count > bigBag.Count)
                    {
                        smallBag = endNodeIdRigidBag;
                        bigBag = startNodeIdRigidBag;
                    }

                    foreach (int nodeInSmallBag in smallBag)
                    {
                        rigidLinkComponents[nodeInSmallBag] = bigBag;
                        bigBag.Add(nodeInSmallBag);
                    }
                }
            }

            return rigidLinkComponents
                .Values
                .Where(s => s.Count > 1)
                .Distinct()
                .ToList();
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("Xsd2Code", "3.4.0.38968")]
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://autodesk.smx.0.2.com", IsNullable=true)]
    public class Bar : Element {
        
        private long startNodeField;
        
        private long endNodeField;
        
        private long startNeutralNodeField;
        
        private long endNeutralNodeField;
        
        private long sectionIdField;
        
        private long materialIdField;
        
        private BarStructuralType structuralTypeField;
        
        private StructuralInstanceUsage structuralInstanceUsageField;
        
        private AnalyzeAs analyzeAsField;
        
        private double gammaField;
        
        private ObservableCollection<long> startReleasesField;
        
        private ObservableCollection<long> endReleasesField;

        private ObservableCollection<long> tessellationField;

        private bool selectedField;

        private string nameField;

        private string codeLabelField;
        
        public Bar() {
            this.tessellationField = new ObservableCollection<long>();
            this.endReleasesField = new ObservableCollection<long>();
            this.startReleasesField = new ObservableCollection<long>();
            this.startNeutralNodeField = -1L;
            this.endNeutralNodeField = -1L;
            this.sectionIdField = -1L;
            this.materialIdField = -1L;
            this.structuralTypeField = BarStructuralType.Undefined;
            this.structuralInstanceUsageField = StructuralInstanceUsage.Undefined;
            this.analyzeAsField = AnalyzeAs.Undefined;
            this.gammaField = 0D;
            this.selectedField = false;
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long StartNode {
            get {
                return this.startNodeField;
            }
            set {
                this.startNodeField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long EndNode {
            get {
                return this.endNodeField;
            }
            set {
                this.endNodeField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(-1)]
        public long StartNeutralNode {
            get {
                return this.startNeutralNodeField;
            }
            set {
                this.startNeutralNodeField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(-1)]
        public long EndNeutralNode {
            get {
                return this.endNeutralNodeField;
            }
            set {
                this.endNeutralNodeField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(-1)]
        public long SectionId {
            get {
                return this.sectionIdField;
            }
            set {
                this.sectionIdField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(-1)]
        public long MaterialId {
            get {
                return this.materialIdField;
            }
            set {
                this.materialIdField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(BarStructuralType.Undefined)]
        public BarStructuralType StructuralType {
            get {
                return this.structuralTypeField;
            }
            set {
                this.structuralTypeField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(StructuralInstanceUsage.Undefined)]
        public StructuralInstanceUsage StructuralInstanceUsage {
            get {
                return this.structuralInstanceUsageField;
            }
            set {
                this.structuralInstanceUsageField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(AnalyzeAs.Undefined)]
        public AnalyzeAs AnalyzeAs {
            get {
                return this.analyzeAsField;
            }
            set {
                this.analyzeAsField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double Gamma {
            get {
                return this.gammaField;
            }
            set {
                this.gammaField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public ObservableCollection<long> StartReleases {
            get {
                return this.startReleasesField;
            }
            set {
                this.startReleasesField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public ObservableCollection<long> EndReleases {
            get {
                return this.endReleasesField;
            }
            set {
                this.endReleasesField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public ObservableCollection<long> Tessellation {
            get {
                return this.tessellationField;
            }
            set {
                this.tessellationField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(false)]
        public bool Selected
        {
            get {
                return this.selectedField;
            }
            set {
                this.selectedField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string Name {
            get {
                return this.nameField;
            }
            set {
                this.nameField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string CodeLabel
        {
            get
            {
                return this.codeLabelField;
            }
            set
            {
                this.codeLabelField = value;
            }
        }

        /// <summary>
        /// Gets all nodes from tesselation, or only start and end node if IsStraight is true. (ID)
        /// </summary>
        public IEnumerable<long> GetAllNodesWithTessallation()
        {
            if (IsStraight)
                return new List<long>() { StartNode, EndNode };
            else
                return this.Tessellation;
        }

        /// <summary>
        /// Gets the Box3D containing all nodes found in the model, missing ones are skipped, cannot return null.
        /// </summary>
        /// <param name="smx"></param>
        public Box3D GetBox3D(SMXModel smx)
        {
            return new Box3D(GetAllNodesWithTessallation()
                .Where(nodeId => smx.NodesById.ContainsKey(nodeId))
                .Select(nodeId => SMXModel.Node2Point3D(smx.NodesById[nodeId])));
        }

        [System.Xml.Serialization.XmlIgnore]
        public bool IsStraight
        {
            get { return this.Tessellation == null || this.Tessellation.Count <= 2; }
        }

        [System.Xml.Serialization.XmlIgnore]
        public bool IsDegenerated
        {
            get { return this.IsStraight && this.StartNode == this.EndNode; }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("Xsd2Code", "3.4.0.38968")]
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://autodesk.smx.0.2.com", IsNullable=true)]
    public class CurveArc : Curve {
        
        private long arc3rdNodeField;
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long Arc3rdNode {
            get {
                return this.arc3rdNodeField;
            }
            set {
                this.arc3rdNodeField = value;
            }
        }
    }
}
#pragma warning restore
