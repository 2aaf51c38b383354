/*
 * Holds the XML schema types for loads, load cases and load combinations. A Load refers to its
 * case or combination through LoadCaseId and to a host through HostId. A combination lists
 * components that each pair such an id with a coefficient. Several members carry a DefaultValue
 * that must match the constructor's initial value, because the serializer leaves such values out
 * of the XML and reads a missing attribute as whatever the constructor set.
 */
using System.Collections.ObjectModel;

namespace Autodesk.SMX.Core.Schema
{
    /// <summary>
    /// These lines let a serializer built for Load write and read the three subclasses, marking
    /// each with xsi:type. A subclass not listed here makes serialization through Load throw
    /// InvalidOperationException.
    /// </summary>
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(PointLoad))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(LineLoad))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(AreaLoad))]
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace = "http://autodesk.smx.0.2.com", IsNullable = true)]
    public class Load : Element
    {
        /// <summary>
        /// This field has no initializer and no DefaultValue, so it is always written, as 0 when
        /// never set.
        /// </summary>
        private long loadCaseIdField;

        private long hostIdField;

        private LoadOrientation orientationField;

        private bool selectedField;

        /// <summary>
        /// These values mirror the DefaultValue attributes below. Example: HostId -1 is omitted on
        /// write and comes back as -1 on read because the constructor sets it. If the constructor
        /// left 0, the same load would read back with HostId 0.
        /// </summary>
        public Load()
        {
            this.hostIdField = -1L;
            this.orientationField = LoadOrientation.GLOBAL;
            this.selectedField = false;
        }

        /// <summary>
        /// Id of a load case or of a load combination (they share one id space).
        /// </summary>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long LoadCaseId
        {
            get { return this.loadCaseIdField; }
            set { this.loadCaseIdField = value; }
        }

        /// <summary>
        /// The value -1 is the unset value the constructor and this attribute agree on; any other
        /// id is written out.
        /// </summary>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(-1)]
        public long HostId
        {
            get { return this.hostIdField; }
            set { this.hostIdField = value; }
        }

        /// <summary>
        /// GLOBAL is already the enum's 0, so this default also matches a zeroed field.
        /// </summary>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(LoadOrientation.GLOBAL)]
        public LoadOrientation Orientation
        {
            get { return this.orientationField; }
            set { this.orientationField = value; }
        }

        /// <summary>
        /// Only true appears in the XML.
        /// </summary>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(false)]
        public bool Selected
        {
            get { return this.selectedField; }
            set { this.selectedField = value; }
        }
    }

    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace = "http://autodesk.smx.0.2.com", IsNullable = true)]
    public class LoadCase : Element
    {
        /// <summary>
        /// A null name is omitted from the XML and reads back as null.
        /// </summary>
        private string nameField;

        private LoadCaseNature natureField;

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string Name
        {
            get { return this.nameField; }
            set { this.nameField = value; }
        }

        /// <summary>
        /// This property has no DefaultValue, so it is always written, as DEAD when never set.
        /// </summary>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public LoadCaseNature Nature
        {
            get { return this.natureField; }
            set { this.natureField = value; }
        }
    }

    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace = "http://autodesk.smx.0.2.com", IsNullable = true)]
    public class LoadCombination : Element
    {
        private ObservableCollection<LoadCombinationComponent> componentsField;

        private string nameField;

        private CombinationState stateField;

        private bool envelopeField;

        /// <summary>
        /// The list is created here, so a combination read without a Components element has an
        /// empty list, not null.
        /// </summary>
        public LoadCombination()
        {
            this.componentsField = new ObservableCollection<LoadCombinationComponent>();
            this.envelopeField = false;
        }

        /// <summary>
        /// Items are written inside one Components wrapper element, after the base class's
        /// ExternalParams. IsNullable false means null entries are left out rather than written as
        /// nil elements.
        /// </summary>
        [System.Xml.Serialization.XmlArrayAttribute(Order = 1)]
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable = false)]
        public ObservableCollection<LoadCombinationComponent> Components
        {
            get { return this.componentsField; }
            set { this.componentsField = value; }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string Name
        {
            get { return this.nameField; }
            set { this.nameField = value; }
        }

        /// <summary>
        /// This property has no DefaultValue, so it is always written, as SERVICEABILITY_MAX when
        /// never set.
        /// </summary>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public CombinationState State
        {
            get { return this.stateField; }
            set { this.stateField = value; }
        }

        /// <summary>
        /// Only true appears in the XML; false is both the default and the omitted value.
        /// </summary>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(false)]
        public bool Envelope
        {
            get { return this.envelopeField; }
            set { this.envelopeField = value; }
        }
    }

    /// <summary>
    /// This type has no XmlRoot, so it appears only as an item of a combination's Components list.
    /// </summary>
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    public class LoadCombinationComponent
    {
        private long loadCaseIdField;

        /// <summary>
        /// This value has no DefaultValue, so it is always written. Example: a component with
        /// LoadCaseId 3 and Coefficient 1.35 is written as LoadCaseId="3" Coefficient="1.35", in
        /// culture-independent number format.
        /// </summary>
        private double coefficientField;

        /// <summary>
        /// Id of a load case or of another load combination.
        /// </summary>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long LoadCaseId
        {
            get { return this.loadCaseIdField; }
            set { this.loadCaseIdField = value; }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public double Coefficient
        {
            get { return this.coefficientField; }
            set { this.coefficientField = value; }
        }
    }

    /// <summary>
    /// Every value defaults to 0 and carries DefaultValue 0, so only nonzero values reach the XML,
    /// and any missing attribute reads back as 0. An explicit 0 and an absent value cannot be told
    /// apart after a round trip.
    /// </summary>
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    public class SectionParamDimensions
    {
        /// <summary>
        /// All the fields start at 0, matching each property's DefaultValue.
        /// </summary>
        private double hField, bField, twField, tfField, dField, tField, b1Field, b2Field, tf1Field, tf2Field, h1Field, h2Field,
            l1Field, l2Field, p1_LField, p1_TField, p2_LField, p2_TField, p3_LField, p3_TField, p4_LField, p4_TField;

        /// <summary>
        /// Each XML attribute is named exactly as its property, case included, so renaming a
        /// property changes the file format.
        /// </summary>
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double h { get { return hField; } set { hField = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double b { get { return bField; } set { bField = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double tw { get { return twField; } set { twField = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double tf { get { return tfField; } set { tfField = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double d { get { return dField; } set { dField = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double t { get { return tField; } set { tField = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double b1 { get { return b1Field; } set { b1Field = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double b2 { get { return b2Field; } set { b2Field = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double tf1 { get { return tf1Field; } set { tf1Field = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double tf2 { get { return tf2Field; } set { tf2Field = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double h1 { get { return h1Field; } set { h1Field = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double h2 { get { return h2Field; } set { h2Field = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double l1 { get { return l1Field; } set { l1Field = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double l2 { get { return l2Field; } set { l2Field = value; } }
        /// <summary>
        /// The attribute takes the property's capitalised spelling, not the lowercase spelling of
        /// the field.
        /// </summary>
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double P1_L { get { return p1_LField; } set { p1_LField = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double P1_T { get { return p1_TField; } set { p1_TField = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double P2_L { get { return p2_LField; } set { p2_LField = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double P2_T { get { return p2_TField; } set { p2_TField = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double P3_L { get { return p3_LField; } set { p3_LField = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double P3_T { get { return p3_TField; } set { p3_TField = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double P4_L { get { return p4_LField; } set { p4_LField = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double P4_T { get { return p4_TField; } set { p4_TField = value; } }
    }

    /// <summary>
    /// Cross-section properties; copied by name to and from the content generator's section characteristics.
    /// </summary>
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    public class SectionParamCharacteristics
    {
        /// <summary>
        /// These fields start at 0, and as with the dimensions, a zero value is omitted from the
        /// XML and a missing attribute reads back as 0.
        /// </summary>
        private double aField, ixField, iyField, izField;

        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double A { get { return aField; } set { aField = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double Ix { get { return ixField; } set { ixField = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double Iy { get { return iyField; } set { iyField = value; } }
        [System.Xml.Serialization.XmlAttributeAttribute(), System.ComponentModel.DefaultValueAttribute(0D)]
        public double Iz { get { return izField; } set { izField = value; } }
    }
}
