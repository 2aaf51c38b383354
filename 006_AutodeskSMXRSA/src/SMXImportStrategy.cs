/*
 * Imports an SMX model into a Robot structure. ImportFromSMX does a full import when the structure
 * is empty. Otherwise it exports the current structure as a backup, builds a TransferPlan from
 * that backup to the input, asks the observer to confirm, and applies the plan step by step. Both
 * paths rely on the shared node, bar and panel id maps, which initUserId or initEmptyUserId must
 * fill before any nodes or bars are written. On success the session data and the resulting model
 * are saved as Robot parameters, where GetEmbededSmxFromParams finds them on the next run.
 * HandleImportException forwards per-action failures to the observer, deduplicated and capped.
 */
using Autodesk.SMX.RSA.ElementUtils;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;
using System;
using System.Collections.Generic;
using RobotOM;
using System.IO;
using System.Windows.Media.Media3D;
using System.Linq;

namespace Autodesk.SMX.RSA
{
    internal class SMXImportStrategy : SMXStrategy
    {
        #region Public members

        /// <summary>Session data.</summary>
        public SessionData SessionData { get; private set; }

        /// <summary>
        /// Imported model [Input].
        /// </summary>
        public Core.Model SmxInput { get; private set; }

        /// <summary>
        /// Completely cleanup the Model by clearing all RSA label
        /// </summary>
        public bool ClearAllRsaLabels { get; set; }

        /// <summary>
        /// What should be updated - restricting by aspect
        /// </summary>
        public UpdateAspectSelection AspectSelection { get; set; }

        #endregion Public members


        #region Private members

        /// <summary>
        /// Set only when initUserId finishes its passes; after that initUserId returns at once and
        /// keeps the current maps. initEmptyUserId never changes it.
        /// </summary>
        internal bool initializedUserId = false;
        /// <summary>
        /// Maps SMX node id to the Robot node number to use. initUserId keeps the values unique
        /// with ContainsValue checks, so the first node claiming a number keeps it.
        /// </summary>
        internal Dictionary<long, long> userNodesId;
        /// <summary>
        /// Bars and panels share one native number space: initUserId refuses a number already
        /// present in either userBarsId or userObjsId.
        /// </summary>
        internal IdMap1ToN userBarsId;
        internal IdMap1ToN userObjsId;

        /// <summary>
        /// Maximum number of distinct messages HandleImportException forwards before it sends a
        /// single overflow notice.
        /// </summary>
        private const int MaxImportExceptionsCount = 50;

        /// <summary>
        /// Once true, HandleImportException drops every further exception without notifying the
        /// observer.
        /// </summary>
        private bool transferExceptionsOverflow = false;
        /// <summary>
        /// Deduplicates forwarded messages using the messages' own equality; its size also drives
        /// the overflow cap.
        /// </summary>
        private HashSet<Core.Message> transferExceptionsMessages = new HashSet<Core.Message>();

        #endregion Private members

        #region Constructors

        public SMXImportStrategy(Core.Model smxInput, SessionData sessionData, RobotAccess robotAccess, Core.IObserver observer, bool clearAllRsaLabels) : base(robotAccess, observer)
        {
            SessionData = sessionData;
            SmxInput = smxInput;
            ClearAllRsaLabels = clearAllRsaLabels;
        }

        #endregion Constructors


        #region Public methods


        /// <summary>
        /// Creates a Robot material for each SMX material, and a thickness label for each panel
        /// section, inside a temporary "AutoLabelsScope" schema. Any exception silently ends the
        /// creation loop. Removing the schema sits in its own try, so it is still attempted after a
        /// failure.
        /// </summary>
        internal void UpdateLabels()
        {
            try
            {
                // Creates the schema only when it is absent, so Create is never called on an
                // existing name.
                if (!Structure.ExtParams.Schemas.Exist("AutoLabelsScope"))
                {
                    Structure.ExtParams.Schemas.Create("AutoLabelsScope");
                }
                foreach (var item in SmxInput.Data.MaterialsById)
                {
                    Materials.CreateNewMaterial(item.Value);
                }

                foreach (var item in SmxInput.Data.PanelSectionsById)
                {
                    var materialId = item.Value.MaterialId;
                    // Skips sections whose material id is not among the SMX materials, so they get
                    // no thickness label.
                    if (SmxInput.Data.MaterialsById.ContainsKey(materialId))
                    {
                        var material = SmxInput.Data.MaterialsById[materialId];
                        Labels.CreateNewThickness(item.Value, material);
                    }
                }
            }
            catch (System.Exception) { }
            try
            {
                Structure.ExtParams.Schemas.RemoveByName("AutoLabelsScope");
            }
            catch (System.Exception) { }
        }


