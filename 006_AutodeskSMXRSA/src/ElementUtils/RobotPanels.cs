/*
 * Converts structural panels between an SMX model and a Robot structure, in both directions. On
 * import, an SMX panel's hole contours are created as Robot contour objects first. Its face
 * contours are then created, marked as meshed and given thickness and name, and the first face
 * created hosts the holes; reinforcement, calculation-model and local-axis settings follow for all
 * faces. The transfer-plan variants run the same steps per insert action, rework the existing
 * Robot object per update action, and delete in one batch per delete action. Contour creation
 * picks an object number clear of the user bar and object maps, reports each node with its 1-based
 * edge index to a caller callback that fills the session maps, and shifts points by the import
 * offset vector. On export, meshed contour objects become SMX panels, objects hosted by them
 * become holes, and Robot circles and arc segments are rebuilt as SMX arcs on nodes ensured in the
 * output model.
 */
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;
using RobotOM;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Media.Media3D;

namespace Autodesk.SMX.RSA.ElementUtils
{
    internal partial class RobotPanels : RobotBaseUtil
    {
        const String _curtainWallCalcModelLabelName = "Curtain wall";
        /// <summary>
        /// Passes the strategy on to the base constructor; nothing else is set up here.
        /// </summary>
        public RobotPanels(SMXStrategy strategy) : base(strategy)
        {

        }

        /// <summary>
        /// Prevod ramovych desek ze SMX do RSA
        /// </summary>
        internal void ImportPanelsFromSmx(IdMap1ToN userBarsId, IdMap1ToN userObjsId)
        {
            // The try exists so that the finally below sets AutoRecalcHoles on every exit. Unlike
            // InsertPanelsFromSmxActions, nothing is caught per panel, so an exception from one
            // panel ends the whole import.
            try
            {
                MessageStartElementsProcess(typeof(Panel), Import.SmxInput.Data.Panels.Count);

                foreach (Panel p in Import.SmxInput.Data.Panels)
                {
                    MessageProcessElement(typeof(Panel), p.Id);

                    // Collects the Robot objects built from this panel's faces, so that
                    // reinforcement, calculation-model and local-axis settings can be applied to
                    // all of them together once the face loop is done.
                    List<RobotObjObject> rsaPanelsWithSectionLabel = [];

                    // Holes are created before any face, so their Robot numbers already exist when
                    // the first face is created and can be attached to it as hosted objects.
                    List<Int64> rsaHolesIds = [];
                    // Stays true until the first face object is built; only that face becomes host
                    // of the holes, and later faces of the same panel host none.
                    bool firstRsaMeshPanelCreated = true;
                    foreach (Contour holeContour in p.Holes)
                    {
                        // The callback is called twice per edge, once for each end node, with the
                        // 1-based edge index and the Robot number; it records both the
                        // node-to-edge and the node-to-object link in the session data.
                        Int64 rsaHoleId = CreateRobotContour(holeContour, p.Id, userBarsId, userObjsId, (nodeId, edgeIndex, objNumber) =>
                        {
                            Import.SessionData.SmxNodesOnRsaEdgesIdMap.AddMap(nodeId, new EdgeInfo { EdgeIndexFrom1 = edgeIndex, ObjectRsaId = objNumber });
                            Import.SessionData.SmxNodesOnRsaObjectsIdMap.AddMap(nodeId, objNumber);
                        });

                        // CreateRobotContour returns 0 when the contour is rejected, so such a
                        // hole is dropped and is never attached to a face.
                        if (rsaHoleId > 0)
                        {
                            rsaHolesIds.Add(rsaHoleId); //Pokud vytváříme objekt, pak musím nechat vytvořit a až pak měnit vlastnosti.
                        }
                    }

                    foreach (Contour faceContour in p.Faces)
                    {
                        Int32 hostPanelId = Convert.ToInt32(p.Id);
                        Int64 rsaPanelId = CreateRobotContour(faceContour, hostPanelId, userBarsId, userObjsId, (nodeId, edgeIndex, objNumber) =>
                        {
                            Import.SessionData.SmxNodesOnRsaEdgesIdMap.AddMap(nodeId, new EdgeInfo { EdgeIndexFrom1 = edgeIndex, ObjectRsaId = objNumber });
                            Import.SessionData.SmxNodesOnRsaObjectsIdMap.AddMap(nodeId, objNumber);
                        });

                        // A face that could not be built returns 0 and is skipped entirely: no id
                        // mapping, no attributes, and it cannot become host of the holes.
                        if (rsaPanelId > 0)
                        {
                            // One SMX panel may map to several Robot objects, one per face, so
                            // each created face number is added to the 1-to-N object map under the
                            // same SMX id.
                            Import.SessionData.ObjectsIdMap.AddMap(p.Id, rsaPanelId);
                            p.SetSmxRobotIds(rsaPanelId);
                            // AttribPanel sets the meshed flag, thickness label and name on the
                            // new object and returns it, so the later label and axis steps work on
                            // the same object.
                            rsaPanelsWithSectionLabel.Add(AttribPanel(rsaPanelId, p.PanelSectionId, p.Name));

                            //nastaveni hosted otvoru k ramove desce
                            if (firstRsaMeshPanelCreated)
                            {
                                // Each hole that was created gets appended to this face's
                                // hosted-object selection; holes that returned 0 never reached
                                // this list.
                                foreach (Int64 holeId in rsaHolesIds)
                                {
                                    SetRSAHost(holeId, rsaPanelId);
                                }
                                firstRsaMeshPanelCreated = false;
                            }
                        }
                    }

                    // Runs after all faces exist, so every face of the panel receives the same
                    // structural type and labels.
                    SetRsaPanelsReinfLabels(p, rsaPanelsWithSectionLabel);

                    // Local axes come last, after the structural type and labels; one
                    // LocalDirectionX string drives every face of the panel alike.
                    SetRsaPanelsLocalDirectionXandDirZ(p, rsaPanelsWithSectionLabel);
                }

                MessageEndElementsProcess(typeof(Panel));

                //Setup elem size according to model size
                Double elemSizeM = GetMeshElemSizeForModelDiameter(Import.SmxInput.Data.GetBoundingBox().Diagonal);
                // A size of 0 means the diagonal lies outside the table in
                // GetMeshElemSizeForModelDiameter, and the project's mesh generation settings are
                // left as they were.
                if (elemSizeM > 0)
                {
                    // Generation is switched to the element-size type and given the computed size;
                    // these are project preferences, so they apply to all surfaces of the
                    // structure, not only to the panels imported here.
                    Import.RobotAccess.ProjectPreferences.MeshParams.SurfaceParams.Generation.Type =
                        IRobotMeshGenerationType.I_MGT_ELEMENT_SIZE;
                    Import.RobotAccess.ProjectPreferences.MeshParams.SurfaceParams.Generation.ElementSize = elemSizeM;
                }
            }
            finally
            {
                // Reached on every exit from the method, whether the panel loop finished or an
                // exception left it.
                Import.Structure.Objects.AutoRecalcHoles = true;
            }
        }

