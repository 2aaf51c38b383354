/*
 * Sets up a REX context once and uses it to convert values between Revit units and REX base units.
 * The context and environment are static, so the first REXEngine built sets them up and later
 * instances reuse them, whatever document they are given. Each conversion maps the unit type to
 * its name and calls the engine's Units for the Revit interface. The overloads without a power
 * pass 1.
 */
namespace Autodesk.SMX.RvtNewAM
{
    using Autodesk.Revit.DB;
    using Autodesk.REX.Framework;
    using global::REX.Common;

    internal class REXEngine
   {
      /// <summary>
      /// Static, shared by every instance, and null until the first constructor runs.
      /// </summary>
      private static REXContext _context;
      private static REXEnvironment _enviroment;
      public REXEngine(Document revitDocument)
      {
         SetContext(revitDocument);
      }

      public double GetBaseFromRevit(double val, double power, EUnitType unit)
      {
         string unitName = REXUnits.GetUnitName(unit);
         // Base converts a Revit value to the base unit; power is passed through with the unit
         // name.
         return _context.Engine.Units.Base(val, unitName, power, REXInterfaceType.Revit);
      }

      public double GetBaseFromRevit(double val, EUnitType unit)
      {
         return GetBaseFromRevit(val, 1, unit);
      }

      public double GetRevitFromBase(double val, double power, EUnitType unit)
      {
         string unitName = REXUnits.GetUnitName(unit);
         return _context.Engine.Units.Interface(val, unitName, power, REXInterfaceType.Revit);
      }

      public double GetRevitFromBase(double val, EUnitType unit)
      {
         return GetRevitFromBase(val, 1, unit);
      }

      /// <summary>
      /// Sets up the shared REX context
      /// </summary>
      protected void SetContext(Document revitDocument)
      {

         // The environment is assigned before anything else, so later calls return here and keep
         // the first context, including the sub name from the first document.
         if (_enviroment != null)
            return;

         _enviroment = new REXEnvironment(REXConst.ENG_DedicatedVersionName);
         _context = new REXContext();
         _context.Product.Type = REXInterfaceType.Revit;
         // Each reference is overwritten if it exists and added if not, so the run context of
         // Revit and the no-UI flag end up set either way.
         if (_context.Extension.References.ContainsKey("REX_RunContext"))
            _context.Extension.References["REX_RunContext"] = "Revit";
         else
            _context.Extension.References.Add("REX_RunContext", "Revit");

         if (_context.Extension.References.ContainsKey("REX_NoUI"))
            _context.Extension.References["REX_NoUI"] = true;
         else
            _context.Extension.References.Add("REX_NoUI", true);

         // A null document gives an empty sub name instead of failing.
         if (revitDocument != null)
            REXController.SetProductSubName(ref _context, REXDirectRevitAccess.GetRevitSubName(revitDocument.Application));
         else
            REXController.SetProductSubName(ref _context, "");

         REXController.SetProductVersionName(ref _context, REXConst.ENG_DedicatedVersionName);

        
         // The engine loads only after product type, references and names are set, and settings
         // load after it.
         _enviroment.LoadEngine(ref _context);
         _enviroment.LoadSettings();
      }
   }
}