        /// <summary>
        /// Returns Okay, VerificationError or Discard. A null aspectSelection becomes a default
        /// UpdateAspectSelection. ExceptionProcessAbort maps to Discard; any other exception
        /// propagates to the caller.
        /// </summary>
        internal ETransferResult ImportFromSMX(bool ignoreUserIds, List<long>? nodesNumbersDestinationRestriction, List<long>? objNumbersDestinationRestriction, UpdateAspectSelection? aspectSelection)
        {
            if (aspectSelection != null)
            {
                AspectSelection = aspectSelection;
            }
            else
            {
                AspectSelection = new UpdateAspectSelection();
            }
            ETransferResult res = ETransferResult.ProcessError;
            try
            {
                // load the previously imported model from the RSA parameters
                Core.Model loadedRsaModel = GetEmbededSmxFromParams();
                // A missing or unparsable stored model becomes an empty model, so the later
                // CheckModelEmpty(loadedRsaModel) counts it as empty.
                if (loadedRsaModel == null)
                {
                    loadedRsaModel = new Core.Model();
                }

                Core.Model output = null;
                // Counts as empty when the structure has no nodes, bars or objects, or when
                // querying it throws.
                if (CheckModelEmpty(_robotAccess.Structure))
                {
                    bool createNewProject;
                    try
                    {
                        var projectType = _robotAccess.Structure.Type;
                        // Keeps the current project only if its type is one of the four listed
                        // types. If reading the type throws, a new project is created.
                        createNewProject = projectType != RobotOM.IRobotProjectType.I_PT_MACHINERY
                            && projectType != RobotOM.IRobotProjectType.I_PT_BUILDING
                            && projectType != RobotOM.IRobotProjectType.I_PT_SHELL
                            && projectType != RobotOM.IRobotProjectType.I_PT_VOLUMETRIC;
                    }
                    catch (Exception) {
                        createNewProject = true;
                    }
                    if (createNewProject)
                    {
                        _robotAccess.NewProject(false);
                    }
                    // On an empty structure the input is written as is and becomes the stored
                    // output without any merge.
                    ImportOnEmpty(ignoreUserIds);
                    output = SmxInput;
                    res = ETransferResult.Okay;
                }
                else
                {
                    // backup / export - we are going to write slightly more attribs from the file - not only restrict to the missing attribs
                    var exporter = new SMXExportStrategy(RobotAccess, Observer);
                    var backup = exporter.ExportToSmx();

                    // revit is passing the origin point and robot is possibly rejecting the load - making a mess with shifted geometry. 
                    // Let's treat it smart
                    CalculateOffsetVector(backup, SmxInput);

                    // The plan describes how to turn the backup of the current structure into
                    // SmxInput.
                    var plan = new TransferPlanner(backup, SmxInput, null, "RobotId", Observer).CreatePlan();
                    // True only when the observer declines RsaModelWillBeRecreated and the plan
                    // changes almost the whole model. The Confirm call is evaluated first, so the
                    // observer is always asked.
                    bool confirmation = !Observer.Confirm(Core.ObserverConfirmationDesc.RsaModelWillBeRecreated) && plan.IsAlmostWholeModelChanging();
                    // Cases: if that value is false, the import proceeds without a second
                    // question. If it is true, the observer is asked RsaModelWillBeReplaced: a yes
                    // turns the plan's updates into inserts, and a no returns Discard.
                    if (!confirmation ||  Observer.Confirm(Core.ObserverConfirmationDesc.RsaModelWillBeReplaced))
                    {
                        if (confirmation)
                        {
                            plan.ChangeUpdatesToInserts();
                        }
                        // The restriction applies only when both lists are given; a single
                        // non-null list is ignored. Node numbers become Robot ids through
                        // GenerateNodeRobotId, object numbers become decimal strings, and each
                        // long is cast to int first.
                        if (nodesNumbersDestinationRestriction != null && objNumbersDestinationRestriction != null)
                        {
                            // wrap back just the native ids...
                            var toBeImportedModel = new List<string>();
                            foreach (var nodeId in nodesNumbersDestinationRestriction)
                            {
                                var nid = (int)nodeId;
                                toBeImportedModel.Add(ElementUtils.RobotNodes.GenerateNodeRobotId(nid));
                            }
                            foreach (var objId in objNumbersDestinationRestriction)
                            {
                                var oid = (int)objId;
                                toBeImportedModel.Add(oid.ToString());
                            }
                            plan.RestrictChangesToBaseNativeIds(toBeImportedModel);
                        }
                        // ImportOnExisting returns false when ApplyCache reported a failed bar.
                        // The result is then VerificationError, labels are not updated and no
                        // parameters are saved.
                        if (ImportOnExisting(plan))
                        {
                            // Both branches merge the backup's foreign attributes and elements
                            // into SmxInput according to the plan, and the merged input becomes
                            // the output.
                            if (!SmxInput.Data.Selection || CheckModelEmpty(loadedRsaModel))
                            {
                                SmxInput.MergeForeignAttribsAndElemsFrom(backup, plan);
                                output = SmxInput;
                            }
                            else
                            {
                                SmxInput.MergeForeignAttribsAndElemsFrom(backup, plan);
                                output = SmxInput;
                            }
                            UpdateLabels();
                            res = ETransferResult.Okay;
                        }
                        else
                        {
                            res = ETransferResult.VerificationError;
                        }
                    }
                    else
                    {
                        res = ETransferResult.Discard;
                    }
                }
                // Parameters are written only on Okay, so Discard and VerificationError leave the
                // stored session data and model unchanged.
                if (res == ETransferResult.Okay)
                {
                    _robotAccess.SetRobotParameter(SchemaParamNameSessionData, SessionData.ExportToXml());
                    _robotAccess.SetRobotParameter(SchemaParamNameImportedSmx, output.ExportToXmlString());
                }
            }
            catch (ExceptionProcessAbort)
            {
                res = ETransferResult.Discard;
            }
             
            return res;
        }

