namespace Autodesk.SMX.Core.Schema {
    using System.Xml.Serialization;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Xsd2Code", "3.4.0.38968")]
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://autodesk.smx.0.2.com" , IsNullable=true)]
    public class AreaSupport : Element {
        private Contour contourField;
        
        private long areaSupportTypeIdField;
        
        private BoundaryConditionOrigin originField = BoundaryConditionOrigin.BoundaryCondition;
        
        private bool selectedField = false;

        public AreaSupport()
        {
            this.contourField = new Contour();
        }

        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public Contour Contour {
            get {
                return this.contourField;
            }
            set {
                this.contourField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long AreaSupportTypeId {
            get {
                return this.areaSupportTypeIdField;
            }
            set {
                this.areaSupportTypeIdField = value;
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
