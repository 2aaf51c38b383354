/*
 * Cuts an SMX structural model down to its selected elements, then prunes whatever only the
 * removed elements referred to. ReduceModelToSelection may run support detection first. It then
 * deletes unselected bars, panels, loads and supports. After that it drops rigid links left
 * without a host bar, then unreferenced nodes, unused sections, panel sections and support types,
 * and unused materials, and finally clears the Selected flags. The order matters because each pass
 * reads the collections left by the passes before it. Ids are gathered first and removed with one
 * Remove call per collection.
 */
using Autodesk.SMX.Core.Schema;
using Autodesk.SMX.Core;
using Autodesk.SMX.Tools.BoundaryCondition;
using System.Linq;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Autodesk.SMX.Tools.Analyzer
{
    public class ModelAnalyzer
    {
        /// <summary>
        /// The model is changed in place. Support detection runs before any removal, so it works on
        /// the full model whatever is selected.
        /// </summary>
        public static void ReduceModelToSelection(SMXModel model, bool detectSupports)
        {
            if (detectSupports)
            {
                var boundaryDetector = new BoundaryConditionDetector();
                boundaryDetector.DetectSupports(model);
            }

            // Rigid links, nodes, types and materials are pruned after this step, so they are
            // judged only against the elements that survive it.
            RemoveUnSelectedElements(model);
            RemoveNotUsedRigidLinks(model);
            RemoveNotUsedNodes(model);
            RemoveNotUsedTypes(model);
            RemoveNotUsedMaterials(model);
            ClearSelectedFlag(model);
        }

        private static void RemoveUnSelectedElements(SMXModel model)
        {
            // ToList collects the ids before RemoveBars runs, so the deferred Where query is not
            // enumerated while the collection is being changed; the same holds for each line
            // below.
            model.RemoveBars(model.Bars.Where(o => !o.Selected).Select(o => o.Id).ToList());
            model.RemovePanels(model.Panels.Where(o => !o.Selected).Select(o => o.Id).ToList());
            model.RemoveLoads(model.Loads.Where(o => !o.Selected).Select(o => o.Id).ToList());
            model.RemovePointSupports(model.PointSupports.Where(o => !o.Selected).Select(o => o.Id).ToList());
            model.RemoveLineSupports(model.LineSupports.Where(o => !o.Selected).Select(o => o.Id).ToList());
            model.RemoveAreaSupports(model.AreaSupports.Where(o => !o.Selected).Select(o => o.Id).ToList());
        }

        /// <summary>
        /// A link is removed only when it has a Hosts list and none of its hosts is a remaining
        /// bar. For example, hosts [5, 9] with only bar 9 left keeps the link, and with neither
        /// left removes it. An empty list also removes it, while a null list keeps it.
        /// </summary>
        private static void RemoveNotUsedRigidLinks(SMXModel model)
        {
            List<long> rigidLinkIdsToRemove = new List<long>();
            foreach (RigidLink rigidLink in model.RigidLinks)
            {
                List<int> hosts = ExternalParameters.GetSmxAttributeListInt(rigidLink, "Hosts");
                if (hosts != null)
                {
                    bool hasHost = false;
                    foreach (int host in hosts)
                    {
                        // The first host found among the bars is enough to keep the link, so the
                        // loop stops there.
                        if (model.BarsById.ContainsKey(host))
                        {
                            hasHost = true;
                            break;
                        }
                    }

                    if (!hasHost)
                        rigidLinkIdsToRemove.Add(rigidLink.Id);
                }
            }

            model.RemoveRigidLinks(rigidLinkIdsToRemove);
        }

        private static void RemoveNotUsedNodes(SMXModel model)
        {
            // The used set is built from the elements still present, so a node referenced only by
            // removed elements falls out here.
            HashSet<long> nodesInUse = GetUsedNodes(model);

            var nodeIdsToRemove = new List<long>();
            foreach (Node node in model.Nodes)
            {
                if (!nodesInUse.Contains(node.Id))
                    nodeIdsToRemove.Add(node.Id);
            }
            model.RemoveNodes(nodeIdsToRemove);
        }

        /// <summary>
        /// Collects node ids from every remaining element kind into one set, so a node shared by
        /// several elements is recorded once.
        /// </summary>
        private static HashSet<long> GetUsedNodes(SMXModel model)
        {
            HashSet<long> nodesInUse = new HashSet<long>();
            GetUsedNodesBars(model, nodesInUse);
            GetUsedNodesPanels(model, nodesInUse);
            GetUsedNodesLoads(model, nodesInUse);
            GetUsedNodesSupports(model, nodesInUse);
            GetUsedNodesRigidLinks(model, nodesInUse);
            return nodesInUse;
        }

        /// <summary>
        /// Runs after RemoveNotUsedRigidLinks, so only the endpoints of surviving links keep their
        /// nodes.
        /// </summary>
        private static void GetUsedNodesRigidLinks(SMXModel model, HashSet<long> nodesInUse)
        {
            foreach (RigidLink rigidLink in model.RigidLinks)
            {
                nodesInUse.Add(rigidLink.StartNode);
                nodesInUse.Add(rigidLink.EndNode);
            }
        }

        /// <summary>
        /// Area supports add every node of their contour, including tessellation nodes, not just
        /// the corner nodes.
        /// </summary>
        private static void GetUsedNodesSupports(SMXModel model, HashSet<long> nodesInUse)
        {
            foreach (PointSupport support in model.PointSupports)
                nodesInUse.Add(support.Node);
            foreach (LineSupport support in model.LineSupports)
            {
                foreach (int nodeId in support.Nodes)
                    nodesInUse.Add(nodeId);
            }
            foreach (AreaSupport support in model.AreaSupports)
            {
                foreach (int nodeId in support.Contour.GetNodesWithTessellation())
                    nodesInUse.Add(nodeId);
            }
        }

        /// <summary>
        /// Loads of types other than point, line and area add no nodes.
        /// </summary>
        private static void GetUsedNodesLoads(SMXModel model, HashSet<long> nodesInUse)
        {
            foreach (Load load in model.Loads)
            {
                if (load is PointLoad)
                    nodesInUse.Add(((PointLoad)load).Node);
                else if (load is LineLoad)
                {
                    foreach (int nodeId in ((LineLoad)load).Nodes)
                        nodesInUse.Add(nodeId);
                }
                else if (load is AreaLoad)
                {
                    AreaLoad areaLoad = (AreaLoad)load;
                    foreach (int nodeId in areaLoad.Contour.GetNodesWithTessellation())
                        nodesInUse.Add(nodeId);
                    // Besides its contour, an area load keeps its three Node1Id–Node3Id nodes,
                    // even when they are not on the contour.
                    nodesInUse.Add(areaLoad.Node1Id);
                    nodesInUse.Add(areaLoad.Node2Id);
                    nodesInUse.Add(areaLoad.Node3Id);
                }
            }
        }

        private static void GetUsedNodesPanels(SMXModel model, HashSet<long> nodesInUse)
        {
            foreach (Panel panel in model.Panels)
            {
                // Face nodes and the nodes of each hole contour are pooled before being added, so
                // nodes that exist only on holes are kept too.
                List<long> panelNodes = panel.GetAllFacesNodesWithTessallation().ToList();
                foreach (Contour hole in panel.Holes)
                {
                    panelNodes.AddRange(hole.GetNodesWithTessellation().ToList());
                }
                panelNodes.ForEach(o => nodesInUse.Add(o));
            }
        }

        private static void GetUsedNodesBars(SMXModel model, HashSet<long> nodesInUse)
        {
            foreach (Bar bar in model.Bars)
            {
                bar.GetAllNodesWithTessallation().ToList().ForEach(o => nodesInUse.Add(o));
                // A neutral node id of zero or below is skipped and never marks a node as used.
                if (bar.StartNeutralNode > 0)
                    nodesInUse.Add(bar.StartNeutralNode);
                if (bar.EndNeutralNode > 0)
                    nodesInUse.Add(bar.EndNeutralNode);
            }
        }

        private static void RemoveNotUsedTypes(SMXModel model)
        {
            // Each pass keeps a type only if a remaining element of the matching kind points to it
            // by id.
            RemoveNotUsedSections(model);
            RemoveNotUsedPanelSections(model);
            RemoveNotUsedPointSupportTypes(model);
            RemoveNotUsedLineSupportTypes(model);
            RemoveNotUsedAreaSupportTypes(model);
        }

        /// <summary>
        /// Returns the ids of items that are absent from usedIds, reading each item's Id through
        /// Element. For example, usedIds {1, 3} with items 1, 2 and 3 gives {2}.
        /// </summary>
        private static HashSet<long> GetNotUsedIds<T>(HashSet<long> usedIds, ObservableCollection<T> elements)
        {
            HashSet<long> notUsedIds = new HashSet<long>();
            foreach (T item in elements)
            {
                Element element = item as Element;
                if (!usedIds.Contains(element.Id))
                    notUsedIds.Add(element.Id);
            }
            return notUsedIds;
        }

        private static void RemoveNotUsedSections(SMXModel model)
        {
            HashSet<long> usedSectionIds = new HashSet<long>();
            foreach (Bar bar in model.Bars)
            {
                usedSectionIds.Add(bar.SectionId);
            }
            // Sections referred to only by removed bars end up in the not-used set.
            HashSet<long> notUsedSectionIds = GetNotUsedIds(usedSectionIds, model.Sections);
            model.RemoveSections(notUsedSectionIds);
        }

        private static void RemoveNotUsedPanelSections(SMXModel model)
        {
            HashSet<long> usedPanelSectionIds = new HashSet<long>();
            foreach (Panel panel in model.Panels)
            {
                usedPanelSectionIds.Add(panel.PanelSectionId);
            }
            HashSet<long> notUsedPanelSectionIds = GetNotUsedIds(usedPanelSectionIds, model.PanelSections);
            model.RemovePanelSections(notUsedPanelSectionIds);
        }

        /// <summary>
        /// ReduceModelToSelection calls this after RemoveNotUsedTypes, so a material used only by a
        /// deleted panel section is removed as well.
        /// </summary>
        private static void RemoveNotUsedMaterials(SMXModel model)
        {
            HashSet<long> usedMaterialIds = new HashSet<long>();
            foreach (Bar bar in model.Bars)
            {
                usedMaterialIds.Add(bar.MaterialId);
            }
            // Materials are collected from panel sections rather than from panels, and only the
            // panel sections that survived pruning are seen here.
            foreach (PanelSection panelSection in model.PanelSections)
            {
                usedMaterialIds.Add(panelSection.MaterialId);
            }
            HashSet<long> notUsedMaterialIds = GetNotUsedIds(usedMaterialIds, model.Materials);
            model.RemoveMaterials(notUsedMaterialIds);
        }

        private static void RemoveNotUsedPointSupportTypes(SMXModel model)
        {
            HashSet<long> usedPointSupportTypeIds = new HashSet<long>();
            foreach (PointSupport support in model.PointSupports)
            {
                usedPointSupportTypeIds.Add(support.PointSupportTypeId);
            }
            // Point support types are matched through PointSupportTypeId on the remaining point
            // supports; line and area support types follow the same pattern below.
            HashSet<long> notUsedPointSupportIds = GetNotUsedIds(usedPointSupportTypeIds, model.PointSupportTypes);
            model.RemovePointSupportTypes(notUsedPointSupportIds);
        }

        private static void RemoveNotUsedLineSupportTypes(SMXModel model)
        {
            HashSet<long> usedLineSupportTypeIds = new HashSet<long>();
            foreach (LineSupport support in model.LineSupports)
            {
                usedLineSupportTypeIds.Add(support.LineSupportTypeId);
            }
            HashSet<long> notUsedLineSupportIds = GetNotUsedIds(usedLineSupportTypeIds, model.LineSupportTypes);
            model.RemoveLineSupportTypes(notUsedLineSupportIds);
        }

        private static void RemoveNotUsedAreaSupportTypes(SMXModel model)
        {
            HashSet<long> usedAreaSupportTypeIds = new HashSet<long>();
            foreach (AreaSupport support in model.AreaSupports)
            {
                usedAreaSupportTypeIds.Add(support.AreaSupportTypeId);
            }
            HashSet<long> notUsedAreaSupportIds = GetNotUsedIds(usedAreaSupportTypeIds, model.AreaSupportTypes);
            model.RemoveAreaSupportTypes(notUsedAreaSupportIds);
        }

        /// <summary>
        /// Every bar, panel, load and support still present was selected, so resetting the flag
        /// leaves the reduced model with nothing marked as selected.
        /// </summary>
        private static void ClearSelectedFlag(SMXModel model)
        {
            foreach (var bar in model.Bars)
               bar.Selected = false;
            foreach (var panel in model.Panels)
                panel.Selected = false;
            foreach (var load in model.Loads)
                load.Selected = false;
            foreach (var support in model.PointSupports)
                support.Selected = false;
            foreach (var support in model.LineSupports)
                support.Selected = false;
            foreach (var support in model.AreaSupports)
                support.Selected = false;
        }
    }
}