        #region offsetting

        /// <summary>
        /// Assigned only by CalculateOffsetVector. It keeps its previous value, initially (0,0,0),
        /// when either "RevitVector" attribute is missing or fails to parse.
        /// </summary>
        public Point3D OffsetVector { get; private set; }

        /// <summary>
        /// Reads the "RevitVector" attributes as space-separated numbers and stores (base − out)
        /// scaled by FEET2METERS. For example, base "10 0 0" and out "4 0 0" give
        /// (6,0,0)·FEET2METERS. Identical strings give zero without parsing. Parsing uses the
        /// current culture, and an empty token from a double space fails the parse.
        /// </summary>
        private void CalculateOffsetVector(Core.Model baseSMX, Core.Model outSMX)
        {
            var revitBaseVector = baseSMX.Data.AnyAttr.FirstOrDefault(a=> a.Name == "RevitVector");
            var revitOutVector  = outSMX.Data.AnyAttr.FirstOrDefault(a=> a.Name == "RevitVector");
            if (revitBaseVector != null && revitOutVector != null)
            {
                if (revitBaseVector.Value == revitOutVector.Value)
                {
                    OffsetVector = new Point3D(0, 0, 0);
                    return;
                }
                var vectBase = revitBaseVector.Value.Split(' ');
                var vectOut = revitOutVector.Value.Split(' ');

                double[] baseNumbers = new double[3], outNumbers = new double[3];
                int offs = 0;
                foreach (var str in vectBase)
                {
                    // Returns at the first unparsable token and leaves OffsetVector unchanged.
                    // Fewer than three tokens leave the missing components at zero.
                    if (!double.TryParse(str, out baseNumbers[offs++]))
                    {
                        return;
                    }
                }
                offs = 0;
                foreach (var str in vectOut)
                {
                    if (!double.TryParse(str, out outNumbers[offs++]))
                    {
                        return;
                    }
                }
                offs = 0;
                for (; offs < 3; offs++)
                {
                    baseNumbers[offs] -= outNumbers[offs];
                }
                OffsetVector = new Point3D(baseNumbers[0] * RobotBaseUtil.FEET2METERS, baseNumbers[1] * RobotBaseUtil.FEET2METERS, baseNumbers[2] * RobotBaseUtil.FEET2METERS);
            }
            else
            {
                return;
            }
        }
        #endregion

