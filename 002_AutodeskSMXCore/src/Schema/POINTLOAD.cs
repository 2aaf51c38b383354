namespace Autodesk.SMX.Core.Schema {
    using System.Xml.Serialization;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Xsd2Code", "3.4.0.38968")]
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://autodesk.smx.0.2.com" , IsNullable=true)]
    public class PointLoad : Load {
        private double fxField;
        
        private double fyField;
        
        private double fzField;
        
        private double mxField;
        
        private double myField;
        
        private double mzField;
        
        private long nodeField;
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public double Fx {
            get {
                return this.fxField;
            }
            set {
                this.fxField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public double Fy {
            get {
                return this.fyField;
            }
            set {
                this.fyField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public double Fz {
            get {
                return this.fzField;
            }
            set {
                this.fzField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public double Mx {
            get {
                return this.mxField;
            }
            set {
                this.mxField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public double My {
            get {
                return this.myField;
            }
            set {
                this.myField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public double Mz {
            get {
                return this.mzField;
            }
            set {
                this.mzField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long Node {
            get {
                return this.nodeField;
            }
            set {
                this.nodeField = value;
            }
        }
    }

}
