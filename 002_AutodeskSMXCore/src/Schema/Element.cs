/*
 * Serves as the base XML type that the schema's model classes derive from. It carries the numeric
 * Id and keeps data the schema does not define: unknown attributes go into AnyAttr and arbitrary
 * child elements into ExternalParams, so both survive a read and a write. CopyExternalDataFrom
 * merges that data from one element into another, and Clone makes a copy by writing the element
 * with XmlSerializer and reading it back.
 */
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Serialization;

namespace Autodesk.SMX.Core.Schema
{
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace = "http://autodesk.smx.0.2.com", IsNullable = true)]
    public class Element
    {
        private long idField;

        private ExternalParams externalParamsField;

        private ObservableCollection<XmlAttribute> anyAttrField;

        /// <summary>
        /// Both collections are created here, so a new element, or one read from XML without such
        /// attributes or child, has no null collections. A setter can still assign null, which
        /// CopyExternalDataFrom checks for ExternalParams.
        /// </summary>
        public Element()
        {
            this.externalParamsField = new ExternalParams();
            this.anyAttrField = new ObservableCollection<XmlAttribute>();
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long Id
        {
            get { return this.idField; }
            set { this.idField = value; }
        }

        [System.Xml.Serialization.XmlElementAttribute(Order = 0)]
        public ExternalParams ExternalParams
        {
            get { return this.externalParamsField; }
            set { this.externalParamsField = value; }
        }

        /// <summary>
        /// Collects every attribute the serializer cannot map to a property and writes them back
        /// out.
        /// </summary>
        [System.Xml.Serialization.XmlAnyAttributeAttribute()]
        public ObservableCollection<XmlAttribute> AnyAttr
        {
            get { return this.anyAttrField; }
            set { this.anyAttrField = value; }
        }

        public string GetSmxAttribute(string name)
        {
            return ExternalParameters.GetSmxAttribute(this, name);
        }

        /// <summary>
        /// Copies the external attributes and elements of source into this element; existing ones are kept unless overwrite is set.
        /// </summary>
        public void CopyExternalDataFrom(Element source, bool overwrite)
        {
            // ToList takes a snapshot, so copying an element into itself, where SetSmxAttribute
            // changes the same AnyAttr, does not alter the collection being enumerated.
            foreach (XmlAttribute attr in source.AnyAttr.ToList())
            {
                if (overwrite || GetSmxAttribute(attr.Name) == null)
                {
                    ExternalParameters.SetSmxAttribute(this, attr.Name, attr.Value);
                }
            }
            if (source.ExternalParams == null) return;
            if (ExternalParams == null) ExternalParams = new ExternalParams();
            foreach (XmlElement elem in source.ExternalParams.Any.ToList())
            {
                // Elements match by qualified Name, and only the first match is replaced; with
                // overwrite off, any existing match keeps the target's element.
                var existing = ExternalParams.Any.FirstOrDefault(e => e.Name == elem.Name);
                if (existing != null && !overwrite) continue;
                if (existing != null) ExternalParams.Any.Remove(existing);
                // Cloned deeply, since an XML node can have only one parent and the source keeps
                // its own.
                ExternalParams.Any.Add((XmlElement)elem.CloneNode(true));
            }
        }

        /// <summary>
        /// Deep copy through the XML form of the element.
        /// </summary>
        public object Clone()
        {
            // GetType gives the runtime type, so a derived element keeps its own fields and the
            // result has that same type.
            var serializer = new XmlSerializer(GetType());
            using (var writer = new StringWriter())
            {
                // The cleaner surrounds only the serialization and is disposed before the text is
                // read back.
                using (new SmxEmptyNodesCleaner(this))
                    serializer.Serialize(writer, this);
                using (var reader = new StringReader(writer.ToString()))
                {
                    return serializer.Deserialize(reader);
                }
            }
        }
    }

    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://autodesk.smx.0.2.com")]
    public class ExternalParams
    {
        private ObservableCollection<XmlElement> anyField;

        public ExternalParams()
        {
            this.anyField = new ObservableCollection<XmlElement>();
        }

        /// <summary>
        /// Every child element of ExternalParams lands here, whatever its name.
        /// </summary>
        [System.Xml.Serialization.XmlAnyElementAttribute(Order = 0)]
        public ObservableCollection<XmlElement> Any
        {
            get { return this.anyField; }
            set { this.anyField = value; }
        }
    }
}