        #endregion Public methods

        #region Private methods

        /// <summary>
        /// Applies the plan in a fixed order. First nodes and new bar geometry go into a cache,
        /// which is committed. Then bar geometry updates and bar settings, panels inside one
        /// multi-operation, and supports, loads and levels as AspectSelection allows. Rigid links
        /// always follow. Deletions of bars and panels run last, then nodes left unconnected are
        /// removed. The id maps are always reset to empty here, so incoming user ids play no part
        /// in a re-import.
        /// </summary>
        private bool ImportOnExisting(TransferPlan plan)
        {
            // Stays true unless ApplyCache reports a non-positive number for some bar;
            // ImportFromSMX treats false as a verification failure.
            bool useOldNodeNumbering = true;
            RobotStructureCache structCache = _robotAccess.Structure.CreateCache();
            initEmptyUserId();

            Nodes.EnsureRobotNodesFromSmxActions(plan, structCache, userNodesId);

            Dictionary<long, IList<IList<long>>> barSettingsInserts;
            Bars.InsertBarsGeometryFromSmxActions(plan, structCache, userNodesId, userBarsId, userObjsId, out barSettingsInserts);

            var applyStatus = _robotAccess.Structure.ApplyCache(structCache);
            // Robot collections are indexed from 1 to Count.
            for (int i = 1; i <= applyStatus.Bars.Count; i++)
            {
                if (applyStatus.Bars.Get(i) <= 0)
                {
                    useOldNodeNumbering = false;
                    break;
                }
            }

            // Runs after ApplyCache, so the settings gathered in barSettingsInserts are applied to
            // bars that now exist in the structure.
            Bars.UpdateBarsGeometryFromSmxActions(plan);

            Bars.InsertBarsSettingsFromSmxActions(plan, barSettingsInserts);
            Bars.UpdateBarsSettingsFromSmxActions(plan);

            try
            {
                // The finally block ensures EndMultiOperation runs even when panel insert or
                // update throws.
                _robotAccess.Structure.Objects.BeginMultiOperation();
                
                Panels.InsertPanelsFromSmxActions(plan, userBarsId, userObjsId);

                Panels.UpdatePanelsFromSmxActions(plan, userBarsId, userObjsId);
            }
            finally
            {
                _robotAccess.Structure.Objects.EndMultiOperation();
            }

            if (AspectSelection.Supports)
            {
                Supports.InsertSupportsFromSmxActions(plan);

                Supports.UpdateSupportsFromSmxActions(plan);

                Supports.DeleteSupportsFromSmxActions(plan);
            }

            if (AspectSelection.Loads)
            {
                Loads.ImportLoadCasesFromSmxActions(plan);
                Loads.ImportLoadCasesCombFromSmxActions(plan);
                Loads.ImportLoadsFromSmxActions(plan);
            }

            // Rigid links are imported regardless of AspectSelection.
            RigidLinks.ImportRigidLinksFromSmxActions(plan);

            // For post-initial-import re-import, unlike the initial import case, we need to re-parse the levels from scratch, to automatically remove deleted levels in the Revit model
            // from the RSA model as well.
            if (AspectSelection.Levels)
            {
                Levels.ImportLevelsFromSmxGlobal(plan);
            }

            // Deletions run after all inserts and updates.
            Bars.DeleteBarsFromSmxActions(plan);

            Panels.DeletePanelsFromSmxActions(plan);

            var nodes = _robotAccess.Structure.Nodes;
            // Deleting bars and panels can leave nodes with no element attached; those separated
            // nodes are deleted by number.
            var collection = nodes.GetSeparatedNodes();
            for (int nd = 1; nd <= collection.Count; nd++)
            {
                var node = collection.Get(nd) as IRobotNode;
                nodes.Delete(node.Number);
            }

            return useOldNodeNumbering;
        }


