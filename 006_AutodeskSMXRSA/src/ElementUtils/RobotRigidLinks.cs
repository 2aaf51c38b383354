/*
 * Moves rigid links between SMX models and a Robot structure. On import, SMX rigid links are
 * grouped into connected node components, and each component becomes one Robot rigid-link
 * definition: a single master node plus a space-separated list of slave nodes, all under one
 * shared label made on demand. On export, each Robot definition is split back into one SMX link
 * per master–slave pair. The update path matches incoming components to base components through
 * the plan's node Modify actions. It keeps the Robot definitions of unchanged components, removes
 * all others and inserts changed or new components through the same routine as a plain import. In
 * both directions links are tagged with an id of the form rl:min:max, built from native node
 * numbers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;
using RobotOM;

namespace Autodesk.SMX.RSA.ElementUtils;

internal class RobotRigidLinks : RobotBaseUtil
{
    /// <summary>
    /// Label name that is reused when the label server reports it, or else created and stored.
    /// </summary>
    private const string _revitDefaultRigidLinkName = "RevitRigidLink";
    /// <summary>
    /// Placeholder master id; it is always replaced before use once a component has two or more
    /// nodes.
    /// </summary>
    private const int NULL_NODE_ID = -1;

    public RobotRigidLinks(SMXStrategy strategy) : base(strategy) { }

    internal void ImportRigidLinksFromSmx()
    {
        SMXModel smx = Import.SmxInput.Data;
        var sessionData = Import.SessionData;
        var rigidLinks = Import.Structure.Nodes.RigidLinks;

        // SMX ids of every node carrying a point support; supported nodes are preferred as
        // masters.
        var restraintedNodes = new HashSet<long>();
        foreach (var restraint in smx.PointSupports)
            restraintedNodes.Add(restraint.Node);

        // NOTE create rigid links from structurally independent components (for loads distribution)
        var components = RigidLink.FindRigidLinkedComponents(smx.RigidLinks).ToList();
        // The label is only looked up or created when there is at least one component; otherwise
        // it stays empty and is never used.
        string linkLabel = "";
        if (components.Count > 0)
        {
            linkLabel = EnsureRigidLinkLabel();
        }

        //---START-PROCESSING-ELEMENTS-IN-SMX-FILE---

        MessageStartElementsProcess(typeof(RigidLink), components.Count);

        foreach (var component in components)
        {
            // The message names the component by its node ids joined with single spaces, e.g. {3,
            // 5, 8} gives "3 5 8".
            MessageProcessElement(typeof(RigidLink), component.Aggregate("", (acc, s) => acc + " " + s.ToString()).Trim());
            InsertRigidLinkComponent(smx, sessionData, rigidLinks, linkLabel, restraintedNodes, component);
        }

        //---END-PROCESSING-ELEMENTS-IN-SMX-FILE----
        MessageEndElementsProcess(typeof(RigidLink));
    }

    /// <summary>
    /// Turns one component into one Robot definition and changes nodesSet in place. For {3, 5, 8}
    /// with a support on 5, master is 5 and slaves are 3 and 8. With no supports, master is the
    /// lowest id, 3. With supports on 5 and 8, a warning is sent, 8 is dropped from the set, master
    /// is 5 and the only slave is 3.
    /// </summary>
    private void InsertRigidLinkComponent(SMXModel smx, SessionData sessionData, RobotNodeRigidLinkServer rl, string rigidLinkLabel, HashSet<long> supportedNodes, HashSet<long> nodesSet)
    {
        var supportedNodesPresent = nodesSet.Where(n => supportedNodes.Contains(n)).ToList();
        if (supportedNodesPresent.Count > 1)
        {
            Import.Observer.Message(new ModelMessage()
            {
                Type = Message.MessageType.Warning,
                ModelMessageContent = ModelMessage.ModelMessageType.MultipleBoundaryConditionsOnSingleNode
            });
        }
        // Only the lowest supported id is kept; the other supported nodes leave the component
        // entirely, so they become neither master nor slave.
        if (supportedNodesPresent.Count > 1)
        {
            var minSupportedNode = supportedNodesPresent.Min();
            foreach (var supportNode in supportedNodesPresent)
            {
                if (supportNode != minSupportedNode)
                {
                    nodesSet.Remove(supportNode);
                }
            }
            supportedNodesPresent = [minSupportedNode];
        }

        // Components cut down to a single node, e.g. {5, 8} with both supported, create no Robot
        // definition.
        if (nodesSet.Count >= 2)
        {
            var supportedNodesAbsent = new List<long>(nodesSet.Where(n => !supportedNodes.Contains(n)));
            // NOTE for unsupported structurally independent cells, set master to some node (for robot)
            // by definition this situation can only occur within a single model,
            // so there is no possibilty of nothing being there in case of error data, as there is when updating
            long masterNodeId = NULL_NODE_ID;

            // After the trimming above, at most one supported node is left, so index 0 is the only
            // candidate.
            if (supportedNodesPresent.Count > 0)
            {
                masterNodeId = supportedNodesPresent[0];
            }
            else
            {
                // NOTE the condition nodesSet.Count >= 2 guarantees that supportedNodesAbsent has at least one element
                masterNodeId = supportedNodesAbsent.Min();
                supportedNodesAbsent.Remove(masterNodeId);
            }

            // NOTE convert slave nodes to native robot ids
            string slaves = string.Join(" ",
                supportedNodesAbsent
                .Select(n => sessionData.NodesIdMap.BySmxId[n].NativeId)
                .OrderBy(n => n)); // just so that it's not in arbitrary order

            var masterNodeNativeId = sessionData.NodesIdMap.BySmxId[masterNodeId].NativeId;

            // Each call tags every rigid link of the model, not only those of this component, with
            // the rl id of its end nodes' native numbers.
            foreach (var rigidLink in smx.RigidLinks)
            {
                var rsaNode1Number = sessionData.NodesIdMap.BySmxId[rigidLink.StartNode].NativeId;
                var rsaNode2Number = sessionData.NodesIdMap.BySmxId[rigidLink.EndNode].NativeId;
                string rigidLinkRobotId = GenerateRobotId(rsaNode1Number, rsaNode2Number);
                ExternalSmxParams.SetSmxRobotId(rigidLink, rigidLinkRobotId);
            }

            // Robot stores the definition under the master's native number, with the slaves as a
            // selection text such as "4 9 12".
            rl.Set(Convert.ToInt32(masterNodeNativeId), slaves, rigidLinkLabel);
        }
    }

    /// <summary>
    /// The id is order-independent: (12, 7) and (7, 12) both give "rl:7:12", so export and import
    /// produce matching ids.
    /// </summary>
    private static string GenerateRobotId(long rsaNode1Number, long rsaNode2Number)
    {
        return "rl:" + Math.Min(rsaNode1Number, rsaNode2Number).ToString()
            + ":" + Math.Max(rsaNode1Number, rsaNode2Number).ToString();
    }

    /// <summary>
    /// Returns the fixed name when the label server reports it as available for rigid links;
    /// otherwise creates and stores a new label and returns its name.
    /// </summary>
    private string EnsureRigidLinkLabel()
    {
        var labels = Import.Structure.Labels;
        if (labels.IsAvailable(IRobotLabelType.I_LT_NODE_RIGID_LINK, _revitDefaultRigidLinkName))
        { // NOTE the default revit rigid link exists - we conserve it for possible reuse
            return _revitDefaultRigidLinkName;
        }
        else
        {
            var createdLabel = labels.Create(IRobotLabelType.I_LT_NODE_RIGID_LINK, _revitDefaultRigidLinkName);
            if (createdLabel is not null)
            {
                labels.Store(createdLabel);
                return createdLabel.Name;
            }
            // Null is passed unchanged to callers as the label of every new definition.
            return null;
        }
    }

    /// <summary>
    /// Splits every Robot definition into one SMX link per slave, each pointing from the master
    /// node to that slave.
    /// </summary>
    internal void ExportRigidLinksToSmx()
    {
        var selection = _strategy.Structure.Selections.Create(IRobotObjectType.I_OT_NODE);
        var rigidLinks = Export.Structure.Nodes.RigidLinks;
        // Robot collections are indexed from 1 to Count inclusive.
        for (int i = 1; i <= rigidLinks.Count; ++i)
        {
            selection.Clear();

            var rlDef = rigidLinks.Get(i);
            int masterNumber = rlDef.Master;
            List<int> nodeNumbers = new();
            // NOTE one definition can have multiple slaves sets
            foreach (var slavesSet in rlDef.Slaves.Split(' ').Where(s => s.Trim().Length > 0))
            {
                // Each space-separated piece is parsed as Robot selection text, so one piece can
                // stand for several node numbers; all of them are collected as slaves.
                selection.FromText(slavesSet);
                var selCount = selection.Count;
                for (int si = 1; si <= selCount; ++si)
                {
                    int nodeNumber = selection.Get(si);
                    nodeNumbers.Add(nodeNumber);
                }
            }
            
            // NOTE unlike RFEM, in RSA each rigid link is composed of single master and many slaves.
            // it's more natural to create two RigidLinks in SMX: for each slave one RigidLink
            // instead of one RigidLink for many slaves
            // In addition, SMX defines rigid links, not rigid link components (= group of (structurally) connected rigid links)
            foreach (int slaveNodeNumber in nodeNumbers)
            {
                var rigidLink = new RigidLink();
                // EnsureSmxNode provides the SMX node for a Robot node, so links can refer to
                // nodes exported elsewhere.
                var startNode = _strategy.Nodes.EnsureSmxNode(Export.SmxOutput.Data, (RobotNode)_strategy.Structure.Nodes.Get(masterNumber));
                var endNode = _strategy.Nodes.EnsureSmxNode(Export.SmxOutput.Data, (RobotNode)_strategy.Structure.Nodes.Get(slaveNodeNumber));
                rigidLink.StartNode = startNode.Id;
                rigidLink.EndNode = endNode.Id;
                
                var idStr = GenerateRobotId(masterNumber, slaveNodeNumber);
                ExternalSmxParams.SetSmxRobotId(rigidLink, idStr);
                Export.SmxOutput.Data.AddRigidLink(rigidLink, false);
            }

        }
    }

    internal void ImportRigidLinksFromSmxActions(TransferPlan plan)
    {
        //---START-PROCESSING-ELEMENTS-IN-SMX-FILE---

        MessageStartElementsProcess(typeof(RigidLink), 0);

        // Components are computed for both models so that unchanged groups can keep their existing
        // Robot definitions.
        var baseLinkComponents = RigidLink.FindRigidLinkedComponents(plan.BaseModel.Data.RigidLinks);
        var incomingLinkComponents = RigidLink.FindRigidLinkedComponents(plan.IncomingModel.Data.RigidLinks);

        var baseNodeIdToBaseLinkComponent = new Dictionary<long, HashSet<long>>();
        foreach (var baseComp in baseLinkComponents)
        {
            foreach (var baseNode in baseComp)
            {
                // Dictionary.Add throws if a node id appears in two base components.
                baseNodeIdToBaseLinkComponent.Add(baseNode, baseComp);
            }
        }
        // Only one-to-one Modify actions on nodes count as a mapping from incoming node to base
        // node; ToDictionary throws if one incoming id occurs twice.
        var incomingNodeIdToBaseNodeId = plan.Actions
            .Where(a => a.AffectedTable == ETable.Node)
            .Where(a => a.Kind == TransferAction.ActionKind.Modify)
            .Where(a => a.BaseSmxIds.Count == 1 && a.IncomingSmxIds.Count == 1)
            .ToDictionary(a => a.IncomingSmxIds.Single(), a => a.BaseSmxIds.Single());

        string linkLabel = "";
        if (incomingLinkComponents.Count() > 0)
        {
            linkLabel = EnsureRigidLinkLabel();
        }

        var restraintedNodes = new HashSet<long>();
        foreach (var restraint in plan.IncomingModel.Data.PointSupports)
            restraintedNodes.Add(restraint.Node);

        var newRigidLinkComponents = new List<HashSet<long>>();
        var preservedRobotNativeIds = new HashSet<long>();
        foreach (var incomingLinkComponent in incomingLinkComponents)
        {
            // Null stands for a node with no base counterpart or with a counterpart outside every
            // base component; the comparer compares components by reference.
            var referencedBaseLinkComponents = new HashSet<HashSet<long>>(new Comp());
            foreach (var incomingNodeId in incomingLinkComponent)
            {
                if (incomingNodeIdToBaseNodeId.TryGetValue(incomingNodeId, out var baseNodeId))
                {
                    if (baseNodeIdToBaseLinkComponent.TryGetValue(baseNodeId, out var baseLinkComponent))
                    {
                        referencedBaseLinkComponents.Add(baseLinkComponent);
                    }
                    else //NOTE new link (can safely add to the end of collection, as if this was the first time)
                    {
                        referencedBaseLinkComponents.Add(null);
                    }
                }
                else
                {
                    referencedBaseLinkComponents.Add(null);
                }
            }

            // A single entry means either every node is new (null) or every node maps into the
            // same base component.
            if (referencedBaseLinkComponents.Count == 1)
            {
                var theOnlyBaseComponent = referencedBaseLinkComponents.Single();
                if (theOnlyBaseComponent == null)
                {
                    newRigidLinkComponents.Add(incomingLinkComponent);
                }
                else
                {
                    // When all nodes map into one base component and both sets have the same size,
                    // the group is treated as unchanged.
                    if (incomingLinkComponent.Count == theOnlyBaseComponent.Count)
                    {
                        // Native numbers of the base component's nodes are decoded from their
                        // stored robot ids; Value throws if a node's id cannot be decoded.
                        preservedRobotNativeIds.UnionWith(referencedBaseLinkComponents.Single().Select(n => (long)RobotNodes.DecodeNodeNumberFromRobotId(ExternalSmxParams.GetSmxRobotId(plan.BaseModel.Data.NodesById[n])).Value));
                    }
                    else
                    {
                        newRigidLinkComponents.Add(incomingLinkComponent);
                    }
                }
            }
            else if (referencedBaseLinkComponents.Count > 1)
            {
                // A component that mixes base components, or mixes them with new nodes, is rebuilt
                // as a new definition.
                newRigidLinkComponents.Add(incomingLinkComponent);
            }
        }

        var allLinks = Import.Structure.Nodes.RigidLinks;

        // NOTE the iteration removes links not preserved in incoming model, these include both links that don't appear
        // or rigid link components that are different
        for (int i = allLinks.Count; i >= 1; --i)
        {
            var rlDef = allLinks.Get(i);
            int masterNumber = rlDef.Master;

            if (!preservedRobotNativeIds.Contains(masterNumber))
            {
                // Definitions are keyed by master only. Walking from the end means a removal never
                // shifts an index that is still to be visited.
                allLinks.Remove(i);
            }
        }

        // New and changed components are inserted after the removals, using the incoming model's
        // data and supports.
        foreach (var rigidLinkComponent in newRigidLinkComponents)
        {
            InsertRigidLinkComponent(plan.IncomingModel.Data, Import.SessionData, Import.Structure.Nodes.RigidLinks, linkLabel, restraintedNodes, rigidLinkComponent);
        }

        //---END-PROCESSING-ELEMENTS-IN-SMX-FILE---
        MessageEndElementsProcess(typeof(RigidLink));
    }

    // NOTE compares link components by reference
    private class Comp : IEqualityComparer<HashSet<long>>
    {
        /// <summary>
        /// Reference equality lets components with equal contents still count as distinct, and null
        /// equals only null.
        /// </summary>
        public bool Equals(HashSet<long> x, HashSet<long> y)
        {
            return ReferenceEquals(x, y);
        }

        public int GetHashCode(HashSet<long> obj)
        {
            // HashSet does not override GetHashCode, so this is the default per-instance hash,
            // consistent with the reference equality above.
            return obj.GetHashCode();
        }
    }
}
