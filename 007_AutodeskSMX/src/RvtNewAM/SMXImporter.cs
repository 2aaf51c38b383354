/*
 * Applies an incoming SMX Model to the Revit document. ImportFromSMX first exports the current
 * document to get a baseline, then builds a TransferPlan of differences against the incoming
 * model, keyed by the Revit id attribute. It confirms the risky cases with the observer, deletes
 * removed elements, imports each category in a fixed order and updates materials. Finally it
 * writes the merged model back to project storage, where the next exporter or importer will read
 * it. Failures in single delete actions are reported through HandleImportException, which caps the
 * number of messages.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.SMX.Core;
using Autodesk.SMX.RvtNewAM.Geometry;
using DB = Autodesk.Revit.DB;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.SMX.RvtNewAM
{
    public class SMXImporter : RevitAccess
    {
        internal Model ImportedModelSMX { get; private set; }

        public Model EmbededModelSMX { get; set; }



        internal SessionData ImportedSessionData { get; private set; } = null;

        public SMXImporter( Model smxInput, Document document, IObserver observer)
                : base( document, observer)
        {
            InitImportedData(smxInput) ;
        }


        private void InitImportedData(Model smxInput)
        {
            ImportedModelSMX = smxInput;
            // readSelection: true makes the session data also take the selection stored in the
            // incoming model.
            ImportedSessionData = new SessionData( smxInput.Data, readSelection: true );
            var embededModelStr = ProjectInfo.GetRevitExtensibleStorageParameter();
            if (embededModelStr == null)
            {
                EmbededModelSMX = new Model( );
            } 
            else 
            {
                EmbededModelSMX = Model.ImportFromXmlString(embededModelStr);
            }
        }

        internal void UpdateLabels()
        {
            // Each material is updated on its own, and its exceptions are swallowed, so one
            // failing material does not stop the rest.
            foreach (KeyValuePair<long, Core.Schema.Material> pair in this.ImportedModelSMX.Data.MaterialsById)
            {
                try
                {
                    Core.Schema.Material material = pair.Value;

                    this.Families.SafeUpdateMaterial(material);
                }
                catch (Exception) { }
            }
        }
        /// <summary>
        /// Gates the level, support and load imports; panels, bars, links and hubs are always
        /// imported.
        /// </summary>
        internal UpdateAspectSelection AspectSelection { get; set; }
        
        internal TransferPlan CurrentPlan { get; private set; }

        public ETransferResult ImportFromSMX(List<ElementId> updateOnRestriction = null, UpdateAspectSelection aspectSelection = null)
        {
            ETransferResult result = ETransferResult.NothingDone;
            if (aspectSelection != null)
                this.AspectSelection = aspectSelection;
            else
                this.AspectSelection = new UpdateAspectSelection();

            try
            {

                var matTypes = REXGeometryRvt.FindFamilyTypes(RevitDocument, BuiltInCategory.OST_AreaReferenceLabels);
                // If no area reference label types exist, the user is asked whether to go on;
                // declining returns Cancel before the document is touched.
                if (matTypes == null || matTypes.Count == 0)
                {
                    if (!Observer.Confirm(ObserverConfirmationDesc.NoGenericWallFamilies))
                    {
                        return ETransferResult.Cancel;
                    }                    
                }

                Model existingModel = null;
                // The baseline is a whole-model export made by a fresh exporter, which is disposed
                // once the baseline is taken.
                using (SMXExporter exporter = new SMXExporter(RevitDocument, Observer))
                {
                    existingModel = exporter.ExportToSmx();
                }
                var planner = new TransferPlanner(existingModel, ImportedModelSMX, null, RevitExternalSmxParams.AttrNameRevitId, Observer);
                TransferPlan plan = planner.CreatePlan();
                CurrentPlan = plan;

                // The DeleteWholeModel question is always asked first. Answering yes imports
                // normally. Answering no makes this true only if the plan changes almost the whole
                // model; the user is then asked whether to turn updates into inserts, and refusing
                // gives Cancel.
                bool convertUpdatesToInserts = !Observer.Confirm(ObserverConfirmationDesc.DeleteWholeModel) && plan.IsAlmostWholeModelChanging();
                if (!convertUpdatesToInserts || Observer.Confirm(ObserverConfirmationDesc.DoUpdatesToInserts))
                {
                    if (convertUpdatesToInserts)
                        plan.ChangeUpdatesToInserts();

                    if (updateOnRestriction != null)
                    {
                        // Ids are converted to decimal strings to match the plan's base native
                        // ids.
                        plan.RestrictChangesToBaseNativeIds(updateOnRestriction.Select(id => id.Value.ToString()).ToList());
                    }
                    // Level deletes become updates before RemoveElements runs, so levels are not
                    // removed with the other deleted elements.
                    plan.ChangeLevelDeletesToUpdates();
                    RemoveElements(plan);

                    // Deletions run before any import, and the coordinate transform is prepared
                    // before the first category import.
                    CSTransform.InitializeForImport();
                    if (this.AspectSelection.Levels)
                    {
                        // Global level data is imported before the individual levels.
                        Levels.ImportFromSMXGlobal(plan);
                        Levels.ImportFromSMX(plan);
                    }

                    Panels.ImportFromSMX(plan);

                    Bars.ImportFromSMX(plan);

                    Links.ImportFromSMX(plan);

                    if (this.AspectSelection.Supports)
                        Supports.ImportFromSMX(plan);
                    if (this.AspectSelection.Loads)
                        Loads.ImportFromSMX(plan);

                    // Materials are updated after all element imports; hubs follow, after bars,
                    // panels and links.
                    UpdateLabels();


                    Hubs.SemiImportFromSMX(plan);

                    // The coordinate vector is saved into the stored model, merged into the
                    // imported model and then written as XML to project storage.
                    CSTransform.SaveVector2Model(EmbededModelSMX);
                    ImportedModelSMX.MergeForeignAttribsAndElemsFrom(EmbededModelSMX, plan, null, false);
                    ProjectInfo.SetRevitExtensibleStorageParameter(ImportedModelSMX.ExportToXmlString());


                    result = ETransferResult.RevitDbModified;
                }
                else
                {
                    result = ETransferResult.Cancel;
                }
            }
            catch (ExceptionProcessAbort)
            {
                result = ETransferResult.Cancel;
            }
            finally
            {
            }

            return result;
        }

        /// <summary>
        /// Only Delete actions are processed. A native id that does not parse as a long is skipped
        /// without any message. Session and model cleanup runs even when the Revit element is
        /// already gone. An exception is reported per action and the loop goes on to the next one.
        /// </summary>
        private void RemoveElements(TransferPlan plan)
        {
            var deletes = plan.Actions.Where(a => a.Kind == TransferAction.ActionKind.Delete).ToList();
            foreach (var action in deletes)
            {
                try
                {
                    long iNativeId;
                    if (long.TryParse(plan.getBaseEntityNativeId(action), out iNativeId))
                    {
                        ElementId idNativeId = new ElementId(iNativeId);
                        var elem = RevitDocument.GetElement(idNativeId);
                        if (elem != null)
                            RevitDocument.Delete(idNativeId);

                        RemoveElement(iNativeId, ImportedModelSMX.Data, ImportedSessionData);
                    }
                }
                catch (Exception e)
                {
                    HandleImportException(plan, action, e);
                }
            }
        }
        /// <summary>
        /// Tries each category in turn: bars, panels, levels, point, line and area supports, then
        /// point, line and area loads. It stops at the first category whose session removal returns
        /// ids and removes those ids from the model; if no category matches, nothing changes. All
        /// three load kinds share RemoveLoads.
        /// </summary>
        private static void RemoveElement(long revitId, Core.Schema.SMXModel model, SessionData sessionData)
        {
            var xmlIds = sessionData.RemoveBar(revitId);
            if (xmlIds.Count != 0)
            {
                model.RemoveBars(xmlIds);
                return;
            }

            xmlIds = sessionData.RemovePanel(revitId);
            if (xmlIds.Count != 0)
            {
                model.RemovePanels(xmlIds);
                return;
            }

            xmlIds = sessionData.RemoveLevel(revitId);
            if (xmlIds.Count != 0)
            {
                model.RemoveLevels(xmlIds);
                return;
            }

            xmlIds = sessionData.RemovePointSupport(revitId);
            if (xmlIds.Count != 0)
            {
                model.RemovePointSupports(xmlIds);
                return;
            }
            xmlIds = sessionData.RemoveLineSupport(revitId);
            if (xmlIds.Count != 0)
            {
                model.RemoveLineSupports(xmlIds);
                return;
            }
            xmlIds = sessionData.RemoveAreaSupport(revitId);
            if (xmlIds.Count != 0)
            {
                model.RemoveAreaSupports(xmlIds);
                return;
            }

            xmlIds = sessionData.RemovePointLoad(revitId);
            if (xmlIds.Count != 0)
            {
                model.RemoveLoads(xmlIds);
                return;
            }            
            xmlIds = sessionData.RemoveLineLoad(revitId);
            if (xmlIds.Count != 0)
            {
                model.RemoveLoads(xmlIds);
                return;
            }
            xmlIds = sessionData.RemoveAreaLoad(revitId);
            if (xmlIds.Count != 0)
            {
                model.RemoveLoads(xmlIds);
                return;
            }
        }

        /// <summary>
        /// Messages are de-duplicated through the HashSet, so equal messages are reported once.
        /// </summary>
        private HashSet<Message> transferExceptionsMessages = new HashSet<Message>();
        private const int MaxImportExceptionsCount = 50;
        private bool transferExceptionsOverflow = false;
        /// <summary>
        /// Up to 50 distinct messages are sent. The next call after that sets the overflow flag and
        /// sends one overflow notice, and every later call returns at once; repeats seen before the
        /// cap are ignored.
        /// </summary>
        internal void HandleImportException(TransferPlan plan, TransferAction action, Exception ex)
        {
            if (transferExceptionsOverflow)
                return;
            if (transferExceptionsMessages.Count < MaxImportExceptionsCount)
            {
                var m = new TransferActionMessage(plan, action, ex);
                if (!transferExceptionsMessages.Contains(m))
                {
                    Observer.Message(m);
                    transferExceptionsMessages.Add(m);
                }
            }
            else
            {
                transferExceptionsOverflow = true;
                Observer.Message(new TransferMessageOverflow());
            }
        }
    }
}
