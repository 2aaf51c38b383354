/*
 * RevitAccess wraps one Revit Document and builds a set of helper objects (levels, bars, panels,
 * families, supports, loads, hubs and others), each given this instance so they can reach the
 * document, the session data and one another. The constructor rejects a null document, hooks a
 * resolver for REX assemblies, then creates the helpers and a REXEngine. Level and footing-symbol
 * lists are cached only on demand: each Create method rebuilds its list and each Reset method
 * drops it back to null. IsSelected compares an element against EntireRevitSelection and can
 * record it in SessionData, which must already be set when add2SelectList is true.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Access.ModelUtils;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.DB.Structure;
using Autodesk.REX.Framework;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;
using Autodesk.SMX.RST.Data;
using Autodesk.SMX.RST.Data.Connector;
using Autodesk.SMX.RST.ElementUtils;
using Autodesk.SMX.RST.Geometry;
using REX.Foundation;
using REX.Geometry;
using REX.Geometry.Revit;
using REX.Geometry.Structure;
using Application = Autodesk.Revit.ApplicationServices.Application;
using Element = Autodesk.Revit.DB.Element;
using Line = Autodesk.Revit.DB.Line;
using String = System.String;

namespace Autodesk.SMX.RST
{
    /// <summary>
    /// Ensure all required API proxies
    /// </summary>
    public class RevitAccess : IDisposable
    {
        public SessionData SessionData { get; set; }

        /// <summary>
        /// Revit 3D transformation tool
        /// </summary>
        public RevitCSTransform CSTransform { get; private set; }

        internal IObserver              Observer { get; private set; }

        internal Document                RevitDocument { get; private set; }
        /// <summary>
        /// These three derive from RevitDocument on every access; the constructor guarantees that
        /// RevitDocument is non-null.
        /// </summary>
        internal Application             RevitApp { get { return RevitDocument.Application; } }
        internal Autodesk.Revit.Creation.Application CreationApp { get { return RevitDocument.Application.Create; } }
        internal Autodesk.Revit.Creation.Document    CreationDoc { get { return RevitDocument.Create; } }

        /// <summary>
        /// Entire Revit user selection
        /// </summary>
        internal Dictionary<int, Element> EntireRevitSelection { get; set; }

        internal RevitLevels             Levels { get; private set; }
        /// <summary>
        /// Null until CachedLevelsCreate runs, and null again after CachedLevelsReset.
        /// </summary>
        internal List<Level>             CachedLevels { get; private set; }
        internal RevitBars               Bars { get; private set; }
        internal RevitPanels             Panels { get; private set; }
        internal RevitFamilies           Families { get; private set; }
        internal RevitProjectInfo        ProjectInfo { get; private set; }
        internal RevitSupports           Supports { get; private set; }
        /// <summary>
        /// Null until CachedFootingSymbolsCreate runs, and null again after
        /// CachedFootingSymbolsReset.
        /// </summary>
        internal List<FamilySymbol>      CachedFootingSymbols { get; private set; }
        internal RevitLoads              Loads { get; private set; }
        internal RevitHubs Hubs { get; private set; }


        /// <summary>
        /// REXEngine keeps its context in static fields and sets them up only once, so every later
        /// RevitAccess reuses the first engine context.
        /// </summary>
        internal REXEngine Engine { get; set; }

        /// <summary>
        /// Indicate the state of the project data before importation, could also indicate the origine of the SMX draft
        /// </summary>
        internal bool LoadedSMXFromProjectInfo { get; set; }

        #region Rex Assembly Resolve
        /// <summary>
        /// Runs once, before the first instance is built, so the resolver is already in place when
        /// REX types are first loaded.
        /// </summary>
        static RevitAccess()
        {
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(currentDomain_AssemblyResolve);
        }

        private static System.Reflection.Assembly currentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            // Load any of REX assembly by nuget
            return REXAssemblies.Resolve(sender, args, System.Reflection.Assembly.GetExecutingAssembly());
        }
        #endregion

        #region init 

        public RevitAccess(Document document, IObserver observer)
        {
            if (document == null)
            {
                throw new ArgumentException("document is null");
            }

            this.Observer = observer;
            this.RevitDocument = document;
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(currentDomain_AssemblyResolve);
            InitTools();
        }

        /// <summary>
        /// Gather all revit elements required.
        /// </summary>
        private void InitTools()
        {
            // Engine is assigned last, so it is still null while these helper constructors run.
            this.Levels = new RevitLevels(this);
            this.CachedLevels = null;

            this.CachedFootingSymbols = null;

            this.Bars = new RevitBars(this);
            this.Panels = new RevitPanels(this);
            this.Families = new RevitFamilies(this);
            this.CSTransform = new RevitCSTransform(this);

            this.ProjectInfo = new RevitProjectInfo(this);
            this.Supports = new RevitSupports(this);
            this.Loads = new RevitLoads(this);
            this.Hubs = new RevitHubs(this);

            // initialise analytic context
            Engine = new REXEngine(RevitDocument);
        }

        #endregion

        /// <summary>
        /// A null XML string means nothing is stored in project info: the model starts empty and
        /// the flag is false. Otherwise the stored XML is parsed into the model.
        /// </summary>
        private void InitDataFromParams(out Model smxModel)
        {
            // Revit SMX data
            var smxModelXml = ProjectInfo.GetRevitExtensibleStorageParameter();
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

        // Test on entire Revit selection
        internal bool IsSelected(Element el, bool add2SelectList)
        {
            // With no recorded selection, every element counts as unselected, yet it is still
            // added to SessionData when requested; for example, element 1234 gets added and the
            // method returns false.
            if (EntireRevitSelection == null)
            {
                if (add2SelectList)
                    this.SessionData.AddElement(el.Id.IntegerValue);
                return false;
            }
            else
            {
                // Keys are integer element ids, so the lookup uses el.Id.IntegerValue rather than
                // the ElementId itself.
                var contains = EntireRevitSelection.ContainsKey(el.Id.IntegerValue);
                if (contains && add2SelectList)
                    this.SessionData.AddElement(el.Id.IntegerValue);
                return contains;
            }
        }

        /// <summary>
        /// Detaches one subscription of the resolver; because the static constructor also
        /// subscribed it, the resolver stays hooked for assemblies loaded later.
        /// </summary>
        public void Dispose()
        {
            AppDomain.CurrentDomain.AssemblyResolve -= new ResolveEventHandler(currentDomain_AssemblyResolve);
        }

        #region CachedLevels

        /// <summary>
        /// Clears the list before dropping it, so any caller still holding the old reference sees
        /// an empty list.
        /// </summary>
        public void CachedLevelsReset()
        {
            if (CachedLevels != null)
            {
                CachedLevels.Clear();
                CachedLevels = null;
            }
        }

        public void CachedLevelsCreate()
        {
            // Resetting first makes repeated calls rebuild the cache from the current document
            // state.
            CachedLevelsReset();
            CachedLevels = REXGeometryRvt.FilterElements(RevitDocument, typeof(Level)).Select(o => o as Level).ToList();
        }

        #endregion

        #region  CachedFootingSymbols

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
            // Any returned element that is not a FamilySymbol becomes a null entry, because of the
            // as cast.
            CachedFootingSymbols = REXGeometryRvt.FilterElements(RevitDocument, BuiltInCategory.OST_Footings).Select(o => o as FamilySymbol).ToList();
        }

        #endregion

    }
}