        /// <summary>
        /// Registers existing Robot sections, fills the id maps, and writes nodes and bar geometry
        /// through a cache. Bar settings and super bars are written after the cache is applied,
        /// because they need those elements in place. Panels, supports, loads, rigid links and
        /// levels follow unconditionally, without consulting AspectSelection. ignoreUserIds chooses
        /// between empty maps and maps built from the RevitName and RevitId attributes.
        /// </summary>
        private void ImportOnEmpty(bool ignoreUserIds)
        {
            Sections.AddExistingRsaSectionsToMap();

            RobotStructureCache structCache = _robotAccess.Structure.CreateCache();

            if (ignoreUserIds)
            {
                initEmptyUserId();
            }
            else
            {
                initUserId();
            }

            Nodes.ImportRobotNodesFromSmx(structCache, userNodesId);

            Dictionary<long, IList<IList<long>>> barSettingsInserts;
            IList<Bar> superBars;
            Bars.ImportBarsGeometryFromSmx (structCache,
                                            userNodesId,
                                            userBarsId,
                                            userObjsId,
                                            out barSettingsInserts,
                                            out superBars);

            // Unlike ImportOnExisting, the ApplyCache status is not inspected here.
            _robotAccess.Structure.ApplyCache(structCache);
            
            Bars.ImportBarsSettingsFromSmx(barSettingsInserts);

            Bars.CreateSuperBars(superBars, userNodesId, userBarsId, userObjsId);

            try
            {
                _robotAccess.Structure.Objects.BeginMultiOperation();
                Panels.ImportPanelsFromSmx(userBarsId, userObjsId);
            }
            finally
            {
                _robotAccess.Structure.Objects.EndMultiOperation();
            }

            // Import all supports to robot
            Supports.ImportSupportsFromSmx();

            // Import all loads to robot
            Loads.ImportLoadsFromSmx();

            // Import all rigid links to robot 
            RigidLinks.ImportRigidLinksFromSmx();

            Levels.ImportLevelsFromSmx ();
        }

        /// <summary>
        /// Any exception while counting is treated as empty, which sends ImportFromSMX down the
        /// full-import path.
        /// </summary>
        private bool CheckModelEmpty(RobotOM.IRobotStructure robotStructure)
        {
            try
            {
                return robotStructure.Nodes.GetAll().Count == 0
                    && robotStructure.Bars.GetAll().Count == 0
                    && robotStructure.Objects.GetAll().Count == 0;
            }
            catch (Exception)
            {
                return true;
            }
        }

        /// <summary>
        /// Checks the SMX data (nodes, bars and panels) rather than the Robot structure; used for
        /// the model loaded from parameters.
        /// </summary>
        private bool CheckModelEmpty(Core.Model model)
        {
            return model.Data.Nodes.Count == 0 && model.Data.Bars.Count == 0 && model.Data.Panels.Count == 0;
        }

        #endregion Private methods


        /// <summary>
        /// Replaces all three maps with empty ones, which leaves numbering to Robot.
        /// </summary>
        internal void initEmptyUserId()
        {
            userNodesId = new Dictionary<long, long>();

            userBarsId = new IdMap1ToN();

            userObjsId = new IdMap1ToN();
        }

