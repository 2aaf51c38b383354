namespace Autodesk.SMX.Core.Schema {
    using System.Xml.Serialization;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Xsd2Code", "3.4.0.38968")]
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://autodesk.smx.0.2.com" , IsNullable=true)]
    public class LineSupport : Element {
        private System.Collections.ObjectModel.ObservableCollection<long> nodesField;

        private long lineSupportTypeIdField;
        
        private BoundaryConditionOrigin originField = BoundaryConditionOrigin.BoundaryCondition;
        
        private bool selectedField = false;

        public LineSupport()
        {
            this.nodesField = new System.Collections.ObjectModel.ObservableCollection<long>();
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public System.Collections.ObjectModel.ObservableCollection<long> Nodes {
            get {
                return this.nodesField;
            }
            set {
                this.nodesField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long LineSupportTypeId {
            get {
                return this.lineSupportTypeIdField;
            }
            set {
                this.lineSupportTypeIdField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(BoundaryConditionOrigin.BoundaryCondition)]
        public BoundaryConditionOrigin Origin {
            get {
                return this.originField;
            }
            set {
                this.originField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(false)]
        public bool Selected {
            get {
                return this.selectedField;
            }
            set {
                this.selectedField = value;
            }
        }
    }
}
