/*
 * Converts bars between Revit structural framing instances and SMX bar records, in both
 * directions. In the Revit-to-SMX direction it reads a bar's analytical curves, end releases,
 * neutral axis, rigid links and rotation angle (gamma), and turns positions into SMX nodes through
 * the exporter's coordinate transform. In the SMX-to-Revit direction, ImportFromSMX takes the
 * insert and update bar actions of a TransferPlan and handles them in a set order: it creates or
 * updates columns, regenerates, and applies gamma and releases; then it does the same for all
 * other bars; then it runs up to three passes that adjust analytical offsets. The import overrides
 * record each SMX id with its Revit instance in a map that is reset at the start of each import.
 * Writing gamma depends on reading it first: SetRevitBarGamma asks GetRevitBarGammaDeg for the
 * current angle and applies only the difference.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media.Media3D;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;
using SMX_Object = Autodesk.SMX.Core.Schema.Bar;
using Element = Autodesk.Revit.DB.Element;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.REX.Framework;
using REX.Common.Revit;
using REX.Common.Revit.Geometry;
using REX.Common.Geometry;


namespace Autodesk.SMX.RST.ElementUtils
{
    /// <summary>
    /// Bar-specific import and export helpers built on RevitBaseTool. RevitExporter, RevitImporter
    /// and RevitAccess supply the documents, the SMX models and the coordinate transforms used
    /// throughout.
    /// </summary>
    public class RevitBars : RevitBaseTool
    {
        /// <summary>
        /// Links each imported SMX element id to the Revit instance created or updated for it.
        /// ImportFromSMX replaces it with an empty dictionary, and Add throws if the same id is
        /// recorded twice within one import.
        /// </summary>
        Dictionary<int, FamilyInstance> _MappedImportedElements;
        /// <summary>
        /// Created on the first GetNeutralAxis call and reused after that, bound to the exporter's
        /// document as it was at that moment.
        /// </summary>
        REXAnalyseElement _ElementAnalyzer = null;

        public RevitBars(RevitAccess revitAccess) : base(revitAccess)
        {
            this._MappedImportedElements = new Dictionary<int, FamilyInstance>();
        }

        #region REX
        /// <summary>
        /// Returns the neutral axis of an element as a couple of nodes
        /// </summary>
        /// <param name="familyInstance"></param>
        /// <param name="startNode"></param>
        /// <param name="endNode"></param>
        public bool GetNeutralAxis(FamilyInstance familyInstance, out int startNode, out int endNode)
        {
            // The analyzer is created lazily, so an export that never asks for neutral axes never
            // builds one.
            if (_ElementAnalyzer == null) _ElementAnalyzer = new REXAnalyseElement(RevitExporter.RevitDocument);
            try
            {
                // The first two returned profiles are read as the two end sections. If fewer than
                // two come back, the indexing below throws, the empty catch swallows it, and the
                // method returns false with both node ids set to -1.
                REXCompoundSectionProfile[] theProf = _ElementAnalyzer.GetProfiles(familyInstance, ViewDetailLevel.Medium, true);
                if (theProf != null)
                {
                    // Each profile centre is in that profile's local frame. It is first moved to
                    // Revit global coordinates with the profile's own transform, then into SMX
                    // coordinates.
                    REXxyz uc1 = theProf[0].GetCenter();
                    REXxyz uc2 = theProf[1].GetCenter();
                    // set to system coordinates
                    REXxyz wc1 = REXGeometry.TransformSinglePt2Global(uc1, theProf[0].Transform);
                    REXxyz wc2 = REXGeometry.TransformSinglePt2Global(uc2, theProf[1].Transform);
                    // system transform
                    Point3D P0 = RevitExporter.CSTransform.GetPointInCoordSystemSMX(
                                        new XYZ(wc1.x, wc1.y, wc1.z));
                    Point3D P1 = RevitExporter.CSTransform.GetPointInCoordSystemSMX(
                                        new XYZ(wc2.x, wc2.y, wc2.z));
                    // The axis ends are returned as SMX node ids from EnsureNode on the current
                    // model, not as coordinates, so the caller gets nodes already registered in
                    // the SMX data.
                    startNode = RevitExporter.CurrentModelSMX.Data.EnsureNode(P0).Id;
                    endNode = RevitExporter.CurrentModelSMX.Data.EnsureNode(P1).Id;
                    return true;
                }
            }
            catch
            {
            }
            // Reached on a null profile array or on any exception in the block above; -1 marks "no
            // node" for both ends.
            startNode = -1;
            endNode = -1;
            return false;
        }
        #endregion
        /// <summary>
        /// Maps the instance's Revit structural type one to one for Beam, Brace and Column; every
        /// other value becomes FixedBar.
        /// </summary>
        private BarStructuralType GetStructuralType(FamilyInstance famInstance)
        {
            switch (famInstance.StructuralType)
            {
                case StructuralType.Beam: 
                    return BarStructuralType.Beam;
                case StructuralType.Brace: 
                    return BarStructuralType.Brace;
                case StructuralType.Column: 
                    return BarStructuralType.Column;
                default:
                    // fixed bar finally (a frame elemnt should not be able to have other structural types)
                    return BarStructuralType.FixedBar;
            }
        }

        /// <summary>
        /// Translates the Revit usage enum into the SMX enum member of the same name; any usage not
        /// listed becomes NotDefined.
        /// </summary>
        private Autodesk.SMX.Core.Schema.StructuralInstanceUsage GetStructuralUsage(FamilyInstance famInstance)
        {
            switch (famInstance.StructuralUsage)
            {
                case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.BearingColumn:
                    return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.BearingColumn;
                case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Bracing:
                    return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.Bracing;
                case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Girder:
                    return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.Girder;
                case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Guide:
                    return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.Guide;
                case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Joist:
                    return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.Joist;
                case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.LateralForceResisting:
                    return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.LateralForceResisting;
                case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Purlin:
                    return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.Purlin;
                case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.RigidFrame:
                    return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.RigidFrame;
                case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Roof:
                    return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.Roof;
                case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Rough:
                    return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.Rough;
                case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Spanner:
                    return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.Spanner;
                case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Support:
                    return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.Support;
                default:
                    return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.NotDefined;
            }
        }

        /// <summary>
        /// Passes the instance's analytical model to the GetAnalyzeAs overload that takes a model;
        /// the model is passed on as returned, including when it is null.
        /// </summary>
        private Autodesk.SMX.Core.Schema.AnalyzeAs GetAnalyzeAs(FamilyInstance famInstance)
        {
            AnalyticalModel analModel = famInstance.GetAnalyticalModel();
            return GetAnalyzeAs(analModel);
        }

        /// <summary>
        /// Returns null, not an empty list, when the instance has no analytical model or no active
        /// curves, so callers must test for null.
        /// </summary>
        private IList<XYZ> GetRevitBarTessellation(FamilyInstance fi)
        {
            Autodesk.Revit.DB.Structure.AnalyticalModel anaModel = fi.GetAnalyticalModel();

            if (anaModel == null) return null;

            IList<Curve> curveLst = anaModel.GetCurves(AnalyticalCurveType.ActiveCurves);

            if (curveLst == null || curveLst.Count == 0) return null;

            return GetCurvesTessellation(curveLst);
        }

        /// <summary>
        /// Concatenates the tessellations of all curves in list order. A point is dropped when it
        /// lies within Geometry.Eps of the last point kept. Example: curve A gives (0,0,0),(1,0,0)
        /// and curve B gives (1,0,0),(2,0,0); the result is (0,0,0),(1,0,0),(2,0,0), so a shared
        /// joint appears once. Each point is compared only with its predecessor, so a later return
        /// to an earlier position is kept.
        /// </summary>
        private static IList<XYZ> GetCurvesTessellation(IList<Curve> curveLst)
        {
            List<XYZ> rst = new List<XYZ>();
            foreach (Curve c in curveLst)
            {
                foreach (XYZ pt in c.Tessellate())
                {
                    if (rst.Count == 0 || rst.Last().DistanceTo(pt) > Geometry.Eps)
                    {
                        rst.Add(pt);
                    }
                }
            }
            // The result is never null. It is empty only when every curve's tessellation was
            // empty.
            return rst;
        }

        // get start and end points of the active curve Start/End points will be different from use curves
        public bool GetRevitBar(FamilyInstance fi, out XYZ pointStart, out XYZ pointEnd)
        {
            // Both outputs start at the origin so they hold a defined value on every false return.
            pointStart = new XYZ();
            pointEnd = new XYZ();

            Autodesk.Revit.DB.Structure.AnalyticalModel anaModel = fi.GetAnalyticalModel();

            if (anaModel == null) return false;

            IList<Curve> curveLst;
            
            curveLst = anaModel.GetCurves(AnalyticalCurveType.ActiveCurves);

            if (curveLst == null || curveLst.Count == 0) return false;

            var pts = GetCurvesTessellation(curveLst);

            // Start and end are the first and last points of the tessellation across all active
            // curves, so for a multi-curve analytical line they span the whole chain, not one
            // segment.
            pointStart = pts.First();
            pointEnd = pts.Last();

            return true;
        }

        /// <summary>
        /// Reads six release values per end. Both outputs are null until a read is attempted.
        /// </summary>
        public bool GetRevitBarReleases(Element element,
            out IEnumerable<int> startReleases, out IEnumerable<int> endReleases)
        {
            startReleases = null;
            endReleases = null;
            Autodesk.Revit.DB.Structure.AnalyticalModel anaModel = element.GetAnalyticalModel();

            if (anaModel == null) { return false; }

            // The release parameter names differ between columns and beams, and an element may
            // carry either set, so both sets are prepared for each end.
            var startParamsColumn = GetBarReleasesParamsList(true, BarStructuralType.Column);
            var startParamsBeam = GetBarReleasesParamsList(true, BarStructuralType.Beam);
            var endParamsColumn = GetBarReleasesParamsList(false, BarStructuralType.Column);
            var endParamsBeam = GetBarReleasesParamsList(false, BarStructuralType.Beam);

            // For each end the column set is tried first, and the beam set only when the column
            // read did not yield six values. The out value from the last call made is kept,
            // possibly a partial list. Because && short-circuits, a failed start end leaves
            // endReleases null. True only when both ends produced six values.
            return (GetReleasesFromParams(anaModel, startParamsColumn, out startReleases) ||
                    GetReleasesFromParams(anaModel, startParamsBeam, out startReleases)) &&
                (GetReleasesFromParams(anaModel, endParamsColumn, out endReleases) ||
                    GetReleasesFromParams(anaModel, endParamsBeam, out endReleases));
        }

        /// <summary>
        /// Reads the parameters in list order (FX, FY, FZ, MX, MY, MZ) and stops at the first one
        /// the analytical model lacks. It returns true only when all six were read. On a partial
        /// read the output still holds the values found before the gap.
        /// </summary>
        bool GetReleasesFromParams(AnalyticalModel am, List<BuiltInParameter> parameters, out IEnumerable<int> releases)
        {
            List<int> releasesList = new List<int>();
            foreach(var paramId in parameters)
            {
                var param = am.get_Parameter(paramId);
                if (param == null)
                    break;
                // Releases are read as integers, index-aligned with the SMX
                // StartReleases/EndReleases lists they are compared against.
                releasesList.Add(param.AsInteger());
            }
            releases = releasesList;
            return releasesList.Count == 6;
        }

        /// <summary>
        /// Adds rigid links to the SMX model after scanning the revit document
        /// </summary>
        ///<param name="AnalyticalLinks">Analytical links to be added as rigid links</param>
        private void AddRevitRigidLinks(IList<Element> AnalyticalLinks)
        {
            // Every element in the list is cast to AnalyticalLink, so any other element type
            // throws InvalidCastException.
            foreach (AnalyticalLink an in AnalyticalLinks)
            {
                // start and end point of the bar
                XYZ xyzStart = an.Start;
                XYZ xyzEnd = an.End;

                // Link ends are converted into SMX coordinates first, so node matching in
                // EnsureNode happens in SMX space.
                Point3D pointStart = this.RevitAccess.CSTransform.GetPointInCoordSystemSMX(xyzStart);
                Point3D pointEnd = this.RevitAccess.CSTransform.GetPointInCoordSystemSMX(xyzEnd);

                Node startNode = RevitExporter.CurrentModelSMX.Data.EnsureNode(pointStart);
                Node endNode = RevitExporter.CurrentModelSMX.Data.EnsureNode(pointEnd);

                // A link is added only when GetExistingRigidLink finds none for this start/end
                // node pair. Several Revit links between the same nodes therefore produce one SMX
                // link, and only the first gets its Revit id recorded.
                RigidLink existentRigidLink = RevitExporter.CurrentModelSMX.Data.GetExistingRigidLink(startNode.Id, endNode.Id);

                if (existentRigidLink == null)
                {
                    RigidLink rigidLink = new RigidLink()
                    {
                        StartNode = RevitExporter.CurrentModelSMX.Data.EnsureNode(pointStart).Id,
                        EndNode = RevitExporter.CurrentModelSMX.Data.EnsureNode(pointEnd).Id,
                    };

                    // set revit element id parameter
                    RevitExternalSmxParams.SetSmxRevitId(rigidLink, an.Id);
                    // The Revit id is stored on the link before it joins the model's RigidLinks,
                    // so later lookups can map it back to the Revit element.
                    RevitExporter.CurrentModelSMX.Data.RigidLinks.Add(rigidLink);
                }
            }
        }

        #region import elements methods

        #region helper

        /// <summary>
        /// Returns null for any SMX id that the current import has not created or updated.
        /// </summary>
        public FamilyInstance GetMappedImportedElement(int importedSMXid)
        {
            FamilyInstance bar;
            if(this._MappedImportedElements.TryGetValue(importedSMXid, out bar))
            {
                return bar;
            }
            return null;
        }

        #endregion

        #region function implementations   

        /// <summary>
        /// Any family instance counts as a matching existing element, whatever SMX type is being
        /// imported.
        /// </summary>
        protected override bool VerifyExistingElement<Tsmx>(Element rvtElement)
        {
            return rvtElement is FamilyInstance;
        }

        protected override Element CreateNewRevitElement<T>(Autodesk.SMX.Core.Schema.Element importedElement, out bool createInSMXIffailed)
        {
            // Defaults to true, meaning a failed Revit creation may still be kept in SMX; only
            // super bars switch it off below.
            createInSMXIffailed = true;
            // The element is expected to be a Bar, since CreateRevitBar reads its nodes, section
            // and tessellation.
            Bar smxBar = importedElement as Bar;
            // May return null: for curved bars with more than two tessellation points, when no
            // section family symbol is obtained, or when instance creation returns null. The null
            // is still recorded in the map on the next line.
            FamilyInstance famInstance = this.CreateRevitBar(smxBar, this.RevitImporter.ImportedModelSMX, this.RevitImporter.CSTransform);
            this._MappedImportedElements.Add(importedElement.Id, famInstance);

            // A bar whose RobotSuperBar attribute is "1" is flagged so it is not created on the
            // SMX side if the Revit creation fails.
            if (smxBar.GetSmxAttribute("RobotSuperBar") == "1") // don't create super bars in RST2
                createInSMXIffailed = false; 
            return famInstance;
        }

        protected override void UpdateRevitElement<T>(Autodesk.SMX.Core.Schema.Element importedElement, Element revitElement)
        {
            // The mapping is recorded before the update runs, so it stays in place even if
            // UpdateRevitBar throws.
            this._MappedImportedElements.Add(importedElement.Id, revitElement as FamilyInstance);
            this.UpdateRevitBar(revitElement as FamilyInstance, importedElement as Bar, this.RevitImporter.ImportedModelSMX, this.RevitImporter.CSTransform);
        }

        #endregion

        #endregion

        #region stage 2

        /// <summary>
        /// Creates the Revit structural analytical model objects to the Revit model.
        /// </summary>
        public void ImportFromSMX(TransferPlan plan)
        {
            //Creating Members

            var insertUpdateActions = plan.Actions
                .Where(a => a.AffectedTable == ETable.Bars && (a.Kind == TransferAction.ActionKind.Insert || a.Kind == TransferAction.ActionKind.Update))
                .ToList();

            // The progress total is the count of all bars in the imported model, not only the
            // insert and update actions handled here.
            this.MessageStartElementsProcess(typeof(SMX_Object), this.RevitImporter.ImportedModelSMX.Data.Bars.Count);

            // A fresh map per import; the Add calls in the overrides throw if one SMX id is seen
            // twice in the same import.
            this._MappedImportedElements = new Dictionary<int, FamilyInstance>();

            // The refined type of each action is computed once, from the first incoming bar in raw
            // SMX coordinates, and reused to split actions into columns and non-columns and to
            // choose the release parameter set.
            var action2BarStructuralType = insertUpdateActions.ToDictionary(a => a, a =>
                this.GetRefinedStructuralType(plan.IncomingModel.Data,
                    plan.getIncomingEntities<Bar>(a).FirstOrDefault()));

            // creat the bars, columns first
            foreach (TransferAction action in insertUpdateActions.Where(a => action2BarStructuralType[a] == BarStructuralType.Column))
                this.ImportElement<SMX_Object>(plan, action);
            // Regenerating makes the new columns' geometry and analytical models current before
            // gamma and releases are read back and written.
            this.RevitImporter.RevitDocument.Regenerate();

            // set bars' properties and updates according to the smx
            foreach (TransferAction action in insertUpdateActions.Where(a => action2BarStructuralType[a] == BarStructuralType.Column))
            {
                var structType = action2BarStructuralType[action];
                // Gamma and releases are applied in a separate loop after regeneration, because
                // GetRevitBarGammaDeg and the release reads depend on the regenerated analytical
                // model.
                ApplyBarSettingsFromAction(plan, action, structType);
            }

            // Non-column bars are created only after all columns exist and the document has been
            // regenerated.
            foreach (TransferAction action in insertUpdateActions.Where(a => action2BarStructuralType[a] != BarStructuralType.Column))
                this.ImportElement<SMX_Object>(plan, action);
            this.RevitImporter.RevitDocument.Regenerate();

            foreach (TransferAction action in insertUpdateActions.Where(a => action2BarStructuralType[a] != BarStructuralType.Column))
            {
                var structType = action2BarStructuralType[action];
                ApplyBarSettingsFromAction(plan, action, structType);
            }

            // Offset refinement is skipped entirely when the incoming model's ForeignIdName is
            // "ReactId".
            if (plan.IncomingModel.Data.ForeignIdName != "ReactId")
            {
                // Up to three passes, each preceded by a regeneration so the analytical curves
                // reflect the previous offsets. Only pass index 1 uses the corrective mode (offset
                // minus residual); passes 0 and 2 write the target offsets directly. The loop
                // stops as soon as a pass changes nothing.
                for (int i = 0; i < 3; i++)
                {
                    this.RevitImporter.RevitDocument.Regenerate();

                    // improve start/end point of the analytical model, to avoid slanted bars
                    if (!this.BarsAmRefinementLoop(plan, insertUpdateActions, i == 1))
                        break;
                }
            }

            this.MessageEndElementsProcess(typeof(SMX_Object));
        }

        /// <summary>
        /// Returns true if any bar's offsets were written in this pass, which tells ImportFromSMX
        /// whether another pass is worthwhile.
        /// </summary>
        private bool BarsAmRefinementLoop(TransferPlan plan,
            List<TransferAction> insertUpdateActions,
            bool forceChange)
        {
            var didChangeAnything = false;
            foreach (TransferAction action in insertUpdateActions)
            {
                try
                {
                    var importedBars = plan.getIncomingEntities<Bar>(action);
                    // Actions that map several incoming bars into one are skipped here, as are
                    // deleted bars (no incoming entity) and bars with no stored Revit id.
                    if (importedBars.Count() > 1)
                        continue; // merging...

                    var importedBar = importedBars.FirstOrDefault();

                    if (importedBar == null) continue; // deleted

                    int? bElementId = RevitExternalSmxParams.GetSmxRevitId(importedBar);
                    if (!bElementId.HasValue)
                        continue;
                    // The Revit id stored on the SMX bar during creation is what links the action
                    // back to its family instance.
                    FamilyInstance bElement = RevitAccess.RevitDocument.GetElement(RevitExternalSmxParams.Int2ElementId(bElementId)) as FamilyInstance;
                    if (this.EnsureAnalModelLinePlacement(bElement, importedBar, plan.IncomingModel, this.RevitImporter.CSTransform, forceChange))
                        didChangeAnything = true;
                }
                catch (Exception ex)
                {
                    // A failure on one bar goes to HandleImportException with its action, and the
                    // loop continues with the next action.
                    this.RevitImporter.HandleImportException(plan, action, ex);
                }
            }
            return didChangeAnything;
        }

        private void ApplyBarSettingsFromAction(TransferPlan plan, TransferAction action,
            BarStructuralType structuralType)
        {
            // Same filtering as the refinement loop. In addition, super bars are skipped because
            // their release overrides are not applied here.
            try
            {
                var importedBars = plan.getIncomingEntities<Bar>(action);
                if (importedBars.Count() > 1)
                    return; // merging..
                // SingleOrDefault is safe here because the count check above has already ruled out
                // more than one bar.
                var importBar = importedBars.SingleOrDefault();
                if (importBar == null) return; // deleted
                    
                // RobotSuperBar degrees of freedom overrides are not implemented in RST(mocap has 6 inputs instead of 12)
                if (importBar.GetSmxAttribute("RobotSuperBar") == "1")
                    return;
                int? bElementId = RevitExternalSmxParams.GetSmxRevitId(importBar);
                if (!bElementId.HasValue)
                    return;
                FamilyInstance bElement = RevitAccess.RevitDocument.GetElement(RevitExternalSmxParams.Int2ElementId(bElementId)) as FamilyInstance;
                
                // A stored id that no longer resolves to a family instance leaves the bar
                // unchanged.
                if (bElement == null) return;
                // Gamma is set before releases. Releases use the structural type precomputed in
                // ImportFromSMX, which selects column or beam release parameters.
                SetRevitBarGamma(bElement, importBar.Gamma);
                UpdateRevitReleases(bElement, importBar, structuralType);
            }
            catch (Exception ex)
            {
                this.RevitImporter.HandleImportException(plan, action, ex);
            }
        }
        #endregion

        #region update elements to Revit

        // update single bar
        private void UpdateRevitBar(FamilyInstance familyInstance, Bar bar, Model smxInput, RevitCSTransform CSTransform)
        {
            XYZ pointStart, pointEnd;
            GetRstBarEndPoints(bar, smxInput, CSTransform, out pointStart, out pointEnd);

            // Uses the overload that keeps an existing Revit beam or brace from being turned into
            // a column, so re-importing a near-vertical beam does not change its category.
            BarStructuralType refinedStructuralType = this.GetRefinedStructuralType(
                bar.StructuralType, pointStart, pointEnd, familyInstance.StructuralType);

            // set section family symbol
            Section smxSection = smxInput.Data.SectionsById[bar.SectionId];
            // The section symbol is replaced only when the Sections aspect is selected for import
            // and the family lookup returns a symbol.
            if (RevitImporter.AspectSelection.Sections)
            {
                FamilySymbol famSymbol = this.RevitAccess.Families.AddSection(smxSection, refinedStructuralType);
                if (famSymbol != null)
                    familyInstance.Symbol = famSymbol;
            }

            this.UpdateBarMaterial(bar, smxInput, familyInstance);

            //changes in the location geometry
            this.EnsureAnalModelLinePlacement(familyInstance, pointStart, pointEnd);

            //Gamma (rotation) changes
            this.SetRevitBarGamma(familyInstance, bar.Gamma);

            //ends changes
            this.UpdateRevitReleases(familyInstance, bar, refinedStructuralType);
        }

        /// <summary>
        /// Converts the bar's SMX node positions to Revit coordinates, then delegates to the
        /// point-based overload. Returns whether any offset was written.
        /// </summary>
        public bool EnsureAnalModelLinePlacement(FamilyInstance familyInstance, Bar bar, Model smxInput, 
            RevitCSTransform CSTransform, bool forceChange = false)
        {
            XYZ pointStart, pointEnd;
            GetRstBarEndPoints(bar, smxInput, CSTransform, out pointStart, out pointEnd);
            
            return this.EnsureAnalModelLinePlacement(familyInstance, pointStart, pointEnd, forceChange);
        }

        // returns the points winch are rendered currently in the Revit application
        private static void GetRstBarEndPoints(Bar bar, Model smxInput, 
            RevitCSTransform CSTransform, out XYZ pointStart, out XYZ pointEnd)
        {
            // design transformations
            Node startNode = smxInput.Data.NodesById[bar.StartNode];
            Node endNode = smxInput.Data.NodesById[bar.EndNode];

            pointStart = CSTransform.GetPointInCoordSystemRevit(
                SMXModel.Node2Point3D(startNode));
            pointEnd = CSTransform.GetPointInCoordSystemRevit(
                SMXModel.Node2Point3D(endNode));
        }
        /// <summary>
        /// Release values are written only when the current Revit values can be read as six per
        /// end. Each end is rewritten only when its SMX list is non-null and differs element by
        /// element. The write uses structType's parameter set, which may differ from the set that
        /// GetRevitBarReleases actually read.
        /// </summary>
        private void UpdateRevitReleases(FamilyInstance el, Bar bar, BarStructuralType structType)
        {
            AnalyticalModel analMod = el.GetAnalyticalModel();

            var startParameters = GetBarReleasesParamsList(true, structType);
            var endParameters = GetBarReleasesParamsList(false, structType);

            IEnumerable<int> barStartReleases, barEndReleases;
            if (this.GetRevitBarReleases(el, out barStartReleases, out barEndReleases))
            {
                if (bar.StartReleases != null &&
                    !Compare(barStartReleases.ToList(), bar.StartReleases.ToList()))
                {
                    UpdateRevitReleases(analMod, true, structType, bar.StartReleases.ToList());
                }

                if (bar.EndReleases != null &&
                    !Compare(barEndReleases.ToList(), bar.EndReleases.ToList()))
                {
                    UpdateRevitReleases(analMod, false, structType, bar.EndReleases.ToList());
                }
            }
        }

        /// <summary>
        /// Compares element by element only when both lists have exactly six entries; any other
        /// lengths count as equal, so no write follows. Example: current [0,0,0,0,0,0] and incoming
        /// [0,0,0,0,0,1] differ at index 5, so the method returns false.
        /// </summary>
        bool Compare(List<int> releases1, List<int> releases2)
        {
            if (releases1.Count == 6 && releases2.Count == 6)
            {
                for (int i = 0; i < 6; i++)
                {
                    if (releases1[i] != releases2[i])
                        return false;
                }
            }
            return true;            
        }

        /// <summary>
        /// Switches the end's release type first, then writes the six values in FX..MZ order. The
        /// write stops at the first parameter the model lacks. The releases list must have at least
        /// as many entries as parameters found, or the indexing throws.
        /// </summary>
        void UpdateRevitReleases(AnalyticalModel am, bool start, BarStructuralType structType,
            List<int> releases)
        {
            var revParams = GetBarReleasesParamsList(start, structType);

            var paramTypePos = GetBarReleaseTypeParameter(start, structType);
            // A missing release-type parameter is skipped silently, and the values are still
            // written.
            var relTypePar = am.get_Parameter(paramTypePos);
            // 3 is the user defined release type, works for all types
            if (relTypePar != null)
                relTypePar.Set(3);
            List<int> pars = new List<int>();
            for (int i = 0; i < revParams.Count; i++)
            {
                var param = am.get_Parameter(revParams[i]);
                if (param == null)
                    break;
                param.Set(releases[i]);
            }
        }

        // study movement of ends of analytical line
        public bool EnsureAnalModelLinePlacement(FamilyInstance familyInstance, XYZ startPoint, XYZ endPoint, bool firstPlacementFailure = false)
        {
            bool didChangeAnything = false;
            // look for changes in analytical model line end point
            AnalyticalModel analModel = familyInstance.GetAnalyticalModel();
            // find bounded curves (OUTPUT curves)
            var activeCurves = analModel.GetCurves(AnalyticalCurveType.ActiveCurves);  
            // The rigid-link-tail curve serves as the fixed reference; both the requested offsets
            // and the current active ends are expressed relative to its endpoints.
            var nonActiveCurves = analModel.GetCurves(AnalyticalCurveType.RigidLinkTail);
            // bounded curves are equal to Use curves
            if (activeCurves.Count > 0 &&
                nonActiveCurves.Count > 0)
            {
                var activeCurve = activeCurves.First();
                var nonActiveCurve = nonActiveCurves.First();

                var etePoint0 = nonActiveCurve.GetEndPoint(0);
                var etePoint1 = nonActiveCurve.GetEndPoint(1);

                XYZ offset0, offset1;
                XYZ pointFinal0, pointFinal1;

                // determine which offset has to be calculated, 0 and 1
                if (startPoint.DistanceTo(etePoint0) + endPoint.DistanceTo(etePoint1) <=
                    startPoint.DistanceTo(etePoint1) + endPoint.DistanceTo(etePoint0))
                {
                     // offset is the requested position relative to the tail end; pointFinal is
                     // the active curve's current end relative to the same tail end, i.e. the
                     // offset in effect now.
                     offset0 = startPoint - etePoint0;
                     offset1 = endPoint - etePoint1;
                     pointFinal0 = activeCurve.GetEndPoint(0) - etePoint0;
                     pointFinal1 = activeCurve.GetEndPoint(1) - etePoint1;
                }
                else
                {
                     offset0 = endPoint - etePoint0; 
                     offset1 = startPoint - etePoint1;
                     pointFinal0 = activeCurve.GetEndPoint(1) - etePoint1; // check with the straight bar ok
                     pointFinal1 = activeCurve.GetEndPoint(0) - etePoint0;
                }

                // Compared in SMX coordinates with Geometry.PointsEqual, so differences below that
                // tolerance cause no write.
                if (!Geometry.PointsEqual(
                    this.RevitAccess.CSTransform.GetPointInCoordSystemSMX(offset0),
                    this.RevitAccess.CSTransform.GetPointInCoordSystemSMX(pointFinal0)))
                {
                    // Normally the requested offset is written as is. In corrective mode the
                    // current residual is subtracted. Example: requested 0.5 and current 0.3 along
                    // one axis writes 0.2.
                    if (!firstPlacementFailure) { 
                        analModel.SetOffset(AnalyticalElementSelector.StartOrBase, offset0);
                    }
                    else
                    {
                        analModel.SetOffset(AnalyticalElementSelector.StartOrBase, offset0 - pointFinal0);
                    }
                    didChangeAnything = true;
                }

                if (!Geometry.PointsEqual(
                  this.RevitAccess.CSTransform.GetPointInCoordSystemSMX(offset1),
                  this.RevitAccess.CSTransform.GetPointInCoordSystemSMX(pointFinal1)))
                {
                    if (!firstPlacementFailure)
                    {
                        analModel.SetOffset(AnalyticalElementSelector.EndOrTop, offset1);
                    }
                    else
                    {
                        analModel.SetOffset(AnalyticalElementSelector.EndOrTop, offset1 - pointFinal1);
                    }
                    didChangeAnything = true;
                }

            }
            // True when at least one end's offset was set.
            return didChangeAnything;
        }

        // sets gamma 
        public void SetRevitBarGamma(FamilyInstance bar, double gammaDeg)
        {
            // get current gammaDeg
            double currGammaDeg = this.GetRevitBarGammaDeg(bar);
            // calculate Parameter.Set value  (the param is reversed directed and referred to the alternative base system)
            double gammaRadDiff = Geometry.Deg2Rad(gammaDeg - currGammaDeg);
            // if the difference is percetible
            if (!Geometry.AngleEqual(Geometry.Rad2Deg(gammaRadDiff), 0))
            {
                // get the axis of rotation
                Line axisOfRot = null;
                // The rotation axis runs along a location curve. If the curve's ends coincide in
                // SMX coordinates, it is a vertical unit axis through the first end. Point-located
                // instances also get a vertical axis. Any other location leaves the axis null.
                if (bar.Location is LocationCurve)
                {
                    LocationCurve locCrv = bar.Location as LocationCurve;
                    XYZ point1 = locCrv.Curve.GetEndPoint(0);
                    XYZ point2 = locCrv.Curve.GetEndPoint(1);
                    // if vertical line
                    if (Geometry.PointsEqual(
                            this.RevitAccess.CSTransform.GetPointInCoordSystemSMX(point1),
                            this.RevitAccess.CSTransform.GetPointInCoordSystemSMX(point2)))
                    {
                        axisOfRot = Line.CreateBound(
                                    point1, 
                                    point1 + new XYZ(0, 0, 1));
                    }
                    else
                    {
                        axisOfRot = Line.CreateBound(point1, point2);
                    }
                }
                else if (bar.Location is LocationPoint)
                {
                    LocationPoint locPoint = (LocationPoint)bar.Location;
                    axisOfRot =  Line.CreateBound(
                                locPoint.Point,
                                locPoint.Point + new XYZ(0, 0, 1));
                }


                // get parameter, if it doesnt exits then use the Location.Rotate command
                var cRotPar = bar.get_Parameter(BuiltInParameter.STRUCTURAL_BEND_DIR_ANGLE);
                // When the bend-direction parameter exists it carries the rotation, with the
                // difference subtracted. Example: target 30° and current 10° give a 20° difference
                // (about 0.349 rad), so a value v becomes v − 0.349. A read-only parameter is left
                // as is, without falling back to Rotate.
                if (cRotPar != null)
                {
                    var cRot = cRotPar.AsDouble();
                    if (cRotPar.IsReadOnly == false)
                        cRotPar.Set(cRot - gammaRadDiff);
                }
                else
                {
                    // Location.Rotate is used only when the parameter is absent and an axis could
                    // be built.
                    if (axisOfRot != null)
                        bar.Location.Rotate(axisOfRot, gammaRadDiff);
                }
            }
        }
        #endregion

        #region create elements in Revit  (Create)
        /// <summary>
        /// Creates a Revit bar element with REX tools (more accurate)
        /// </summary>
        /// <param name="bar"></param>
        /// <param name="smxInput"></param>
        /// <param name="CSTransform">Transformer for the coordinate/measurement units system</param>
        /// <returns></returns>
        private FamilyInstance CreateRevitBar(Bar bar, Model smxInput, RevitCSTransform CSTransform)
        {
            // Bars whose tessellation has more than two points are curved and are not created; the
            // caller receives null.
            if (bar.Tessellation != null && bar.Tessellation.Count > 2)
                return null;
            Node startNode = smxInput.Data.NodesById[bar.StartNode];
            Node endNode = smxInput.Data.NodesById[bar.EndNode];

            XYZ pointStart = CSTransform.GetPointInCoordSystemRevit(
                SMXModel.Node2Point3D(startNode));
            XYZ pointEnd = CSTransform.GetPointInCoordSystemRevit(
                SMXModel.Node2Point3D(endNode));

            // No existing Revit type is available here, so the plain refinement applies: FixedBar
            // becomes Column or Beam by slope.
            BarStructuralType refinedStructuralType = this.GetRefinedStructuralType(
                bar.StructuralType, pointStart, pointEnd);

            ///////////////// SECTION ///////////////////////
            Section smxSection = smxInput.Data.SectionsById[bar.SectionId];
            FamilySymbol famSymbol = this.RevitAccess.Families.AddSection(smxSection, refinedStructuralType);

            // Without a family symbol for the section no instance is created, and null goes back
            // to CreateNewRevitElement.
            if (famSymbol == null) return null; // fails silently

            FamilyInstance famInstance;
            famInstance = this.CreateRevitBar(pointStart, pointEnd, refinedStructuralType, famSymbol);
            if (famInstance == null)
                return null;

            // Material is set before the id is stored; a material failure throws before the SMX
            // bar is linked to the new instance.
            UpdateBarMaterial(bar, smxInput, famInstance);
            RevitExternalSmxParams.SetSmxRevitId(bar, famInstance.Id);
            return famInstance;
        }

        /// <summary>
        /// A MaterialId absent from MaterialsById, or a material that AddMaterial cannot return,
        /// leaves the instance's material unchanged.
        /// </summary>
        private void UpdateBarMaterial(Bar bar, Model smxInput, FamilyInstance famInstance)
        {
            if (smxInput.Data.MaterialsById.ContainsKey(bar.MaterialId))
            {
                var smxMat = smxInput.Data.MaterialsById[bar.MaterialId];
                var revitMat = this.RevitAccess.Families.AddMaterial(smxMat);
                if (revitMat != null)
                    this.RevitAccess.Families.SetMaterialParameter(revitMat, famInstance);
            }
        }
        /// <summary>
        /// Computes the best structural type for a line defined by the two points. 
        /// This is based on the slanted factor of the line.
        /// If the line is nearly vertical, it's a column, otherwise it's a beam
        /// </summary>
        /// <param name="startStructType"></param>
        /// <param name="pointStart"></param>
        /// <param name="pointEnd"></param>
        /// <returns></returns>
        public BarStructuralType GetRefinedStructuralType(BarStructuralType startStructType,
            XYZ pointStart, XYZ pointEnd)
        {

            // refine the fixed bar into a beam or a column
            if (startStructType == BarStructuralType.FixedBar)
            {
                // slanted factor index (0-1)
                double slantedFactor = RevitBars.GetSlantedFactor(pointStart, pointEnd);

                // Examples: start (0,0,0), end (1,0,10) gives 1/10.05 ≈ 0.0995, below 0.2, so
                // Column. End (10,0,1) gives about 0.995, so Beam. A zero-length bar gives 0/0 =
                // NaN; the comparison is false, so it becomes Beam.
                if (slantedFactor < 0.2)
                {
                    return BarStructuralType.Column;
                }
                else
                {
                    return BarStructuralType.Beam;
                }
            }

            // Any type other than FixedBar is returned unchanged, whatever the geometry.
            return startStructType;
        }

        /// <summary>
        /// In addition to the override without the structural type of the revit object as an argument,
        /// take care of whether the bar was originally a "Beam" or a "Brace" - we should try hold this type 
        /// even if it is in fact nearly vertical!
        /// </summary>
        /// <param name="incomingSmxStructuralType"></param>
        /// <param name="pointStart"></param>
        /// <param name="pointEnd"></param>
        /// <param name="originalRstStructuralType"></param>
        /// <returns></returns>
        private BarStructuralType GetRefinedStructuralType
            (BarStructuralType incomingSmxStructuralType,
            XYZ pointStart, XYZ pointEnd, StructuralType originalRstStructuralType)
        {
            // The existing instance's type matters only when the incoming type is FixedBar and the
            // slope made it a Column. A Beam or Brace instance then keeps its type; any other
            // instance type stays Column.
            var refinedStructuralType = this.GetRefinedStructuralType(incomingSmxStructuralType,
                pointStart, pointEnd);

            // don't turn an original beam or brace into a column!
            if (incomingSmxStructuralType == BarStructuralType.FixedBar 
                && refinedStructuralType == BarStructuralType.Column)
            {
                if (originalRstStructuralType == StructuralType.Beam)
                    refinedStructuralType = BarStructuralType.Beam;
                if (originalRstStructuralType == StructuralType.Brace)
                    refinedStructuralType = BarStructuralType.Brace;
            }

            return refinedStructuralType;
        }

        /// <summary>
        /// Builds XYZ points straight from raw SMX node coordinates, without CSTransform. The slope
        /// classification therefore runs in SMX space; NodesById throws for unknown node ids.
        /// </summary>
        public BarStructuralType GetRefinedStructuralType(SMXModel smxInput, Bar smxBar)
        {
            Point3D pointStart = SMXModel.Node2Point3D(smxInput.NodesById[smxBar.StartNode]);
            Point3D pointEnd = SMXModel.Node2Point3D(smxInput.NodesById[smxBar.EndNode]);
            return this.GetRefinedStructuralType(smxBar.StructuralType,
                new XYZ(pointStart.X, pointStart.Y, pointStart.Z), new XYZ(pointEnd.X, pointEnd.Y, pointEnd.Z));
        }

        /// <summary>
        /// 20 degrees in radians (about 0.349). Above this inclination, a bar that is neither
        /// Column nor Brace is created as a Revit brace.
        /// </summary>
        private const double MAX_AUTO_BEAM_ANGLE_RAD = 20 * Math.PI/180.0;
        /// <summary>
        /// Create Revit Bar
        /// </summary>
        /// <param name="pointStart"></param>
        /// <param name="pointEnd"></param>
        /// <param name="elemType"></param>
        /// <param name="familySymbol"></param>
        /// <returns></returns>
        public FamilyInstance CreateRevitBar(Autodesk.Revit.DB.XYZ pointStart, Autodesk.Revit.DB.XYZ pointEnd,
            BarStructuralType elemType, FamilySymbol familySymbol)
        {
            // Base levels come from the level nearest each end point.
            Level level = this.RevitAccess.Levels.NearestLevel(pointStart);
            Level endLevel = this.RevitAccess.Levels.NearestLevel(pointEnd);

            // When columns are near-to-vertical, they must be modeled as Revit columns, otherways they cannot work properly
            // For vertical columns, create a FamilyInstance instead, to be later on rotated up to the final gamma value 08/07/13

            FamilyInstance description;
            // Only near-vertical columns (slanted factor below 0.001) take the point-placed path;
            // slanted columns fall through to the curve-based path below as slanted column
            // instances.
            if (RevitBars.GetSlantedFactor(pointStart, pointEnd) < 0.001 && elemType ==  BarStructuralType.Column)
            {
                // Placed at the start's plan position and the start level's elevation; the base
                // and top parameters set below then define the real vertical extent.
                XYZ offsetPointStart = new XYZ(pointStart.X, pointStart.Y, level.Elevation);

                var sym = familySymbol;
                sym.Activate();

                description = this.RevitAccess.CreationDoc.NewFamilyInstance(offsetPointStart, sym, level, StructuralType.Column);

                XYZ referencePointEnd, referencePointStart;
                Level referencePointEndLevel, referencePointStartLevel;
                // The lower point becomes the base and the higher the top, each with the level
                // nearest to it. Example: start z 3.5 nearest level 3.0, end z 0.5 nearest level
                // 0.0: base is the end with level 0.0 and offset 0.5; top is the start with level
                // 3.0 and offset 0.5.
                if (pointStart.Z < pointEnd.Z)
                {
                    referencePointStart = pointStart;
                    referencePointStartLevel = level;

                    referencePointEnd = pointEnd;
                    referencePointEndLevel = endLevel;
                }
                else
                {
                    referencePointStart = pointEnd;
                    referencePointStartLevel = endLevel;

                    referencePointEnd = pointStart;
                    referencePointEndLevel = level;
                }


                double dOffset = referencePointEnd.Z - referencePointEndLevel.Elevation;
                double dBottOffset = referencePointStart.Z - referencePointStartLevel.Elevation;

                REXGeometryRvt.SetParameter(
                    description, BuiltInParameter.FAMILY_BASE_LEVEL_PARAM, referencePointStartLevel.Id);
                REXGeometryRvt.SetParameter(description, BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM, dBottOffset);
                REXGeometryRvt.SetParameter(
                    description, BuiltInParameter.FAMILY_TOP_LEVEL_PARAM, referencePointEndLevel.Id);
                REXGeometryRvt.SetParameter(
                    description, BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM, dOffset);
            }
            else
            {
                    // Beam by default. Column and Brace types carry over as they are; any other
                    // bar steeper than MAX_AUTO_BEAM_ANGLE_RAD becomes a Brace. Example: (0,0,0)
                    // to (10,0,5) has length 11.18 and |asin(−5/11.18)| ≈ 26.6°, so it becomes a
                    // Brace.
                    StructuralType structuralType1 = StructuralType.Beam;

                    /////////////////////////////////////////////////////////
                    if (elemType == BarStructuralType.Column)
                    {
                        structuralType1 = StructuralType.Column;
                    }
                    else if (elemType == BarStructuralType.Brace)
                    {
                        structuralType1 = StructuralType.Brace;
                    }
                    else if(pointStart.DistanceTo(pointEnd) > 0
                        && Math.Abs(Math.Asin((pointStart.Z - pointEnd.Z) / pointStart.DistanceTo(pointEnd))) > RevitBars.MAX_AUTO_BEAM_ANGLE_RAD)
                    {   //actually should be a brace
                        structuralType1 = StructuralType.Brace;
                    }

                    // the line runs with increasing height, beams keep their direction
                    XYZ xHTOPOINTSTART = null;
                    XYZ xHTOPOINTEND = null;

                    // Columns and braces are drawn from the lower point to the higher. Beams keep
                    // the SMX start-to-end direction, since the test uses the final type,
                    // auto-braces included.
                    if (pointStart.Z < pointEnd.Z || structuralType1 == StructuralType.Beam)
                    {
                        xHTOPOINTSTART = pointStart;
                        xHTOPOINTEND = pointEnd;
                    }
                    else
                    {
                        // height decreasing, reversed
                        xHTOPOINTSTART = pointEnd;
                        xHTOPOINTEND = pointStart;
                    }

                    Line curve = Autodesk.Revit.DB.Line.CreateBound(xHTOPOINTSTART, xHTOPOINTEND);
                    // The symbol is activated before instance creation, as in the vertical path.
                    familySymbol.Activate();

                    description = this.RevitAccess.CreationDoc.NewFamilyInstance(curve, familySymbol, level, structuralType1);
            }
            return description;
        }

        // Obtains the slanted factor for the points defined. ( by dividing the distance between the start 
        // and ending points in the XYZ horizontal projection (X-Y) by the distance between the points in 
        // the original XYZ coordinate system. When the line is vertical the value is 0 when the line is 
        // horizontal the value is 1. 
        static double GetSlantedFactor(Autodesk.Revit.DB.XYZ pointStart, Autodesk.Revit.DB.XYZ pointEnd)
        {
            return new XYZ(pointStart.X, pointStart.Y, 0).DistanceTo(
                        new XYZ(pointEnd.X, pointEnd.Y, 0)) 
                        / pointStart.DistanceTo(pointEnd);
        }
        /// <summary>
        /// Measures the bar's rotation about its analytical axis in degrees, normalized to ±180.
        /// Returns 0 when there is no analytical model, when the model is not a single curve, or
        /// when the curve length is below 1e-6.
        /// </summary>
        public double GetRevitBarGammaDeg(FamilyInstance bar)
        {
            // get the transform evelope of the bar
            Autodesk.Revit.DB.Transform transform = new Autodesk.Revit.DB.Transform(bar.GetTransform());
            Autodesk.Revit.DB.Transform Inverse = transform.Inverse;

            AnalyticalModel analModel = bar.GetAnalyticalModel();

            if (analModel == null)
                return 0;

            if (!analModel.IsSingleCurve())
                return 0;

            Boolean flag = false;

            Curve crv = analModel.GetCurve();

            XYZ p0 = crv.GetEndPoint(0);

            XYZ Dir = crv.GetEndPoint(1) - p0;
            if (Dir.GetLength() >= .000001)
            {
                Dir = Dir.Normalize();
            }
            else
            {
                return 0;
            }

            // CASE 1: vertical Bar
            flag = Geometry.IsVerticalBar(this.RevitAccess.CSTransform.GetVectorInMeters(Dir));

            XYZ upVector, dirVecA = Dir;
			
            // DETERMINE THE ORIENTATION OF THE ELEMENT
            // IF THE ELEMENT IS A COLUMN, THEN THE ORIENTATION IS BASED IN THE Y AXIS, 
            // if it's a beam or a brace, its the Z axis, 
            // otherwise just normalize the Y axis
            switch (bar.StructuralType)
            {
                case StructuralType.Column:
                    upVector = transform.BasisY;
                    break;
                case StructuralType.Beam:
                    upVector = transform.BasisZ;
                    break;
                case StructuralType.Brace:
                    upVector = transform.BasisZ;
                    break;
                default:
                    upVector = transform.BasisY.Normalize();
                    break;
            }

            Autodesk.Revit.DB.Transform newTransfrm = new Autodesk.Revit.DB.Transform(transform);
            // Removes the part of the up vector along the bar axis, so the angle is measured in
            // the plane perpendicular to the bar.
            upVector = upVector - Dir.DotProduct(upVector) * Dir;
            upVector = upVector.Normalize();
            newTransfrm.BasisX = dirVecA;
            newTransfrm.BasisZ = upVector;
            newTransfrm.BasisY = (newTransfrm.BasisZ.CrossProduct(newTransfrm.BasisX));

            // result
            double gammaDeg = 0;


            if (flag)
            {
                // Vertical case: the plan angle of the up vector plus 180°. Example: up (0,1,0)
                // gives 90 + 180 = 270, which normalizes to −90.
                gammaDeg = 180.0 + Geometry.Rad2Deg(
                    Math.Atan2(upVector.Y, upVector.X) );
            }
            else
            {
                // dihedral angle rotation from base plane perpendicular to Z to the final plane
                // (produced by the direction of the analytical model and it's basis Up)
                XYZ bVec0 = XYZ.BasisZ -
                    (dirVecA.DotProduct(XYZ.BasisZ)) * dirVecA;

                gammaDeg = Geometry.Rad2Deg(
                    Geometry.DirectedAngle(
                    RevitAccess.CSTransform.GetVectorInMeters(upVector),
                    RevitAccess.CSTransform.GetVectorInMeters(bVec0),
                    RevitAccess.CSTransform.GetVectorInMeters(dirVecA))
                    );
            }

            
            // An angle stored in the section parameters, if any, is added on top of the geometric
            // rotation.
            var paramSection = this.RevitAccess.Families.GetParamSection(bar);
            if (paramSection != null)
            {
                gammaDeg += Geometry.Rad2Deg(paramSection.Parameters.Angle);
            }


            // this should avoid differences bethween source and target
            gammaDeg = Geometry.NormalizeDegAngleToMinusPlus180(gammaDeg);
            return gammaDeg;
        }
        #endregion
        /// <summary>
        /// Gets the parameter corresponding to the Release Type in Revit, for beams or columns and the start of node
        /// of the analytical bar (start or end)
        /// </summary>
        /// <param name="start">False: return the parameter of the end node</param>
        /// <param name="structType">Column returns the parameter of the column
        /// the other types return the parameter of the beam</param>
        /// <returns></returns>
        public BuiltInParameter GetBarReleaseTypeParameter(bool start, BarStructuralType structType)
        {
            if (start)
            {
                switch (structType)
                {
                    case BarStructuralType.Column:
                        return BuiltInParameter.STRUCTURAL_COLUMN_BASE_RELEASE_TYPE;
                    default:
                        return BuiltInParameter.STRUCTURAL_BEAM_END0_RELEASE_TYPE;
                }
            }

            switch (structType)
            {
                case BarStructuralType.Column:
                    return BuiltInParameter.STRUCTURAL_COLUMN_TOP_RELEASE_TYPE;
                default:
                    return BuiltInParameter.STRUCTURAL_BEAM_END1_RELEASE_TYPE;
            }

        }

        /// <summary>
        /// Returns the specific Revit Dof Code parameter corresponding to the element type and option in start or end
        /// </summary>
        /// <param name="start">Start or end node</param>
        /// <param name="structType">Structural Element type. Column has the column parameters;
        /// the other types have the beam parameters</param>
        /// <returns></returns>
        public List<BuiltInParameter> GetBarReleasesParamsList(bool start, BarStructuralType structType)
        {
            if (start)
            {
                switch (structType)
                {
                    case BarStructuralType.Column:
                        return new List<BuiltInParameter>()
                        {
                            BuiltInParameter.STRUCTURAL_COLUMN_BASE_RELEASE_FX,
                            BuiltInParameter.STRUCTURAL_COLUMN_BASE_RELEASE_FY,
                            BuiltInParameter.STRUCTURAL_COLUMN_BASE_RELEASE_FZ,
                            BuiltInParameter.STRUCTURAL_COLUMN_BASE_RELEASE_MX,
                            BuiltInParameter.STRUCTURAL_COLUMN_BASE_RELEASE_MY,
                            BuiltInParameter.STRUCTURAL_COLUMN_BASE_RELEASE_MZ,
                        };
                    default:
                        return new List<BuiltInParameter>()
                        {
                            BuiltInParameter.STRUCTURAL_BEAM_END0_RELEASE_FX,
                            BuiltInParameter.STRUCTURAL_BEAM_END0_RELEASE_FY,
                            BuiltInParameter.STRUCTURAL_BEAM_END0_RELEASE_FZ,
                            BuiltInParameter.STRUCTURAL_BEAM_END0_RELEASE_MX,
                            BuiltInParameter.STRUCTURAL_BEAM_END0_RELEASE_MY,
                            BuiltInParameter.STRUCTURAL_BEAM_END0_RELEASE_MZ,
                        };
                }
            }

            switch (structType)
            {
                case BarStructuralType.Column:
                    return new List<BuiltInParameter>()
                    {
                        BuiltInParameter.STRUCTURAL_COLUMN_TOP_RELEASE_FX,
                        BuiltInParameter.STRUCTURAL_COLUMN_TOP_RELEASE_FY,
                        BuiltInParameter.STRUCTURAL_COLUMN_TOP_RELEASE_FZ,
                        BuiltInParameter.STRUCTURAL_COLUMN_TOP_RELEASE_MX,
                        BuiltInParameter.STRUCTURAL_COLUMN_TOP_RELEASE_MY,
                        BuiltInParameter.STRUCTURAL_COLUMN_TOP_RELEASE_MZ,
                    };
                default:
                    return new List<BuiltInParameter>()
                    {
                        BuiltInParameter.STRUCTURAL_BEAM_END1_RELEASE_FX,
                        BuiltInParameter.STRUCTURAL_BEAM_END1_RELEASE_FY,
                        BuiltInParameter.STRUCTURAL_BEAM_END1_RELEASE_FZ,
                        BuiltInParameter.STRUCTURAL_BEAM_END1_RELEASE_MX,
                        BuiltInParameter.STRUCTURAL_BEAM_END1_RELEASE_MY,
                        BuiltInParameter.STRUCTURAL_BEAM_END1_RELEASE_MZ,
                    };
            }
        }
        #region remodelized methods

        #region auto - merging and intersection methods
        public FamilyInstance CreateRevitBar(Autodesk.Revit.DB.XYZ pointStart, Autodesk.Revit.DB.XYZ pointEnd)
        {
            return null;
        }

        /// <summary>
        /// Creates an arc beam through three points with the first beam family symbol on the level
        /// nearest the start point; First throws if no beam symbols are loaded.
        /// </summary>
        public FamilyInstance CreateRevitBarArc(Autodesk.Revit.DB.XYZ pointStart, Autodesk.Revit.DB.XYZ pointEnd, Autodesk.Revit.DB.XYZ pointOnArc)
        {
            Level levelStart = this.RevitAccess.Levels.NearestLevel(pointStart);
            Level levelEnd = this.RevitAccess.Levels.NearestLevel(pointEnd);

            Arc ArcObj = Arc.Create(pointStart, pointEnd, pointOnArc);
            this.RevitAccess.Families.FamilySymbolsForBeams.First().Activate();
            FamilyInstance famI = this.RevitAccess.CreationDoc.NewFamilyInstance(
                ArcObj, this.RevitAccess.Families.FamilySymbolsForBeams.First(), levelStart, StructuralType.Beam);

            return famI;
        }

        /// <summary>
        /// Converts a Revit point to SMX coordinates and returns the id of the node that EnsureNode
        /// gives for it in the current model.
        /// </summary>
        private int GetNodeId(XYZ p)
        {
            return RevitExporter.CurrentModelSMX.Data.EnsureNode(RevitExporter.CSTransform.GetPointInCoordSystemSMX(p)).Id;
        }

        /// <summary>
        /// Tests whether the element's integer id is a key of the exporter's Elements2Export map.
        /// </summary>
        bool IsMappedToSMX(Element al)
        {
            return RevitExporter.Elements2Export.Keys.Contains(al.Id.IntegerValue);
        }


        #endregion
        #endregion

    }
}