        /// <summary>
        /// prevod ramovych desek z TransferActions do RSA
        /// </summary>
        internal void InsertPanelsFromSmxActions(TransferPlan plan, IdMap1ToN userBarsId, IdMap1ToN userObjsId)
        {
            // As in ImportPanelsFromSmx, the try only guarantees the finally below; errors of
            // single panels are caught inside the loop.
            try
            {
                // Only insert actions on the panel table are taken here; update and delete actions
                // on the same table are handled by UpdatePanelsFromSmxActions and
                // DeletePanelsFromSmxActions.
                List<TransferAction> panelActions = plan.Actions
                    .Where(a => a.AffectedTable == ETable.Panels && a.Kind == TransferAction.ActionKind.Insert)
                    .ToList();

                MessageStartElementsProcess(typeof(Panel), panelActions.Count);

                foreach (var panelAction in panelActions)
                {
                    // Each action is wrapped on its own, so a failing panel goes to
                    // HandleImportException together with its plan and action, and the remaining
                    // panels are still inserted.
                    try
                    {
                        InsertPanelFromSmxAction(plan, userBarsId, userObjsId, panelAction);
                    }
                    catch (Exception exc)
                    {
                        Import.HandleImportException(plan, panelAction, exc);
                    }
                }

                MessageEndElementsProcess(typeof(Panel));

                //Setup elem size according to model size
                Double elemSizeM = GetMeshElemSizeForModelDiameter(Import.SmxInput.Data.GetBoundingBox().Diagonal);
                // Same mesh-size step as the whole-model import; the size comes from the bounding
                // box of the full SMX input, not only from the panels inserted by this plan.
                if (elemSizeM > 0)
                {
                    Import.RobotAccess.ProjectPreferences.MeshParams.SurfaceParams.Generation.Type =
                        IRobotMeshGenerationType.I_MGT_ELEMENT_SIZE;
                    Import.RobotAccess.ProjectPreferences.MeshParams.SurfaceParams.Generation.ElementSize = elemSizeM;
                }
            }
            finally
            {
                // Reached on every exit, including when the mesh-size step or the action filtering
                // throws.
                Import.Structure.Objects.AutoRecalcHoles = true;
            }
        }
        /// <summary>
        /// Runs the per-panel body of ImportPanelsFromSmx for one insert action: holes first, then
        /// faces, the first created face hosting all holes, then labels and local axes. Here the
        /// panel id goes to CreateRobotContour as it is, without an Int32 conversion.
        /// </summary>
        private void InsertPanelFromSmxAction(TransferPlan plan, IdMap1ToN userBarsId, IdMap1ToN userObjsId,
            TransferAction panelAction)
        {
            // The incoming entity of a panel action is cast directly, so anything that is not a
            // Panel throws InvalidCastException, which the caller passes to HandleImportException.
            Panel p = (Panel)plan.getIncomingEntity(panelAction);
            MessageProcessElement(typeof(Panel), p.Id);

            List<RobotObjObject> rsaPanelsWithSectionLabel = [];

            List<Int64> rsaHolesIds = [];
            // True until the first face object is built; only that first face receives the holes
            // collected above.
            bool firstRsaMeshPanelCreated = true;
            foreach (Contour holeContour in p.Holes)
            {
                Int64 rsaHoleId = CreateRobotContour(holeContour, p.Id, userBarsId, userObjsId, (nodeId, edgeIndex, objNumber) =>
                {
                    Import.SessionData.SmxNodesOnRsaEdgesIdMap.AddMap(nodeId, new EdgeInfo { EdgeIndexFrom1 = edgeIndex, ObjectRsaId = objNumber });
                    Import.SessionData.SmxNodesOnRsaObjectsIdMap.AddMap(nodeId, objNumber);
                });

                if (rsaHoleId > 0)
                {
                    rsaHolesIds.Add(rsaHoleId); //Pokud vytváříme objekt, pak musím nechat vytvořit a až pak měnit vlastnosti.
                }
            }

            foreach (Contour faceContour in p.Faces)
            {
                Int64 rsaPanelId = CreateRobotContour(faceContour, p.Id, userBarsId, userObjsId, (nodeId, edgeIndex, objNumber) =>
                {
                    Import.SessionData.SmxNodesOnRsaEdgesIdMap.AddMap(nodeId, new EdgeInfo { EdgeIndexFrom1 = edgeIndex, ObjectRsaId = objNumber });
                    Import.SessionData.SmxNodesOnRsaObjectsIdMap.AddMap(nodeId, objNumber);
                });

                // A rejected face returns 0 and gets no mapping, attributes or hosted holes.
                if (rsaPanelId > 0)
                {
                    Import.SessionData.ObjectsIdMap.AddMap(p.Id, rsaPanelId);
                    p.SetSmxRobotIds(rsaPanelId);
                    // The returned object is reused by SetRsaPanelsReinfLabels and
                    // SetRsaPanelsLocalDirectionXandDirZ below.
                    rsaPanelsWithSectionLabel.Add(AttribPanel(rsaPanelId, p.PanelSectionId, p.Name));

                    //nastaveni hosted otvoru k ramove desce
                    if (firstRsaMeshPanelCreated)
                    {
                        foreach (Int64 holeId in rsaHolesIds)
                        {
                            SetRSAHost(holeId, rsaPanelId);
                        }
                        firstRsaMeshPanelCreated = false;
                    }
                }
            }

            SetRsaPanelsReinfLabels(p, rsaPanelsWithSectionLabel);

            SetRsaPanelsLocalDirectionXandDirZ(p, rsaPanelsWithSectionLabel);
        }

        internal void UpdatePanelsFromSmxActions(TransferPlan plan, IdMap1ToN userBarsId, IdMap1ToN userObjsId)
        {
            // There is no try/finally or per-action catch here, so an exception from one update
            // stops the remaining updates and the end message.
            List<TransferAction> panelActions = plan.Actions
                    .Where(a => a.AffectedTable == ETable.Panels && a.Kind == TransferAction.ActionKind.Update)
                    .ToList();

            MessageStartElementsProcess(typeof(Panel), panelActions.Count);

            foreach (var panelAction in panelActions)
            {
                Panel p = (Panel)plan.getIncomingEntity(panelAction);
                List<String> baseElementIds = plan.getBaseEntitiesNativeIds(panelAction);
                // Actions whose base entity has no native id have nothing in Robot to update; they
                // are skipped without a progress message.
                if (baseElementIds != null && baseElementIds.Count > 0)
                {
                    // Only the first base native id is used, both for the progress message and as
                    // the Robot id stored on the incoming panel below.
                    MessageProcessElement(typeof(Panel), baseElementIds.First());
                    Panel basePanel = (Panel)plan.getBaseEntity(panelAction);

                    // Geometry goes first; it also records the incoming panel id against the Robot
                    // number in the session object map, and it does so before its early return on
                    // a face-count mismatch.
                    UpdatePanelGeometry(basePanel, p, userBarsId, userObjsId, plan);
                    UpdatePanelAttribute(basePanel, p);

                    p.SetSmxRobotId(baseElementIds.First()); 
                    //Nastavuju Id na RSA objektu, abych nevolal ExportPanelsToSmx, protoze tim by doslo do vlozeni vic panelu stejneho ID v celym modelu
                }
            }

            MessageEndElementsProcess(typeof(Panel));
        }
        
        /// <summary>
        /// Copies name, thickness label, cladding label and local axes from the incoming panel onto
        /// the existing Robot object whose number is stored on the base panel.
        /// </summary>
        private void UpdatePanelAttribute(Panel basePanel, Panel incomingPanel)
        {
            // The Robot number comes from the base panel's RobotId attribute; a missing attribute,
            // text TryParse cannot read (which leaves 0), or any value of 0 or less ends the
            // method with nothing changed.
            Int32 rsaId = -1;
            String rsaIdStr = basePanel.GetSmxAttribute("RobotId");
            if (rsaIdStr == null)
            {
                return;
            }
            else
            {
                Int32.TryParse(rsaIdStr, out rsaId);
            }
            if (rsaId <= 0)
            {
                return;
            }

            // The name template is replaced by the incoming name whatever it is; AttribPanel, used
            // on insert, instead falls back to a template when the name is null or empty.
            RobotObjObject rsaPanel = (RobotObjObject)_strategy.Structure.Objects.Get(rsaId);
            rsaPanel.NameTemplate = incomingPanel.Name;
            // The thickness label is only looked at when the incoming section id exists in the SMX
            // input data, so a panel pointing to an unknown section keeps its current label.
            if (Import.SmxInput.Data.PanelSectionsById.ContainsKey(incomingPanel.PanelSectionId))
            {
                String panelSectLabel = Import.Labels.EnsureThicknessLabel(incomingPanel.PanelSectionId);
                if (-1 == rsaPanel.HasLabel(
                        IRobotLabelType.I_LT_PANEL_THICKNESS)
                    && rsaPanel.GetLabelName(IRobotLabelType.I_LT_PANEL_THICKNESS) != panelSectLabel)
                {
                    // Update is called right after SetLabel, so the changed label is stored on the
                    // object before the cladding step.
                    rsaPanel.SetLabel(IRobotLabelType.I_LT_PANEL_THICKNESS, panelSectLabel);
                    rsaPanel.Update();
                }
            }
            if (incomingPanel.StructuralType == PanelStructuralType.Cladding
                && -1 == rsaPanel.HasLabel(IRobotLabelType.I_LT_CLADDING))
            {
                // Builds a map from cladding type to label name in the same way as
                // SetRsaPanelsReinfLabels, except that names whose label Get returns null are
                // skipped here instead of being created and stored.
                Dictionary<IRobotCladdingType, String> calcModelLabelNames = [];
                RobotNamesArray labelNames = Import.Structure.Labels.GetAvailableNames(
                    IRobotLabelType.I_LT_CLADDING);
                for (int labelNameIdx = 1; labelNameIdx <= labelNames.Count; labelNameIdx++)
                {
                    String name = labelNames.Get(labelNameIdx);
                    if (Import.Structure.Labels.Get(
                        IRobotLabelType.I_LT_CLADDING, name) != null)
                    {
                        IRobotCladdingData cladding = Import.Structure.Labels.Get(
                            IRobotLabelType.I_LT_CLADDING, name).Data as IRobotCladdingData;
                        // Only the first name found for each cladding type is kept; later labels
                        // of the same type are ignored.
                        if (cladding != null
                            && !calcModelLabelNames.ContainsKey(cladding.Type))
                            calcModelLabelNames.Add(cladding.Type, name);
                    }
                }
                String labelToSet = String.Empty;
                if (incomingPanel.AnalyzeAs == AnalyzeAs.Wall)
                {
                    // The indexer throws KeyNotFoundException when none of the available cladding
                    // labels has the wall type; the slab lookup below behaves the same way.
                    labelToSet = calcModelLabelNames[IRobotCladdingType.I_CT_WALL];
                }
                else if (incomingPanel.AnalyzeAs == AnalyzeAs.Slab)
                {
                    labelToSet = calcModelLabelNames[IRobotCladdingType.I_CT_SLAB];
                }
                if (rsaPanel.GetLabelName(IRobotLabelType.I_LT_CLADDING) != labelToSet)
                {
                    rsaPanel.SetLabel(IRobotLabelType.I_LT_CLADDING, labelToSet);
                    rsaPanel.Update();
                }
            }
            // Local axes are reapplied through the same routine used on import, given a
            // one-element list holding this object.
            List<RobotObjObject> rsaPanels = [];
            rsaPanels.Add(rsaPanel);
            SetRsaPanelsLocalDirectionXandDirZ(incomingPanel, rsaPanels);
        }

