/*
 * Reads and writes named XML attributes kept in an element's AnyAttr collection (an
 * ObservableCollection<XmlAttribute>), converting between attribute text and ints, doubles and
 * lists of numbers. Each Element overload forwards to the collection overload. Every typed setter
 * formats its value and passes it to the string SetSmxAttribute, which updates the first attribute
 * with that name or creates one. Getters go through GetSmxAttribute and return null when the
 * attribute is absent or its text fails to parse. Doubles are read and written with en-US number
 * formatting, and lists are written with a space but read with spaces or semicolons.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using System.Xml;
using Autodesk.SMX.Core.Schema;

namespace Autodesk.SMX.Core
{
    public class ExternalParameters
    {
        #region Constants and Properties

        /// <summary>
        /// A new array is built on each call, so a caller that changes its copy cannot affect later
        /// splits or joins. Index 0, the space, is the separator used when writing lists.
        /// </summary>
        public static string[] ExternalAttributeListSeparators
        {
            get
            {
                return new string[] { " ", ";" };
            }
        }

        #endregion

        #region Public Methods

        public static void DeleteSmxAttribute(Element smxElement, string smxAttribute)
        {
            DeleteSmxAttribute(smxElement.AnyAttr, smxAttribute);
        }

        /// <summary>
        /// Matches are gathered into a separate list first because removing from the collection
        /// while enumerating it would throw. Every attribute with that name is removed, not only
        /// the first.
        /// </summary>
        public static void DeleteSmxAttribute(ObservableCollection<XmlAttribute> observableCollection, string smxAttribute)
        {
            List<XmlAttribute> attributesToRemove = new List<XmlAttribute>();

            foreach (XmlAttribute attribute in observableCollection)
            {
                if (attribute.Name == smxAttribute)
                    attributesToRemove.Add(attribute);
            }

            foreach (XmlAttribute attribute in attributesToRemove)
            {
                observableCollection.Remove(attribute);
            }
        }

        public static void SetSmxAttribute(Element smxElement, string smxAttribute, IEnumerable<long> val)
        {
            SetSmxAttribute(smxElement.AnyAttr, smxAttribute, val);
        }

        /// <summary>
        /// Each id gets a leading space and the result is trimmed, so {3, 7} becomes " 3 7" and
        /// then "3 7". An empty sequence stores "" and a null sequence stores a null value.
        /// </summary>
        public static void SetSmxAttribute(ObservableCollection<XmlAttribute> anyAttrCollection, string smxAttribute, IEnumerable<long> val)
        {
            string valAsString = (val != null)
            ? val.Aggregate("", (acc, id) => { return (acc + ExternalParameters.ExternalAttributeListSeparators[0] + id.ToString()); }).Trim()
            : null;
            ExternalParameters.SetSmxAttribute(anyAttrCollection, smxAttribute, valAsString);
        }

        public static string GetSmxAttribute(Element smxElement, string smxAttribute)
        {
            return ExternalParameters.GetSmxAttribute(smxElement.AnyAttr, smxAttribute);
        }

        public static string GetSmxAttribute(ObservableCollection<XmlAttribute> anyAttrCollection, string smxAttribute)
        {
            // Only the first attribute with a matching name is read; null is returned when there
            // is none.
            XmlAttribute x = anyAttrCollection.FirstOrDefault<XmlAttribute>(attr => attr.Name == smxAttribute);
            string val = null;
            if (x != null)
            {
                val = x.Value;
            }
            return val;
        }

        /// <summary>
        /// Returns null for a null collection, a missing attribute, or text that Convert.ToInt32
        /// rejects under the current culture. For example "abc", or "3000000000" (overflow), gives
        /// null, while "12" gives 12.
        /// </summary>
        public static int? GetSmxAttributeInt(ObservableCollection<XmlAttribute> anyAttrCollection, string smxAttribute)
        {
            string val = null;
            if (anyAttrCollection != null)
            {
                val = ExternalParameters.GetSmxAttribute(anyAttrCollection, smxAttribute);
            }

            if (val != null)
            {
                try
                {
                    return Convert.ToInt32(val);
                }
                catch
                {
                }
            }

            return null;
        }

        public static int? GetSmxAttributeInt(Element smxElement, string smxAttribute)
        {
            return ExternalParameters.GetSmxAttributeInt(smxElement.AnyAttr, smxAttribute);
        }


        /// <summary>
        /// Parsing uses en-US, so "1.5" gives 1.5 whatever the thread culture. A missing or
        /// unparsable value yields null rather than an exception.
        /// </summary>
        public static double? GetSmxAttributeDbl(ObservableCollection<XmlAttribute> anyAttrCollection, string smxAttribute)
        {
            string val = ExternalParameters.GetSmxAttribute(anyAttrCollection, smxAttribute);

            if (val != null)
            {
                try
                {
                    return String2Double(val);
                }
                catch
                {
                }
            }
            return null;
        }

        public static double? GetSmxAttributeDbl(Element smxElement, string smxAttribute)
        {
            return ExternalParameters.GetSmxAttributeDbl(smxElement.AnyAttr, smxAttribute);
        }

        /// <summary>
        /// One bad item makes the whole result null. A value that is empty or holds only separators
        /// gives an empty list rather than null.
        /// </summary>
        public static List<int> GetSmxAttributeListInt(ObservableCollection<XmlAttribute> anyAttrCollection, string smxAttribute)
        {
            string val = ExternalParameters.GetSmxAttribute(anyAttrCollection, smxAttribute);

            if (val != null)
            {
                try
                {
                    return ExternalParameters.GetIntList(val);
                }
                catch
                {

                }
            }
            return null;
        }

        public static List<int> GetSmxAttributeListInt(Element smxElement, string smxAttribute)
        {
            return ExternalParameters.GetSmxAttributeListInt(smxElement.AnyAttr, smxAttribute);
        }


        /// <summary>
        /// Follows the same rules as the int list: "1.5;2 3" gives [1.5, 2, 3], and any unparsable
        /// item yields null.
        /// </summary>
        public static List<double> GetSmxAttributeListDbl(ObservableCollection<XmlAttribute> anyAttrCollection, string smxAttribute)
        {
            string val = ExternalParameters.GetSmxAttribute(anyAttrCollection, smxAttribute);

            if (val != null)
            {
                try
                {
                    return ExternalParameters.GetDblList(val);
                }
                catch
                {

                }
            }
            return null;
        }

        #endregion

        #region Private Methods

        private static List<double> GetDblList(string val)
        {
            // RemoveEmptyEntries drops the empty pieces left by repeated separators, so "1;  2"
            // splits into "1" and "2".
            string[] arr = val.Split(ExternalParameters.ExternalAttributeListSeparators, StringSplitOptions.RemoveEmptyEntries);

            List<double> ret = new List<double>();

            foreach (string item in arr)
            {
                ret.Add(String2Double(item));
            }

            return ret;
        }

        private static List<int> GetIntList(string val)
        {
            // Each item is parsed with Convert.ToInt32 under the current culture. A failure
            // propagates to GetSmxAttributeListInt, which turns it into null.
            string[] arr = val.Split(ExternalParameters.ExternalAttributeListSeparators, StringSplitOptions.RemoveEmptyEntries);

            List<int> ret = new List<int>();

            foreach (string item in arr)
            {
                ret.Add(Convert.ToInt32(item));
            }

            return ret;
        }

        public static void SetSmxAttribute(Element smxElement, string smxAttribute, string val)
        {
            SetSmxAttribute(smxElement.AnyAttr, smxAttribute, val);
        }

        public static void SetSmxAttribute(ObservableCollection<XmlAttribute> anyAttrCollection, string smxAttribute, string val)
        {
            // An existing attribute's value is overwritten in place. Otherwise a new attribute is
            // created and appended, which raises the collection's CollectionChanged notification.
            XmlAttribute x = anyAttrCollection.FirstOrDefault<XmlAttribute >(attr => attr.Name == smxAttribute);
            
            if (x == null)
            {
                var newAttribute = CreateAttribute(smxAttribute);
                newAttribute.Value = val;
                anyAttrCollection.Add(newAttribute);
            }
            else
            {
                x.Value = val;
            }
        }

        public static void SetSmxAttribute(Element smxElement, string smxAttribute, double val)
        {
            SetSmxAttribute(smxElement.AnyAttr, smxAttribute, val);
        }

        public static void SetSmxAttribute(ObservableCollection<XmlAttribute> anyAttrCollection, string smxAttribute, double val)
        {
            // Formatting with en-US keeps "." as the decimal mark, matching what
            // GetSmxAttributeDbl parses back.
            string valAsString = Double2String(val);
            ExternalParameters.SetSmxAttribute(anyAttrCollection, smxAttribute, valAsString);
        }

        public static void SetSmxAttribute(Element smxElement, string smxAttribute, int val)
        {
            SetSmxAttribute(smxElement.AnyAttr, smxAttribute, val);
        }

        public static void SetSmxAttribute(ObservableCollection<XmlAttribute> anyAttrCollection, string smxAttribute, int val)
        {
            // The int is written with ToString under the current culture and read back with
            // Convert.ToInt32.
            string valAsString = val.ToString();
            ExternalParameters.SetSmxAttribute(anyAttrCollection, smxAttribute, valAsString);
        }

        /// <summary>
        /// val must not be null, since Count is read directly. [1.5, 2] gives "1.5 2" with no
        /// trailing separator, and an empty list stores "".
        /// </summary>
        public static void SetSmxAttribute(ObservableCollection<XmlAttribute> anyAttrCollection, string smxAttribute, List<double> val)
        {
            string valAsString = "";

            for (int i = 0; i < val.Count; i++)
            {
                valAsString += Double2String(val[i]);
                if (i != val.Count - 1)
                {
                    valAsString += ExternalParameters.ExternalAttributeListSeparators[0];
                }
            }

            ExternalParameters.SetSmxAttribute(anyAttrCollection, smxAttribute, valAsString);
        }

        private static double String2Double(string val)
        {
            // Passing false for useUserOverride makes parsing ignore user-customized regional
            // settings, so the format is the same on every machine. A new CultureInfo is built on
            // every call.
            return Convert.ToDouble(val, new CultureInfo("en-US", false).NumberFormat);
        }

        private static string Double2String(double val)
        {
            return Convert.ToString(val, new CultureInfo("en-US", false).NumberFormat);
        }

        public static XmlAttribute CreateAttribute(string name)
        {
            // The attribute belongs to a new throwaway XmlDocument and is attached to no element.
            XmlDocument xmlDocument = new XmlDocument();
            return xmlDocument.CreateAttribute(name);
        }

        public static void AddExternalElem(Element smxElement, XmlElement xmlElement)
        {
            // ExternalParams must already exist on the element. The XmlElement is appended to its
            // Any list without checking for an existing element of the same name.
            smxElement.ExternalParams.Any.Add(xmlElement);
        }

        public static XmlElement CreateElement(string name)
        {
            // As with CreateAttribute, the element comes from a new XmlDocument and is not part of
            // any tree.
            XmlDocument xmlDocument = new XmlDocument();
            return xmlDocument.CreateElement(name);
        }

        #endregion
    }
}
