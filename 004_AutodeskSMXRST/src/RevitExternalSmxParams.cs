using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.SMX.RST.ElementUtils;
using System;
using System.Collections.Generic;
using System.Linq;

using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;

namespace Autodesk.SMX.RST
{
    /// <summary>
    /// Store the Parameter names used to save special external data to SMX nodes or members.
    /// These data are stored during export, and use during import.
    /// </summary>
    public class RevitExternalSmxParams
    {
        private const string _attrNameRevitId = "RevitId";
        private const string _attrNameRevitName = "RevitName";
        private const string _attrNameSupportedElementRevitId = "RevitSupportedId";
        private const string _attrNameCurveIndexRevitId = "RevitCurveIndexId";
        private const string _attrNameRevitSelection = "RevitSelection";
        private const string _attrNameRevitVector = "RevitVector";


        public static string AttrNameRevitId => _attrNameRevitId;

        public static string AttrNameRevitName => _attrNameRevitName;

        #region GetSet_Revit_Id-Name

        /// <summary>
        /// Set a serializable identifier for the Revit element
        /// </summary>
        /// <param name="smxElement">reference to the smx element</param>
        /// <param name="elementId">it's serializable identifier</param>
        public static void SetSmxRevitId(Autodesk.SMX.Core.Schema.Element smxElement, ElementId elementId)
        {
            ExternalParameters.SetSmxAttribute(smxElement, _attrNameRevitId, elementId.IntegerValue);
        }

        public static void SetSmxRevitId(Autodesk.SMX.Core.Schema.Element smxElement, String elementId)
        {
            ExternalParameters.SetSmxAttribute(smxElement, _attrNameRevitId, elementId);
        }

        /// <summary>
        /// Set the Revit name of the element
        /// </summary>
        /// <param name="smxElement">reference to the smx element</param>
        /// <param name="name">name associated to the element</param>
        public static void SetSmxRevitName(Autodesk.SMX.Core.Schema.Element smxElement, String name)
        {
            ExternalParameters.SetSmxAttribute(smxElement, _attrNameRevitName, name);
        }

        /// <summary>
        /// Get the Serializable identifier for the Revit element
        /// </summary>
        public static int? GetSmxRevitId(Autodesk.SMX.Core.Schema.Element smxElement)
        {
            return ExternalParameters.GetSmxAttributeInt(smxElement, _attrNameRevitId);
        }

        /// <summary>
        /// Get the name of the Revit element
        /// </summary>
        public static String GetSmxRevitName(Autodesk.SMX.Core.Schema.Element smxElement)
        {
            return ExternalParameters.GetSmxAttribute(smxElement, _attrNameRevitName);
        }

        #endregion //RevitId + RevitName

        #region Curve and Supported Element

        //=======================================================

        /// <summary>
        /// set the curve index of the support element
        /// </summary>
        internal static void SetSmxRevitCurveId(Autodesk.SMX.Core.Schema.Element smxElement, Int32 curveId)
        {
            ExternalParameters.SetSmxAttribute(smxElement, _attrNameCurveIndexRevitId, curveId);
        }

        /// <summary>
        /// get the curve index of the support element
        /// </summary>
        internal static Int32? GetSmxRevitCurveId(Autodesk.SMX.Core.Schema.Element smxElement)
        {
            return ExternalParameters.GetSmxAttributeInt(smxElement, _attrNameCurveIndexRevitId);
        }

        //=======================================================

        /// <summary>
        /// set the support element id
        /// </summary>
        internal static void SetSmxSupportedRevitId(Autodesk.SMX.Core.Schema.Element smxElement, ElementId elementId)
        {
            ExternalParameters.SetSmxAttribute(smxElement, _attrNameSupportedElementRevitId, elementId.IntegerValue);
        }

        /// <summary>
        /// get the support element id
        /// </summary>
        internal static Int32? GetSmxSupportedRevitId(Autodesk.SMX.Core.Schema.Element smxElement)
        {
            return ExternalParameters.GetSmxAttributeInt(smxElement, _attrNameSupportedElementRevitId);
        }

        #endregion

        #region Revit selection

        /// <summary>
        /// A collection of identifier from elements selected in Revit.
        /// Stored in SMX attributes.
        /// </summary>
        public static IEnumerable<String> GetRevitSelection(Model smx)
        {
            return smx.GetSelection(_attrNameRevitId);
        }

        /// <summary>
        /// Get all RevitIds selected in Revit
        /// </summary>
        internal static IEnumerable<int> GetRevitIntSelection(SMXModel smx)
        {
            List<int> intSel = new List<int>();

            foreach (string strSel in Model.GetSelection(smx, _attrNameRevitId))
            {
                int intSelVal;
                if (int.TryParse(strSel, out intSelVal))
                    intSel.Add(intSelVal);
            }
            return intSel;
        }

        /// <summary>
        /// Set a collection of RevitIds associated to revit elements selected
        /// </summary>
        internal static void SetRevitSelection(Model smx, IEnumerable<String> ids)
        {
            smx.SetSelection(_attrNameRevitId, ids);
        }

        #endregion

        /// <summary>
        /// Get the Revit vector stored in the SMX model attributes
        /// </summary>
        public static List<double> GetSmxRevitVector(SMXModel smx)
        {
            return ExternalParameters.GetSmxAttributeListDbl(smx.AnyAttr, _attrNameRevitVector);
        }
        public static void SetSmxRevitVector(SMXModel smx, List<double> vector)
        {
            ExternalParameters.SetSmxAttribute(smx.AnyAttr, _attrNameRevitVector, vector);
        }

        public static ElementId Int2ElementId(int? id)
        {
            if (id.HasValue)
                return new ElementId(id.Value);
            else
                return null;
        }

    }
}
