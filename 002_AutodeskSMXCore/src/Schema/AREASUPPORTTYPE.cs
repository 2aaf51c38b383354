namespace Autodesk.SMX.Core.Schema {
    using System.Xml.Serialization;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Xsd2Code", "3.4.0.38968")]
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://autodesk.smx.0.2.com" , IsNullable=true)]
    public class AreaSupportType : Element {
        private BoundaryConditionsDegreesOfFreedom uxField = BoundaryConditionsDegreesOfFreedom.Fixed;
        
        private BoundaryConditionsDegreesOfFreedom uyField = BoundaryConditionsDegreesOfFreedom.Fixed;
        
        private BoundaryConditionsDegreesOfFreedom uzField = BoundaryConditionsDegreesOfFreedom.Fixed;
        
        private BoundaryConditionsDegreesOfFreedom rxField = BoundaryConditionsDegreesOfFreedom.Fixed;
        
        private BoundaryConditionsDegreesOfFreedom ryField = BoundaryConditionsDegreesOfFreedom.Fixed;
        
        private BoundaryConditionsDegreesOfFreedom rzField = BoundaryConditionsDegreesOfFreedom.Fixed;

        private double uXSpringField = 0;

        private double uYSpringField = 0;

        private double uZSpringField = 0;

        private double rXSpringField = 0;

        private double rYSpringField = 0;

        private double rZSpringField = 0;

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(BoundaryConditionsDegreesOfFreedom.Fixed)]
        public BoundaryConditionsDegreesOfFreedom UX {
            get {
                return this.uxField;
            }
            set {
                this.uxField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(BoundaryConditionsDegreesOfFreedom.Fixed)]
        public BoundaryConditionsDegreesOfFreedom UY {
            get {
                return this.uyField;
            }
            set {
                this.uyField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(BoundaryConditionsDegreesOfFreedom.Fixed)]
        public BoundaryConditionsDegreesOfFreedom UZ {
            get {
                return this.uzField;
            }
            set {
                this.uzField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(BoundaryConditionsDegreesOfFreedom.Fixed)]
        public BoundaryConditionsDegreesOfFreedom RX {
            get {
                return this.rxField;
            }
            set {
                this.rxField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(BoundaryConditionsDegreesOfFreedom.Fixed)]
        public BoundaryConditionsDegreesOfFreedom RY {
            get {
                return this.ryField;
            }
            set {
                this.ryField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(BoundaryConditionsDegreesOfFreedom.Fixed)]
        public BoundaryConditionsDegreesOfFreedom RZ {
            get {
                return this.rzField;
            }
            set {
                this.rzField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double UXSpring {
            get {
                return this.uXSpringField;
            }
            set {
                this.uXSpringField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double UYSpring {
            get {
                return this.uYSpringField;
            }
            set {
                this.uYSpringField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double UZSpring {
            get {
                return this.uZSpringField;
            }
            set {
                this.uZSpringField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double RXSpring {
            get {
                return this.rXSpringField;
            }
            set {
                this.rXSpringField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double RYSpring {
            get {
                return this.rYSpringField;
            }
            set {
                this.rYSpringField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(0)]
        public double RZSpring {
            get {
                return this.rZSpringField;
            }
            set {
                this.rZSpringField = value;
            }
        }

        public bool CompareTo(AreaSupportType other)
        {
            if (this.UX != other.UX) return false;
            if (this.UY != other.UY) return false;
            if (this.UZ != other.UZ) return false;

            if (this.UX == BoundaryConditionsDegreesOfFreedom.Spring)
                if (!Geometry.SpringModulusEqual(this.UXSpring, other.UXSpring)) return false;
            if (this.UY == BoundaryConditionsDegreesOfFreedom.Spring)
                if (!Geometry.SpringModulusEqual(this.UYSpring, other.UYSpring)) return false;
            if (this.UZ == BoundaryConditionsDegreesOfFreedom.Spring)
                if (!Geometry.SpringModulusEqual(this.UZSpring, other.UZSpring)) return false;

            return true;
        }
    }
}
