/*
 * Gives export code one access point to a Revit document. It holds the document, an observer and a
 * REX unit engine. It also holds one helper per kind of data: levels, bars, panels, families,
 * coordinate transform, project info, supports, loads, hubs and analytical links. Each helper
 * receives this instance when built. It tracks the selected Revit elements, records chosen ids in
 * SessionData, and keeps caches of levels and foundation symbols that callers build and clear
 * explicitly. A static constructor hooks assembly resolution for the whole AppDomain before any
 * instance exists.
 */
namespace Autodesk.SMX.RvtNewAM
{
    using Autodesk.Revit.ApplicationServices;
    using Autodesk.Revit.DB;
    using Autodesk.REX.Framework;
    using Autodesk.SMX.Core;
    using Autodesk.SMX.RvtNewAM.ElementUtils;
    using Autodesk.SMX.RvtNewAM.Geometry;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using global::REX.Common;

    public class RevitAccess : IDisposable
   {
      static RevitAccess()
      {
         // Runs once per AppDomain; failed assembly loads go to REXAssemblies.Resolve with this
         // assembly as the reference.
         AppDomain.CurrentDomain.AssemblyResolve += currentDomain_AssemblyResolve;
      }
      
      private static System.Reflection.Assembly currentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
      {
         return REXAssemblies.Resolve(sender, args, System.Reflection.Assembly.GetExecutingAssembly());
      }

      #region Properties

      public SessionData SessionData { get; set; }
      public RevitCSTransform CSTransform { get; private set; }

      internal IObserver Observer { get; private set; }

      internal Document RevitDocument { get; private set; }

      internal Autodesk.Revit.ApplicationServices.Application RevitApp
      {
         get { return RevitDocument.Application; }
      }
      
      internal Autodesk.Revit.Creation.Application CreationApp
      {
         get { return RevitDocument.Application.Create; }
      }

      internal Autodesk.Revit.Creation.Document CreationDoc
      {
         get { return RevitDocument.Create; }
      }

      internal Dictionary<long, Element> EntireRevitSelection { get; set; }

      internal RevitLevels Levels { get; private set; }

      internal List<Level> CachedLevels { get; private set; }

      internal RevitBars Bars { get; private set; }

      internal RevitPanels Panels { get; private set; }

      internal RevitFamilies Families { get; private set; }

      internal RevitProjectInfo ProjectInfo { get; private set; }
      internal RevitSupports Supports { get; private set; }
      internal List<FamilySymbol> CachedFootingSymbols { get; private set; }
      internal RevitLoads Loads { get; private set; }
      internal RevitHubs Hubs { get; private set; }
      internal RevitAnalyticalLinks Links { get; private set; }

      internal REXEngine Engine { get; set; }

      internal bool LoadedSMXFromProjectInfo { get; set; }

      #endregion //Properties

      public RevitAccess(Document document, IObserver observer)
      {
         if (document == null)
         {
            // Fails at once on a null document, since every helper and the engine are built from
            // it.
            throw new ArgumentException("document is null");
         }
         Observer = observer;

         RevitDocument = document;

         InitTools();
      }

      private void InitTools()
      {
         // The caches start as null and stay so until their Create methods run.
         Levels = new RevitLevels(this);
         CachedLevels = null;
         CachedFootingSymbols = null;
         Bars = new RevitBars(this);
         Panels = new RevitPanels(this);
         Families = new RevitFamilies(this);
         CSTransform = new RevitCSTransform(this);
         ProjectInfo = new RevitProjectInfo(this);
         Supports = new RevitSupports(this);
         Loads = new RevitLoads(this);
         Hubs = new RevitHubs(this);
         Links = new RevitAnalyticalLinks(this);
         // Only the first REXEngine in the process sets up the shared context; later ones reuse
         // it.
         Engine = new REXEngine(RevitDocument);
      }

      /// <summary>
      /// Initializes the specified SMX model for export.
      /// </summary>
      /// <param name="smxModel">The SMX model.</param>
      private void InitDataFromParams(out Model smxModel)
      {
         // A stored XML string rebuilds the model and sets LoadedSMXFromProjectInfo; without one
         // an empty model is used.
         string smxModelXml = ProjectInfo.GetRevitExtensibleStorageParameter();
         if (smxModelXml == null)
         {
            LoadedSMXFromProjectInfo = false;
            smxModel = new Model();
         }
         else
         {
            LoadedSMXFromProjectInfo = true;
            smxModel = Model.ImportFromXmlString(smxModelXml);
         }
      }

      internal bool IsSelected(Element el, bool add2SelectList)
      {
         // With no selection recorded, each element counts as not selected, yet it is still added
         // to SessionData when add2SelectList is true.
         if (EntireRevitSelection == null)
         {
            if (add2SelectList)
               SessionData.AddElement(el.Id.Value);
            return false;
         }
         // Looks elements up by the numeric value of their id.
         bool isSelected = EntireRevitSelection.ContainsKey(el.Id.Value);
         if (isSelected && add2SelectList)
            SessionData.AddElement(el.Id.Value);
         return isSelected;
      }

      public void Dispose()
      {
      }

      #region Levels
      public void CachedLevelsReset()
      {
         if (CachedLevels != null)
         {
            // Clearing before dropping the reference also empties any list a caller took from
            // CachedLevels.
            CachedLevels.Clear();
            CachedLevels = null;
         }
      }

      public void CachedLevelsCreate()
      {
         CachedLevelsReset();
         // Rebuilds from the document on each call; any result that is not a Level becomes a null
         // entry.
         CachedLevels = REXGeometryRvt.FilterElements(RevitDocument, typeof(Level)).Select(o => o as Level).ToList();
      }
      #endregion //Levels

      #region Footings
      public void CachedFootingSymbolsReset()
      {
         if (CachedFootingSymbols != null)
         {
            CachedFootingSymbols.Clear();
            CachedFootingSymbols = null;
         }
      }

      public void CachedFootingSymbolsCreate()
      {
         CachedFootingSymbolsReset();
         // Rebuilt on each call; any result that is not a FamilySymbol becomes a null entry in the
         // list.
         CachedFootingSymbols = REXGeometryRvt.FilterElements(
            RevitDocument, BuiltInCategory.OST_StructuralFoundation).Select(o => o as FamilySymbol).ToList();
      }
      #endregion //Footings
   }
}