        /// <summary>
        /// Compares the base and incoming panel geometry by bounding boxes and rewrites the
        /// existing Robot object's contour, creates new holes or deletes Robot holes accordingly;
        /// nothing is done unless the base panel carries a positive RobotId and both panels have
        /// the same number of faces.
        /// </summary>
        private void UpdatePanelGeometry(Panel basePanel, Panel incomingPanel, IdMap1ToN userBarsId,
            IdMap1ToN userObjsId, TransferPlan plan)
        {
            // Same RobotId lookup and early returns as UpdatePanelAttribute.
            Int32 rsaId = -1;
            String rsaIdStr = basePanel.GetSmxAttribute("RobotId");
            if (rsaIdStr == null)
            {
                return;
            }
            else
            {
                Int32.TryParse(rsaIdStr, out rsaId);
            }
            if (rsaId <= 0)
            {
                return;
            }
            // The mapping is added before the face-count check, so the incoming id is linked to
            // the existing Robot object even when its geometry is then left untouched.
            Import.SessionData.ObjectsIdMap.AddMap(incomingPanel.Id, rsaId);

            //kdyz je updateovana a jiz existuje. 
            if (basePanel.Faces.Count != incomingPanel.Faces.Count)
            {
                // A panel that gained or lost faces keeps its old Robot geometry; only the id
                // mapping above is recorded for it.
                return; //nelze korektne zajistit, ze se promitne spravne geometrie
            }

            //Pokud je faces identický, je to mozna dalsi faze explode, pokud je rozdilny, pak se provede zmena.
            Dictionary<Contour, Box3D> bboxRsaHoles = [];
            // bboxRsaHoles receives the incoming faces, built from input-model nodes, and
            // bboxSmxHoles the base faces, built from base-model nodes; node ids absent from the
            // respective model add no point to the box.
            Dictionary<Contour, Box3D> bboxSmxHoles = [];
            foreach (Contour holeContour in incomingPanel.Faces)
            {
                List<Point3D> points = [];
                foreach (Int64 nodeId in holeContour.Nodes)
                {
                    if (Import.SmxInput.Data.NodesById.ContainsKey(nodeId))
                    {
                        points.Add(SMXModel.Node2Point3D(Import.SmxInput.Data.NodesById[nodeId]));
                    }
                }
                // Each box is stored under its Contour, and the comparisons below use only the box
                // extents, not node ids or curve shapes.
                Box3D bbox = new(points);
                bboxRsaHoles.Add(holeContour, bbox);
            }

            foreach (Contour holeContour in basePanel.Faces)
            {
                List<Point3D> points = [];
                foreach (Int64 nodeId in holeContour.Nodes)
                {
                    if (plan.BaseModel.Data.NodesById.ContainsKey(nodeId))
                    {
                        points.Add(SMXModel.Node2Point3D(plan.BaseModel.Data.NodesById[nodeId]));
                    }
                }
                Box3D bbox = new(points);
                bboxSmxHoles.Add(holeContour, bbox);
            }
            foreach (KeyValuePair<Contour, Box3D> keyValue in bboxRsaHoles)
            {
                eHoleState state = eHoleState.NotFound;
                //najdi v rsa
                foreach (KeyValuePair<Contour, Box3D> savedKeyValue in bboxSmxHoles)
                {
                    if (savedKeyValue.Key.Curves.Any(c => c is CurveArc))
                    {
                        state = eHoleState.Modified;
                        break;
                    }
                    // Mutual containment within 1e-6 means both boxes have the same extents, which
                    // gives Identical; any other outcome, and any base face holding an arc, gives
                    // Modified.
                    Boolean savedContainsKeyValue = keyValue.Value.Contains(savedKeyValue.Value, 1e-6);
                    Boolean keyValueContainsSaved = savedKeyValue.Value.Contains(keyValue.Value, 1e-6);
                    if (savedContainsKeyValue && keyValueContainsSaved)
                    {
                        state = eHoleState.Identical;
                        break;
                    }
                    else
                    {
                        state = eHoleState.Modified;
                        break;
                    }
                }
                // Modified rewrites the existing Robot object from every incoming face: passing
                // rsaId makes CreateRobotContour clear that object's contour and rebuild it in
                // place instead of allocating a new number, so its return value is not needed.
                if (state == eHoleState.Modified)
                {
                    foreach (Contour smxHoleContour in incomingPanel.Faces)
                    {
                        CreateRobotContour(smxHoleContour, incomingPanel.Id, userBarsId, userObjsId, (nodeId, edgeIndex, objNumber) =>
                        {
                            Import.SessionData.SmxNodesOnRsaEdgesIdMap.AddMap(nodeId, new EdgeInfo { EdgeIndexFrom1 = edgeIndex, ObjectRsaId = objNumber });
                            Import.SessionData.SmxNodesOnRsaObjectsIdMap.AddMap(nodeId, objNumber);
                        }, rsaId);
                    }
                }
            }


            List<Contour> deleteHoles = [];
            // deleteHoles receives incoming holes without a related base box, and these are
            // created in Robot at the end; addHoles receives base holes without a related incoming
            // box, and Robot holes matching them are deleted.
            List<Contour> addHoles = [];
            Dictionary<Contour, Box3D> bboxOriginalHoles = [];
            // bboxOriginalHoles holds incoming hole boxes built from the input model,
            // bboxModifiedHoles base hole boxes built from the base model.
            Dictionary<Contour, Box3D> bboxModifiedHoles = [];
            foreach (Contour holeContour in incomingPanel.Holes)
            {
                List<Point3D> points = [];
                foreach (Int64 nodeId in holeContour.Nodes)
                {
                    if (Import.SmxInput.Data.NodesById.ContainsKey(nodeId))
                    {
                        points.Add(SMXModel.Node2Point3D(Import.SmxInput.Data.NodesById[nodeId]));
                    }
                }
                Box3D bbox = new(points);
                bboxOriginalHoles.Add(holeContour, bbox);
            }

            foreach (Contour holeContour in basePanel.Holes)
            {
                List<Point3D> points = [];
                foreach (Int64 nodeId in holeContour.Nodes)
                {
                    if (plan.BaseModel.Data.NodesById.ContainsKey(nodeId))
                    {
                        points.Add(SMXModel.Node2Point3D(plan.BaseModel.Data.NodesById[nodeId]));
                    }
                }
                Box3D bbox = new(points);
                bboxModifiedHoles.Add(holeContour, bbox);
            }
            //1.iterace delete
            foreach (KeyValuePair<Contour, Box3D> keyValue in bboxOriginalHoles)
            {
                // A hole counts as found when some box of the other model is equal to its box or
                // one of the two contains the other; only a hole with no such box stays NotFound.
                // Example: boxes (0,0,0)-(1,1,0) and (0,0,0)-(2,2,0) contain one another one way,
                // so the hole is Modified, and Modified holes are neither created nor deleted
                // below.
                eHoleState state = eHoleState.NotFound;
                //najdi v rsa
                foreach (KeyValuePair<Contour, Box3D> modifiedKeyValue in bboxModifiedHoles)
                {
                    Boolean modifiedContainsKeyValue = keyValue.Value.Contains(modifiedKeyValue.Value, 1e-6);
                    Boolean keyValueContainsModified = modifiedKeyValue.Value.Contains(keyValue.Value, 1e-6);
                    if (modifiedContainsKeyValue && keyValueContainsModified) //stejna = identicka
                    {
                        state = eHoleState.Identical;
                        break;
                    }
                    else if (modifiedContainsKeyValue && !keyValueContainsModified) //ulozena vetsi
                    {
                        state = eHoleState.Modified;
                        break;
                    }
                    else if (!modifiedContainsKeyValue && keyValueContainsModified) //ulozena mensi
                    {
                        state = eHoleState.Modified;
                        break;
                    }
                }
                if (state == eHoleState.NotFound)
                {
                    deleteHoles.Add(keyValue.Key);
                }
            }

            //2.iterace write
            foreach (KeyValuePair<Contour, Box3D> keyValue in bboxModifiedHoles)
            {
                // Same test in the other direction: base holes whose box is unrelated to every
                // incoming hole box end up in addHoles.
                eHoleState state = eHoleState.NotFound;
                //najdi v rsa
                foreach (KeyValuePair<Contour, Box3D> savedKeyValue in bboxOriginalHoles)
                {
                    Boolean savedContainsKeyValue = savedKeyValue.Value.Contains(keyValue.Value, 1e-6);
                    Boolean keyValueContainsSaved = keyValue.Value.Contains(savedKeyValue.Value, 1e-6);
                    if (savedContainsKeyValue && keyValueContainsSaved) //stejna = identicka
                    {
                        state = eHoleState.Identical;
                        break;
                    }
                    else if (savedContainsKeyValue && !keyValueContainsSaved) //ulozena vetsi
                    {
                        state = eHoleState.Modified;
                        break;
                    }
                    else if (!savedContainsKeyValue && keyValueContainsSaved) //ulozena mensi
                    {
                        state = eHoleState.Modified;
                        break;
                    }
                }
                if (state == eHoleState.NotFound)
                {
                    addHoles.Add(keyValue.Key);
                }
            }

            // The holes currently hosted by the Robot panel are matched to addHoles by comparing a
            // box built from each hosted object's contour with the stored base box; a match with
            // both containments within 1e-6 is deleted.
            RobotSelection hostedHoles = ((RobotObjObject)_strategy.Structure.Objects.Get(rsaId)).GetHostedObjects();
            for (int holeIdx = 1; holeIdx <= hostedHoles.Count; holeIdx++)
            {
                RobotObjObject rsaHole = (RobotObjObject)_strategy.Structure.Objects.Get(hostedHoles.Get(holeIdx));
                List<Point3D> points = [];
                if (rsaHole.Main.Geometry is RobotGeoContour rsaGeom)
                {
                    for (int segIdx = 1; segIdx <= rsaGeom.Segments.Count; segIdx++)
                    {
                        // Only P1 of each segment is collected, so for arc segments the bulge
                        // between start points is not part of the box; hosted objects without
                        // contour geometry give a box from no points.
                        points.Add(RobotGeoPoint3D2Point3D(((IRobotGeoSegment)rsaGeom.Segments.Get(segIdx)).P1));
                    }
                }
                Box3D bbox = new(points);
                if (addHoles.Any(h => bboxModifiedHoles[h].Contains(bbox, 1e-6) && bbox.Contains(bboxModifiedHoles[h], 1e-6)))
                {
                    RemoveObject(rsaHole.Number);
                }
            }

            // Incoming holes without a base counterpart are built as new Robot contours under a
            // freshly allocated number and appended to the panel's hosted objects; a hole that
            // returns 0 is not hosted.
            foreach (Contour holeContour in deleteHoles)
            {
                Int64 rsaObjId = CreateRobotContour(holeContour, incomingPanel.Id, userBarsId, userObjsId, (nodeId, edgeIndex, objNumber) =>
                {
                    Import.SessionData.SmxNodesOnRsaEdgesIdMap.AddMap(nodeId, new EdgeInfo { EdgeIndexFrom1 = edgeIndex, ObjectRsaId = objNumber });
                    Import.SessionData.SmxNodesOnRsaObjectsIdMap.AddMap(nodeId, objNumber);
                });
                if (rsaObjId > 0)
                {
                    SetRSAHost(rsaObjId, rsaId);
                }
            }
        }

