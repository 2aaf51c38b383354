namespace Autodesk.SMX.Core.Schema {
    using System.Xml.Serialization;

    [System.CodeDom.Compiler.GeneratedCodeAttribute("Xsd2Code", "3.4.0.38968")]
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://autodesk.smx.0.2.com" , IsNullable=true)]
    public class AreaLoad : Load {
        private Contour contourField;
        
        private bool isUniformField;
        
        private bool isProjectedField = false;
        
        private double fx1Field;
        
        private double fy1Field;
        
        private double fz1Field;
        
        private double fx2Field = 0;
        
        private double fy2Field = 0;
        
        private double fz2Field = 0;
        
        private double fx3Field = 0;
        
        private double fy3Field = 0;
        
        private double fz3Field = 0;
        
        private long node1IdField = -1L;
        
        private long node2IdField = -1L;
        
        private long node3IdField = -1L;

        public AreaLoad()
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
        public double Fx3 {
            get {
                return this.fx3Field;
            }
            set {
                this.fx3Field = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double Fy3 {
            get {
                return this.fy3Field;
            }
            set {
                this.fy3Field = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double Fz3 {
            get {
                return this.fz3Field;
            }
            set {
                this.fz3Field = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(-1)]
        public long Node1Id {
            get {
                return this.node1IdField;
            }
            set {
                this.node1IdField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(-1)]
        public long Node2Id {
            get {
                return this.node2IdField;
            }
            set {
                this.node2IdField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(-1)]
        public long Node3Id {
            get {
                return this.node3IdField;
            }
            set {
                this.node3IdField = value;
            }
        }
    }
}
