/*
 * Reads and writes Revit-related attributes on SMX schema elements and models through
 * ExternalParameters, each under a fixed attribute name. Each Set method stores a value under its
 * name and the matching Get reads it back, parsing ids into numbers where needed. The selection
 * helpers store and read the chosen Revit ids under the same RevitId name. The Revit vector is
 * kept on the model's AnyAttr. Int2ElementId turns a parsed id back into a Revit ElementId.
 */
namespace Autodesk.SMX.RvtNewAM
{
    using Autodesk.Revit.DB;
    using Autodesk.SMX.Core;
    using Autodesk.SMX.Core.Schema;
    using System.Collections.Generic;
    using Element = Autodesk.SMX.Core.Schema.Element;

    public static class RevitExternalSmxParams
    {
        /// <summary>
        /// The same key also names the id selection in GetRevitSelection, GetRevitIntSelection and
        /// SetRevitSelection.
        /// </summary>
        private const string _attrNameRevitId = "RevitId";
        /// <summary>
        /// Id родительского элемента.
        /// </summary>
        public static string AttrNameRevitId
        {
            get { return _attrNameRevitId; }
        }

        private const string _attrNameRevitName = "RevitName";
        /// <summary>
        /// Название родительского элемента
        /// </summary>
        public static string AttrNameRevitName
        {
            get { return _attrNameRevitName; }
        }

        private const string _attrNameSupportedElementRevitId = "RevitSupportedId";
        private const string _attrNameCurveIndexRevitId = "RevitCurveIndexId";
        private const string _attrNameRevitSelection = "RevitSelection";
        private const string _attrNameRevitVector = "RevitVector";
        private const string _attrJsonData = "RevitJsonData";
        public static void SetRevitJsonData(Element smxElement, string jsonData)
        {
            ExternalParameters.SetSmxAttribute(smxElement, _attrJsonData, jsonData);
        }
        public static string GetRevitJsonData(Element smxElement)
        {
            return ExternalParameters.GetSmxAttribute(smxElement, _attrJsonData);
        }

        public static void SetSmxRevitId(this Element smxElement, ElementId elementId)
        {
            // Stored as elementId.ToString(); GetSmxRevitId parses it back with long.TryParse.
            ExternalParameters.SetSmxAttribute(smxElement, _attrNameRevitId, elementId.ToString());
        }

        public static void SetSmxRevitId(Element smxElement, string elementId)
        {
            ExternalParameters.SetSmxAttribute(smxElement, _attrNameRevitId, elementId);
        }

        public static void SetSmxRevitName(Element smxElement, string name)
        {
            ExternalParameters.SetSmxAttribute(smxElement, _attrNameRevitName, name);
        }

        public static long? GetSmxRevitId(this Element smxElement)
        {
            long id;
            // Gives null when the attribute is missing or not a whole number, e.g. "123" gives 123
            // and "abc" gives null.
            return long.TryParse(ExternalParameters.GetSmxAttribute(smxElement, _attrNameRevitId), out id) ? id : (long?)null;
        }

        public static string GetSmxRevitName(Element smxElement)
        {
            return ExternalParameters.GetSmxAttribute(smxElement, _attrNameRevitName);
        }

        internal static void SetSmxRevitCurveId(Element smxElement, int curveId)
        {
            // The curve index is stored on the element under its own key, apart from the Revit id.
            ExternalParameters.SetSmxAttribute(smxElement, _attrNameCurveIndexRevitId, curveId);
        }

        internal static int? GetSmxRevitCurveId(Element smxElement)
        {
            return ExternalParameters.GetSmxAttributeInt(smxElement, _attrNameCurveIndexRevitId);
        }

        internal static void SetSmxSupportedRevitId(Element smxElement, ElementId elementId)
        {
            ExternalParameters.SetSmxAttribute(smxElement, _attrNameSupportedElementRevitId, elementId.ToString());
        }

        internal static int? GetSmxSupportedRevitId(Element smxElement)
        {
            return ExternalParameters.GetSmxAttributeInt(smxElement, _attrNameSupportedElementRevitId);
        }

        public static IEnumerable<string> GetRevitSelection(Model smx)
        {
            return smx.GetSelection(_attrNameRevitId);
        }

        internal static IEnumerable<long> GetRevitIntSelection(SMXModel smx)
        {
            List<long> ids = new List<long>();
            // Ids that do not parse as long are skipped rather than failing the whole list.
            foreach (string id in Model.GetSelection(smx, _attrNameRevitId))
            {
                long id2;
                if (long.TryParse(id, out id2))
                    ids.Add(id2);
            }
            return ids;
        }

        internal static void SetRevitSelection(Model smx, IEnumerable<string> ids)
        {
            smx.SetSelection(_attrNameRevitId, ids);
        }

        public static List<double> GetSmxRevitVector(SMXModel smx)
        {
            // The vector is a list of doubles held on the model's AnyAttr rather than on an
            // element.
            return ExternalParameters.GetSmxAttributeListDbl(smx.AnyAttr, _attrNameRevitVector);
        }

        public static void SetSmxRevitVector(SMXModel smx, List<double> vector)
        {
            ExternalParameters.SetSmxAttribute(smx.AnyAttr, _attrNameRevitVector, vector);
        }

        public static ElementId Int2ElementId(long? id)
        {
            // A null id gives a null ElementId, so the result of GetSmxRevitId can be passed
            // straight in.
            return id == null ? null : new ElementId(id.Value);
        }
    }
}
