using System;
using System.Linq;

using Autodesk.Revit.DB;
using Autodesk.REX.Framework;

using REX.Common;
using REX.Geometry;
using REX.Geometry.Revit;


namespace Autodesk.SMX.RST
{
    /// <summary>
    /// Adaptor to RST input/output stream.
    /// </summary>
    internal class REXEngine
    {
        private static REXContext _context;
        private static REXEnvironment _enviroment;

        public REXEngine(Document revitDocument)
        {
            SetContext(revitDocument);
        }


        #region Unit input-output

        /// <summary>
        /// Convert a value from Revit to SMX unit
        /// </summary>
        /// <param name="val"></param>
        /// <param name="unit"></param>
        /// <returns></returns>
        public double GetBaseFromRevit(double val, double power, Autodesk.REX.Framework.EUnitType unit)
        {
            string unitName = REXUnits.GetUnitName(unit);
            return _context.Engine.Units.Base(val, unitName, power, REXInterfaceType.Revit);
        }

        /// <summary>
        /// Convert a value from Revit to SMX unit
        /// </summary>
        /// <param name="val"></param>
        /// <param name="unit"></param>
        /// <returns></returns>
        public double GetBaseFromRevit(double val, Autodesk.REX.Framework.EUnitType unit)
        {
            return GetBaseFromRevit(val, 1.0, unit);
        }

        /// <summary>
        /// Convert a value from SMX to Revit unit
        /// </summary>
        /// <param name="val"></param>
        /// <param name="unit"></param>
        /// <returns></returns>
        public double GetRevitFromBase(double val, double power, Autodesk.REX.Framework.EUnitType unit)
        {
            string unitName = REXUnits.GetUnitName(unit);
            return _context.Engine.Units.Interface(val, unitName, power, REXInterfaceType.Revit);
        }

        /// <summary>
        /// Convert a value from SMX to Revit unit
        /// </summary>
        /// <param name="val"></param>
        /// <param name="unit"></param>
        /// <returns></returns>
        public double GetRevitFromBase(double val, Autodesk.REX.Framework.EUnitType unit)
        {
            return GetRevitFromBase(val, 1.0, unit);
        }


        #endregion

        #region SMX Context setup

        protected void SetContext(Document revitDocument)
        {
            if (_enviroment != null)
                return;

            _enviroment = new REXEnvironment(REXConst.ENG_DedicatedVersionName);
            _context = new REXContext();
            _context.Product.Type = REXInterfaceType.Revit;
            if (_context.Extension.References.ContainsKey("REX_RunContext"))
                _context.Extension.References["REX_RunContext"] = "Revit";
            else
                _context.Extension.References.Add("REX_RunContext", "Revit");
            if (_context.Extension.References.ContainsKey("REX_NoUI"))
                _context.Extension.References["REX_NoUI"] = true;
            else
                _context.Extension.References.Add("REX_NoUI", true);

            if (revitDocument != null)
                REXController.SetProductSubName(ref _context, REXDirectRevitAccess.GetRevitSubName(revitDocument.Application));
            else
                REXController.SetProductSubName(ref _context, String.Empty);

            string buildVersion = REXConst.ENG_DedicatedVersionName;
            REXController.SetProductVersionName(ref _context, REXConst.ENG_DedicatedVersionName);

            _enviroment.LoadEngine(ref _context);
            _enviroment.LoadSettings();
        }
        #endregion
    }

}