        /// <summary>
        /// Reads the host's current hosted-object selection, adds the hosted number and writes the
        /// selection back, so earlier hosted objects are kept. Both numbers are converted to Int32,
        /// and if the host lookup yields null nothing is changed.
        /// </summary>
        private void SetRSAHost(Int64 hosted, Int64 host)
        {
            Int32 rsaId = System.Convert.ToInt32(host);
            RobotObjObject rsaObjHost = (RobotObjObject)_strategy.Structure.Objects.Get(rsaId);
            if (rsaObjHost != null)
            {
                RobotSelection hostedObjects = rsaObjHost.GetHostedObjects();
                rsaId = System.Convert.ToInt32(hosted);
                hostedObjects.AddOne(rsaId);
                rsaObjHost.SetHostedObjects(hostedObjects);
            }
        }

        /// <summary>
        /// Applies the panel's stored local axis system to each Robot face: first the X direction
        /// as a vector on all faces, then a second pass that flips DirZ on faces whose resulting Z
        /// axis does not match the stored one.
        /// </summary>
        private void SetRsaPanelsLocalDirectionXandDirZ(Panel panel,
                IEnumerable<RobotObjObject> rsaPanels)
        {
            // LocalDirectionX is read as nine numbers separated by single spaces; the first three
            // are used as the X direction vector and the last three as the expected Z axis, so "1
            // 0 0 0 1 0 0 0 1" describes the global axes. Any other count, for example from
            // doubled spaces, skips the whole method.
            string[] values = panel.LocalDirectionX.Split(' ');
            if (values.Count() == 9)
            {
                Double lxx = 1, lxy = 0, lxz = 0,
                    lyx = 0, lyy = 1, lyz = 0,
                    lzx = 0, lzy = 0, lzz = 1;
                // Parsing uses the invariant culture and float number style, so decimals must use
                // a point; if any one of the nine values fails to parse, no panel is changed.
                if (Double.TryParse(values[0], System.Globalization.NumberStyles.Float,
                        CultureInfo.InvariantCulture, out lxx) &&
                    Double.TryParse(values[1], System.Globalization.NumberStyles.Float,
                        CultureInfo.InvariantCulture, out lxy) &&
                    Double.TryParse(values[2], System.Globalization.NumberStyles.Float,
                        CultureInfo.InvariantCulture, out lxz) &&
                    Double.TryParse(values[3], System.Globalization.NumberStyles.Float,
                        CultureInfo.InvariantCulture, out lyx) &&
                    Double.TryParse(values[4], System.Globalization.NumberStyles.Float,
                        CultureInfo.InvariantCulture, out lyy) &&
                    Double.TryParse(values[5], System.Globalization.NumberStyles.Float,
                        CultureInfo.InvariantCulture, out lyz) &&
                    Double.TryParse(values[6], System.Globalization.NumberStyles.Float,
                        CultureInfo.InvariantCulture, out lzx) &&
                    Double.TryParse(values[7], System.Globalization.NumberStyles.Float,
                        CultureInfo.InvariantCulture, out lzy) &&
                    Double.TryParse(values[8], System.Globalization.NumberStyles.Float,
                        CultureInfo.InvariantCulture, out lzz))
                {
                    // nastavit DirXdirections as vector, zbylá dir zustava v 0,0,0 na X=0,Y=0,Z=0
                    // a pak v cyklu projit vsechny direction Z jestli neni na 0,0,0 znamena to ze uz 
                    // to je napocitane a je to co by melo byt, pokud je tam 0,0,0 pak vim ze by se tam melo dat
                    // to co jsem nastavil, protoze je to nonsense v sense projekce na sebe.
                    // nejdriv je potreba nastavit dirX  pak to teprve dojede
                    foreach (RobotObjObject rsaPanel in rsaPanels)
                    {
                        rsaPanel.Main.Attribs.SetDirX(
                            IRobotObjLocalXDirDefinitionType.I_ODT_Vector, lxx, lxy, lxz);
                        rsaPanel.Update();
                    }

                    // The second pass starts only after every face has its X direction and has
                    // been updated; the third vector returned by GetLCS is compared component by
                    // component with the expected Z axis, using a tolerance of 1e-12.
                    foreach (RobotObjObject rsaPanel in rsaPanels)
                    {
                        RobotGeoPoint3D point1 = new RobotGeoPoint3DClass();
                        RobotGeoPoint3D point2 = new RobotGeoPoint3DClass();
                        RobotGeoPoint3D point3 = new RobotGeoPoint3DClass();
                        rsaPanel.Main.Attribs.GetLCS(point1, point2, point3);
                        if (Math.Abs(point3.X - lzx) > 1e-12
                            || Math.Abs(point3.Y - lzy) > 1e-12
                            || Math.Abs(point3.Z - lzz) > 1e-12)
                        {//oznaceno jako spatne, dopocitat jinak
                            // A mismatch toggles DirZ between 0 and 1 and updates the object; the
                            // axes are not read back afterwards, so one flip is all that is tried.
                            // Example: expected Z (0,0,1) with GetLCS giving (0,0,-1) flips DirZ
                            // once.
                            if (rsaPanel.Main.Attribs.DirZ == 0)
                            {
                                rsaPanel.Main.Attribs.DirZ = 1;
                            }
                            else
                            {
                                rsaPanel.Main.Attribs.DirZ = 0;
                            }
                            rsaPanel.Update();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Settnu labely pro vystuhy
        /// </summary>
        /// <param name="panel">Reinforcement plate from Allplan</param>
        /// <param name="rsaPanels"></param>
        private void SetRsaPanelsReinfLabels(Panel panel,
            IEnumerable<RobotObjObject> rsaPanels)
        {
            // Chooses the Robot structural type and labels from the SMX structural type; whichever
            // case applies is applied to every face object of the panel.
            switch (panel.StructuralType)
            {
                case PanelStructuralType.Panel:
                    {
                        foreach (RobotObjObject rsaPanel in rsaPanels)
                        {
                            // Panel faces become meshed objects with the predefined reinforcement
                            // label for mesh generation only and the predefined rigid-plate
                            // deflection calculation model.
                            rsaPanel.StructuralType = IRobotObjectStructuralType.I_OST_Meshed;
                            rsaPanel.SetLabel(IRobotLabelType.I_LT_PANEL_REINFORCEMENT, 
                                Import.Structure.Labels.GetPredefinedName(
                                IRobotPredefinedLabel.I_PRL_PANEL_REINFORCEMENT_ONLY_MESH_GEN));
                            rsaPanel.SetLabel(IRobotLabelType.I_LT_PANEL_CALC_MODEL, 
                                Import.Structure.Labels.GetPredefinedName(
                                IRobotPredefinedLabel.I_PRL_PANEL_DEFLECTION_CONTROL_AS_RIGID_PLATE));
                        }
                        break;
                    }
                case PanelStructuralType.Shell:
                    {
                        foreach (RobotObjObject rsaPanel in rsaPanels)
                        {
                            // Shell differs from Panel only in the Robot structural type and in
                            // using the predefined bending deflection calculation model.
                            rsaPanel.StructuralType = IRobotObjectStructuralType.I_OST_Shell;
                            rsaPanel.SetLabel(IRobotLabelType.I_LT_PANEL_REINFORCEMENT, 
                                Import.Structure.Labels.GetPredefinedName(
                                IRobotPredefinedLabel.I_PRL_PANEL_REINFORCEMENT_ONLY_MESH_GEN));
                            rsaPanel.SetLabel(IRobotLabelType.I_LT_PANEL_CALC_MODEL,
                                Import.Structure.Labels.GetPredefinedName(
                                IRobotPredefinedLabel.I_PRL_PANEL_DEFLECTION_CONTROL_BENDING));
                        }
                        break;
                    }
                case PanelStructuralType.Cladding:
                    {
                        // Maps each cladding type to the first available label name having that
                        // type; a name listed as available whose label Get returns null is created
                        // and stored first, so its data can be read.
                        Dictionary<IRobotCladdingType, String> calcModelLabelNames = [];
                        RobotNamesArray labelNames = Import.Structure.Labels.GetAvailableNames(
                            IRobotLabelType.I_LT_CLADDING);
                        for (int labelNameIdx = 1;
                            labelNameIdx <= labelNames.Count; labelNameIdx++)
                        {
                            String name = labelNames.Get(labelNameIdx);
                            IRobotLabel label = Import.Structure.Labels.Get(
                                IRobotLabelType.I_LT_CLADDING, name);
                            if (label == null)
                            {
                                label = Import.Structure.Labels.Create(
                                    IRobotLabelType.I_LT_CLADDING, name);
                                Import.Structure.Labels.Store(label);
                            }

                            IRobotCladdingData cladding = label.Data as IRobotCladdingData;
                            if (cladding != null
                                && !calcModelLabelNames.ContainsKey(cladding.Type))
                                calcModelLabelNames.Add(cladding.Type, name);
                        }
                        foreach (RobotObjObject rsaPanel in rsaPanels)
                        {
                            // Cladding faces become generic 2D objects; an AnalyzeAs other than
                            // Wall or Slab leaves the cladding label unset.
                            rsaPanel.StructuralType = IRobotObjectStructuralType.I_OST_GENERAL_2D;
                            if (panel.AnalyzeAs == AnalyzeAs.Wall)
                            {
                                // The indexer throws KeyNotFoundException when none of the
                                // available cladding labels has the wall type; the slab branch
                                // behaves the same way.
                                String cladWallLabelName = calcModelLabelNames[
                                    IRobotCladdingType.I_CT_WALL];
                                rsaPanel.SetLabel(IRobotLabelType.I_LT_CLADDING, cladWallLabelName);
                            }
                            else if (panel.AnalyzeAs == AnalyzeAs.Slab)
                            {
                                String cladSlabLabelName = calcModelLabelNames[
                                    IRobotCladdingType.I_CT_SLAB];
                                rsaPanel.SetLabel(IRobotLabelType.I_LT_CLADDING, cladSlabLabelName);
                            }
                        }
                        break;
                    }
                default:
                    {
                        // Any other structural type only sets the generic 2D object type and
                        // assigns no labels.
                        foreach (RobotObjObject rsaPanel in rsaPanels)
                        {
                            rsaPanel.StructuralType = IRobotObjectStructuralType.I_OST_GENERAL_2D;
                        }
                        break;
                    }
            }
        }


        /// <summary>
        /// Vrati velikost prvku site pro dany typ modelu
        /// </summary>
        /// <param name="diameter">diameter soumernicovy model bounding boxu</param>
        /// <returns></returns>
        private Double GetMeshElemSizeForModelDiameter(Double diameter)
        {
            // A fortieth of the bounding-box diagonal is mapped to a nearby value of the series
            // 0.1, 0.2, 0.5, 1, 2, 5, 10, 20, 50. Example: a diagonal of 30 gives 0.75, which is
            // below 0.85 and yields 0.5. Diagonals below 2 give 0, so the caller keeps its mesh
            // settings.
            Double sizePerRSize = diameter / 40.0;
            if (sizePerRSize < 0.05)
            {
                return 0;
            }
            if (sizePerRSize < 0.15)
            {
                return 0.1;
            }
            if (sizePerRSize < 0.4)
            {
                return 0.2;
            }
            if (sizePerRSize < 0.85)
            {
                return 0.5;
            }
            if (sizePerRSize < 1.5)
            {
                return 1.0;
            }
            if (sizePerRSize < 4.0)
            {
                return 2.0;
            }
            if (sizePerRSize < 8.5)
            {
                return 5.0;
            }
            if (sizePerRSize < 15.0)
            {
                return 10.0;
            }
            if (sizePerRSize < 40.0)
            {
                return 20.0;
            }
            if (sizePerRSize < 85.0)
            {
                return 50.0;
            }

            // Reached when a fortieth of the diagonal is 85 or more, that is a diagonal of 3400 or
            // more; the caller then leaves the mesh settings alone.
            return 0;
        }

        //Získá rámovou desku objekt a přidá jí odpovídající konstrukci
        private RobotObjObject AttribPanel(Int64 iObj, Int64 panelSectionId, String panelName)
        {
            // Meshed is set to 1 on every face object; IsObjectAPanel relies on this flag to
            // recognise panels when the structure is exported again.
            Int32 rsaId = System.Convert.ToInt32(iObj);
            RobotObjObject mshObject = 
                (RobotObjObject)_strategy.Structure.Objects.Get(rsaId);
            mshObject.Main.Attribs.Meshed = 1;
            // Thickness label and name are only set when the section id exists in the input data;
            // otherwise the object keeps its default name template and thickness.
            if (Import.SmxInput.Data.PanelSectionsById.ContainsKey(panelSectionId))
            {
                mshObject.SetLabel(
                    IRobotLabelType.I_LT_PANEL_THICKNESS,
                    Import.Labels.EnsureThicknessLabel(panelSectionId));
                // A null or empty panel name falls back to the template "%s_%n"; a non-empty name
                // becomes the template itself.
                if (panelName != null)
                {
                    if (panelName != "")
                    {
                        mshObject.NameTemplate = panelName;
                    }
                    else
                    {
                        mshObject.NameTemplate = "%s_%n";
                    }
                }
                else
                {
                    mshObject.NameTemplate = "%s_%n";
                }
            }
            // Update stores the changes before the object is returned to the caller and passed to
            // the later label steps.
            mshObject.Update();
            return mshObject;
        }

        /// <summary>
        /// Converts contour to Robot contour, returns 0 if the contour can not be created
        /// </summary>
        /// <param name="contour"></param>
        /// <param name="userBarsId"></param>
        /// <param name="userObjsId"></param>
        /// <param name="reactor"></param>
        /// <param name="rsaContourId"></param>
        /// <returns></returns>
        private Int64 CreateRobotContour(Contour contour, Int64 Id, IdMap1ToN userBarsId, IdMap1ToN userObjsId,
            Action<Int64, Int32, Int64> reactor, Int64 rsaContourId = 0)
        {

            // Nodes include the intermediate tessellation nodes of arcs, which is why the arc
            // branch below jumps over a whole arc at once.
            List<Int64> nodes = contour.GetNodesWithTessellation().ToList();

            // A non-zero rsaContourId means an existing Robot object is rewritten in place; this
            // flag skips number allocation and sends even an arc-free contour through the segment
            // branch, where the existing geometry is cleared and refilled.
            Boolean userIdexceptions = rsaContourId != 0;

            if (!userIdexceptions)
            {
                if (userBarsId != null && userObjsId != null)
                {
                    // A user-assigned Robot number for this SMX id takes precedence; only the
                    // first entry of the 1-to-N map is used.
                    if (userObjsId.BySmxId.ContainsKey(Id))
                    {
                        rsaContourId = userObjsId.BySmxId[Id].First().NativeId;
                    }
                    if (rsaContourId == 0)
                    {
                        // Otherwise the next free number is advanced past numbers reserved in
                        // either user map. Example: free number 10 with 10 and 11 reserved gives
                        // 12.
                        rsaContourId = Import.Structure.Objects.FreeNumber;
                        while (userBarsId.ByNativeId.ContainsKey(rsaContourId) ||
                            userObjsId.ByNativeId.ContainsKey(rsaContourId))
                        {
                            rsaContourId++;
                        }
                    }
                }
                else
                {
                    rsaContourId = Import.Structure.Objects.FreeNumber;
                }

                // The chosen number is then advanced while an object with it exists, skipping
                // reserved numbers again after each step; this also moves a user-assigned number
                // forward when Robot already uses it.
                Int32 rsaIdInc = System.Convert.ToInt32(rsaContourId);
                while (Import.Structure.Objects.Exist(rsaIdInc) != 0)
                {
                    rsaContourId += 1;
                    while (userBarsId != null && userObjsId != null &&
                           (userBarsId.ByNativeId.ContainsKey(rsaContourId) ||
                           userObjsId.ByNativeId.ContainsKey(rsaContourId)))
                    {
                        rsaContourId++;
                    }
                    rsaIdInc = System.Convert.ToInt32(rsaContourId);
                }
            }

            // Arcs are indexed by start node; ToDictionary throws ArgumentException if two arcs of
            // the contour share a start node.
            Dictionary<Int64, CurveArc> arces = contour.Curves
               .Where(c => c is CurveArc).Select(c => ((CurveArc)c))
               .ToDictionary(c => c.StartNode);


            if (arces.Count == 0 && !userIdexceptions)
            {
                //Ulkládám čáry do konktury
                for (int node1Idx = 0; node1Idx < nodes.Count; node1Idx++)
                {
                    // Edge i runs from node i to node i+1, and the last edge closes back to the
                    // first node; for nodes A B C D the calls report A and B on edge 1, B and C on
                    // edge 2, C and D on edge 3, D and A on edge 4.
                    reactor.Invoke(nodes[node1Idx], node1Idx + 1, rsaContourId);
                    reactor.Invoke(nodes[(node1Idx + 1) % nodes.Count], node1Idx + 1, rsaContourId);
                }
                // The callback has already run at this point, so the session maps receive the
                // nodes even when the contour is then rejected and 0 returned; a node id missing
                // from the input data throws KeyNotFoundException here.
                List<Point3D> point3Ds = nodes.Select(n => SMXModel.Node2Point3D(Import.SmxInput.Data.NodesById[n])).ToList();
                if (IsContourOK(point3Ds))
                {
                    CreateRobotContourWithoutArces(rsaContourId,
                        point3Ds);
                }
                else
                {
                    rsaContourId = 0;
                }
            }
            else
            {
                // Builds an ordered list of segment descriptions, either a CurveArc for an arc
                // starting at the current node or a two-node array for a straight edge; the list
                // length after each addition is the 1-based edge index given to the callback.
                List<Object> contourGeometryByNodeIndexDescription = [];
                int nodeIdx = 0;
                while (nodeIdx < nodes.Count)
                {
                    if (arces.ContainsKey(nodes[nodeIdx]))
                    {
                        CurveArc arc = arces[nodes[nodeIdx]];

                        contourGeometryByNodeIndexDescription.Add(arc);

                        reactor.Invoke(arc.StartNode, contourGeometryByNodeIndexDescription.Count, rsaContourId);
                        reactor.Invoke(arc.EndNode, contourGeometryByNodeIndexDescription.Count, rsaContourId);

                        // Removing the arc keeps a repeated start node later in the node list from
                        // being read as the same arc again.
                        arces.Remove(nodes[nodeIdx]);

                        // The tessellated arc covers Tessellation.Count nodes including both ends,
                        // so the index jumps to the arc's end node; with five tessellation nodes
                        // starting at index 2 the next index is 6.
                        nodeIdx = nodeIdx + (arc.Tessellation.Count - 1);
                        continue;
                    }
                    else
                    {
                        // The modulo wraps the last straight edge back to the first node of the
                        // list.
                        Int64[] lineGeomDesc = [nodes[nodeIdx], nodes[(nodeIdx + 1) % nodes.Count]];
                        contourGeometryByNodeIndexDescription.Add(lineGeomDesc);
                        reactor.Invoke(lineGeomDesc[0], contourGeometryByNodeIndexDescription.Count, rsaContourId);
                        reactor.Invoke(lineGeomDesc[1], contourGeometryByNodeIndexDescription.Count, rsaContourId);
                        nodeIdx++;
                        continue;
                    }
                }

                Int32 rsaIdIterable = System.Convert.ToInt32(rsaContourId);
                // With one segment or none, no object is created or changed and 0 is returned.
                if (contourGeometryByNodeIndexDescription.Count() > 1)
                {
                    RobotObjObject rsaObj;
                    RobotGeoContour rsaGeom;
                    // For a rewrite the existing object's contour geometry is cleared and
                    // reinitialised, then refilled below; for a new object a fresh contour
                    // component is made by the component factory.
                    if (userIdexceptions)
                    {
                        rsaObj = Import.RobotAccess.Structure.Objects.Get(rsaIdIterable) as RobotObjObject;
                        rsaGeom = (RobotGeoContour)rsaObj.Main.Geometry;
                        rsaGeom.Clear();
                        rsaGeom.Initialize();
                    }
                    else
                    {
                        rsaGeom = (RobotGeoContour)Import.RobotAccess.CmpntFactory.Create(
                        IRobotComponentType.I_CT_GEO_CONTOUR);
                    }
                    foreach (Object description in contourGeometryByNodeIndexDescription)
                    {
                        if (description is CurveArc)
                        {
                            CurveArc arc = (CurveArc)description;

                            RobotGeoSegmentArc rsaArc = (RobotGeoSegmentArc)Import.RobotAccess.CmpntFactory.Create(
                                IRobotComponentType.I_CT_GEO_SEGMENT_ARC);

                            // Arc segments are defined by the arc's start node as P1 and its third
                            // node as P2, both read from the SMX input data.
                            Point3D arcStartPointNode = Geometry.GetCooridinates(arc.StartNode, Import.SmxInput.Data);
                            Point3D arcThirdPointNode = Geometry.GetCooridinates(arc.Arc3rdNode, Import.SmxInput.Data);

                            Double[] array = [arcStartPointNode.X, arcStartPointNode.Y, arcStartPointNode.Z];
                            OffsetWithVector(arcStartPointNode, Import.OffsetVector, ref array);
                            rsaArc.P1.Set(array[0], array[1], array[2]);

                            array = [arcThirdPointNode.X, arcThirdPointNode.Y, arcThirdPointNode.Z];
                            rsaArc.P2.Set(array[0], array[1], array[2]);

                            rsaArc.Div.IsAnalytical = true;

                            rsaGeom.Add(rsaArc);
                        }
                        else if (description is long[])
                        {
                            long[] nodesDescription = (long[])description;

                            RobotGeoSegmentLine rsaLine = (RobotGeoSegmentLine)Import.RobotAccess.CmpntFactory.Create(
                                IRobotComponentType.I_CT_GEO_SEGMENT_LINE);

                            // A straight edge contributes only its start node, shifted by the
                            // import offset vector, as P1 of a line segment.
                            Point3D linePoint = Geometry.GetCooridinates(nodesDescription[0], Import.SmxInput.Data);
                            Double[] array = [linePoint.X, linePoint.Y, linePoint.Z];
                            OffsetWithVector(linePoint, Import.OffsetVector, ref array);
                            rsaLine.P1.Set(array[0], array[1], array[2]);

                            rsaGeom.Add(rsaLine);
                        }
                    }
                    rsaGeom.Initialize();

                    // A new object is created under the chosen number only now, after its geometry
                    // is complete; a rewrite fetches the existing object again and assigns the
                    // rebuilt geometry to it.
                    if (!userIdexceptions)
                    {
                        rsaObj = Import.Structure.Objects.Create(rsaIdIterable);
                    }
                    else
                    {
                        rsaObj = Import.RobotAccess.Structure.Objects.Get(rsaIdIterable) as RobotObjObject;
                    }

                    rsaObj.Main.Geometry = rsaGeom;
                    rsaObj.Initialize();
                }
                else
                {
                    rsaContourId = 0;
                }
            }

            // Returns the Robot number used, or 0 when the contour was rejected and nothing was
            // created.
            return rsaContourId;
        }

        /// <summary>
        /// Validuje jestli kontura ma spravne odsazeni a jsou platne vektory z prvnich trech bodu
        /// </summary>
        /// <param name="contour"></param>
        /// <returns></returns>
        private Boolean IsContourOK(IEnumerable<Point3D> contour)
        {
            // Accepts the contour when, after its first two points, some later point is not
            // collinear with them: the cross product of the normalised directions from the second
            // point must exceed Geometry.Eps. Example: (0,0,0), (1,0,0), (2,0,0) is rejected, and
            // adding (1,1,0) gives a cross product of length 1 and is accepted; fewer than three
            // points always fail.
            Boolean retVal = true;

            List<Point3D> firstTwoPoints = [];
            Vector3D normalVector = new(0, 0, 1);
            foreach (Point3D p3d in contour)
            {
                if (firstTwoPoints.Count < 2)
                {
                    firstTwoPoints.Add(p3d);
                }
                else
                {
                    Vector3D v1 = firstTwoPoints[0] - firstTwoPoints[1];
                    Vector3D v2 = p3d - firstTwoPoints[1];
                    v1.Normalize();
                    v2.Normalize();
                    if (Vector3D.CrossProduct(v1, v2).Length > Geometry.Eps)
                    {
                        firstTwoPoints.Add(p3d);
                        normalVector = Vector3D.CrossProduct(v1, v2);
                        normalVector.Normalize();
                        break;
                    }
                }
            }
            if (firstTwoPoints.Count != 3)
            {
                retVal = false;
            }

            return retVal;
        }


        /// <summary>
        /// Creates a contour object from straight corners only, under the given number.
        /// </summary>
        private void CreateRobotContourWithoutArces(Int64 iObj, IEnumerable<Point3D> contour)
        {
            // The points array is 1-based, hence the pre-increment below; each point is shifted by
            // the import offset vector before the array and the number are passed to
            // CreateContour.
            RobotPointsArray rpointsArray = (RobotPointsArray)Import.RobotAccess.CmpntFactory.Create(
                IRobotComponentType.I_CT_POINTS_ARRAY);
            rpointsArray.SetSize(contour.Count());
            Int32 idx = 0;
            foreach (Point3D point3d in contour)
            {
                Double[] array = [point3d.X, point3d.Y, point3d.Z];
                OffsetWithVector(point3d, Import.OffsetVector, ref array);
                rpointsArray.Set(++idx, array[0], array[1], array[2]);
            }
            Int32 rsaId = System.Convert.ToInt32(iObj);
            Import.Structure.Objects.CreateContour(rsaId, rpointsArray);
        }
        /// <summary>
        /// Builds a polyline object with one line segment per given point, that point shifted by
        /// the offset vector as the segment's P1, under the next free object number, and returns
        /// the number Robot reports for it.
        /// </summary>
        internal Int32 CreateRobotPolyline(Point3D[] point3D)
        {
            RobotGeoPolyline pline = (RobotGeoPolyline)Import.RobotAccess.CmpntFactory.Create(
                IRobotComponentType.I_CT_GEO_POLYLINE);
            for (int idx = 0; idx < point3D.Count(); idx++)
            {
                RobotGeoSegmentLine pl1 = (RobotGeoSegmentLine)Import.RobotAccess.CmpntFactory.Create(
                IRobotComponentType.I_CT_GEO_SEGMENT_LINE);

                Double[] array = [point3D[idx].X, point3D[idx].Y, point3D[idx].Z];
                OffsetWithVector(point3D[idx], Import.OffsetVector, ref array);
                pl1.P1.Set(array[0], array[1], array[2]);

                pline.Add(pl1);
            }
            pline.Initialize();
            Int32 rsaId = Import.Structure.Objects.FreeNumber;
            RobotObjObject rsaObject = Import.Structure.Objects.Create(rsaId);
            rsaObject.Main.Geometry = pline;
            // Meshed 0 keeps IsObjectAPanel from treating the polyline as a panel; no user-map
            // reservations are checked when its number is taken.
            rsaObject.Main.Attribs.Meshed = 0;
            rsaObject.Initialize();
            return rsaObject.Number;
        }


        /// <summary>
        /// Converts the number to Int32 and tests the object Robot returns for it.
        /// </summary>
        public Boolean IsObjectAPanel(Int64 objNum)
        {
            Int32 rsaId = System.Convert.ToInt32(objNum);
            return IsObjectAPanel((IRobotObjObject)Import.Structure.Objects.Get(rsaId));
        }

        /// <summary>
        /// A panel is any object whose geometry is a contour and whose Meshed flag is non-zero;
        /// faces made by AttribPanel have Meshed 1, polylines made by CreateRobotPolyline have 0.
        /// </summary>
        public static Boolean IsObjectAPanel(IRobotObjObject obj)
        {
            return obj.Main.Geometry.Type == IRobotGeoObjectType.I_GOT_CONTOUR
                && obj.Main.Attribs.Meshed != 0;
        }

        /// <summary>
        /// Follows the same number allocation, callback reporting and segment building as
        /// CreateRobotContour, but always allocates a number and creates a new object; it has no
        /// in-place rewrite branch.
        /// </summary>
        private Int64 UpdateRobotContour(Contour contour, Int32 Id, IdMap1ToN userBarsId, IdMap1ToN userObjsId,
            Action<long, int, long> reactor)
        {
            List<Int64> nodes = contour.GetNodesWithTessellation().ToList();

            Int64 rsaContourId = 0;
            if (userBarsId != null && userObjsId != null)
            {
                if (userObjsId.BySmxId.ContainsKey(Id))
                {
                    rsaContourId = userObjsId.BySmxId[Id].First().NativeId;
                }
                if (rsaContourId == 0)
                {
                    rsaContourId = Import.Structure.Objects.FreeNumber;
                    while (userBarsId.ByNativeId.ContainsKey(rsaContourId) ||
                        userObjsId.ByNativeId.ContainsKey(rsaContourId))
                    {
                        rsaContourId++;
                    }
                }
            }
            else
            {
                rsaContourId = Import.Structure.Objects.FreeNumber;
            }
            
            Int32 rsaIdInc = System.Convert.ToInt32(rsaContourId);
            while (Import.Structure.Objects.Exist(rsaIdInc) != 0)
            {
                rsaContourId += 1;
                while (userBarsId != null && userObjsId != null &&
                        (userBarsId.ByNativeId.ContainsKey(rsaContourId) ||
                        userObjsId.ByNativeId.ContainsKey(rsaContourId)))
                {
                    rsaContourId++;
                }
                rsaIdInc = System.Convert.ToInt32(rsaContourId);
            }

            Dictionary<Int64, CurveArc> arces = contour.Curves
               .Where(c => c is CurveArc).Select(c => ((CurveArc)c))
               .ToDictionary(c => c.StartNode);


            // Without arcs the points-array path is taken, reporting every edge to the callback
            // before IsContourOK decides whether anything is created.
            if (arces.Count == 0)
            {
                //Ulkládám čáry do konktury
                for (int node1Idx = 0; node1Idx < nodes.Count; node1Idx++)
                {
                    reactor.Invoke(nodes[node1Idx], node1Idx + 1, rsaContourId);
                    reactor.Invoke(nodes[(node1Idx + 1) % nodes.Count], node1Idx + 1, rsaContourId);
                }
                List<Point3D> point3Ds = nodes.Select(n => SMXModel.Node2Point3D(Import.SmxInput.Data.NodesById[n])).ToList();
                if (IsContourOK(point3Ds))
                {
                    CreateRobotContourWithoutArces(rsaContourId, 
                        point3Ds);
                }
                else
                {
                    rsaContourId = 0;
                }
            }
            else
            {
                List<Object> contourGeometryByNodeIndexDescription = [];
                int nodeIdx = 0;
                while (nodeIdx < nodes.Count)
                {
                    if (arces.ContainsKey(nodes[nodeIdx]))
                    {
                        CurveArc arc = arces[nodes[nodeIdx]];

                        contourGeometryByNodeIndexDescription.Add(arc);

                        reactor.Invoke(arc.StartNode, contourGeometryByNodeIndexDescription.Count, rsaContourId);
                        reactor.Invoke(arc.EndNode, contourGeometryByNodeIndexDescription.Count, rsaContourId);

                        arces.Remove(nodes[nodeIdx]);

                        nodeIdx = nodeIdx + (arc.Tessellation.Count - 1);
                        continue;
                    }
                    else
                    {
                        Int64[] lineGeomDesc = [nodes[nodeIdx], nodes[(nodeIdx + 1) % nodes.Count]];
                        contourGeometryByNodeIndexDescription.Add(lineGeomDesc);
                        reactor.Invoke(lineGeomDesc[0], contourGeometryByNodeIndexDescription.Count, rsaContourId);
                        reactor.Invoke(lineGeomDesc[1], contourGeometryByNodeIndexDescription.Count, rsaContourId);
                        nodeIdx++;
                        continue;
                    }
                }
                
                // As in CreateRobotContour, one segment or none returns 0 and creates nothing.
                if (contourGeometryByNodeIndexDescription.Count() > 1)
                {
                    RobotGeoContour rsaGeom = (RobotGeoContour)Import.RobotAccess.CmpntFactory.Create(
                        IRobotComponentType.I_CT_GEO_CONTOUR);
                    foreach (Object description in contourGeometryByNodeIndexDescription)
                    {
                        if (description is CurveArc)
                        {
                            CurveArc arc = (CurveArc)description;

                            RobotGeoSegmentArc rsaArc = (RobotGeoSegmentArc)Import.RobotAccess.CmpntFactory.Create(
                                IRobotComponentType.I_CT_GEO_SEGMENT_ARC);

                            Point3D arcStartPointNode = Geometry.GetCooridinates(arc.StartNode, Import.SmxInput.Data);
                            Point3D arcThirdPointNode = Geometry.GetCooridinates(arc.Arc3rdNode, Import.SmxInput.Data);

                            Double[] array = [arcStartPointNode.X, arcStartPointNode.Y, arcStartPointNode.Z];
                            OffsetWithVector(arcStartPointNode, Import.OffsetVector, ref array);
                            rsaArc.P1.Set(array[0], array[1], array[2]);

                            array = [arcThirdPointNode.X, arcThirdPointNode.Y, arcThirdPointNode.Z];
                            rsaArc.P2.Set(array[0], array[1], array[2]);

                            rsaArc.Div.IsAnalytical = true;

                            rsaGeom.Add(rsaArc);
                        }
                        else if (description is long[])
                        {
                            long[] nodesDescription = (long[])description;

                            RobotGeoSegmentLine rsaLine = (RobotGeoSegmentLine)Import.RobotAccess.CmpntFactory.Create(
                                IRobotComponentType.I_CT_GEO_SEGMENT_LINE);

                            Point3D linePoint = Geometry.GetCooridinates(nodesDescription[0], Import.SmxInput.Data);
                            Double[] array = [linePoint.X, linePoint.Y, linePoint.Z];
                            OffsetWithVector(linePoint, Import.OffsetVector, ref array);
                            rsaLine.P1.Set(array[0], array[1], array[2]);

                            rsaGeom.Add(rsaLine);
                        }
                    }
                    rsaGeom.Initialize();

                    Int32 rsaIdIterable = System.Convert.ToInt32(rsaContourId);
                    RobotObjObject rsaObj = Import.Structure.Objects.Create(rsaIdIterable);

                    rsaObj.Main.Geometry = rsaGeom;
                    rsaObj.Initialize();
                }
                else
                {
                    rsaContourId = 0;
                }
            }

            return rsaContourId;
        }

        /// <summary>
        /// Deletes the Robot object with this number; UpdatePanelGeometry uses it for hosted holes
        /// that match base holes absent from the incoming panel.
        /// </summary>
        internal void RemoveObject(int rsaId)
        {
            Import.Structure.Objects.Delete(rsaId);
        }

        /// <summary>
        /// Result of comparing one face or hole bounding box with the boxes of the other model in
        /// UpdatePanelGeometry; NotFound is the starting value and remains only when no related box
        /// is met.
        /// </summary>
        enum eHoleState
        {
            Identical,//: navazuji na rsaid, 
            Modified,//: hledam podle rsaid, nenajdu mazu, najdu odmazu a vytvorim novy 
            NotFound, //: hledam nove
        }


        /// <summary>
        /// Export ramovych desek do SMX
        /// </summary>
        internal void ExportPanelsToSmx()
        {
            //setting output smxFile
            Model outputModel = Export.SmxOutput;
            
            // All objects are read once; those passing IsObjectAPanel are keyed by number, and
            // every other object is kept as a hole candidate, whether or not it is hosted.
            var rsaAllObjects = RobotCollection2Enumerable<RobotObjObject>(
                            Export.Structure.Objects.GetAll());

            Dictionary<Int64, RobotObjObject> rsaPanels = rsaAllObjects
                        .Where(o => IsObjectAPanel(o))
                        .ToDictionary(o => Convert.ToInt64(o.Number));

            HashSet<Int64> rsaPanelsIds = new(rsaPanels.Keys);

            // FindRsaHolesForPanels later keeps only those candidates whose host is one of the
            // panels.
            Dictionary<Int64, RobotObjObject> rsaHoles = rsaAllObjects
                        .Where(o => !rsaPanelsIds.Contains(o.Number))
                        .ToDictionary(o => Convert.ToInt64(o.Number));

            MessageStartElementsProcess(typeof(Panel), rsaPanels.Count);

            // The selection filter applies only to panels; grouping by the negated number gives
            // one group per panel, and that negative key is the id the output model is searched by
            // below.
            IEnumerable<IGrouping<Int32, RobotObjObject>> rsaObjByAllPlateIdGroups = rsaPanels.Values
                    .Where(panelRsa => Export.Settings.SelectionMode == ExportSettings.ExportSelectionMode.ExportAll
                        || Export.Settings.ObjectsSelection.Contains(panelRsa.Number))
                    .GroupBy(panelRsa => -panelRsa.Number);

            // Holes are resolved against all panels, including those outside the selection, but
            // only holes of panels in the groups are read in the loop.
            Dictionary<Int64, List<Int64>> rsaHolesFromRsaPanelId = FindRsaHolesForPanels(rsaPanels, rsaHoles);

            foreach (IGrouping<Int32, RobotObjObject> tp in rsaObjByAllPlateIdGroups)
            {
                Int64 plateNumber = tp.Key;
                List<RobotObjObject> holeObjectsRsa = [];

                foreach (Int32 panelNumber in tp.Select(p => p.Number))
                {
                    if (rsaHolesFromRsaPanelId.ContainsKey(panelNumber))
                    {
                        holeObjectsRsa.AddRange(
                            rsaHolesFromRsaPanelId[panelNumber]
                            .Select(n => ((RobotObjObject)Export.Structure.Objects.Get(Convert.ToInt32(n))))
                            );
                    }
                }

                //pokud existuje rsaPanel, vnutím do té kontury, co do ní patří, kdyby neexistoval
                if (outputModel.Data.PanelsById.TryGetValue(plateNumber, out Panel rebarPlate))
                {
                    // An existing output panel with this id is removed and replaced by a clone, so
                    // its other data are kept while geometry and attributes are rewritten; the
                    // clone is added back at the end of the loop.
                    outputModel.Data.Panels.Remove(rebarPlate);
                    rebarPlate = (Panel)rebarPlate.Clone();
                }
                else
                {
                    rebarPlate = new Panel();
                }
                ExportPanelGeometry(tp, holeObjectsRsa, rebarPlate);
                ExportPanelAttribs(tp, rebarPlate);
                // Every Robot number of the group is stored on the SMX panel.
                rebarPlate.SetSmxRobotIds(tp.Select(o => Convert.ToInt64(o.Number)));
                outputModel.Data.Panels.Add(rebarPlate);
            }

            MessageEndElementsProcess(typeof(Panel));
        }

        /// <summary>
        /// Groups hole candidates by the panel they are hosted on; objects whose Host is not a key
        /// of rsaPanels are left out, and each panel's list keeps the order in which the candidates
        /// are enumerated.
        /// </summary>
        private Dictionary<Int64, List<Int64>> FindRsaHolesForPanels(Dictionary<Int64, RobotObjObject> rsaPanels, Dictionary<Int64, RobotObjObject> rsaHoles)
        {
            Dictionary<Int64, List<Int64>> holesByPanel = [];
            foreach (RobotObjObject rsaHole in rsaHoles.Values)
            {
                if (rsaPanels.TryGetValue(rsaHole.Host, out RobotObjObject panelsRsa))
                {
                    if (!holesByPanel.ContainsKey(panelsRsa.Number))
                    {
                        holesByPanel.Add(panelsRsa.Number, []);
                    }
                    holesByPanel[panelsRsa.Number].Add(rsaHole.Number);
                }
            }
            return holesByPanel;
        }

        private void ExportPanelGeometry(IEnumerable<RobotObjObject> rsaPanels,
            IEnumerable<RobotObjObject> rsaHoles, Panel panel)
        {
            // Each panel object with contour geometry becomes one face; objects with any other
            // geometry are skipped.
            panel.Faces = [.. rsaPanels
            .Where(p => p.Main.Geometry is RobotGeoContour)
            .Select(p => RsaContour2SmxContour((RobotGeoContour)p.Main.Geometry))];

            //Holes
            foreach (RobotObjObject rsaHole in rsaHoles)
            {
                IRobotGeoObject geometry = rsaHole.Main.Geometry;
                // Circles become two half-circle arcs. Example: centre (0,0,0), P2 (1,0,0), P1
                // (0,1,0): the first arc runs from (1,0,0) to its reflection (-1,0,0) through
                // (0,1,0), the second runs back through the reflection of P1, (0,-1,0).
                if (geometry.Type == IRobotGeoObjectType.I_GOT_CIRCLE)
                {
                    Contour newHoleContour = new();
                    IRobotGeoCircle geomRsaCircle = (IRobotGeoCircle)geometry;
                    RobotGeoPoint3D p1 = geomRsaCircle.P1;
                    RobotGeoPoint3D p3 = geomRsaCircle.P2;
                    RobotGeoPoint3D p2 = geomRsaCircle.P3;
                    RobotGeoPoint3D pc = geomRsaCircle.PC;
                    Double x1 = p1.X;
                    Double y1 = p1.Y;
                    Double z1 = p1.Z;
                    Double x3 = p3.X;
                    Double y3 = p3.Y;
                    Double z3 = p3.Z;
                    _ = p2.X;
                    _ = p2.Y;
                    _ = p2.Z;
                    Double xC = pc.X;
                    Double yC = pc.Y;
                    Double zC = pc.Z;
                    Vector3D v = new(x3 - xC, y3 - yC, z3 - zC);

                    RobotGeoPoint3D transposedP2 = new RobotGeoPoint3DClass();
                    // Reflecting P2 through the centre gives the point diametrically opposite it
                    // on the circle.
                    transposedP2.Set(xC - v.X, yC - v.Y, zC - v.Z);

                    Int64 node1Id = Export.SmxOutput.Data.EnsureNode(RobotGeoPoint3D2Point3D(p3)).Id;
                    Int64 node2Id = Export.SmxOutput.Data.EnsureNode(RobotGeoPoint3D2Point3D(transposedP2)).Id;
                    Int64 node3Id = Export.SmxOutput.Data.EnsureNode(RobotGeoPoint3D2Point3D(p1)).Id;
                    // Only the two arc end nodes are added to Nodes; the through points exist only
                    // as Arc3rdNode of the arcs.
                    newHoleContour.Nodes.Add(node1Id);
                    newHoleContour.Nodes.Add(node2Id);
                    CurveArc arc1 = new()
                    {
                        StartNode = node1Id,
                        EndNode = node2Id,
                        Arc3rdNode = node3Id,
                        Tessellation = null
                    };
                    newHoleContour.Curves.Add(arc1);
                    //opacny smer
                    v = new(x1 - xC, y1 - yC, z1 - zC);
                    // transposedP2 is reused for the reflection of P1, which is turned into a node
                    // right away.
                    transposedP2.Set(xC - v.X, yC - v.Y, zC - v.Z);
                    node3Id = Export.SmxOutput.Data.EnsureNode(RobotGeoPoint3D2Point3D(transposedP2)).Id;
                    CurveArc arc2 = new()
                    {
                        StartNode = node2Id,
                        EndNode = node1Id,
                        Arc3rdNode = node3Id,
                        Tessellation = null
                    };
                    newHoleContour.Curves.Add(arc2);
                    panel.Holes.Add(newHoleContour);
                }
                else if (geometry.Type == IRobotGeoObjectType.I_GOT_CONTOUR)
                {
                    // Contour holes are converted like faces; hosted objects of any other geometry
                    // type add no hole.
                    RobotGeoContour rsaGeom = (RobotGeoContour)geometry;
                    Contour hole = RsaContour2SmxContour(rsaGeom);
                    panel.Holes.Add(hole);
                }
            }
        }

        //Prevede jednu RSA konturu na SMX konturu
        public Contour RsaContour2SmxContour(RobotGeoContour rsaGeom)
        {
            // Each segment's start point becomes one contour node, in segment order; straight
            // segments add only that node, while arc segments also add a CurveArc.
            Contour retVal = new();
            for (int segIdx = 0; segIdx < rsaGeom.Segments.Count; segIdx++)
            {
                IRobotGeoSegment seg1 = (IRobotGeoSegment)rsaGeom.Segments.Get(segIdx + 1);
                RobotGeoPoint3D p1 = seg1.P1;
                Double x1 = p1.X;
                Double y1 = p1.Y;
                Double z1 = p1.Z;
                Int64 node1Id = Export.SmxOutput.Data.EnsureNode(RobotGeoPoint3D2Point3D(seg1.P1)).Id;

                retVal.Nodes.Add(node1Id);

                if (seg1 is IRobotGeoSegmentArc segArc1)
                {
                    //nemuzu se spolehnout na to, ze p0 se naladi na souradnice kruznice
                    //musim si tedy najit nasledujici bod, z te kontury a z ni si precist souradnice
                    IRobotGeoSegment seg2 = (IRobotGeoSegment)rsaGeom.Segments.Get(((segIdx + 1) % rsaGeom.Segments.Count) + 1);

                    // The next segment index wraps with the modulo: in a four-segment contour, an
                    // arc at index 3 takes its end node from segment 1, the first one.
                    Int64 node2Id = Export.SmxOutput.Data.EnsureNode(RobotGeoPoint3D2Point3D(seg2.P1)).Id;
                    RobotGeoPoint3D p0 = seg2.P1;
                    _ = p0.X;
                    _ = p0.Y;
                    _ = p0.Z;

                    // The arc's P2 becomes the third node; Tessellation is left null on the
                    // exported arc.
                    Int64 node3Id = Export.SmxOutput.Data.EnsureNode(RobotGeoPoint3D2Point3D(segArc1.P2)).Id;
                    RobotGeoPoint3D p2 = segArc1.P2;
                    _ = p2.X;
                    _ = p2.Y;
                    _ = p2.Z;
                    CurveArc arc1 = new()
                    {
                        StartNode = node1Id,
                        EndNode = node2Id,
                        Arc3rdNode = node3Id,
                        Tessellation = null
                    };
                    retVal.Curves.Add(arc1);
                }
            }
            return retVal;
        }

        /// <summary>
        /// Deletes the Robot objects of all panel delete actions in the plan.
        /// </summary>
        internal void DeletePanelsFromSmxActions(TransferPlan plan)
        {
            List<TransferAction> panelActions = plan.Actions
                    .Where(a => a.AffectedTable == ETable.Panels && a.Kind == TransferAction.ActionKind.Delete)
                    .ToList();

            MessageStartElementsProcess(typeof(Panel), panelActions.Count);
            // All deletions are gathered in one object selection and removed with a single
            // DeleteMany call.
            RobotSelection ros = Import.Structure.Selections.Create(
                IRobotObjectType.I_OT_OBJECT);
            foreach (var panelAction in panelActions)
            {
                // Int32.Parse throws if a base native id is null or not an integer, which ends the
                // method before anything is deleted.
                Int32 nativeId = Int32.Parse(plan.getBaseEntityNativeId(panelAction));
                ros.AddOne(nativeId);

            }
            Import.Structure.Objects.DeleteMany(ros);

            MessageEndElementsProcess(typeof(Panel));
        }
    }
}
