/*
 * Moves structural loads between a Revit document and an SMX model in both directions. On export,
 * when the loads setting is on, it reads load cases and combinations from the document and point,
 * line and area loads from the export set. It writes or refreshes matching SMX records and
 * registers them in session data, so a later export reuses the same SMX object instead of adding a
 * second one. On import, load cases are brought in first, then combinations, then loads. Each
 * later step looks up Revit elements in two dictionaries that the earlier steps fill. The base
 * class drives creation and update through the overridden hooks, which dispatch on the SMX
 * element's runtime type.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;

using Autodesk.SMX.Core;

using System.Diagnostics;

namespace Autodesk.SMX.RvtNewAM.ElementUtils
{
    /// <summary>
    /// Export and import share no state except session data. The two dictionaries below belong to
    /// import only and are filled in import order. Entries are only ever added, never removed, so a
    /// key already present from an earlier call makes Dictionary.Add throw ArgumentException.
    /// </summary>
    public class RevitLoads : RevitBaseTool
    {
        /// <summary>
        /// Maps an SMX load case id to the Revit LoadCase created or updated for it.
        /// CreateNewRevitLoadCase and UpdateRevitLoadCase fill it. Loads read it to set
        /// LOAD_CASE_ID, combinations read it to build components, and
        /// ImportLoadCombinationsFromSmx takes its last key as an ordering threshold.
        /// </summary>
        private Dictionary<Int64, LoadCase> smxLoadCase2rst = new Dictionary<Int64, LoadCase>();
        /// <summary>
        /// Maps an SMX load combination id to its Revit LoadCombination. A combination component
        /// whose id is not an imported load case is looked up here, so a combination can include
        /// another combination that was imported before it.
        /// </summary>
        private Dictionary<Int64, LoadCombination> smxLoadCaseCombination2rst = new Dictionary<Int64, LoadCombination>();

        public RevitLoads(RevitAccess revitAccess) : base(revitAccess)
        {
        }

        #region export
        /// <summary>
        /// The order of the calls matters. Combination components are resolved by name against SMX
        /// load cases, and every load is skipped when no SMX load case has its LoadCaseName, so
        /// load cases must exist in SMX before either step runs.
        /// </summary>
        public override void ExportToSMX()
        {
            // With loads export switched off, the SMX model is left exactly as it was, including
            // any loads written by earlier exports.
            if (!RevitExporter.Settings.ExportLoads)
            {
                return;
            }

            Dictionary<Int64, Element>.ValueCollection Elements = RevitExporter.Elements2Export.Values;
            // Each list keeps one load kind from the export set. The cast comes after an 'is'
            // test, so no null element reaches the lists.
            List<PointLoad> pointLoads = Elements.Where(delegate(Element e) { return e is PointLoad; }).Select(delegate(Element l) { return l as PointLoad; }).ToList();
            List<LineLoad> lineLoads = Elements.Where(delegate(Element e) { return e is LineLoad; }).Select(delegate(Element l) { return l as LineLoad; }).ToList();
            List<AreaLoad> areaLoads = Elements.Where(delegate(Element e) { return e is AreaLoad; }).Select(delegate(Element l) { return l as AreaLoad; }).ToList();
            // Load cases and combinations come from GetAllElementsOfType rather than from the
            // export set, so they are exported even when no load that uses them is selected.
            List<LoadCase> loadCases = GetAllElementsOfType<LoadCase>();
            List<LoadCombination> loadCombinations = GetAllElementsOfType<LoadCombination>();

            ExportLoadCases(loadCases);
            ExportLoadCombinations(loadCombinations);
            ExportPointLoads(pointLoads);
            ExportLineLoads(lineLoads);
            ExportAreaLoads(areaLoads);
        }

        /// <summary>
        /// Brackets the per-case export with start, per-item and end progress messages; the start
        /// message carries the full count.
        /// </summary>
        private void ExportLoadCases(IList<LoadCase> loadCases)
        {
            MessageStartElementsProcess(typeof(SMX.Core.Schema.LoadCase), loadCases.Count);
            foreach (LoadCase lC in loadCases)
            {
                MessageProcessElement(typeof(SMX.Core.Schema.LoadCase), lC.Name);
                ExportLoadCase(lC);
            }
            MessageEndElementsProcess(typeof(SMX.Core.Schema.LoadCase));
        }

        /// <summary>
        /// Creates or refreshes one SMX load case. An SMX case already tied to this Revit id in
        /// session data is reused, so its SMX Id and the references that other records hold to it
        /// stay valid across exports.
        /// </summary>
        private void ExportLoadCase(LoadCase loadCase)
        {
            SMX.Core.Schema.LoadCase smxLC;
            var oldLC = RevitAccess.SessionData.GetLoadCaseOfRevitId(loadCase.Id.Value, RevitExporter.CurrentModelSMX);
            if (oldLC == null)            
                smxLC = new SMX.Core.Schema.LoadCase();            
            else
            {
                smxLC = oldLC;
                // The reused case is taken out here and added again below, so the list holds it
                // once. It moves to the end of the list as a result.
                RevitExporter.CurrentModelSMX.Data.LoadCases.Remove(smxLC);
            }                
            smxLC.Name = loadCase.Name;
            smxLC.Nature = GetLoadCaseSmxNature(loadCase);
            RevitExporter.CurrentModelSMX.Data.LoadCases.Add(smxLC);
            // Writes the Revit id onto the SMX record and registers the pair in session data. The
            // next export's GetLoadCaseOfRevitId finds the case through this registration.
            RevitExternalSmxParams.SetSmxRevitId(smxLC, loadCase.Id);

            RevitAccess.SessionData.AddLoadCase(loadCase.Id.Value, smxLC);
        }

        /// <summary>
        /// Chooses the SMX nature by comparing the case's subcategory id with each built-in
        /// load-case subcategory in turn, and the first match wins. For example, a case in the Snow
        /// subcategory gives SNOW. A null subcategory, or one that matches none of the eight
        /// built-in ones (such as a user-made nature), falls through to DEAD.
        /// </summary>
        private Autodesk.SMX.Core.Schema.LoadCaseNature GetLoadCaseSmxNature(LoadCase loadCase)
        {
            ElementId subcategoryId = loadCase.SubcategoryId;
            if (subcategoryId != null)
            {
                // The built-in subcategories are read from the case's own document, so the
                // comparison uses that document's category ids.
                Categories categories = loadCase.Document.Settings.Categories;
                if (subcategoryId == categories[BuiltInCategory.OST_LoadCasesDead].Id)
                {
                    return SMX.Core.Schema.LoadCaseNature.DEAD;
                }
                if (subcategoryId == categories[BuiltInCategory.OST_LoadCasesLive].Id)
                {
                    return SMX.Core.Schema.LoadCaseNature.LIVE;
                }
                if (subcategoryId == categories[BuiltInCategory.OST_LoadCasesRoofLive].Id)
                {
                    return SMX.Core.Schema.LoadCaseNature.ROOF_LIVE;
                }
                if (subcategoryId == categories[BuiltInCategory.OST_LoadCasesSeismic].Id)
                {
                    return SMX.Core.Schema.LoadCaseNature.SEISM;
                }
                if (subcategoryId == categories[BuiltInCategory.OST_LoadCasesSnow].Id)
                {
                    return SMX.Core.Schema.LoadCaseNature.SNOW;
                }
                if (subcategoryId == categories[BuiltInCategory.OST_LoadCasesTemperature].Id)
                {
                    return SMX.Core.Schema.LoadCaseNature.TEMPERATURE;
                }
                if (subcategoryId == categories[BuiltInCategory.OST_LoadCasesWind].Id)
                {
                    return SMX.Core.Schema.LoadCaseNature.WIND;
                }
                if (subcategoryId == categories[BuiltInCategory.OST_LoadCasesAccidental].Id)
                {
                    return SMX.Core.Schema.LoadCaseNature.ACCIDENTAL;
                }
            }
            return SMX.Core.Schema.LoadCaseNature.DEAD;
        }

        /// <summary>
        /// Returns the first SMX load case whose Name equals the argument exactly, with
        /// case-sensitive ordinal comparison, or null when none does. If two cases share a name,
        /// the one earlier in the LoadCases list is returned. Combination components and all three
        /// load kinds are tied to their case through this name lookup.
        /// </summary>
        private SMX.Core.Schema.LoadCase GetLoadCaseOfName(string name)
        {
            IEnumerable<SMX.Core.Schema.LoadCase> lCs = RevitExporter.CurrentModelSMX.Data.LoadCases.Where(delegate(SMX.Core.Schema.LoadCase lc) { return lc.Name == name; });
            if (lCs.Count() > 0)
            {
                return lCs.First();
            }
            return null;
        }

        /// <summary>
        /// Same lookup as GetLoadCaseOfName over LoadCombinations. SetLoadCombinationComponents
        /// uses it only after the load case lookup has failed.
        /// </summary>
        private SMX.Core.Schema.LoadCombination GetLoadCombinationOfName(string name)
        {
            IEnumerable<SMX.Core.Schema.LoadCombination> lCs = RevitExporter.CurrentModelSMX.Data.LoadCombinations.Where(delegate(SMX.Core.Schema.LoadCombination lc) { return lc.Name == name; });
            if (lCs.Count() > 0)
            {
                return lCs.First();
            }
            return null;
        }

        /// <summary>
        /// Works in two passes. The first pass creates or refreshes every combination record, and
        /// the second fills their components. A component can name another combination, and it
        /// resolves only if that combination already exists in SMX. With one pass, combination A
        /// listed before combination B could not refer to B on a first export.
        /// </summary>
        private void ExportLoadCombinations(List<LoadCombination> loadCombinations)
        {
            MessageStartElementsProcess(typeof(SMX.Core.Schema.LoadCombination), loadCombinations.Count());
            foreach (LoadCombination lC in loadCombinations)
            {
                MessageProcessElement(typeof(SMX.Core.Schema.LoadCombination), lC.Name);
                ExportLoadCombination(lC);
            }
            foreach (LoadCombination lC in loadCombinations)
            {
                SetLoadCombinationComponents(lC);
            }
            MessageEndElementsProcess(typeof(SMX.Core.Schema.LoadCombination));
        }

        /// <summary>
        /// Creates or refreshes one SMX combination without components, reusing the record tied to
        /// this Revit id as ExportLoadCase does. The Revit state maps one-to-one onto the SMX
        /// CombinationState.
        /// </summary>
        private void ExportLoadCombination(LoadCombination loadCombination)
        {
            SMX.Core.Schema.LoadCombination smxLC;
            var oldLC = RevitAccess.SessionData.GetLoadCombinationOfRevitId(loadCombination.Id.Value, RevitExporter.CurrentModelSMX);
            if (oldLC == null)            
                smxLC = new SMX.Core.Schema.LoadCombination();            
            else
            {
                smxLC = oldLC;
                RevitExporter.CurrentModelSMX.Data.LoadCombinations.Remove(smxLC);
            }             
            smxLC.Name = loadCombination.Name;
            switch (loadCombination.State)
            {
                case LoadCombinationState.ServiceabilityMax:
                    smxLC.State = SMX.Core.Schema.CombinationState.SERVICEABILITY_MAX;
                    break;
                case LoadCombinationState.ServiceabilityMin:
                    smxLC.State = SMX.Core.Schema.CombinationState.SERVICEABILITY_MIN;
                    break;
                case LoadCombinationState.StrengthMax:
                    smxLC.State = SMX.Core.Schema.CombinationState.STRENGTH_MAX;
                    break;
                case LoadCombinationState.StrengthMin:
                    smxLC.State = SMX.Core.Schema.CombinationState.STRENGTH_MIN;
                    break;
                case LoadCombinationState.UltimateMax:
                    smxLC.State = SMX.Core.Schema.CombinationState.ULTIMATE_MAX;
                    break;
                case LoadCombinationState.UltimateMin:
                    smxLC.State = SMX.Core.Schema.CombinationState.ULTIMATE_MIN;
                    break;
                case LoadCombinationState.UserDefined:
                    smxLC.State = SMX.Core.Schema.CombinationState.USER_DEFINED;
                    break;
                // An unlisted state leaves State untouched. A reused record keeps its previous
                // value, and a new one keeps the type's default.
                default:
                    break;
            }
            RevitExporter.CurrentModelSMX.Data.LoadCombinations.Add(smxLC);
            RevitExternalSmxParams.SetSmxRevitId(smxLC, loadCombination.Id);

            RevitAccess.SessionData.AddLoadCombination(loadCombination.Id.Value, smxLC);
        }

        /// <summary>
        /// Rebuilds the components of the SMX combination registered in the first pass. Each Revit
        /// component is paired with the id at the same position in GetCaseAndCombinationIds, which
        /// assumes both lists come in the same order. The element's name is then resolved to an SMX
        /// id, trying load cases first and then combinations. Components whose name resolves to
        /// neither are left out, so the SMX combination can end up with fewer components than the
        /// Revit one.
        /// </summary>
        private void SetLoadCombinationComponents(LoadCombination loadCombination)
        {
            SMX.Core.Schema.LoadCombination smxLC = RevitAccess.SessionData.GetLoadCombinationOfRevitId(loadCombination.Id.Value, RevitExporter.CurrentModelSMX);
            // Old components are cleared first, so a re-export replaces them instead of appending
            // to them.
            smxLC.Components.Clear();

            int i = 0;
            foreach (LoadComponent component in loadCombination.GetComponents())
            {
                // The index i advances in step with the foreach. For the third component, i is 2
                // when read and 3 afterwards.
                ElementId coefLCId = loadCombination.GetCaseAndCombinationIds()[i++];
                string coefLCName = RevitAccess.RevitDocument.GetElement(coefLCId).Name;

                double coef = component.Factor;

                // busco la loadCase con ese nombre
                Int64 idLC = -1;
                // Example: a component pointing at a case named "Dead" gets the SMX Id of the SMX
                // case named "Dead". If a case and a combination share that name, the case wins.
                SMX.Core.Schema.LoadCase smxLC2 = GetLoadCaseOfName(coefLCName);
                if (smxLC2 != null)
                {
                    idLC = smxLC2.Id;
                }
                else // puede ser una loadCombination
                {
                    SMX.Core.Schema.LoadCombination smxLC3 = GetLoadCombinationOfName(coefLCName);
                    if (smxLC3 != null)
                    {
                        idLC = smxLC3.Id;
                    }
                }
                // An idLC of -1 means the name was not found, and the component is dropped. Any id
                // of 0 or above is kept together with its Revit factor as the coefficient.
                if (idLC > -1)
                {
                    SMX.Core.Schema.LoadCombinationComponent comp = new SMX.Core.Schema.LoadCombinationComponent();
                    comp.Coefficient = coef;
                    comp.LoadCaseId = idLC;
                    smxLC.Components.Add(comp);
                }
            }
        }
        
        /// <summary>
        /// Returns the SMX Id of the Bar or Panel that the host element was exported as. A null
        /// result from GetHostForLoad, or a host of any other kind, gives 0, which the load
        /// exporters treat as no host.
        /// </summary>
        private Int64 GetHostIdForLoad(Element elem)
        {
            object host = GetHostForLoad(elem);
            if (host == null)
            {
                return 0;
            }
            if (host is SMX.Core.Schema.Bar)
            {
                return (host as SMX.Core.Schema.Bar).Id;
            } 
            if (host is SMX.Core.Schema.Panel)
            {
                return (host as SMX.Core.Schema.Panel).Id;
            }
            return 0;
        }

        /// <summary>
        /// Finds the SMX record for a load's host by its Revit id in session data. Analytical
        /// members and family instances are looked up among bars, and analytical panels, floors and
        /// walls among panels. Any other element type, or a host that was not exported, gives null.
        /// The result is typed object because it can be either a Bar or a Panel.
        /// </summary>
        private object GetHostForLoad(Element elem)
        {
            if (elem is AnalyticalMember)
            {
                SMX.Core.Schema.Bar bar = RevitAccess.SessionData.GetBarOfRevitId(elem.Id.Value, RevitExporter.CurrentModelSMX);
                if (bar != null)
                {
                    return bar;
                }
            }
            else if (elem is AnalyticalPanel)
            {
                SMX.Core.Schema.Panel panel = RevitAccess.SessionData.GetPanelOfRevitId(elem.Id.Value, RevitExporter.CurrentModelSMX);
                if (panel != null)
                {
                    return panel;
                }
            }
            else if (elem is FamilyInstance)
            {
                SMX.Core.Schema.Bar bar = RevitAccess.SessionData.GetBarOfRevitId(elem.Id.Value, RevitExporter.CurrentModelSMX);
                if(bar != null)
                {
                    return bar;
                }
            }
            else if ((elem is Floor) || (elem is Wall))
            {
                SMX.Core.Schema.Panel panel = RevitAccess.SessionData.GetPanelOfRevitId(elem.Id.Value, RevitExporter.CurrentModelSMX);
                if (panel != null)
                {
                    return panel;
                }
            }
            
            return null;
        }

        /// <summary>
        /// A load counts as a reaction when its LOAD_IS_REACTION parameter exists and holds a
        /// non-zero integer. An element without that parameter counts as a normal load. The three
        /// export loops skip reactions.
        /// </summary>
        private bool isReaction(Element elem)
        {
            bool isReaction = false;
            Parameter p = elem.get_Parameter(BuiltInParameter.LOAD_IS_REACTION);
            if (p != null)
            {
                isReaction = p.AsInteger() != 0;
            }
            return isReaction;
        }

        /// <summary>
        /// Project maps to GLOBAL, WorkPlane to PROJECT and host local axes to LOCAL. The overload
        /// used on import reverses these three, so WorkPlane becomes PROJECT on export and
        /// WorkPlane again on import. Any other value falls back to PROJECT.
        /// </summary>
        private SMX.Core.Schema.LoadOrientation GetLoadOrientation(LoadOrientTo orientation)
        {
            // GLOBAL is the analysis side's global axes, which are the project's.
            switch (orientation)
            {
                case LoadOrientTo.Project:
                    return SMX.Core.Schema.LoadOrientation.GLOBAL;
                case LoadOrientTo.WorkPlane:
                    return SMX.Core.Schema.LoadOrientation.PROJECT;
                case LoadOrientTo.HostLocalCoordinateSystem:
                    return SMX.Core.Schema.LoadOrientation.LOCAL;
                default:
                    return SMX.Core.Schema.LoadOrientation.PROJECT;
            }
        }

        /// <summary>
        /// Returns false for any load that is not hosted. The export loops require true here, so
        /// only hosted loads reach the SMX model. For hosted loads, the Revit static boundary
        /// checks decide, using the point, the curve or the curve loops respectively.
        /// </summary>
        private bool IsInsideHostBoundaries(LoadBase loadBase)
        {
            bool ret = false;
            if (loadBase.IsHosted)
            {
                if (loadBase is PointLoad)
                {
                    PointLoad pL = loadBase as PointLoad;
                    XYZ p = pL.Point;
                    ret = PointLoad.IsPointInsideHostBoundaries(RevitExporter.RevitDocument, pL.HostElementId, p);
                }
                else if (loadBase is LineLoad)
                {
                    LineLoad lL = loadBase as LineLoad;
                    Curve c = lL.GetCurve();
                    // A line load hosted on an analytical panel is accepted without the curve
                    // check. Line loads on other hosts must pass IsCurveInsideHostBoundaries.
                    if (RevitExporter.RevitDocument.GetElement(lL.HostElementId) is AnalyticalPanel)
                    {
                        ret = true;
                    }
                    else if (LineLoad.IsCurveInsideHostBoundaries(RevitExporter.RevitDocument, lL.HostElementId, c))
                    {
                        ret = true;
                    }
                }
                else if (loadBase is AreaLoad)
                {
                    AreaLoad aL = loadBase as AreaLoad;
                    IList<CurveLoop> cLs = aL.GetLoops();
                    if (AreaLoad.IsCurveLoopsInsideHostBoundaries(RevitExporter.RevitDocument, aL.HostElementId, cLs))
                    {
                        ret = true;
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// The start message reports every point load, while reactions and loads that fail the
        /// boundary check get no per-item message and are not exported.
        /// </summary>
        private void ExportPointLoads(IList<PointLoad> pointLoads)
        {
            MessageStartElementsProcess(typeof(SMX.Core.Schema.PointLoad), pointLoads.Count);
            foreach (PointLoad pL in pointLoads)
            {
                if (!isReaction(pL) && IsInsideHostBoundaries(pL))
                {
                    MessageProcessElement(typeof(SMX.Core.Schema.PointLoad), pL.Name);
                    ExportPointLoad(pL);
                }
            }
            MessageEndElementsProcess(typeof(SMX.Core.Schema.PointLoad));
        }

        /// <summary>
        /// Writes one Revit point load as an SMX point load. A load whose LoadCaseName has no SMX
        /// load case is skipped with no message. An SMX point load already linked to this Revit id
        /// is found through GetElementOfRevitId over the model data and reused, which keeps its SMX
        /// Id.
        /// </summary>
        private void ExportPointLoad(PointLoad pointLoad)
        {
            // busco la loadCase con ese nombre
            SMX.Core.Schema.LoadCase smxLC2 = GetLoadCaseOfName(pointLoad.LoadCaseName);
            if (smxLC2 != null)
            {
                SMX.Core.Schema.PointLoad smxPL;
                var itsPoint = RevitAccess.SessionData.GetElementOfRevitId<SMX.Core.Schema.PointLoad, SMX.Core.Schema.Load>(pointLoad.Id.Value, RevitExporter.CurrentModelSMX.Data);
                if (itsPoint == null)                
                    smxPL = new SMX.Core.Schema.PointLoad();                
                else
                {
                    smxPL = itsPoint as SMX.Core.Schema.PointLoad;
                    // elimino la carga de la tabla de cargas
                    RevitExporter.CurrentModelSMX.Data.Loads.Remove(smxPL);
                    // HostId is reset to 0 so that a reused load whose host no longer resolves
                    // does not keep the previous host's id.
                    smxPL.HostId = 0;
                }

                // Force components are converted from Revit's internal values with ForceUnit, and
                // the moment components below with TorqueUnit, both through the engine's
                // GetBaseFromRevit.
                smxPL.Fx = RevitAccess.Engine.GetBaseFromRevit(pointLoad.ForceVector.X, Autodesk.REX.Framework.EUnitType.ForceUnit);
                smxPL.Fy = RevitAccess.Engine.GetBaseFromRevit(pointLoad.ForceVector.Y, Autodesk.REX.Framework.EUnitType.ForceUnit);
                smxPL.Fz = RevitAccess.Engine.GetBaseFromRevit(pointLoad.ForceVector.Z, Autodesk.REX.Framework.EUnitType.ForceUnit);
                smxPL.Mx = RevitAccess.Engine.GetBaseFromRevit(pointLoad.MomentVector.X, Autodesk.REX.Framework.EUnitType.TorqueUnit);
                smxPL.My = RevitAccess.Engine.GetBaseFromRevit(pointLoad.MomentVector.Y, Autodesk.REX.Framework.EUnitType.TorqueUnit);
                smxPL.Mz = RevitAccess.Engine.GetBaseFromRevit(pointLoad.MomentVector.Z, Autodesk.REX.Framework.EUnitType.TorqueUnit);
                smxPL.LoadCaseId = smxLC2.Id;
                // The load point is first moved into SMX coordinates, and the id of the node that
                // EnsureNode returns for it becomes the load's node.
                smxPL.Node = RevitExporter.CurrentModelSMX.Data.EnsureNode(RevitExporter.CSTransform.GetPointInCoordSystemSMX(pointLoad.Point)).Id;
                smxPL.Orientation = GetLoadOrientation(pointLoad.OrientTo);
                // With no host id, HostId stays 0. A host that is neither an exported bar nor an
                // exported panel also yields 0 from GetHostIdForLoad.
                if (pointLoad.HostElementId != null)
                {
                    Element host = RevitExporter.RevitDocument.GetElement(pointLoad.HostElementId);
                    smxPL.HostId = GetHostIdForLoad(host);
                }

                RevitExternalSmxParams.SetSmxRevitId(smxPL, pointLoad.Id);
                smxPL.Selected = RevitAccess.IsSelected(pointLoad, true);

                // The load is added only after every field is set. A reused load was removed
                // earlier, so it appears once.
                RevitExporter.CurrentModelSMX.Data.Loads.Add(smxPL);
            }
        }

         /// <summary>
         /// Same filtering as point loads: reactions and loads that fail the boundary check are
         /// skipped.
         /// </summary>
         private void ExportLineLoads(IList<LineLoad> lineLoads)
        {
            MessageStartElementsProcess(typeof(SMX.Core.Schema.LineLoad), lineLoads.Count);

            foreach (LineLoad ll in lineLoads)
            {
                if (!isReaction(ll) && IsInsideHostBoundaries(ll))
                {
                    MessageProcessElement(typeof(SMX.Core.Schema.LineLoad), ll.Name);
                    ExportLineLoad(ll);
                }
            }
            MessageEndElementsProcess(typeof(SMX.Core.Schema.LineLoad));
        }

         /// <summary>
         /// Writes one Revit line load as an SMX line load, reusing an existing SMX record for the
         /// Revit id as point loads do. Force and moment values are written for both ends, using
         /// LineForceUnit and LineTorqueUnit. The start and end points become two SMX nodes, and
         /// the load is registered in session data as a line load.
         /// </summary>
         private void ExportLineLoad(LineLoad lineLoad)
         {
             // busco la loadCase con ese nombre
             SMX.Core.Schema.LoadCase smxLC2 = GetLoadCaseOfName(lineLoad.LoadCaseName);
             if (smxLC2 != null)
             {
                 SMX.Core.Schema.LineLoad smxLL;
                 var itsLine = RevitAccess.SessionData.GetElementOfRevitId<SMX.Core.Schema.LineLoad, SMX.Core.Schema.Load>(lineLoad.Id.Value, RevitExporter.CurrentModelSMX.Data);
                 if (itsLine == null)                 
                     smxLL = new SMX.Core.Schema.LineLoad();               
                 else
                 {
                     smxLL = itsLine as SMX.Core.Schema.LineLoad;
                     // elimino la carga de la tabla de cargas
                     RevitExporter.CurrentModelSMX.Data.Loads.Remove(smxLL);
                     smxLL.HostId = 0;
                     // Nodes is cleared because two node ids are appended below. Without the
                     // clear, a second export would leave four ids in it.
                     smxLL.Nodes.Clear();
                 }
                 smxLL.Orientation = GetLoadOrientation(lineLoad.OrientTo);
                 smxLL.Fx1 = RevitAccess.Engine.GetBaseFromRevit(lineLoad.ForceVector1.X, Autodesk.REX.Framework.EUnitType.LineForceUnit);
                 smxLL.Fy1 = RevitAccess.Engine.GetBaseFromRevit(lineLoad.ForceVector1.Y, Autodesk.REX.Framework.EUnitType.LineForceUnit);
                 smxLL.Fz1 = RevitAccess.Engine.GetBaseFromRevit(lineLoad.ForceVector1.Z, Autodesk.REX.Framework.EUnitType.LineForceUnit);
                 smxLL.Mx1 = RevitAccess.Engine.GetBaseFromRevit(lineLoad.MomentVector1.X, Autodesk.REX.Framework.EUnitType.LineTorqueUnit);
                 smxLL.My1 = RevitAccess.Engine.GetBaseFromRevit(lineLoad.MomentVector1.Y, Autodesk.REX.Framework.EUnitType.LineTorqueUnit);
                 smxLL.Mz1 = RevitAccess.Engine.GetBaseFromRevit(lineLoad.MomentVector1.Z, Autodesk.REX.Framework.EUnitType.LineTorqueUnit);

                 smxLL.Fx2 = RevitAccess.Engine.GetBaseFromRevit(lineLoad.ForceVector2.X, Autodesk.REX.Framework.EUnitType.LineForceUnit);
                 smxLL.Fy2 = RevitAccess.Engine.GetBaseFromRevit(lineLoad.ForceVector2.Y, Autodesk.REX.Framework.EUnitType.LineForceUnit);
                 smxLL.Fz2 = RevitAccess.Engine.GetBaseFromRevit(lineLoad.ForceVector2.Z, Autodesk.REX.Framework.EUnitType.LineForceUnit);

                 smxLL.Mx2 = RevitAccess.Engine.GetBaseFromRevit(lineLoad.MomentVector2.X, Autodesk.REX.Framework.EUnitType.LineTorqueUnit);
                 smxLL.My2 = RevitAccess.Engine.GetBaseFromRevit(lineLoad.MomentVector2.Y, Autodesk.REX.Framework.EUnitType.LineTorqueUnit);
                 smxLL.Mz2 = RevitAccess.Engine.GetBaseFromRevit(lineLoad.MomentVector2.Z, Autodesk.REX.Framework.EUnitType.LineTorqueUnit);
                 smxLL.LoadCaseId = smxLC2.Id;
                 
                 // As with point loads, HostId stays 0 when there is no host or when the host was
                 // not exported as a bar or panel.
                 if (lineLoad.HostElementId != null)
                 {
                     Element host = RevitExporter.RevitDocument.GetElement(lineLoad.HostElementId);
                     smxLL.HostId = GetHostIdForLoad(host);
                 }
               
                 Int64 sNId, eNId;
                 
                 smxLL.IsProjected = lineLoad.IsProjected;
                 
                 // The start node is added before the end node. Import reads Nodes[0] as the start
                 // and Nodes[1] as the end, so this order must be kept.
                 sNId = RevitExporter.CurrentModelSMX.Data.EnsureNode(RevitExporter.CSTransform.GetPointInCoordSystemSMX(lineLoad.StartPoint)).Id;
                 eNId = RevitExporter.CurrentModelSMX.Data.EnsureNode(RevitExporter.CSTransform.GetPointInCoordSystemSMX(lineLoad.EndPoint)).Id;
                 smxLL.Nodes.Add(sNId);
                 smxLL.Nodes.Add(eNId);
                 smxLL.IsUniform = lineLoad.IsUniform;
                 
                 RevitExternalSmxParams.SetSmxRevitId(smxLL, lineLoad.Id);
                 smxLL.Selected = RevitAccess.IsSelected(lineLoad, true);

                 RevitExporter.CurrentModelSMX.Data.Loads.Add(smxLL);
                 RevitAccess.SessionData.AddLineLoad(lineLoad.Id.Value, smxLL);
             }
         }


         /// <summary>
         /// Same filtering as the other load kinds: reactions and loads that fail the boundary
         /// check are skipped.
         /// </summary>
         private void ExportAreaLoads(IList<AreaLoad> areaLoads)
         {
             MessageStartElementsProcess(typeof(SMX.Core.Schema.AreaLoad), areaLoads.Count);

             foreach (AreaLoad al in areaLoads)
             {
                 if (!isReaction(al) && IsInsideHostBoundaries(al))
                 {
                     MessageProcessElement(typeof(SMX.Core.Schema.AreaLoad), al.Name);
                     ExportAreaLoad(al);
                 }
             }
             MessageEndElementsProcess(typeof(SMX.Core.Schema.AreaLoad));
         }

         /// <summary>
         /// The case name is trimmed before lookup, unlike for point and line loads, so " Dead "
         /// matches an SMX case named "Dead". When the host resolves to an exported Panel, one
         /// hosted SMX area load is written. Otherwise, each curve loop becomes its own SMX area
         /// load.
         /// </summary>
         private void ExportAreaLoad(AreaLoad areaLoad)
         {
             // busco la loadCase con ese nombre
             SMX.Core.Schema.LoadCase smxLC = GetLoadCaseOfName(areaLoad.LoadCaseName.Trim());
             if (smxLC != null)
             {
                 SMX.Core.Schema.Panel host = null;
                 if (areaLoad.HostElementId != null)
                 {
                     Element hostElem = RevitExporter.RevitDocument.GetElement(areaLoad.HostElementId);
                     // The 'as Panel' cast turns a host that resolved to a Bar into null, which
                     // sends the load down the free path.
                     host = GetHostForLoad(hostElem) as SMX.Core.Schema.Panel;
                 }

                 if (host != null)
                 {
                     CreateHostedAreaLoad(areaLoad, host, smxLC);
                 }
                 else
                 {
                     CreateFreeAreaLoad(areaLoad, smxLC);
                 }
             }
         }

         /// <summary>
         /// Builds or refreshes the SMX area load for one loop of a Revit area load, identified by
         /// Revit id and curve index. A previous record is removed from Loads and from
         /// AreaLoadsIdMap, and its three node ids are reset to 0. The caller adds it back to both
         /// through Loads.Add and AddAreaLoad. The caller also sets Contour and IsProjected.
         /// </summary>
         private SMX.Core.Schema.AreaLoad CreateAreaLoadBase(AreaLoad areaLoad, SMX.Core.Schema.LoadCase loadCase, int curveIndex)
         {
             SMX.Core.Schema.AreaLoad smxAL;
             Core.IdMapElem mapElem;
             var oldLoad = GetAreaLoad(areaLoad.Id.Value, curveIndex, out mapElem);
             if (oldLoad == null)             
                 smxAL = new SMX.Core.Schema.AreaLoad();             
             else
             {
                 // elimino la carga de la tabla de cargas
                 RevitExporter.CurrentModelSMX.Data.Loads.Remove(oldLoad);
                 // The map entry is dropped here because the caller registers the load again with
                 // AddAreaLoad after filling its contour.
                 RevitAccess.SessionData.AreaLoadsIdMap.RemoveElement(mapElem);
                 smxAL = oldLoad;
                 smxAL.Node2Id = smxAL.Node3Id = smxAL.Node1Id = 0;
             }
             smxAL.Fx1 = RevitAccess.Engine.GetBaseFromRevit(areaLoad.ForceVector1.X, Autodesk.REX.Framework.EUnitType.AreaForceUnit);
             smxAL.Fy1 = RevitAccess.Engine.GetBaseFromRevit(areaLoad.ForceVector1.Y, Autodesk.REX.Framework.EUnitType.AreaForceUnit);
             smxAL.Fz1 = RevitAccess.Engine.GetBaseFromRevit(areaLoad.ForceVector1.Z, Autodesk.REX.Framework.EUnitType.AreaForceUnit);
             smxAL.Fx2 = RevitAccess.Engine.GetBaseFromRevit(areaLoad.ForceVector2.X, Autodesk.REX.Framework.EUnitType.AreaForceUnit);
             smxAL.Fy2 = RevitAccess.Engine.GetBaseFromRevit(areaLoad.ForceVector2.Y, Autodesk.REX.Framework.EUnitType.AreaForceUnit);
             smxAL.Fz2 = RevitAccess.Engine.GetBaseFromRevit(areaLoad.ForceVector2.Z, Autodesk.REX.Framework.EUnitType.AreaForceUnit);
             smxAL.Fx3 = RevitAccess.Engine.GetBaseFromRevit(areaLoad.ForceVector3.X, Autodesk.REX.Framework.EUnitType.AreaForceUnit);
             smxAL.Fy3 = RevitAccess.Engine.GetBaseFromRevit(areaLoad.ForceVector3.Y, Autodesk.REX.Framework.EUnitType.AreaForceUnit);
             smxAL.Fz3 = RevitAccess.Engine.GetBaseFromRevit(areaLoad.ForceVector3.Z, Autodesk.REX.Framework.EUnitType.AreaForceUnit);
             smxAL.LoadCaseId = loadCase.Id;
             // The value -1 marks a load with no host. CreateHostedAreaLoad overwrites it with the
             // panel's Id.
             smxAL.HostId = -1;
             RevitExternalSmxParams.SetSmxRevitId(smxAL, areaLoad.Id);

             // At most three reference points are used. An area load with four reference points
             // uses the first three. With zero, no nodes are added and the node ids stay at 0.
             int numRefPoints = Math.Min(3, areaLoad.NumRefPoints);
             List<Int64> nodeIds = new List<long>();
             for (int i=0; i<numRefPoints; i++)
             {
                 XYZ point = areaLoad.GetRefPoint(i);
                 System.Windows.Media.Media3D.Point3D p = RevitAccess.CSTransform.GetPointInCoordSystemSMX(point);
                 SMX.Core.Schema.Node n = RevitExporter.CurrentModelSMX.Data.EnsureNode(p);
                 nodeIds.Add(n.Id);
             }

             if (nodeIds.Count > 0)
             {
                 smxAL.Node1Id = nodeIds[0];
             }
             if (nodeIds.Count > 1)
             {
                 smxAL.Node2Id = nodeIds[1];
             }
             if (nodeIds.Count > 2)
             {
                 smxAL.Node3Id = nodeIds[2];
             }

             // A load with fewer than two reference nodes is uniform. One reference point gives
             // true, two or three give false, and zero also gives true.
             smxAL.IsUniform = nodeIds.Count < 2;

             smxAL.Selected = RevitAccess.IsSelected(areaLoad, true);
             smxAL.Orientation = GetLoadOrientation(areaLoad.OrientTo);

             // Only loops after the first are tagged with a curve id. Loop 0 carries no tag, and
             // GetAreaLoad matches it by an absent tag or a tag of 0.
             if (curveIndex > 0)
             {
                 RevitExternalSmxParams.SetSmxRevitCurveId(smxAL, curveIndex);
             }

             return smxAL;
         }

         /// <summary>
         /// Writes a single SMX area load hosted on the given panel. Only the first curve loop
         /// (index 0) is turned into a contour. The record uses curve index 0, takes the panel's Id
         /// as HostId, and is registered under the Revit id.
         /// </summary>
         private void CreateHostedAreaLoad(AreaLoad areaLoad, SMX.Core.Schema.Panel host, SMX.Core.Schema.LoadCase loadCase)
         {
             SMX.Core.Schema.Contour smxContour = null;
             if (areaLoad.GetLoops().Count > 0)
             {             
                 for (int i=0; i<1; i++)
                 {
                     CurveArray loop = new CurveArray();
                     foreach (Curve curve in areaLoad.GetLoops()[i])
                     {
                         loop.Append(curve);
                     }
                     smxContour = CreateSmxContour(loop);
                 }
             }

             SMX.Core.Schema.AreaLoad smxAL = CreateAreaLoadBase(areaLoad, loadCase, 0);

             smxAL.HostId = host.Id;
             smxAL.IsProjected = areaLoad.IsProjected;

             // The panel's first face is cloned, so a load whose outline equals the panel's gets
             // its own Contour object with the same nodes. The load does not share the panel's
             // Contour instance.
             SMX.Core.Schema.Contour hostContour = host.Faces[0].Clone() as SMX.Core.Schema.Contour;
             if (hostContour.EqualNodes(smxContour))
             {
                 smxAL.Contour = hostContour;
             }
             else
             {
                 smxAL.Contour = smxContour;
             }

             RevitExporter.CurrentModelSMX.Data.Loads.Add(smxAL);
             RevitAccess.SessionData.AddAreaLoad(areaLoad.Id.Value, smxAL);
         }

         /// <summary>
         /// Writes one SMX area load per curve loop, each built with its own curve index. A Revit
         /// area load with three loops gives three SMX loads, tagged with no curve id, 1 and 2
         /// respectively. All three are registered under the same Revit id, so AreaLoadsIdMap can
         /// hold several entries for one Revit element.
         /// </summary>
         private void CreateFreeAreaLoad(AreaLoad areaLoad, SMX.Core.Schema.LoadCase loadCase)
         {
             for (int i = 0; i < areaLoad.GetLoops().Count; i++)
             {
                 SMX.Core.Schema.AreaLoad smxAL = CreateAreaLoadBase(areaLoad, loadCase, i);

                 CurveArray loop = new CurveArray();
                 foreach (Curve curve in areaLoad.GetLoops()[i])
                 {
                     loop.Append(curve);
                 }
                 SMX.Core.Schema.Contour smxContour = CreateSmxContour(loop);
                 smxAL.Contour = smxContour;
                 smxAL.IsProjected = areaLoad.IsProjected;

                 RevitExporter.CurrentModelSMX.Data.Loads.Add(smxAL);
                 RevitAccess.SessionData.AddAreaLoad(areaLoad.Id.Value, smxAL);
             }
         }
         #endregion

        #region import
         /// <summary>
         /// This order is required. Combinations look up case ids in smxLoadCase2rst, and every
         /// load creator and updater reads smxLoadCase2rst to set its load case.
         /// </summary>
         public void ImportFromSMX(TransferPlan plan)
         {
             ImportLoadCasesFromSmx(plan);
             ImportLoadCombinationsFromSmx(plan);
             ImportLoadsFromSmx(plan);
         }

        /// <summary>
        /// Imports every ADD or UPDATE action on the LOAD table, dispatching on the incoming
        /// element's runtime type with Load as the base table type. Each action runs in its own try
        /// block, so a failure is handed to HandleImportException and the remaining loads still
        /// run. The progress total is the imported model's load count, not the number of actions.
        /// </summary>
        private void ImportLoadsFromSmx(TransferPlan plan)
         {
             List<TransferAction> loadActions = plan.Actions.Where(delegate(TransferAction a) { return (a.AffectedTable == ETable.LOAD && (a.Kind == TransferAction.ActionKind.ADD || a.Kind == TransferAction.ActionKind.UPDATE)); }).ToList();

             MessageStartElementsProcess(typeof(SMX.Core.Schema.Load), RevitImporter.ImportedModelSMX.Data.Loads.Count);
             foreach (TransferAction a in loadActions)
             {
                 try
                 {
                     SMX.Core.Schema.Element importedElement = plan.getIncomingEntity(a);
                     if (importedElement is SMX.Core.Schema.PointLoad)
                     {
                         ImportElement<SMX.Core.Schema.PointLoad, SMX.Core.Schema.Load>(plan, a);
                     } else if (importedElement is SMX.Core.Schema.LineLoad)
                     {
                         ImportElement<SMX.Core.Schema.LineLoad, SMX.Core.Schema.Load>(plan, a);
                     } else if (importedElement is SMX.Core.Schema.AreaLoad)
                     {
                         ImportElement<SMX.Core.Schema.AreaLoad, SMX.Core.Schema.Load>(plan, a);
                     }
                 }
                 catch (Exception e)
                 {
                     RevitImporter.HandleImportException(plan, a, e);
                 }
             }
             MessageEndElementsProcess(typeof(SMX.Core.Schema.Load));
         }

         /// <summary>
         /// Holds the plan for CompareLoadCombinations. A Comparison delegate takes only the two
         /// items being compared, so the plan is stored here before sorting.
         /// </summary>
         private TransferPlan sortPlan;
         /// <summary>
         /// Orders two combination actions by the largest load case id among their components,
         /// smallest first. A left maximum of 7 against a right maximum of 12 gives a negative
         /// result, so left comes first. Both combinations need at least one component, because Max
         /// throws on an empty sequence.
         /// </summary>
         private int CompareLoadCombinations(TransferAction left, TransferAction right)
         {
             SMX.Core.Schema.LoadCombination leftLoadCombination = sortPlan.getIncomingEntity(left) as SMX.Core.Schema.LoadCombination;
             SMX.Core.Schema.LoadCombination rightLoadCombination = sortPlan.getIncomingEntity(right) as SMX.Core.Schema.LoadCombination;

             Int64 leftMaxLoadCaseId = (from n in leftLoadCombination.Components select n.LoadCaseId).Max();
             Int64 rightMaxLoadCaseId = (from n in rightLoadCombination.Components select n.LoadCaseId).Max();
             return leftMaxLoadCaseId.CompareTo(rightMaxLoadCaseId);
         }

        /// <summary>
        /// Imports ADD or UPDATE actions on the LOADCOMBINATION table in a computed order. The
        /// threshold is the last key that smxLoadCase2rst enumerates, or 0 when it is empty.
        /// Combinations whose largest component id is at or below the threshold go first, in plan
        /// order. The rest follow, sorted by that largest id. With a threshold of 10, {3,5} goes
        /// first, and then {2,12} comes before {4,15}.
        /// </summary>
        private void ImportLoadCombinationsFromSmx(TransferPlan plan)
         {
             List<TransferAction> combinationActions = plan.Actions.Where(delegate(TransferAction a) { return (a.AffectedTable == ETable.LOADCOMBINATION && (a.Kind == TransferAction.ActionKind.ADD || a.Kind == TransferAction.ActionKind.UPDATE)); }).ToList();

             List<TransferAction> emptySMXCombinacions = new List<TransferAction>();
             List<TransferAction> validSMXCombinacions = new List<TransferAction>();

             Int64 curMaxLCId = smxLoadCase2rst.Keys.LastOrDefault();

             for (int i = 0; i < combinationActions.Count(); i++)
             {
                 SMX.Core.Schema.LoadCombination smxLC = plan.getIncomingEntity(combinationActions[i]) as SMX.Core.Schema.LoadCombination;
                 // A combination with no components goes into neither list, so it is not imported
                 // at all.
                 if (smxLC.Components.Count > 0)
                 {
                     Int64 maxLCId = (from n in smxLC.Components select n.LoadCaseId).Max();
                     if (maxLCId <= curMaxLCId)
                     {
                         emptySMXCombinacions.Add(combinationActions[i]);
                     }
                     else
                     {
                         validSMXCombinacions.Add(combinationActions[i]);
                     }
                 }
             }

             // sortPlan must be set before Sort, because the comparer reads incoming entities from
             // it.
             sortPlan = plan;
             validSMXCombinacions.Sort(CompareLoadCombinations);
             emptySMXCombinacions.AddRange(validSMXCombinacions);
             combinationActions = emptySMXCombinacions;

             MessageStartElementsProcess(typeof(SMX.Core.Schema.LoadCombination), RevitImporter.ImportedModelSMX.Data.LoadCombinations.Count);
             foreach (TransferAction a in combinationActions)
             {
                 // Unlike the load loop, this loop has no exception handler, so an exception from
                 // one combination ends the combination import.
                 ImportElement<SMX.Core.Schema.LoadCombination>(plan, a);
             }
             MessageEndElementsProcess(typeof(SMX.Core.Schema.LoadCombination));
         }

        /// <summary>
        /// Imports every ADD or UPDATE action on the LOADCASE table in plan order. Each created or
        /// updated case is recorded in smxLoadCase2rst by the hooks below.
        /// </summary>
        private void ImportLoadCasesFromSmx(TransferPlan plan)
         {
             List<TransferAction> loadCaseActions = plan.Actions.Where(delegate(TransferAction a) { return (a.AffectedTable == ETable.LOADCASE && (a.Kind == TransferAction.ActionKind.ADD || a.Kind == TransferAction.ActionKind.UPDATE)); }).ToList();

             MessageStartElementsProcess(typeof(SMX.Core.Schema.LoadCase), RevitImporter.ImportedModelSMX.Data.LoadCases.Count);
             foreach (TransferAction a in loadCaseActions)
             {
                 ImportElement<SMX.Core.Schema.LoadCase>(plan, a);
             }
             MessageEndElementsProcess(typeof(SMX.Core.Schema.LoadCase));
         }

         /// <summary>
         /// The base class's creation hook. It sets createInSMXIffailed to true on every path and
         /// dispatches on the SMX type. An unknown type returns null, and so can the point, line
         /// and area creators when their host is not mapped.
         /// </summary>
         protected override Element CreateNewRevitElement<T>(SMX.Core.Schema.Element importedElement, out bool createInSMXIffailed)
         {
             createInSMXIffailed = true;
             if (importedElement is SMX.Core.Schema.LoadCase)
             {
                 return CreateNewRevitLoadCase(importedElement as SMX.Core.Schema.LoadCase);
             }
             if (importedElement is SMX.Core.Schema.LoadCombination)
             {
                 return CreateNewRevitLoadCombination(importedElement as SMX.Core.Schema.LoadCombination);
             }
             if (importedElement is SMX.Core.Schema.PointLoad)
             {
                 return CreateNewRevitPointLoad(importedElement as SMX.Core.Schema.PointLoad);
             }
             if (importedElement is SMX.Core.Schema.LineLoad)
             {
                 return CreateNewRevitLineLoad(importedElement as SMX.Core.Schema.LineLoad);
             }
             if (importedElement is SMX.Core.Schema.AreaLoad)
             {
                 return CreateNewRevitAreaLoad(importedElement as SMX.Core.Schema.AreaLoad);
             }
             return null;
         }

         /// <summary>
         /// The base class's update hook, which dispatches on the SMX type. Unknown types are
         /// ignored. Each branch casts the Revit element with 'as', so a mismatched element arrives
         /// as null.
         /// </summary>
         protected override void UpdateRevitElement<T>(SMX.Core.Schema.Element importedElement, Element revitElement)
         {
             if (importedElement is SMX.Core.Schema.LoadCase)
             {
                 UpdateRevitLoadCase(importedElement as SMX.Core.Schema.LoadCase, revitElement as LoadCase);
             }
             else if (importedElement is SMX.Core.Schema.LoadCombination)
             {
                 UpdateRevitLoadCombination(importedElement as SMX.Core.Schema.LoadCombination, revitElement as LoadCombination);
             }
            else if (importedElement is SMX.Core.Schema.PointLoad)
             {
                 UpdateRevitPointLoad(importedElement as SMX.Core.Schema.PointLoad, revitElement as PointLoad);
             }
             else if (importedElement is SMX.Core.Schema.LineLoad)
             {
                 UpdateRevitLineLoad(importedElement as SMX.Core.Schema.LineLoad, revitElement as LineLoad);
             }
             else if (importedElement is SMX.Core.Schema.AreaLoad)
             {
                 UpdateRevitAreaLoad(importedElement as SMX.Core.Schema.AreaLoad, revitElement as AreaLoad);
             }
         }

        /// <summary>
        /// Turns an SMX nature name into a Revit LoadNature name. It parses the name to its enum
        /// value, takes the first declared field holding that value, and then capitalises the first
        /// letter and lowercases the rest. "DEAD" gives "Dead", and "ROOF_LIVE" gives "Roof_live".
        /// A null or empty name gives "". A name that is not an enum member makes Enum.Parse throw.
        /// </summary>
        private string NatureName2RST(string smxNatureName)
         {
             if (smxNatureName != null && smxNatureName != "") {
                 // A nature has several names of one value; ToString may give any of them, the host's is the first declared.
                 smxNatureName = typeof(SMX.Core.Schema.LoadCaseNature).GetFields().First(f => f.IsLiteral && f.GetValue(null).Equals(Enum.Parse(typeof(SMX.Core.Schema.LoadCaseNature), smxNatureName))).Name;
                 return smxNatureName.Substring(0, 1).ToUpper() + smxNatureName.Substring(1).ToLower();
             }
             return "";
         }

         /// <summary>
         /// Picks the Revit load case category for an SMX nature. Seven natures have their own
         /// branch. LIVE and any other value land on Live through the default.
         /// </summary>
         private LoadCaseCategory GetCategory4LoadCaseNature(SMX.Core.Schema.LoadCaseNature smxNature)
         {
             switch (smxNature)
             {
                 case SMX.Core.Schema.LoadCaseNature.DEAD:
                     return LoadCaseCategory.Dead;
                 case SMX.Core.Schema.LoadCaseNature.ROOF_LIVE:
                     return LoadCaseCategory.RoofLive;
                 case SMX.Core.Schema.LoadCaseNature.SEISM:
                     return LoadCaseCategory.Seismic;
                 case SMX.Core.Schema.LoadCaseNature.SNOW:
                     return LoadCaseCategory.Snow;
                 case SMX.Core.Schema.LoadCaseNature.TEMPERATURE:
                     return LoadCaseCategory.Temperature;
                 case SMX.Core.Schema.LoadCaseNature.WIND:
                     return LoadCaseCategory.Wind;
                 case SMX.Core.Schema.LoadCaseNature.ACCIDENTAL:
                     return LoadCaseCategory.Accidental;
                 default:
                     return LoadCaseCategory.Live;
             }
         }

         /// <summary>
         /// Finds the Revit LoadNature whose name matches the converted nature, creating it when
         /// missing. A Revit load case with the same name as the SMX case is reused unchanged,
         /// keeping its own nature and category. Only when none exists is a new case created.
         /// Either way the pair is recorded in smxLoadCase2rst.
         /// </summary>
         private Element CreateNewRevitLoadCase(SMX.Core.Schema.LoadCase smxLoadCase)
         {
             Element elem = new FilteredElementCollector(RevitAccess.RevitDocument)
                                                .OfClass(typeof(LoadNature)).ToList()
                                                .FirstOrDefault(p => p.Name == NatureName2RST(smxLoadCase.Nature.ToString()));
             LoadNature loadNature;
             if (elem ==null){
                 loadNature = LoadNature.Create(RevitAccess.RevitDocument, NatureName2RST(smxLoadCase.Nature.ToString()));
             } else {
                 loadNature = (LoadNature) elem;
             }                                 

             LoadCase loadCase = GetAllElementsOfType<LoadCase>().FirstOrDefault(lc => lc.Name == smxLoadCase.Name);
             if (loadCase == null) {
                loadCase = LoadCase.Create(RevitAccess.RevitDocument, smxLoadCase.Name, loadNature.Id, GetCategory4LoadCaseNature(smxLoadCase.Nature));
             }

             smxLoadCase2rst.Add(smxLoadCase.Id, loadCase);
             return loadCase;
         }

         /// <summary>
         /// The reverse of the export mapping for the three named values. Any other value becomes
         /// Project.
         /// </summary>
         private LoadOrientTo GetLoadOrientation(SMX.Core.Schema.LoadOrientation orientation)
         {
             switch (orientation)
             {
                 
                 case SMX.Core.Schema.LoadOrientation.PROJECT:
                     return LoadOrientTo.WorkPlane;
                 case SMX.Core.Schema.LoadOrientation.GLOBAL:
                     return LoadOrientTo.Project;
                 case SMX.Core.Schema.LoadOrientation.LOCAL:
                     return LoadOrientTo.HostLocalCoordinateSystem;
                 default:
                     return LoadOrientTo.Project;
             }
         }

         /// <summary>
         /// Creates a Revit point load only when the SMX load has a positive HostId that maps to an
         /// imported bar or, failing that, a panel. Otherwise it returns null. The node's position
         /// is moved into Revit coordinates. The first PointLoadType in the document is used, or
         /// null when there is none. Forces are divided by FEET2METERS and moments by 0.09290304.
         /// Orientation is applied only when Revit permits it, otherwise the created load keeps its
         /// default.
         /// </summary>
         private Element CreateNewRevitPointLoad(SMX.Core.Schema.PointLoad smxPointLoad)
         {
             XYZ p = RevitImporter.CSTransform.GetPointInCoordSystemRevit(
                SMX.Core.Schema.SMXModel.Node2Point3D(RevitImporter.ImportedModelSMX.Data.NodesById[smxPointLoad.Node]));

             Plane plane = Plane.CreateByNormalAndOrigin(new XYZ(0, 0, 1), new XYZ(0, 0, 0));

             List<PointLoadType> plts = GetAllElementsOfType<PointLoadType>();
             PointLoadType plt = null;
             if (plts != null && plts.Count>0) {
                plt = plts[0];
             }
             if (smxPointLoad.HostId > 0)
             {
                Element host = null;
                host = RevitImporter.Bars.GetMappedImportedElementAM(smxPointLoad.HostId);
                if (host == null) {
                    host = RevitImporter.Panels.GetMappedImportedElement(smxPointLoad.HostId);
                } 
                if (host != null) {
                     XYZ pointForce = new XYZ(smxPointLoad.Fx / FEET2METERS, smxPointLoad.Fy / FEET2METERS, smxPointLoad.Fz / FEET2METERS);
                     XYZ pointMomentum = new XYZ(smxPointLoad.Mx / 0.09290304, smxPointLoad.My / 0.09290304, smxPointLoad.Mz / 0.09290304);
                     
                     PointLoad newPointLoad = PointLoad.Create(RevitAccess.RevitDocument, host.Id, p, pointForce, pointMomentum, plt);
                     // The load case is set after creation from smxLoadCase2rst. An SMX load case
                     // id that was not imported in this session makes the indexer throw
                     // KeyNotFoundException.
                     newPointLoad.get_Parameter(BuiltInParameter.LOAD_CASE_ID).Set(smxLoadCase2rst[smxPointLoad.LoadCaseId].Id);
                    
                     if (newPointLoad.IsOrientToPermitted(GetLoadOrientation(smxPointLoad.Orientation)))
                     {
                         newPointLoad.OrientTo = GetLoadOrientation(smxPointLoad.Orientation);
                     }

                     return newPointLoad;
                 }
                 return null;
             }
             return null;
         }

         /// <summary>
         /// Creates a Revit line load for a positive HostId. A host mapped as a bar is tried first.
         /// With nodes, the load runs on a bound line from Nodes[0] to Nodes[1], and without them
         /// it spans the whole bar. A host mapped only as a panel gets either a load on the
         /// matching panel edge or a load on a line between the two nodes. Any other host returns
         /// null. Forces pass through SmxLineLoadToValues unscaled, while moments are divided by
         /// FEET2METERS there.
         /// </summary>
         private Element CreateNewRevitLineLoad(SMX.Core.Schema.LineLoad smxLineLoad)
         {
             Plane plane = Plane.CreateByNormalAndOrigin(new XYZ(0, 0, 1), new XYZ(0, 0, 0));

             List<LineLoadType> llts = GetAllElementsOfType<LineLoadType>();
             LineLoadType llt = null;
             if (llts != null && llts.Count > 0) {
                 llt = llts[0];
             }
             if (smxLineLoad.HostId > 0)
             {
                 Element host = RevitImporter.Bars.GetMappedImportedElementAM(smxLineLoad.HostId);
                 if (host != null)
                 {
                     XYZ lineForce1, lineForce2;
                     XYZ lineMomentum1, lineMomentum2;

                     SmxLineLoadToValues(smxLineLoad, out lineForce1, out lineForce2, out lineMomentum1, out lineMomentum2);

                     LineLoad newLineLoad = null;
                     // Export always writes a start node and then an end node, so a non-empty list
                     // is read as exactly that pair.
                     if (smxLineLoad.Nodes.Count > 0)
                     {
                         XYZ s = RevitImporter.CSTransform.GetPointInCoordSystemRevit(
                            Autodesk.SMX.Core.Schema.SMXModel.Node2Point3D(RevitImporter.ImportedModelSMX.Data.NodesById[smxLineLoad.Nodes[0]]));

                         XYZ e = RevitImporter.CSTransform.GetPointInCoordSystemRevit(
                           Autodesk.SMX.Core.Schema.SMXModel.Node2Point3D(RevitImporter.ImportedModelSMX.Data.NodesById[smxLineLoad.Nodes[1]]));
                         Curve c = Line.CreateBound(s, e);
                         newLineLoad = LineLoad.Create(RevitAccess.RevitDocument, host.Id, c, lineForce1, lineMomentum1, llt);
                     }
                     else
                     {
                         newLineLoad = LineLoad.Create(RevitAccess.RevitDocument, host.Id, lineForce1, lineMomentum1, llt);
                     }
                     // Create takes only the first end's force and moment, so the second end's
                     // values are set afterwards. For a uniform load they equal the first end's
                     // values.
                     newLineLoad.ForceVector2 = lineForce2;
                     newLineLoad.MomentVector2 = lineMomentum2;

                     if (newLineLoad.IsOrientToPermitted(GetLoadOrientation(smxLineLoad.Orientation)))
                     {
                         newLineLoad.OrientTo = GetLoadOrientation(smxLineLoad.Orientation);
                     }

                     newLineLoad.get_Parameter(BuiltInParameter.LOAD_CASE_ID).Set(smxLoadCase2rst[smxLineLoad.LoadCaseId].Id);
                     return newLineLoad;
                 }

                 // Reached only when the host is not a mapped bar. The panel branch reads both
                 // node ids without checking the count.
                 Element panel = RevitImporter.Panels.GetMappedImportedElement(smxLineLoad.HostId);
                 if (panel == null) {
                     return null;
                 }
                 XYZ lF1, h_lF2, h_lM1, h_lM2;
                 SmxLineLoadToValues(smxLineLoad, out lF1, out h_lF2, out h_lM1, out h_lM2);
                 LineLoad hl_newLL = null;
                 int lineIndex = -1;
                 // GetCurveIndex looks for the panel edge joining the two SMX nodes. When it finds
                 // one, the load is attached to that edge by index and takes its geometry from the
                 // panel.
                 if (RevitImporter.Panels.GetCurveIndex(panel, smxLineLoad.Nodes[0], smxLineLoad.Nodes[1], out lineIndex)){
                     hl_newLL = LineLoad.Create(RevitAccess.RevitDocument, panel.Id, lineIndex, lF1, h_lM1, llt);
                 } else {
                     // puede ser que la carga esté en el borde extremo.
                     XYZ s = RevitImporter.CSTransform.GetPointInCoordSystemRevit(
                        Autodesk.SMX.Core.Schema.SMXModel.Node2Point3D(RevitImporter.ImportedModelSMX.Data.NodesById[smxLineLoad.Nodes[0]]));
                     XYZ e = RevitImporter.CSTransform.GetPointInCoordSystemRevit(
                       Autodesk.SMX.Core.Schema.SMXModel.Node2Point3D(RevitImporter.ImportedModelSMX.Data.NodesById[smxLineLoad.Nodes[1]]));
                     Line l = Line.CreateBound(s, e);
                     hl_newLL = LineLoad.Create(RevitAccess.RevitDocument, panel.Id, l, lF1, h_lM1, llt);
                 }

                 hl_newLL.ForceVector2 = h_lF2;
                 hl_newLL.MomentVector2 = h_lM2;

                 if (hl_newLL.IsOrientToPermitted(GetLoadOrientation(smxLineLoad.Orientation)))
                 {
                     hl_newLL.OrientTo = GetLoadOrientation(smxLineLoad.Orientation);
                 }

                 hl_newLL.get_Parameter(BuiltInParameter.LOAD_CASE_ID).Set(smxLoadCase2rst[smxLineLoad.LoadCaseId].Id);

                 return hl_newLL;
             }
             return null;
         }

         /// <summary>
         /// Creates a Revit area load only for a uniform SMX load with a positive HostId. Every
         /// other case returns null. The host is looked up among imported panels. Only the first
         /// force vector is used, with each component multiplied by FEET2METERS. The first
         /// AreaLoadType in the document is used, or null when there is none.
         /// </summary>
         private Element CreateNewRevitAreaLoad(SMX.Core.Schema.AreaLoad smxAreaLoad)
         {
             Plane plane = Plane.CreateByNormalAndOrigin(new XYZ(0, 0, 1), new XYZ(0, 0, 0));

             List<AreaLoadType> alts = GetAllElementsOfType<AreaLoadType>();
             AreaLoadType alt = null;
             if (alts != null && alts.Count > 0) {
                 alt = alts[0];
             }
             if (smxAreaLoad.HostId > 0)
             {
                 if (smxAreaLoad.IsUniform)
                 {
                     Element host = RevitImporter.Panels.GetMappedImportedElement(smxAreaLoad.HostId);
                     XYZ areaForce = new XYZ(smxAreaLoad.Fx1 * FEET2METERS, smxAreaLoad.Fy1 * FEET2METERS, smxAreaLoad.Fz1 * FEET2METERS);

                     AreaLoad newAreaLoad = null;
                     // All three node ids at -1 means the load covers the whole host, so no
                     // boundary is passed to Revit.
                     if (smxAreaLoad.Node1Id == -1 && smxAreaLoad.Node2Id == -1 && smxAreaLoad.Node3Id == -1)
                     {
                         newAreaLoad = AreaLoad.Create(RevitAccess.RevitDocument, host.Id, areaForce, alt);
                     }
                     else
                     {
                         List<XYZ> points = new List<XYZ>();
                         foreach (Int64 n in smxAreaLoad.Contour.Nodes)
                         {
                             int nodeId = (int)n;
                             XYZ p = RevitImporter.CSTransform.GetPointInCoordSystemRevit(
                                Autodesk.SMX.Core.Schema.SMXModel.Node2Point3D(RevitImporter.ImportedModelSMX.Data.NodesById[nodeId]));
                             points.Add(p);
                         }
                         List<CurveLoop> curveLoops = new List<CurveLoop>();
                         List<Curve> crv = new List<Curve>();
                         for (int l = 0; l <= points.Count - 1; l++)
                         {
                             Curve c;
                             if (l < points.Count - 1)
                             {
                                 c = Line.CreateBound(points[l], points[l + 1]);
                             }
                             else
                             {
                                 c = Line.CreateBound(points[l], points[0]);
                             }
                             crv.Add(c);
                         }
                         CurveLoop ploop = CurveLoop.Create(crv);
                         curveLoops.Add(ploop);
                         newAreaLoad = AreaLoad.Create(RevitAccess.RevitDocument, host.Id, curveLoops, areaForce, alt);
                     }
                     if (newAreaLoad.IsOrientToPermitted(GetLoadOrientation(smxAreaLoad.Orientation)))
                     {
                         newAreaLoad.OrientTo = GetLoadOrientation(smxAreaLoad.Orientation);
                     }

                     // As with the other loads, the SMX load case must already be in
                     // smxLoadCase2rst, or the lookup throws.
                     newAreaLoad.get_Parameter(BuiltInParameter.LOAD_CASE_ID).Set(smxLoadCase2rst[smxAreaLoad.LoadCaseId].Id);
                     return newAreaLoad;
                 }
             }
             return null;
         }

         /// <summary>
         /// Creates or reuses a Revit load combination. The envelope flag becomes a
         /// LoadCombinationType through an int cast, and the SMX state maps one-to-one, with
         /// ServiceabilityMin kept for any unlisted state. Each component id is resolved against
         /// imported cases first and then imported combinations. Ids found in neither are traced
         /// and skipped. An existing Revit combination with the same name is reused without
         /// changing its components.
         /// </summary>
         private Element CreateNewRevitLoadCombination(SMX.Core.Schema.LoadCombination smxLoadCombination)
         {
             List<ElementId> usagelist = new List<ElementId>();
             List<LoadComponent> loadComponents = new List<LoadComponent>();
             // true becomes 1 and false becomes 0 before the cast to LoadCombinationType.
             int env = smxLoadCombination.Envelope ? 1 : 0;
             LoadCombinationState comb = LoadCombinationState.ServiceabilityMin;
             switch (smxLoadCombination.State)
             {
                 case SMX.Core.Schema.CombinationState.SERVICEABILITY_MAX:
                     comb = LoadCombinationState.ServiceabilityMax;
                     break;
                 case SMX.Core.Schema.CombinationState.SERVICEABILITY_MIN:
                     comb = LoadCombinationState.ServiceabilityMin;
                     break;
                 case SMX.Core.Schema.CombinationState.STRENGTH_MAX:
                     comb = LoadCombinationState.StrengthMax;
                     break;
                 case SMX.Core.Schema.CombinationState.STRENGTH_MIN:
                     comb = LoadCombinationState.StrengthMin;
                     break;
                 case SMX.Core.Schema.CombinationState.ULTIMATE_MAX:
                     comb = LoadCombinationState.UltimateMax;
                     break;
                 case SMX.Core.Schema.CombinationState.ULTIMATE_MIN:
                     comb = LoadCombinationState.UltimateMin;
                     break;
                 case SMX.Core.Schema.CombinationState.USER_DEFINED:
                     comb = LoadCombinationState.UserDefined;
                     break;
             }

             foreach (SMX.Core.Schema.LoadCombinationComponent lcComponent in smxLoadCombination.Components)
             {
                 // The load case map is checked first, so an id present in both maps resolves to
                 // the load case.
                 if (smxLoadCase2rst.ContainsKey(lcComponent.LoadCaseId))
                 {
                     LoadComponent loadComp = new LoadComponent(smxLoadCase2rst[lcComponent.LoadCaseId].Id, lcComponent.Coefficient);
                     loadComponents.Add(loadComp);
                 }
                 else if (smxLoadCaseCombination2rst.ContainsKey(lcComponent.LoadCaseId))
                 {
                     LoadComponent loadComp = new LoadComponent(smxLoadCaseCombination2rst[lcComponent.LoadCaseId].Id, lcComponent.Coefficient);
                     loadComponents.Add(loadComp);
                 }
                 else
                 {
                     Trace.WriteLine("SMX: smxLoadCaseCombination2rst key not found!");
                 }
             }

             LoadCombination tmp = GetAllElementsOfType<LoadCombination>().FirstOrDefault(lc => lc.Name == smxLoadCombination.Name);
             if (tmp == null) {
                 // Colons are replaced by spaces only when a new combination is created, and the
                 // SMX object's Name is changed too. "ULS:1" is searched for as "ULS:1" above but
                 // created as "ULS 1".
                 if (smxLoadCombination.Name.Contains(":"))
                 {
                     smxLoadCombination.Name = smxLoadCombination.Name.Replace(":", " ");
                 }
                 tmp =  LoadCombination.Create(RevitAccess.RevitDocument, smxLoadCombination.Name, (LoadCombinationType)env, comb);
                
                 tmp.SetComponents(loadComponents);
                 // The usage list stays empty, so the new combination is created with no usages.
                 tmp.SetUsageIds(usagelist);
             }

             // Recorded for both new and reused combinations, so later combinations can reference
             // this one as a component.
             smxLoadCaseCombination2rst.Add(smxLoadCombination.Id, tmp);
             return tmp;
         }

         /// <summary>
         /// Brings a matched Revit load case in line with the SMX case. The name is changed through
         /// LOAD_CASE_NAME when it differs and the parameter is writable. The nature is switched to
         /// the LoadNature named after the SMX nature, creating it if needed. The pair is then
         /// recorded in smxLoadCase2rst for the combinations and loads that follow.
         /// </summary>
         private void UpdateRevitLoadCase(SMX.Core.Schema.LoadCase smxLoadCase, LoadCase rstLoadCase)
         {
             if (rstLoadCase.Name != smxLoadCase.Name)
             {
                 Parameter nameParam = rstLoadCase.get_Parameter(BuiltInParameter.LOAD_CASE_NAME);
                 if (nameParam != null && !nameParam.IsReadOnly)
                 {
                     nameParam.Set(smxLoadCase.Name);
                 }
             }
             
             // The nature is changed only when the parameter exists and currently points at a
             // LoadNature element.
             Parameter natureParam = rstLoadCase.get_Parameter(BuiltInParameter.LOAD_CASE_NATURE);
             if (natureParam != null)
             {
                    
                Element currentElem = RevitAccess.RevitDocument.GetElement(natureParam.AsElementId());
                LoadNature currentNature = currentElem as LoadNature;
                if( currentNature != null)
                {
                    LoadNature newNature = null;                 

                    // Intenta agregar nuevo
                    try {
                        // Any exception from Create sends the code to the catch block, which looks
                        // for an existing nature with the converted name. If none is found,
                        // newNature stays null and the nature is left as it was.
                        newNature = LoadNature.Create(RevitAccess.RevitDocument, NatureName2RST(smxLoadCase.Nature.ToString()));
                    }catch{

                        // Si fallo es porque el nombre estaba repetido... lo busco.
                        FilteredElementCollector collector = new FilteredElementCollector(RevitAccess.RevitDocument);
                        foreach (Element elem in collector.OfClass(typeof(LoadNature)).ToList()){
                            if (elem.Name == NatureName2RST(smxLoadCase.Nature.ToString()) ){
                                newNature = (LoadNature) elem;
                                break;
                            }
                        }
                    }

                    // ahora actualiza
                    if (newNature != null && currentElem.Id != newNature.Id)
                    {
                        natureParam.Set(newNature.Id);
                    }
                }
             }
             smxLoadCase2rst.Add(smxLoadCase.Id, rstLoadCase);
         }

         /// <summary>
         /// Only records the mapping. The Revit combination's name, state and components are not
         /// changed by an update.
         /// </summary>
         private void UpdateRevitLoadCombination(SMX.Core.Schema.LoadCombination smxLoadCombination, LoadCombination rstLoadCombination)
         {
             smxLoadCaseCombination2rst.Add(smxLoadCombination.Id, rstLoadCombination);
         }

         /// <summary>
         /// Writes a double parameter only when it exists, is writable and differs from the new
         /// value. The comparison is exact, so even a tiny floating-point difference causes a
         /// write.
         /// </summary>
         private static void SetDoubleParam(Element rvtElement, BuiltInParameter param, double newVal)
         {
             Parameter p = rvtElement.get_Parameter(param);
             if (p != null && p.AsDouble() != newVal && !p.IsReadOnly)
             {
                 p.Set(newVal);
             }
         }

         /// <summary>
         /// The integer counterpart of SetDoubleParam. It writes only when the parameter exists, is
         /// writable and holds a different value.
         /// </summary>
         private static void SetIntegerParam(Element rvtElement, BuiltInParameter param, int newVal)
         {
             Parameter p = rvtElement.get_Parameter(param);
             if (p != null && p.AsInteger() != newVal && !p.IsReadOnly)
             {
                 p.Set(newVal);
             }
         }

         /// <summary>
         /// Updates the force, moment, orientation and load case of a matched Revit point load,
         /// using the same scaling as CreateNewRevitPointLoad. The load's position and host are not
         /// changed. Here OrientTo is assigned without the IsOrientToPermitted check that creation
         /// uses.
         /// </summary>
         private void UpdateRevitPointLoad(SMX.Core.Schema.PointLoad smxPointLoad, PointLoad rstPointLoad)
         {
             XYZ pointForce = new XYZ(smxPointLoad.Fx / FEET2METERS, smxPointLoad.Fy / FEET2METERS, smxPointLoad.Fz / FEET2METERS);
             XYZ pointMomentum = new XYZ(smxPointLoad.Mx / 0.09290304, smxPointLoad.My / 0.09290304, smxPointLoad.Mz / 0.09290304);

             SetDoubleParam(rstPointLoad, BuiltInParameter.LOAD_FORCE_FX, pointForce.X);
             SetDoubleParam(rstPointLoad, BuiltInParameter.LOAD_FORCE_FY, pointForce.Y);
             SetDoubleParam(rstPointLoad, BuiltInParameter.LOAD_FORCE_FZ, pointForce.Z);
             
             SetDoubleParam(rstPointLoad, BuiltInParameter.LOAD_MOMENT_MX, pointMomentum.X);
             SetDoubleParam(rstPointLoad, BuiltInParameter.LOAD_MOMENT_MY, pointMomentum.Y);
             SetDoubleParam(rstPointLoad, BuiltInParameter.LOAD_MOMENT_MZ, pointMomentum.Z);

             // The case lookup runs before anything else on the load itself is written, and an
             // unknown case id throws here.
             ElementId newLCId = smxLoadCase2rst[smxPointLoad.LoadCaseId].Id;
             rstPointLoad.OrientTo = GetLoadOrientation(smxPointLoad.Orientation);
             
             Parameter lcParam = rstPointLoad.get_Parameter(BuiltInParameter.LOAD_CASE_ID);
             if (lcParam != null && lcParam.AsElementId() != newLCId && !lcParam.IsReadOnly)
             {
                 lcParam.Set(newLCId);
             }
         }

         /// <summary>
         /// Splits an SMX line load into Revit start and end vectors. Forces are copied as they
         /// are, and moments are divided by FEET2METERS. For a uniform load, the end values are the
         /// very same XYZ objects as the start values. A uniform load with Fz1 = -5 therefore gets
         /// Fz = -5 at both ends, whatever Fz2 holds.
         /// </summary>
         private void SmxLineLoadToValues(SMX.Core.Schema.LineLoad smxLineLoad, out XYZ f1, out XYZ f2, out XYZ m1, out XYZ m2)
         {
             f1 = new XYZ(smxLineLoad.Fx1, smxLineLoad.Fy1, smxLineLoad.Fz1);
             m1 = new XYZ(smxLineLoad.Mx1 / FEET2METERS, smxLineLoad.My1 / FEET2METERS, smxLineLoad.Mz1 / FEET2METERS);
           
             f2 = null;
             m2 = null;
             if (smxLineLoad.IsUniform)
             {                 
                 f2 = f1;
                 m2 = m1;
             }
             else
             {
                 f2 = new XYZ(smxLineLoad.Fx2, smxLineLoad.Fy2, smxLineLoad.Fz2);
                 m2 = new XYZ(smxLineLoad.Mx2 / FEET2METERS, smxLineLoad.My2 / FEET2METERS, smxLineLoad.Mz2 / FEET2METERS);
             }
         }

         /// <summary>
         /// Updates a matched Revit line load. The curve is replaced from the two SMX nodes only
         /// when the load is not constrained on its host. The twelve end force and moment
         /// parameters are written through SetDoubleParam, followed by orientation and load case.
         /// </summary>
         private void UpdateRevitLineLoad(SMX.Core.Schema.LineLoad smxLineLoad, LineLoad rvtLineLoad)
         {
             if (smxLineLoad.Nodes.Count > 0){
                 XYZ s = RevitImporter.CSTransform.GetPointInCoordSystemRevit(
                    Autodesk.SMX.Core.Schema.SMXModel.Node2Point3D(RevitImporter.ImportedModelSMX.Data.NodesById[smxLineLoad.Nodes[0]]));
                 XYZ e = RevitImporter.CSTransform.GetPointInCoordSystemRevit(
                   Autodesk.SMX.Core.Schema.SMXModel.Node2Point3D(RevitImporter.ImportedModelSMX.Data.NodesById[smxLineLoad.Nodes[1]]));
                 Curve c = Line.CreateBound(s, e);
                 if (!rvtLineLoad.IsConstrainedOnHost)
                 {
                     rvtLineLoad.SetCurve(c);
                 }
             }
             // A non-uniform SMX load clears Revit's uniform flag. A uniform one leaves the flag
             // as it is.
             if (!smxLineLoad.IsUniform)
             {
                 SetIntegerParam(rvtLineLoad, BuiltInParameter.LOAD_IS_UNIFORM, 0);
             }

             XYZ lineForce1, lineForce2;
             XYZ lineMomentum1, lineMomentum2;

             SmxLineLoadToValues(smxLineLoad, out lineForce1, out lineForce2, out lineMomentum1, out lineMomentum2);

             SetDoubleParam(rvtLineLoad, BuiltInParameter.LOAD_LINEAR_FORCE_FX1, lineForce1.X);
             SetDoubleParam(rvtLineLoad, BuiltInParameter.LOAD_LINEAR_FORCE_FX2, lineForce2.X);
             SetDoubleParam(rvtLineLoad, BuiltInParameter.LOAD_LINEAR_FORCE_FY1, lineForce1.Y);
             SetDoubleParam(rvtLineLoad, BuiltInParameter.LOAD_LINEAR_FORCE_FY2, lineForce2.Y);
             SetDoubleParam(rvtLineLoad, BuiltInParameter.LOAD_LINEAR_FORCE_FZ1, lineForce1.Z);
             SetDoubleParam(rvtLineLoad, BuiltInParameter.LOAD_LINEAR_FORCE_FZ2, lineForce2.Z);

             SetDoubleParam(rvtLineLoad, BuiltInParameter.LOAD_LINEAR_MOMENT_MX1, lineMomentum1.X);
             SetDoubleParam(rvtLineLoad, BuiltInParameter.LOAD_LINEAR_MOMENT_MX2, lineMomentum2.X);
             SetDoubleParam(rvtLineLoad, BuiltInParameter.LOAD_LINEAR_MOMENT_MY1, lineMomentum1.Y);
             SetDoubleParam(rvtLineLoad, BuiltInParameter.LOAD_LINEAR_MOMENT_MY2, lineMomentum2.Y);
             SetDoubleParam(rvtLineLoad, BuiltInParameter.LOAD_LINEAR_MOMENT_MZ1, lineMomentum1.Z);
             SetDoubleParam(rvtLineLoad, BuiltInParameter.LOAD_LINEAR_MOMENT_MZ2, lineMomentum2.Z);

             ElementId newLCId = smxLoadCase2rst[smxLineLoad.LoadCaseId].Id;
             rvtLineLoad.OrientTo = GetLoadOrientation(smxLineLoad.Orientation);
             
             Parameter lcParam = rvtLineLoad.get_Parameter(BuiltInParameter.LOAD_CASE_ID);
             if (lcParam != null && lcParam.AsElementId() != newLCId && !lcParam.IsReadOnly)
             {
                 lcParam.Set(newLCId);
             }
         }

         /// <summary>
         /// Updates the nine area force parameters, each multiplied by FEET2METERS, together with
         /// orientation and load case. The geometry and the host are not touched.
         /// </summary>
         private void UpdateRevitAreaLoad(SMX.Core.Schema.AreaLoad smxAreaLoad, AreaLoad rvtAreaLoad)
         {
             SetDoubleParam(rvtAreaLoad, BuiltInParameter.LOAD_AREA_FORCE_FX1, smxAreaLoad.Fx1 * FEET2METERS);
             SetDoubleParam(rvtAreaLoad, BuiltInParameter.LOAD_AREA_FORCE_FY1, smxAreaLoad.Fy1 * FEET2METERS);
             SetDoubleParam(rvtAreaLoad, BuiltInParameter.LOAD_AREA_FORCE_FZ1, smxAreaLoad.Fz1 * FEET2METERS);
             SetDoubleParam(rvtAreaLoad, BuiltInParameter.LOAD_AREA_FORCE_FX2, smxAreaLoad.Fx2 * FEET2METERS);
             SetDoubleParam(rvtAreaLoad, BuiltInParameter.LOAD_AREA_FORCE_FY2, smxAreaLoad.Fy2 * FEET2METERS);
             SetDoubleParam(rvtAreaLoad, BuiltInParameter.LOAD_AREA_FORCE_FZ2, smxAreaLoad.Fz2 * FEET2METERS);
             SetDoubleParam(rvtAreaLoad, BuiltInParameter.LOAD_AREA_FORCE_FX3, smxAreaLoad.Fx3 * FEET2METERS);
             SetDoubleParam(rvtAreaLoad, BuiltInParameter.LOAD_AREA_FORCE_FY3, smxAreaLoad.Fy3 * FEET2METERS);
             SetDoubleParam(rvtAreaLoad, BuiltInParameter.LOAD_AREA_FORCE_FZ3, smxAreaLoad.Fz3 * FEET2METERS);

             ElementId newLCId = smxLoadCase2rst[smxAreaLoad.LoadCaseId].Id;
             rvtAreaLoad.OrientTo = GetLoadOrientation(smxAreaLoad.Orientation);
            
             Parameter lcParam = rvtAreaLoad.get_Parameter(BuiltInParameter.LOAD_CASE_ID);
             if (lcParam != null && lcParam.AsElementId() != newLCId && !lcParam.IsReadOnly)
             {
                 lcParam.Set(newLCId);
             }
         }

     #region helpers
            /// <summary>
            /// Accepts an existing Revit element when it is any of the five load element kinds,
            /// whatever Tsmx is.
            /// </summary>
            protected override bool VerifyExistingElement<Tsmx>(Element rvtElement)
            {
                if (rvtElement is LineLoad ||
                     rvtElement is PointLoad ||
                     rvtElement is AreaLoad ||
                     rvtElement is LoadCase ||
                     rvtElement is LoadCombination) return true;
                return false;
            }

            /// <summary>
            /// Area loads are matched by Revit id and curve index, because one Revit area load can
            /// map to several SMX loads. A missing curve tag becomes index -1. All other types use
            /// the base lookup.
            /// </summary>
            protected override SMX.Core.Schema.Element GetExistingElement<T, TBase>
                (int revitId, SMX.Core.Schema.Element importedElement, out SMX.Core.IdMapElem mapElem)
            {
                if (importedElement is SMX.Core.Schema.AreaLoad)
                {
                    int? curveId = RevitExternalSmxParams.GetSmxRevitCurveId(importedElement);
                    // With index -1, GetAreaLoad matches only an entry whose stored curve tag is
                    // -1. Export writes only tags above 0.
                    int curveIndex = curveId == null ? -1 : (int) curveId;
                    
                    SMX.Core.Schema.AreaLoad al = GetAreaLoad(revitId, curveIndex, out mapElem);         
                    return al;
                }

                return base.GetExistingElement<T, TBase>(revitId, importedElement, out mapElem);

            }

            /// <summary>
            /// Searches the session map entries for a Revit id and returns the first SMX area load
            /// whose curve tag fits, together with its map entry. Index 0 matches a missing tag or
            /// a tag of 0, and any other index needs an equal tag. For a load exported with three
            /// loops, index 1 finds the second entry. With no match, both results are null.
            /// </summary>
            private SMX.Core.Schema.AreaLoad GetAreaLoad(Int64 elementId, int curveIndex, out SMX.Core.IdMapElem elem)
            {
                SMX.Core.Schema.AreaLoad areaLoad = null;
                elem = null;
                if (RevitAccess.SessionData.AreaLoadsIdMap.ByNativeId.ContainsKey(elementId))
                {
                    foreach (SMX.Core.IdMapElem item in RevitAccess.SessionData.AreaLoadsIdMap.ByNativeId[elementId])
                    {
                        // The SMX load is fetched by the map entry's SmxId from the current export
                        // model's LoadsById.
                        areaLoad = RevitExporter.CurrentModelSMX.Data.LoadsById[item.SmxId] as SMX.Core.Schema.AreaLoad;
                        int? curveId = RevitExternalSmxParams.GetSmxRevitCurveId(areaLoad);
                        if (curveIndex == 0)
                        {
                            if (curveId == null || ((int)curveId) == curveIndex)
                            {
                                elem = item;
                                break;
                            }
                        } 
                        if (curveId != null && ((int)curveId) == curveIndex)
                        {
                            elem = item;
                            break;
                        }
                        // The candidate is cleared after each miss, so a search that matches
                        // nothing returns null rather than the last load it examined.
                        areaLoad = null;
                    }                    
                }
                return areaLoad;
            }
     
         #endregion
     #endregion      
    }
}
