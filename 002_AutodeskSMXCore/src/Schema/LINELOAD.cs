namespace Autodesk.SMX.Core.Schema {
    using System.Xml.Serialization;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Xsd2Code", "3.4.0.38968")]
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://autodesk.smx.0.2.com" , IsNullable=true)]
    public class LineLoad : Load {
        private bool isUniformField;
        
        private bool isProjectedField = false;
        
        private double fx1Field;
        
        private double fy1Field;
        
        private double fz1Field;
        
        private double mx1Field;
        
        private double my1Field;
        
        private double mz1Field;
        
        private double fx2Field = 0;
        
        private double fy2Field = 0;
        
        private double fz2Field = 0;
        
        private double mx2Field = 0;
        
        private double my2Field = 0;
        
        private double mz2Field = 0;
        
        private System.Collections.ObjectModel.ObservableCollection<long> nodesField;

        public LineLoad()
        {
            this.nodesField = new System.Collections.ObjectModel.ObservableCollection<long>();
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public bool IsUniform {
            get {
                return this.isUniformField;
            }
            set {
                this.isUniformField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(false)]
        public bool IsProjected {
            get {
                return this.isProjectedField;
            }
            set {
                this.isProjectedField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public double Fx1 {
            get {
                return this.fx1Field;
            }
            set {
                this.fx1Field = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public double Fy1 {
            get {
                return this.fy1Field;
            }
            set {
                this.fy1Field = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public double Fz1 {
            get {
                return this.fz1Field;
            }
            set {
                this.fz1Field = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public double Mx1 {
            get {
                return this.mx1Field;
            }
            set {
                this.mx1Field = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public double My1 {
            get {
                return this.my1Field;
            }
            set {
                this.my1Field = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public double Mz1 {
            get {
                return this.mz1Field;
            }
            set {
                this.mz1Field = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double Fx2 {
            get {
                return this.fx2Field;
            }
            set {
                this.fx2Field = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double Fy2 {
            get {
                return this.fy2Field;
            }
            set {
                this.fy2Field = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double Fz2 {
            get {
                return this.fz2Field;
            }
            set {
                this.fz2Field = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double Mx2 {
            get {
                return this.mx2Field;
            }
            set {
                this.mx2Field = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double My2 {
            get {
                return this.my2Field;
            }
            set {
                this.my2Field = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double Mz2 {
            get {
                return this.mz2Field;
            }
            set {
                this.mz2Field = value;
            }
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
    }
}