        /// <summary>
        /// Builds the maps once per instance, in priority order. Node RevitName comes first, then
        /// node RevitId for nodes still unmapped; then bar RevitName, panel RevitName, bar RevitId
        /// and panel RevitId. Thus RevitName beats RevitId, and bars claim a number before panels
        /// within each attribute. For example, a bar and a panel both with RevitName "12": the bar
        /// gets 12 and the panel is left unmapped.
        /// </summary>
        internal bool initUserId()
        {
            if (!initializedUserId)
            {
                userNodesId = new Dictionary<long, long>();

                userBarsId = new IdMap1ToN();

                userObjsId = new IdMap1ToN();

                foreach (Core.Schema.Node node in SmxInput.Data.Nodes)
                {
                        string revitNameS = node.GetSmxAttribute("RevitName");
                        if (revitNameS != null)
                        {
                            int revitName = Convert.ToInt32(revitNameS);
                            try
                            {
                                if (!userNodesId.ContainsValue(revitName))
                                {
                                    // the map maps model Id to native robot number (can be nodes, bars, panels - robot id is the key for all the elements)
                                    userNodesId.Add(node.Id, revitName);
                                }
                            }
                            catch (Exception)
                            {
                                ;// Do nothing in here - Id duplicity caused by a broken/modified Smx file
                            }
                        }
                }

                foreach (Core.Schema.Node node in SmxInput.Data.Nodes)
                {
                    // some nodes were added ... and for different purposes...
                    if (!userNodesId.ContainsKey(node.Id))
                    {
                        string RevitIdS = node.GetSmxAttribute("RevitId");
                        if (RevitIdS != null)
                        {

                            try
                            {
                                int RevitId = Convert.ToInt32(RevitIdS);
                                if (!userNodesId.ContainsValue(RevitId))
                                {
                                    userNodesId.Add(node.Id, RevitId);
                                }
                            }
                            catch (Exception)
                            {
                                ;// Do nothing in here - Id duplicity caused by a broken/modified Smx file
                            }
                        }
                    }
                }


                foreach (Bar bar in SmxInput.Data.Bars)
                {
                    string revitNameS = bar.GetSmxAttribute("RevitName");
                    if (revitNameS != null)
                    {
                        try
                        {
                            int revitName = Convert.ToInt32(revitNameS);
                            // A native number already held by any bar or panel is not reused.
                            if (!userBarsId.ByNativeId.ContainsKey(revitName) && !userObjsId.ByNativeId.ContainsKey(revitName))
                            {
                                userBarsId.AddMap(bar.Id, revitName);
                            }
                        }
                        catch (Exception)
                        {
                            ;// Do nothing in here - Id duplicity caused by a broken/modified Smx file
                        }
                    }
                }

                foreach (Panel panel in SmxInput.Data.Panels)
                {
                    string revitNameS = panel.GetSmxAttribute("RevitName");
                    if (revitNameS != null)
                    {
                        try
                        {
                            int revitName = Convert.ToInt32(revitNameS);
                            if (!userBarsId.ByNativeId.ContainsKey(revitName) && !userObjsId.ByNativeId.ContainsKey(revitName))
                            {
                                userObjsId.AddMap(panel.Id, revitName);
                            }
                        }
                        catch (Exception)
                        {
                            ;// Do nothing in here - Id duplicity caused by a broken/modified Smx file
                        }
                    }
                }

                // Only bars not already mapped through RevitName fall back to RevitId.
                foreach (Bar bar in SmxInput.Data.Bars)
                {
                    // some bars were added ... and for different purposes...
                    if (!userBarsId.BySmxId.ContainsKey(bar.Id))
                    {
                        string RevitIdS = bar.GetSmxAttribute("RevitId");
                        if (RevitIdS != null)
                        {
                            try
                            {
                                int RevitId = Convert.ToInt32(RevitIdS);
                                if (!userBarsId.ByNativeId.ContainsKey(RevitId) &&
                                    !userObjsId.ByNativeId.ContainsKey(RevitId))
                                {
                                    userBarsId.AddMap(bar.Id, RevitId);
                                }
                            }
                            catch (Exception)
                            {
                                ;// Do nothing in here - Id duplicity caused by a broken/modified Smx file
                            }
                        }
                    }
                }


                foreach (Panel panel in SmxInput.Data.Panels)
                {
                    if (!userObjsId.BySmxId.ContainsKey(panel.Id))
                    {
                        string RevitIdS = panel.GetSmxAttribute("RevitId");
                        if (RevitIdS != null)
                        {
                            try
                            {
                                int RevitId = Convert.ToInt32(RevitIdS);
                                if (!userBarsId.ByNativeId.ContainsKey(RevitId) &&
                                    !userObjsId.ByNativeId.ContainsKey(RevitId))
                                {
                                    userObjsId.AddMap(panel.Id, RevitId);
                                }
                            }
                            catch (Exception)
                            {
                                ;// Do nothing in here - Id duplicity caused by a broken/modified Smx file
                            }
                        }
                    }
                }
                initializedUserId = true;
            }
            return initializedUserId;
        }

        /// <summary>
        /// Forwards at most 50 distinct messages, each built from plan, action and exception and
        /// sent once. The first call made after 50 have been stored, duplicate or not, sets the
        /// overflow flag and sends one TransferMessageOverflow. Every later call is ignored.
        /// </summary>
        internal void HandleImportException(TransferPlan plan, TransferAction action, Exception ex)
        {
            if (transferExceptionsOverflow) { return; }

            if (transferExceptionsMessages.Count < MaxImportExceptionsCount)
            {
                var message = new TransferActionMessage(plan, action, ex);
                if (!transferExceptionsMessages.Contains(message))
                {
                    Observer.Message(message);
                    transferExceptionsMessages.Add(message);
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
