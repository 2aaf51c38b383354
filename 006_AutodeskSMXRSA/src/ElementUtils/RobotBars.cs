/*
 * Moves bar elements between an SMX model and a Robot structure in both directions. On import, a
 * geometry pass creates Robot bars through a RobotStructureCache: it allocates bar numbers, splits
 * non-straight bars into one Robot bar per tessellation segment, records SMX-to-Robot id maps and
 * collects end releases and superbar candidates. A later settings pass reads those maps back and
 * applies releases, type, section, material, name, gamma and member type labels. Plan-driven
 * variants handle insert, update and delete actions, each action guarded so one failure doesn't
 * stop the rest. Export walks the Robot bars and rebuilds SMX bars from their labels.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;
using RobotOM;

namespace Autodesk.SMX.RSA.ElementUtils
{
    /// <summary>
    /// All state used here comes through members of RobotBaseUtil (Import, Export, _strategy and
    /// the message helpers). The methods are separate passes that share data only through the id
    /// maps, the session BarsIdMap and the releases dictionary that a caller carries from a
    /// geometry pass to the matching settings pass.
    /// </summary>
    internal class RobotBars : RobotBaseUtil
    {
        /// <summary>
        /// These names have two roles. CreateSteelRDimLabelName joins them into steel member type
        /// label names, and ExportBarAnalyzeAsAndStructuralInstanceUsageToSmx matches them as
        /// prefixes when reading labels back. Changing one string changes both the labels written
        /// to Robot and how existing labels are decoded.
        /// </summary>
        private const string _rdimRevitColHanger = "RevitColHanger";
        private const string _rdimRevitColGravity = "RevitColGravity";
        private const string _rdimRevitColLateral = "RevitColLateral";
        private const string _rdimRevitColumn = "RevitColumn";
        private const string _rdimRevitGirder = "RevitGirder";
        private const string _rdimRevitHBracing = "RevitHBracing";
        private const string _rdimRevitJoist = "RevitJoist";
        private const string _rdimRevitPurlin = "RevitPurlin";
        private const string _rdimRevitBeam = "RevitBeam";
        private const string _rdimRevitVBracing = "RevitVBracing";
        private const string _rdimRevitKBracing = "RevitKBracing";
        private const string _rdimRevitBracing = "RevitBracing";
        private const string _rdimRevitMember = "RevitMember";
        /// <summary>
        /// Appended as a suffix by LateralStr for girders, joists, purlins, horizontal bracing and
        /// beams, and tested with EndsWith on export to recover AnalyzeAs.Lateral.
        /// </summary>
        private const string _rdimLateral = "Lateral";

        /// <summary>
        /// The constructor adds no state of its own; everything below reaches the model and
        /// structure through inherited members.
        /// </summary>
        public RobotBars(SMXStrategy strategy)
            : base(strategy)
        {
        }

        /// <summary>
        /// Creates Robot bars for every non-degenerate bar of Import.SmxInput.Data through the
        /// cache, resolving or creating end nodes with EnsureRsaNode. A straight bar becomes one
        /// Robot bar. A non-straight bar becomes one Robot bar per tessellation segment, unless its
        /// RobotSuperBar attribute is "1"; such bars are only returned in superBars for
        /// CreateSuperBars. releasesToSet maps each new Robot number to a [start, end] pair of
        /// release lists, which ImportBarsSettingsFromSmx consumes later.
        /// </summary>
        internal void ImportBarsGeometryFromSmx(
            RobotStructureCache cache,
            Dictionary<long, long> userNodesId,
            IdMap1ToN userBarsId,
            IdMap1ToN userObjsId,
            out Dictionary<long, IList<IList<long>>> releasesToSet,
            out IList<Bar> superBars)
        {
            // Both outputs are created fresh on each call, so they describe only this pass. An
            // input with no bars returns both empty.
            releasesToSet = new Dictionary<long, IList<IList<long>>>();
            superBars = new List<Bar>();

            MessageStartElementsProcess(typeof(Bar), Import.SmxInput.Data.Bars.Count);
            foreach (Bar bar in Import.SmxInput.Data.Bars)
            {
                // Bars that are too short CANNOT be imported.
                if (bar.IsDegenerated)
                {
                    // The foreign id is read only so the warning can name the element. The bar is
                    // stamped with the Robot id "-1" and gets no mapping, so later passes that
                    // walk BarsIdMap never reach it.
                    string foreignId = ( bar ).GetSmxAttribute( Import.SmxInput.Data.ForeignIdName );
                    AddMessageAboutIgnoredDegeneratedBarOnImport(bar, foreignId);
                    ExternalSmxParams.SetSmxRobotId(bar, "-1");
                    continue;
                }

                // The progress message uses the SMX id because no Robot number exists yet at this
                // point.
                MessageProcessElement(typeof(Bar), bar.Id);

                //Id of bar to create in RSA model.
                long barRsaId = 0;

                //Find initialy set bar id.
                if (userBarsId.BySmxId.ContainsKey(bar.Id))
                    barRsaId = userBarsId.BySmxId[bar.Id].First().NativeId;

                //If id cant't be resolved from arguments provided by plugin iteself.
                if (barRsaId == 0)
                {
                    //Get next available bar id.
                    barRsaId = Import.Structure.Bars.FreeNumber;
                    // The search starts at the structure's FreeNumber and skips numbers already
                    // claimed in either user map. For example, FreeNumber 10 with 10 in userBarsId
                    // and 11 in userObjsId gives 12. A preset number from userBarsId bypasses the
                    // search, but a preset NativeId of 0 counts as unresolved and also triggers
                    // it.
                    while (userBarsId.ByNativeId.ContainsKey(barRsaId) || userObjsId.ByNativeId.ContainsKey(barRsaId))
                        barRsaId++;
                }

                // Straight bars need only their two end nodes. Every other bar goes through the
                // superbar test or the tessellation split below.
                if (bar.IsStraight)
                {
                    long smxStartNodeRsaId = Import.Nodes.EnsureRsaNode(cache, bar.StartNode, userNodesId);
                    long smxEndNodeRsaId = Import.Nodes.EnsureRsaNode(cache, bar.EndNode, userNodesId);
                    // Robot calls take int numbers. Convert.ToInt32 throws OverflowException for
                    // any value outside the Int32 range, and nothing in this method catches it.
                    int barRsaIdRsa = Convert.ToInt32(barRsaId);
                    int smxStartNodeRsaIdRsa = Convert.ToInt32(smxStartNodeRsaId);
                    int smxEndNodeRsaIdRsa = Convert.ToInt32(smxEndNodeRsaId);
                    // Only the number and the two end nodes are given here; the other three
                    // arguments are left empty or zero. Section, material, releases and the
                    // remaining settings are applied in the settings pass, which finds the bar by
                    // number in Import.Structure.
                    cache.AddBar(barRsaIdRsa, smxStartNodeRsaIdRsa, smxEndNodeRsaIdRsa, "", "", 0);

                    //Create map between smx bar id and rsa bar id in mapping container. Pass that container to session.
                    if (!userBarsId.BySmxId.ContainsKey(bar.Id))
                        userBarsId.AddMap(bar.Id, barRsaId);
                    // The session map receives the pair even when userBarsId already held it.
                    // ImportBarsSettingsFromSmx walks exactly this map to decide which Robot bars
                    // to configure.
                    Import.SessionData.BarsIdMap.AddMap(bar.Id, barRsaId);

                    //Set external parameters for current bar: RobotId
                    ExternalSmxParams.SetSmxRobotIds(bar, new[] { barRsaId });

                    // Releases are recorded only when both ends carry exactly six values. A null
                    // or differently sized list on either end leaves the bar out of releasesToSet,
                    // and the settings pass then leaves its releases label alone.
                    if (null != bar.StartReleases && null != bar.EndReleases
                        && 6 == bar.StartReleases.Count && 6 == bar.EndReleases.Count)
                    {
                        // The pair is always ordered start then end. The settings pass passes
                        // index 0 as start and index 1 as end to SetRobotBarReleases.
                        releasesToSet.Add(barRsaId, new List<IList<long>>
                        {
                            bar.StartReleases,
                            bar.EndReleases
                        });
                    }

                    //Get next bar id for next element.
                    do
                    {
                        // The do-while moves at least one past the number just used and keeps
                        // going past reserved ones. For example, after 12 with 13 reserved in
                        // userObjsId, the next candidate is 14.
                        barRsaId++;
                    } while (userBarsId.ByNativeId.ContainsKey(barRsaId) || userObjsId.ByNativeId.ContainsKey(barRsaId));
                }
                else
                {
                    bool isSuperBar = false;
                    // A non-straight bar counts as a superbar only when the attribute is exactly
                    // the string "1". That is the value ExportBarsToSmx writes for Robot
                    // superbars, so exported superbars are recognised on re-import.
                    if ("1" == (bar).GetSmxAttribute( "RobotSuperBar" ))
                    {
                        isSuperBar = true;
                    }

                    if (isSuperBar)
                    {
                        // Superbars get no number, mapping or releases in this pass.
                        // CreateSuperBars later builds them from the simple bars that join their
                        // tessellation nodes.
                        superBars.Add(bar);
                    }
                    else
                    {
                        List<long> barRsaIds = new List<long>();
                        // A tessellation of n nodes yields n-1 segments, and segment i joins nodes
                        // i-1 and i. For example, four nodes give three Robot bars with
                        // consecutive free numbers such as 12, 13 and 14. Fewer than two nodes
                        // creates no bar, and the SMX bar then receives an empty id list.
                        for (int i = 1; i < bar.Tessellation.Count; i++)
                        {
                            long smxStartNodeRsaId = Import.Nodes.EnsureRsaNode(cache, bar.Tessellation[i - 1], userNodesId);
                            long smxEndNodeRsaId = Import.Nodes.EnsureRsaNode(cache, bar.Tessellation[i], userNodesId);
                            int barRsaIdRsa = Convert.ToInt32(barRsaId);
                            int smxStartNodeRsaIdRsa = Convert.ToInt32(smxStartNodeRsaId);
                            int smxEndNodeRsaIdRsa = Convert.ToInt32(smxEndNodeRsaId);
                            cache.AddBar(barRsaIdRsa, smxStartNodeRsaIdRsa, smxEndNodeRsaIdRsa, "", "", 0);

                            //Create map between smx bar id and rsa bar id in mapping container. Pass that container to session.
                            if (!(userBarsId.BySmxId.ContainsKey(bar.Id) && userBarsId.ByNativeId.ContainsKey(barRsaId)))
                                userBarsId.AddMap(bar.Id, barRsaId);
                            Import.SessionData.BarsIdMap.AddMap(bar.Id, barRsaId);

                            //Add new rsa bar id to Temporary rsa bars ids list.
                            barRsaIds.Add(barRsaId);

                            if (null != bar.StartReleases && null != bar.EndReleases
                                && 6 == bar.StartReleases.Count && 6 == bar.EndReleases.Count)
                            {
                                // The bar's releases are split across the chain. The first segment
                                // gets the start releases with an all-zero end, the last segment
                                // gets an all-zero start with the end releases, and inner segments
                                // are not recorded. With segments 12, 13 and 14: 12 → [start,
                                // zeros], 13 → nothing, 14 → [zeros, end].
                                if (1 == i)
                                {
                                    releasesToSet.Add(barRsaId, new List<IList<long>>
                                    {
                                        bar.StartReleases,
                                        new List<long>{0,
                                            0,
                                            0,
                                            0,
                                            0,
                                            0}
                                    });
                                }
                                else if (bar.Tessellation.Count - 1 == i)
                                {
                                    releasesToSet.Add(barRsaId, new List<IList<long>>
                                    {
                                        new List<long> {0,
                                            0,
                                            0,
                                            0,
                                            0,
                                            0},
                                        bar.EndReleases
                                    });
                                }
                            }

                            //Get next bar id for next element.
                            do
                            {
                                barRsaId++;
                            } while (userBarsId.ByNativeId.ContainsKey(barRsaId) || userObjsId.ByNativeId.ContainsKey(barRsaId));
                        }

                        //Set external parameters for current bar: RobotId
                        ExternalSmxParams.SetSmxRobotIds(bar, barRsaIds);
                    }
                }
            }

            MessageEndElementsProcess(typeof(Bar));
        }

        /// <summary>
        /// Returns a number that is at least FreeNumber and greater than every existing bar number.
        /// For example, FreeNumber 3 with bars 1, 2 and 7 in the structure gives 8. The plan-driven
        /// insert uses this value as its start, while ImportBarsGeometryFromSmx starts from
        /// FreeNumber directly.
        /// </summary>
        private Int32 GetFreeNumber()
        {
            int freeNumber = Import.Structure.Bars.FreeNumber;

            IRobotCollection barIds = Import.Structure.Bars.GetAll();
            // The collection is read with indexes 1 to Count inclusive, and each bar is fetched
            // twice with Get(i).
            for (int i = 1; i <= barIds.Count; i++)
            {
                if (( ( RobotBar )barIds.Get(i) ).Number >= freeNumber)
                {
                    freeNumber = ( ( RobotBar )barIds.Get(i) ).Number + 1;
                }
            }
            return freeNumber;
        }

        /// <summary>
        /// Plan-driven counterpart of ImportBarsGeometryFromSmx for Insert actions on the Bar
        /// table. Each action runs in its own try block, so a failing bar is passed to
        /// HandleImportException and the remaining actions still run. releasesToSet collects
        /// entries from all actions for InsertBarsSettingsFromSmxActions.
        /// </summary>
        internal void InsertBarsGeometryFromSmxActions(
            TransferPlan plan,
            RobotStructureCache cache,
            Dictionary<long, long> userNodesId,
            IdMap1ToN userBarsId,
            IdMap1ToN userObjsId,
            out Dictionary<long, IList<IList<long>>> releasesToSet)
        {
            releasesToSet = new Dictionary<long, IList<IList<long>>>();

            // ToList evaluates the filter once, so the count given to the start message and the
            // loop below see the same actions.
            var barInsertActions = plan.Actions
                .Where(a => a.AffectedTable == ETable.Bar &&
                    TransferAction.ActionKind.Insert == a.Kind)
                    .ToList();

            MessageStartElementsProcess(typeof(Bar), barInsertActions.Count);
            foreach (TransferAction barAction in barInsertActions)
            {
                try
                {
                    InsertBarGeometryFromSmxAction(plan, cache, userNodesId, userBarsId, userObjsId, releasesToSet, barAction);
                }
                catch (Exception exc)
                {
                    Import.HandleImportException(plan, barAction, exc);
                }
            }
            MessageEndElementsProcess(typeof(Bar));
        }

        /// <summary>
        /// Does one iteration of the import loop for the action's incoming bar, with two
        /// differences in the code. The number search starts from GetFreeNumber instead of
        /// FreeNumber. Non-straight bars are always split into segments, with no RobotSuperBar
        /// test, so superbars are not set aside here.
        /// </summary>
        private void InsertBarGeometryFromSmxAction(
            TransferPlan plan,
            RobotStructureCache cache,
            Dictionary<long, long> userNodesId,
            IdMap1ToN userBarsId,
            IdMap1ToN userObjsId,
            Dictionary<long, IList<IList<long>>> releasesToSet,
            TransferAction barAction)
        {
            // The cast throws if the incoming entity is not a Bar. The calling loop reports that
            // through HandleImportException.
            Bar smxBarIncoming = ( Bar )plan.getIncomingEntity(barAction);

            // Bars that are too short CANNOT be imported.
            if (smxBarIncoming.IsDegenerated)
            {
                // This warning is built from the plan and action rather than from a foreign id,
                // unlike the direct import path.
                AddMessageAboutIgnoredDegeneratedBarOnUpdate(plan, barAction);
                ExternalSmxParams.SetSmxRobotId(smxBarIncoming, "-1");
                return;
            }

            // The SMX id is reported because the Robot number is only decided below.
            MessageProcessElement(typeof(Bar), smxBarIncoming.Id);

            //Id of bar to create in RSA model.
            long barRsaId = 0;

            //Find initialy set bar id.
            if (userBarsId.BySmxId.ContainsKey(smxBarIncoming.Id))
                barRsaId = userBarsId.BySmxId[smxBarIncoming.Id].First().NativeId;

            //If id cant't be resolved from arguments provided by plugin iteself.
            if (barRsaId == 0)
            {
                //Get next available bar id.
                barRsaId = GetFreeNumber();
                // Same skipping rule as the direct import: numbers in either user map are passed
                // over, and a preset NativeId of 0 counts as unresolved.
                while (userBarsId.ByNativeId.ContainsKey(barRsaId) || userObjsId.ByNativeId.ContainsKey(barRsaId))
                    barRsaId++;
            }

            if (smxBarIncoming.IsStraight)
            {
                long smxStartNodeRsaId = Import.Nodes.EnsureRsaNode(cache, smxBarIncoming.StartNode, userNodesId);
                long smxEndNodeRsaId = Import.Nodes.EnsureRsaNode(cache, smxBarIncoming.EndNode, userNodesId);
                int barRsaIdRsa = Convert.ToInt32(barRsaId);
                int smxStartNodeRsaIdRsa = Convert.ToInt32(smxStartNodeRsaId);
                int smxEndNodeRsaIdRsa = Convert.ToInt32(smxEndNodeRsaId);
                // The cache receives only the number and end nodes; InsertBarSettingsFromSmxAction
                // applies everything else later by looking the number up in the session map.
                cache.AddBar(barRsaIdRsa, smxStartNodeRsaIdRsa, smxEndNodeRsaIdRsa, "", "", 0);

                //Create map between smx bar id and rsa bar id in mapping container. Pass that container to session.
                if (!userBarsId.BySmxId.ContainsKey(smxBarIncoming.Id))
                    userBarsId.AddMap(smxBarIncoming.Id, barRsaId);
                // Every created bar goes into the session map. InsertBarSettingsFromSmxAction
                // later looks up all Robot numbers for this SMX id there.
                Import.SessionData.BarsIdMap.AddMap(smxBarIncoming.Id, barRsaId);

                //Set external parameters for current bar: RobotId
                ExternalSmxParams.SetSmxRobotIds(smxBarIncoming, new[] { barRsaId });

                // Same rule as the direct import: a [start, end] pair is recorded only when both
                // ends hold exactly six values.
                if (null != smxBarIncoming.StartReleases && null != smxBarIncoming.EndReleases
                    && 6 == smxBarIncoming.StartReleases.Count && 6 == smxBarIncoming.EndReleases.Count)
                {
                    releasesToSet.Add(barRsaId, new List<IList<long>>
                    {
                        smxBarIncoming.StartReleases,
                        smxBarIncoming.EndReleases
                    });
                }

                //Get next bar id for next element.
                do
                {
                    // Advances past the used number and any reserved ones, as in the import loop.
                    barRsaId++;
                } while (userBarsId.ByNativeId.ContainsKey(barRsaId) || userObjsId.ByNativeId.ContainsKey(barRsaId));
            }
            else
            {
                List<long> barRsaIds = new List<long>();
                // Each consecutive pair of tessellation nodes becomes one Robot bar with its own
                // number, e.g. three nodes give two bars.
                for (int i = 1; i < smxBarIncoming.Tessellation.Count; i++)
                {
                    long smxStartNodeRsaId = Import.Nodes.EnsureRsaNode(cache, smxBarIncoming.Tessellation[i - 1], userNodesId);
                    long smxEndNodeRsaId = Import.Nodes.EnsureRsaNode(cache, smxBarIncoming.Tessellation[i], userNodesId);
                    int barRsaIdRsa = Convert.ToInt32(barRsaId);
                    int smxStartNodeRsaIdRsa = Convert.ToInt32(smxStartNodeRsaId);
                    int smxEndNodeRsaIdRsa = Convert.ToInt32(smxEndNodeRsaId);
                    // Segment bars are added without section or material; settings follow in the
                    // settings pass.
                    cache.AddBar(barRsaIdRsa, smxStartNodeRsaIdRsa, smxEndNodeRsaIdRsa, "", "", 0);

                    //Create map between smx bar id and rsa bar id in mapping container. Pass that container to session.
                    if (!(userBarsId.BySmxId.ContainsKey(smxBarIncoming.Id) && userBarsId.ByNativeId.ContainsKey(barRsaId)))
                        userBarsId.AddMap(smxBarIncoming.Id, barRsaId);

                    // All segments of one bar share the SMX id in the session map, so the settings
                    // pass configures every piece.
                    Import.SessionData.BarsIdMap.AddMap(smxBarIncoming.Id, barRsaId);

                    //Add new rsa bar id to Temporary rsa bars ids list.
                    barRsaIds.Add(barRsaId);

                    if (null != smxBarIncoming.StartReleases && null != smxBarIncoming.EndReleases
                        && 6 == smxBarIncoming.StartReleases.Count && 6 == smxBarIncoming.EndReleases.Count)
                    {
                        // First segment: start releases plus zeros. Last segment: zeros plus end
                        // releases. Inner segments are not recorded.
                        if (1 == i)
                        {
                            releasesToSet.Add(barRsaId, new List<IList<long>>
                            {
                                smxBarIncoming.StartReleases,
                                new List<long>{0,
                                    0,
                                    0,
                                    0,
                                    0,
                                    0}
                            });
                        }
                        else if (smxBarIncoming.Tessellation.Count - 1 == i)
                        {
                            releasesToSet.Add(barRsaId, new List<IList<long>>
                            {
                                new List<long> {0,
                                    0,
                                    0,
                                    0,
                                    0,
                                    0},
                                smxBarIncoming.EndReleases
                            });
                        }
                    }

                    //Get next bar id for next element.
                    do
                    {
                        // Moves to the next unreserved number for the following segment.
                        barRsaId++;
                    } while (userBarsId.ByNativeId.ContainsKey(barRsaId) || userObjsId.ByNativeId.ContainsKey(barRsaId));
                }

                //Set external parameters for current bar: RobotId
                ExternalSmxParams.SetSmxRobotIds(smxBarIncoming, barRsaIds);
            }
        }

        /// <summary>
        /// Builds a warning TransferActionMessage from the plan and action and passes it to the
        /// strategy's observer. Both the insert and the update geometry paths use it when the
        /// incoming bar is degenerated.
        /// </summary>
        private void AddMessageAboutIgnoredDegeneratedBarOnUpdate( TransferPlan plan, TransferAction action )
        {
            Message message = new TransferActionMessage( plan, action,
                Autodesk.SMX.Core.Message.MessageType.Warning );
            _strategy.Observer.Message( message );
        }

        /// <summary>
        /// Used when no plan exists. The warning is built from the Insert kind, the Bar table, the
        /// SMX id and the foreign id, so the message identifies the element without a
        /// TransferAction.
        /// </summary>
        private void AddMessageAboutIgnoredDegeneratedBarOnImport( Autodesk.SMX.Core.Schema.Bar bar, string foreignId )
        {
            Message message = new TransferActionMessage(
                TransferAction.ActionKind.Insert, ETable.Bar, bar.Id, foreignId,
                Autodesk.SMX.Core.Message.MessageType.Warning );
            _strategy.Observer.Message( message );
        }

        /// <summary>
        /// Runs UpdateBarGeometryFromSmxAction for each Update action on the Bar table. Each action
        /// is guarded separately, so one failing bar is reported and the others are still
        /// processed.
        /// </summary>
        internal void UpdateBarsGeometryFromSmxActions(TransferPlan plan)
        {
            var barUpdateActions = plan.Actions
                .Where(a => a.AffectedTable == ETable.Bar
                    && TransferAction.ActionKind.Update == a.Kind)
                    .ToList();

            MessageStartElementsProcess(typeof(Bar), barUpdateActions.Count);
            foreach (TransferAction barAction in barUpdateActions)
            {
                try
                {
                    UpdateBarGeometryFromSmxAction(plan, barAction);
                }
                catch (Exception exc)
                {
                    Import.HandleImportException(plan, barAction, exc);
                }
            }
            MessageEndElementsProcess(typeof(Bar));
        }

        /// <summary>
        /// Handles two action shapes. For one base and one incoming bar, it moves the existing
        /// Robot bar's end nodes to the Robot nodes recorded on the incoming SMX end nodes, then
        /// stamps the Robot number onto the incoming bar. For one incoming bar with several base
        /// bars, only the base numbers are copied over. Any other shape leaves everything
        /// untouched.
        /// </summary>
        private void UpdateBarGeometryFromSmxAction(TransferPlan plan, TransferAction barAction)
        {
            // Only the one-to-one shape has a single Robot bar whose number can be parsed and
            // whose nodes can be edited directly.
            if (1 == barAction.BaseSmxIds.Count && 1 == barAction.IncomingSmxIds.Count)
            {
                // Both the incoming and the base bar are read, because node edits happen only when
                // both versions are straight.
                Bar smxBarIncoming = ( Bar )plan.getIncomingEntity(barAction);
                Bar smxBarBase = ( Bar )plan.getBaseEntity(barAction);

                // Bars that are too short CANNOT be imported.
                if (smxBarIncoming.IsDegenerated)
                {
                    // The bar is stamped with "-1" so it is marked as not present in Robot.
                    // UpdateBarSettingsFromSmxAction checks IsDegenerated and skips it as well.
                    AddMessageAboutIgnoredDegeneratedBarOnUpdate(plan, barAction);
                    ExternalSmxParams.SetSmxRobotId(smxBarIncoming, "-1");
                    return;
                }

                // The Robot number comes from the base entity's native id. int.Parse throws on a
                // non-numeric id, and the calling loop reports that.
                int barRsaId = int.Parse(plan.getBaseEntityNativeId(barAction));
                MessageProcessElement(typeof(Bar), barRsaId);

                // Node reassignment happens only when both the old and the new bar are straight.
                // Otherwise the Robot bar keeps its geometry and only the id stamp below is
                // refreshed.
                if ((smxBarIncoming.IsStraight) && (smxBarBase.IsStraight))
                {
                    // The node numbers are decoded from the Robot id stored on the incoming SMX
                    // nodes, so this depends on those nodes already carrying one. When decoding
                    // yields null, that end of the bar is left as it is.
                    int? rsaStartNodeRsaId = RobotNodes.DecodeNodeNumberFromRobotId(
                        ExternalSmxParams.GetSmxRobotId(plan.IncomingModel.Data.NodesById[smxBarIncoming.StartNode]));
                    int? rsaEndNodeRsaId = RobotNodes.DecodeNodeNumberFromRobotId(
                        ExternalSmxParams.GetSmxRobotId(plan.IncomingModel.Data.NodesById[smxBarIncoming.EndNode]));

                    RobotBar rsaBar = ( RobotBar )Import.Structure.Bars.Get(barRsaId);

                    // Only ends that differ are written, so an unchanged bar gets no property set
                    // on either node.
                    if (rsaStartNodeRsaId.HasValue && rsaStartNodeRsaId != rsaBar.StartNode)
                        rsaBar.StartNode = rsaStartNodeRsaId.Value;
                    if (rsaEndNodeRsaId.HasValue && rsaEndNodeRsaId != rsaBar.EndNode)
                        rsaBar.EndNode = rsaEndNodeRsaId.Value;
                }

                // The stamp is written for every one-to-one action that reaches here, straight or
                // not, so the incoming bar keeps the existing Robot number.
                ExternalSmxParams.SetSmxRobotId(smxBarIncoming, barRsaId.ToString());
            }
            else if (1 == barAction.IncomingSmxIds.Count)
            {
                // Each base native id is parsed with long.Parse, and the whole list is written to
                // the incoming bar. For example, base ids "12" and "13" give [12, 13].
                List<long> barRsaIds = plan.getBaseEntitiesNativeIds(barAction).Select(s => long.Parse(s)).ToList();
                ExternalSmxParams.SetSmxRobotIds((Bar)plan.getIncomingEntity(barAction), barRsaIds);
            }
        }

        /// <summary>
        /// Applies settings to every Robot bar in the session BarsIdMap, which includes each
        /// tessellation segment from the geometry pass. The work is bracketed by
        /// Begin/EndMultiOperation on the bars server. For each bar the order is: releases,
        /// structural type, section label, material label, name, gamma, and then member type labels
        /// when RDIM is supported.
        /// </summary>
        internal void ImportBarsSettingsFromSmx(Dictionary<long, IList<IList<long>>> releasesToSet)
        {
            //Bars that will be imported.
            IEnumerable<long> rsaIds = Import.SessionData.BarsIdMap.Select(e => e.NativeId);

            // Count() and the foreach below each enumerate the lazy Select over the session map.
            MessageStartElementsProcess(typeof(Bar), rsaIds.Count());
            Import.Structure.Bars.BeginMultiOperation();

            foreach (long rsaId in rsaIds)
            {
                MessageProcessElement(typeof(Bar), rsaId);

                // Each Robot number resolves back to its SMX bar through the session map, so all
                // segments of one non-straight bar receive the same settings.
                Bar smxBar = Import.SmxInput.Data.BarsById[Import.SessionData.BarsIdMap.ByNativeId[rsaId].SmxId];

                // Convert.ToInt32 throws OverflowException outside the Int32 range.
                int barRsaIdRsa = Convert.ToInt32(rsaId);
                RobotBar barRsa = Import.Structure.Bars.Get(barRsaIdRsa) as RobotBar;

                // Releases are applied only when the geometry pass recorded a two-entry pair for
                // this number. Inner segments, and bars without six-value releases on both ends,
                // keep their current releases label.
                if (releasesToSet.ContainsKey(rsaId) && 2 == releasesToSet[rsaId].Count)
                {
                    Import.Bars.SetRobotBarReleases(rsaId, releasesToSet[rsaId][0], releasesToSet[rsaId][1]);
                }

                //Import structural type
                barRsa.StructuralType = SmxStructuralType2Rsa(smxBar.StructuralType);

                //Import section
                Section sect;
                // TryGetValue runs before the AspectSelection test, so sect is filled whenever the
                // section exists, even when section import is switched off. The RDIM block below
                // relies on sect regardless of that switch.
                if (Import.SmxInput.Data.SectionsById.TryGetValue(smxBar.SectionId, out sect)
                    && Import.AspectSelection.Sections)
                {
                    // The label name comes from EnsureRsaSectionLabel, which receives the
                    // structural type together with the section.
                    string sectionLabel = Import.Sections.EnsureRsaSectionLabel(sect, smxBar.StructuralType);
                    barRsa.SetLabel(IRobotLabelType.I_LT_BAR_SECTION, sectionLabel);
                }

                //Import material
                Material mat;
                if (Import.SmxInput.Data.MaterialsById.TryGetValue(smxBar.MaterialId, out mat))
                {
                    string materialLabel = Import.Materials.EnsureRsaMaterialLabel(mat);
                    // An empty label name from EnsureRsaMaterialLabel means no material label is
                    // set, and the bar keeps whatever it had.
                    if ("" != materialLabel)
                        barRsa.SetLabel(IRobotLabelType.I_LT_MATERIAL, materialLabel);
                }

                // A null or empty SMX name falls back to the fixed template "%t_%n"; any other
                // name is used as the template itself.
                if (null != smxBar.Name)
                {
                    if ("" != smxBar.Name)
                        barRsa.NameTemplate = smxBar.Name;
                    else
                        barRsa.NameTemplate = "%t_%n";
                }
                else
                    barRsa.NameTemplate = "%t_%n";

                // Gamma is copied without comparison on every bar.
                barRsa.Gamma = smxBar.Gamma;

                //Import RDIM codes
                if (Import.RobotAccess.SupportsRdim && null != sect)
                {
                    // Member type labels are written only when Robot supports RDIM and the section
                    // was found. An SMX CodeLabel takes precedence when it names a bar member type
                    // label that already exists; otherwise rdimCodeLabelName stays null and the
                    // label is derived from the section's material type.
                    string rdimCodeLabelName = null;
                    if (null != smxBar.CodeLabel && 0 < smxBar.CodeLabel.Length
                        && Import.Structure.Labels.IsAvailable(IRobotLabelType.I_LT_BAR_MEMBER_TYPE, smxBar.CodeLabel))
                    {
                        rdimCodeLabelName = smxBar.CodeLabel;
                    }

                    // Concrete gets the predefined RC beam or column label plus the predefined
                    // concrete reinforcement label. Wood gets a timber label. Steel and any other
                    // material type get a steel RDIM label built from usage, structural type and
                    // AnalyzeAs.
                    switch (sect.MaterialType)
                    {
                        case MaterialType.Concrete:
                            barRsa.SetLabel(IRobotLabelType.I_LT_BAR_MEMBER_TYPE,
                                rdimCodeLabelName ?? EnsureConcreteMemberTypeLabel(smxBar.StructuralType));
                            barRsa.SetLabel(IRobotLabelType.I_LT_RC_FOR_REINF_BAR, Import.Structure.Labels.GetPredefinedName(IRobotPredefinedLabel.I_PLN_CONCRETE));
                            break;
                        case MaterialType.Wood:
                            barRsa.SetLabel(IRobotLabelType.I_LT_BAR_MEMBER_TYPE,
                                rdimCodeLabelName ?? EnsureWoodMemberTypeLabel(smxBar.StructuralType));

                            break;
                        case MaterialType.Steel:
                        default:
                            barRsa.SetLabel(IRobotLabelType.I_LT_BAR_MEMBER_TYPE,
                                rdimCodeLabelName ?? EnsureSteelMemberTypeLabel(smxBar.StructuralInstanceUsage, smxBar.StructuralType, smxBar.AnalyzeAs));
                            break;
                    }
                }
            }
            // Closes the batch opened before the loop.
            Import.Structure.Bars.EndMultiOperation();
            MessageEndElementsProcess(typeof(Bar));
        }

        /// <summary>
        /// Settings pass for Insert actions. It expects the session map and releasesToSet to have
        /// been filled by InsertBarsGeometryFromSmxActions. Each action is guarded so a failure is
        /// reported through HandleImportException without stopping the loop.
        /// </summary>
        internal void InsertBarsSettingsFromSmxActions(TransferPlan plan, Dictionary<long, IList<IList<long>>> releasesToSet)
        {
            var barInsertActions = plan.Actions
                .Where(a => a.AffectedTable == ETable.Bar &&
                    TransferAction.ActionKind.Insert == a.Kind)
                    .ToList();
            MessageStartElementsProcess(typeof(Bar), barInsertActions.Count());

            foreach (TransferAction barAction in barInsertActions)
            {
                try
                {
                    InsertBarSettingsFromSmxAction(plan, releasesToSet, barAction);
                }
                catch (Exception exc)
                {
                    Import.HandleImportException(plan, barAction, exc);
                }
            }
            MessageEndElementsProcess(typeof(Bar));
        }

        /// <summary>
        /// For each superbar held back by ImportBarsGeometryFromSmx, this goes segment by segment,
        /// finds the Robot bars joining each segment's two nodes, and creates a Robot superbar from
        /// them. Nodes are resolved through a new cache taken from the structure. The bars are
        /// looked up in Structure, so only bars already present there are found. A superbar whose
        /// segments match no bars is skipped.
        /// </summary>
        internal void CreateSuperBars(IList<Bar> superBars, Dictionary<long, long> userNodesId, IdMap1ToN userBarsId, IdMap1ToN userObjsId)
        {
            RobotStructureCache cache = _strategy.Structure.CreateCache();

            foreach (Bar bar in superBars)
            {
                // Collects the numbers of all matching bars across every segment as one
                // space-separated string.
                string barsRsaIds = "";
                for (int i = 1; i < bar.Tessellation.Count; i++)
                {
                    long smxStartNodeRsaId = _strategy.Nodes.EnsureRsaNode(cache, bar.Tessellation[i - 1], userNodesId);
                    long smxEndNodeRsaId = _strategy.Nodes.EnsureRsaNode(cache, bar.Tessellation[i], userNodesId);
                    int smxStartNodeRsaIdRsa = Convert.ToInt32(smxStartNodeRsaId);
                    int smxEndNodeRsaIdRsa = Convert.ToInt32(smxEndNodeRsaId);
                    // Fresh selections are made for each segment. barSelection1 collects bars at
                    // the start node, barSelection2 bars at the end node, and nodeSelection1 is
                    // reused for both node queries.
                    RobotSelection barSelection1 = _strategy.Structure.Selections.Create(
                        IRobotObjectType.I_OT_BAR);
                    RobotSelection barSelection2 = _strategy.Structure.Selections.Create(
                        IRobotObjectType.I_OT_BAR);
                    RobotSelection nodeSelection1 = _strategy.Structure.Selections.Create(
                        IRobotObjectType.I_OT_NODE);
                    nodeSelection1.AddOne(smxStartNodeRsaIdRsa);
                    IRobotNumbersArray connectedBars =
                        _strategy.Structure.Nodes.GetConnectedBars(nodeSelection1.ToText());
                    for (int j = 1; j <= connectedBars.Count; j++)
                    {
                        barSelection1.AddOne(connectedBars.Get(j));
                    }
                    nodeSelection1.Clear();
                    nodeSelection1.AddOne(smxEndNodeRsaIdRsa);
                    connectedBars =
                        _strategy.Structure.Nodes.GetConnectedBars(nodeSelection1.ToText());
                    for (int j = 1; j <= connectedBars.Count; j++)
                    {
                        barSelection2.AddOne(connectedBars.Get(j));
                    }
                    // The And keeps only bars in both selections, i.e. bars joining both nodes.
                    // For example, bars at node 4 are {10, 11} and at node 5 are {11, 12}; the
                    // result is {11}, and "11 " is appended. Several bars joining the same pair of
                    // nodes would all be appended.
                    barSelection1.And(barSelection2);
                    for (int j = 1; j <= barSelection1.Count; j++)
                    {
                        // The text keeps a trailing space and is passed as is to CreateSuperBar.
                        barsRsaIds = barsRsaIds + _strategy.Structure.Bars.Get(barSelection1.Get(j)).Number + " ";
                    }
                }

                // An empty list means no segment matched any bar, so no superbar is created for
                // this SMX bar.
                if (barsRsaIds.Length == 0)
                {
                    continue;
                }

                // The number is chosen by the same rule as the geometry pass: a preset id from
                // userBarsId, or else FreeNumber advanced past numbers reserved in either user
                // map.
                long barRsaId = 0;
                //Find initialy set bar id.
                if (userBarsId.BySmxId.ContainsKey(bar.Id))
                    barRsaId = userBarsId.BySmxId[bar.Id].First().NativeId;

                //If id cant't be resolved from arguments provided by plugin iteself.
                if (barRsaId == 0)
                {
                    //Get next available bar id.
                    barRsaId = Import.Structure.Bars.FreeNumber;
                    while (userBarsId.ByNativeId.ContainsKey(barRsaId) || userObjsId.ByNativeId.ContainsKey(barRsaId))
                        barRsaId++;
                }
                int barRsaIdRsa = Convert.ToInt32(barRsaId);
                // Creates the superbar from the collected simple bar numbers under the chosen
                // number.
                Import.Structure.Bars.CreateSuperBar(barRsaIdRsa, barsRsaIds);
            }
        }

        /// <summary>
        /// Applies settings to every Robot number mapped to the incoming SMX id in the session map,
        /// so each segment is configured. Degenerated bars are skipped because the geometry pass
        /// mapped none of them, and the BySmxId lookup would otherwise find no entry. Unlike
        /// ImportBarsSettingsFromSmx, the member type label here always comes from the Ensure
        /// helpers; CodeLabel is not read.
        /// </summary>
        private void InsertBarSettingsFromSmxAction(TransferPlan plan, Dictionary<long, IList<IList<long>>> releasesToSet, TransferAction barAction)
        {
            Bar smxBarIncoming = ( Bar )plan.getIncomingEntity(barAction);
            // Bars that are too short CANNOT be imported.
            if (smxBarIncoming.IsDegenerated)
                return;

            // Each SMX id maps to one number for a straight bar, or to one number per segment for
            // a split bar.
            foreach (long barRsaId in Import.SessionData.BarsIdMap.BySmxId[smxBarIncoming.Id].Select(m => m.NativeId))
            {
                MessageProcessElement(typeof(Bar), barRsaId);

                int barRsaIdRsa = Convert.ToInt32(barRsaId);
                RobotBar barRsa = Import.Structure.Bars.Get(barRsaIdRsa) as RobotBar;

                // The release pair exists only for straight bars and for the first and last
                // segments, as recorded by InsertBarGeometryFromSmxAction.
                if (releasesToSet.ContainsKey(barRsaId) && 2 == releasesToSet[barRsaId].Count)
                {
                    Import.Bars.SetRobotBarReleases(barRsaId, releasesToSet[barRsaId][0], releasesToSet[barRsaId][1]);
                }

                //Import structural type
                barRsa.StructuralType = SmxStructuralType2Rsa(smxBarIncoming.StructuralType);

                //Import section
                Section sect;
                // As in the direct import, sect is filled before the AspectSelection test, so RDIM
                // labels may still be set when section import is off.
                if (Import.SmxInput.Data.SectionsById.TryGetValue(smxBarIncoming.SectionId, out sect)
                    && Import.AspectSelection.Sections)
                {
                    string sectionLabel = Import.Sections.EnsureRsaSectionLabel(sect, smxBarIncoming.StructuralType);
                    barRsa.SetLabel(IRobotLabelType.I_LT_BAR_SECTION, sectionLabel);
                }

                //Import material
                Material mat;
                // The material label is set only if the material exists and its label name is
                // non-empty.
                if (Import.SmxInput.Data.MaterialsById.TryGetValue(smxBarIncoming.MaterialId, out mat))
                {
                    string materialLabel = Import.Materials.EnsureRsaMaterialLabel(mat);
                    if ("" != materialLabel)
                        barRsa.SetLabel(IRobotLabelType.I_LT_MATERIAL, materialLabel);
                }

                // A null or empty name falls back to the fixed template; otherwise the SMX name is
                // used.
                if (null != smxBarIncoming.Name)
                {
                    if ("" != smxBarIncoming.Name)
                        barRsa.NameTemplate = smxBarIncoming.Name;
                    else
                        barRsa.NameTemplate = "%t_%n";
                }
                else
                    barRsa.NameTemplate = "%t_%n";

                barRsa.Gamma = smxBarIncoming.Gamma;

                // Member type labels are derived only from the section's material type. Concrete
                // also receives the predefined concrete reinforcement label.
                if (Import.RobotAccess.SupportsRdim && null != sect)
                {
                    switch (sect.MaterialType)
                    {
                        case MaterialType.Concrete:
                            barRsa.SetLabel(IRobotLabelType.I_LT_BAR_MEMBER_TYPE, EnsureConcreteMemberTypeLabel(smxBarIncoming.StructuralType));
                            barRsa.SetLabel(IRobotLabelType.I_LT_RC_FOR_REINF_BAR, Import.Structure.Labels.GetPredefinedName(IRobotPredefinedLabel.I_PLN_CONCRETE));
                            break;
                        case MaterialType.Wood:
                            barRsa.SetLabel(IRobotLabelType.I_LT_BAR_MEMBER_TYPE,
                                EnsureWoodMemberTypeLabel(smxBarIncoming.StructuralType));

                            break;
                        case MaterialType.Steel:
                        default:
                            barRsa.SetLabel(IRobotLabelType.I_LT_BAR_MEMBER_TYPE,
                                EnsureSteelMemberTypeLabel(smxBarIncoming.StructuralInstanceUsage, smxBarIncoming.StructuralType, smxBarIncoming.AnalyzeAs));
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Runs UpdateBarSettingsFromSmxAction for each Update action on the Bar table. Each action
        /// is guarded separately, so failures are reported and the loop continues.
        /// </summary>
        internal void UpdateBarsSettingsFromSmxActions(TransferPlan plan)
        {
            var barInsertActions = plan.Actions
                .Where(a => a.AffectedTable == ETable.Bar &&
                    TransferAction.ActionKind.Update == a.Kind)
                    .ToList();
            MessageStartElementsProcess(typeof(Bar), barInsertActions.Count());

            foreach (TransferAction barAction in barInsertActions)
            {
                try
                {
                    UpdateBarSettingsFromSmxAction(plan, barAction);
                }
                catch (Exception exc)
                {
                    Import.HandleImportException(plan, barAction, exc);
                }
            }
            MessageEndElementsProcess(typeof(Bar));
        }

        /// <summary>
        /// Compares the incoming bar with the base bar and writes only what changed to the existing
        /// Robot bar, found by the base native id. Actions with more than one base or incoming id
        /// return immediately. Degenerated incoming bars are skipped.
        /// </summary>
        private void UpdateBarSettingsFromSmxAction(TransferPlan plan, TransferAction barAction)
        {
            if (1 < barAction.BaseSmxIds.Count || 1 < barAction.IncomingSmxIds.Count)
            {
                return; //Shouldnt work like that.
            }

            Bar smxBarIncoming = ( Bar )plan.getIncomingEntity(barAction);
            Bar smxBarBase = ( Bar )plan.getBaseEntity(barAction);

            if (smxBarIncoming.IsDegenerated)
                return;

            int barRsaId = int.Parse(plan.getBaseEntityNativeId(barAction));

            MessageProcessElement(typeof(Bar), barRsaId);

            RobotBar barRsa = ( RobotBar )Import.Structure.Bars.Get(barRsaId);

            // If either end differs, both ends are rewritten together. This needs both incoming
            // lists to be non-null, and SetRobotBarReleases then ignores them unless each has six
            // values.
            if (AreReleasesDifferent(smxBarIncoming.StartReleases, smxBarBase.StartReleases)
                || AreReleasesDifferent(smxBarIncoming.EndReleases, smxBarBase.EndReleases))
            {
                if (null != smxBarIncoming.StartReleases && null != smxBarIncoming.EndReleases)
                {
                    Import.Bars.SetRobotBarReleases(barRsaId, smxBarIncoming.StartReleases, smxBarIncoming.EndReleases);
                }
            }

            // The Robot type is rewritten only when the SMX type changed between base and
            // incoming.
            if (smxBarIncoming.StructuralType != smxBarBase.StructuralType)
            {
                barRsa.StructuralType = SmxStructuralType2Rsa(smxBarIncoming.StructuralType);
            }

            // sectBase comes from the plan's base model and sectIncoming from the current import
            // input. The section label is rewritten when the base section is missing or the names
            // differ, so two sections with the same name count as unchanged.
            Section sectBase, sectIncoming;
            plan.BaseModel.Data.SectionsById.TryGetValue(smxBarBase.SectionId, out sectBase);
            if (Import.SmxInput.Data.SectionsById.TryGetValue(smxBarIncoming.SectionId, out sectIncoming)
                && Import.AspectSelection.Sections)
            {
                if (null == sectBase || (null != sectIncoming && (sectBase.Name != sectIncoming.Name)))
                {
                    string sectionLabel = Import.Sections.EnsureRsaSectionLabel(sectIncoming, smxBarIncoming.StructuralType);
                    barRsa.SetLabel(IRobotLabelType.I_LT_BAR_SECTION, sectionLabel);
                }
            }

            Material matIncoming;
            // Same rule as for sections: the material label is rewritten when the base material is
            // missing or its name differs from the incoming one. An empty label name from
            // EnsureRsaMaterialLabel leaves the label as is.
            if (Import.SmxInput.Data.MaterialsById.TryGetValue(smxBarIncoming.MaterialId, out matIncoming))
            {
                Material matBase;
                plan.BaseModel.Data.MaterialsById.TryGetValue(smxBarBase.MaterialId, out matBase);

                if (null == matBase || (null != matIncoming && matBase.Name != matIncoming.Name))
                {
                    string materialLabel = Import.Materials.EnsureRsaMaterialLabel(matIncoming);

                    if ("" != materialLabel)
                        barRsa.SetLabel(IRobotLabelType.I_LT_MATERIAL, materialLabel);
                }
            }

            // An unnamed Robot bar gets the incoming name, or the fixed template when the name is
            // null or empty. A named Robot bar has its NameTemplate set straight to the incoming
            // name, with no fallback.
            if ("" == barRsa.Name)
            {
                if (null != smxBarIncoming.Name)
                {
                    if ("" != smxBarIncoming.Name)
                        barRsa.NameTemplate = smxBarIncoming.Name;
                    else
                        barRsa.NameTemplate = "%t_%n";
                }
                else
                    barRsa.NameTemplate = "%t_%n";
            }
            else
            {
                barRsa.NameTemplate = smxBarIncoming.Name;
            }

            // Gamma is written only when it differs from the Robot bar's current value.
            if (barRsa.Gamma != smxBarIncoming.Gamma)
                barRsa.Gamma = smxBarIncoming.Gamma;

            //Import RDIM codes
            if (Import.RobotAccess.SupportsRdim && null != sectIncoming)
            {
                // Returns early when the base section exists with the same material type and the
                // CodeLabel is unchanged. Otherwise the label is rewritten only if AnalyzeAs,
                // structural type or usage changed and HasLabel does not report -1. So a change in
                // material type or CodeLabel alone, with those three fields the same, sets no
                // member type label here.
                if (null != sectBase && sectIncoming.MaterialType == sectBase.MaterialType
                    && smxBarIncoming.CodeLabel == smxBarBase.CodeLabel)
                {
                    return;
                }
                else if (smxBarIncoming.AnalyzeAs != smxBarBase.AnalyzeAs
                    || smxBarIncoming.StructuralType != smxBarBase.StructuralType
                    || smxBarIncoming.StructuralInstanceUsage != smxBarBase.StructuralInstanceUsage)
                {
                    if (-1 == barRsa.HasLabel(IRobotLabelType.I_LT_BAR_MEMBER_TYPE))
                        return;
                    // Same material switch as the insert path: concrete and wood use predefined
                    // labels, and steel and any other type get an RDIM label.
                    switch (sectIncoming.MaterialType)
                    {
                        case MaterialType.Concrete:
                            barRsa.SetLabel(IRobotLabelType.I_LT_BAR_MEMBER_TYPE, EnsureConcreteMemberTypeLabel(smxBarIncoming.StructuralType));
                            barRsa.SetLabel(IRobotLabelType.I_LT_RC_FOR_REINF_BAR, Import.Structure.Labels.GetPredefinedName(IRobotPredefinedLabel.I_PLN_CONCRETE));
                            break;
                        case MaterialType.Wood:
                            barRsa.SetLabel(IRobotLabelType.I_LT_BAR_MEMBER_TYPE,
                                EnsureWoodMemberTypeLabel(smxBarIncoming.StructuralType));
                            break;
                        case MaterialType.Steel:
                        default:
                            barRsa.SetLabel(IRobotLabelType.I_LT_BAR_MEMBER_TYPE,
                                EnsureSteelMemberTypeLabel(smxBarIncoming.StructuralInstanceUsage, smxBarIncoming.StructuralType, smxBarIncoming.AnalyzeAs));
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Null and empty count as the same. (null, empty) → false. (empty, six zeros) → true,
        /// since only one side has values. Two non-empty lists are compared element by element in
        /// order, so [1,0,0,0,0,0] against [0,1,0,0,0,0] → true, and lists of different length are
        /// different.
        /// </summary>
        private bool AreReleasesDifferent(System.Collections.ObjectModel.ObservableCollection<long> releases1, System.Collections.ObjectModel.ObservableCollection<long> releases2)
        {
            if (null == releases1 || 0 == releases1.Count)
            {
                if (null == releases2 || 0 == releases2.Count)
                    return false;
            }
            if (null == releases1 || 0 == releases1.Count || null == releases2 || 0 == releases2.Count)
                return true;
            return !releases1.SequenceEqual(releases2);
        }

        /// <summary>
        /// Collects the bar numbers of all Delete actions into one selection and removes them with
        /// a single DeleteMany after the loop. An action that throws is reported and left out,
        /// while the others are still deleted. Bars whose base carries the RobotSuperBar attribute
        /// "1" are not added to the selection.
        /// </summary>
        internal void DeleteBarsFromSmxActions(TransferPlan plan)
        {
            // Delete all bars in one go.
            var barDeleteActions  = plan.Actions.Where( a => a.AffectedTable == ETable.Bar
                    && TransferAction.ActionKind.Delete == a.Kind ).ToList();

            MessageStartElementsProcess( typeof( Bar ), barDeleteActions.Count );
            // The selection stays empty when there are no delete actions, and DeleteMany is still
            // called with it.
            RobotSelection barSelection = Import.Structure.Selections.Create( IRobotObjectType.I_OT_BAR );
            foreach ( TransferAction barAction in barDeleteActions )
            {
                try
                {
                    Bar baseBar = plan.getBaseEntity( barAction ) as Bar;
                    if ( ( baseBar.GetSmxAttribute( "RobotSuperBar" ) ) == "1" )
                    {
                        continue;//supertbars will be deleted bu means of thier geometrical widgets
                    }

                    DeleteBarFromSmxAction( plan, barSelection, barAction );
                }
                catch ( Exception exc )
                {
                    Import.HandleImportException( plan, barAction, exc );
                }
            }
            Import.Structure.Bars.DeleteMany( barSelection );
            MessageEndElementsProcess(typeof(Bar));
        }

        /// <summary>
        /// Adds only the base entity's native id to the shared selection; int.Parse throws on a
        /// non-numeric id, and the calling loop reports that.
        /// </summary>
        private static void DeleteBarFromSmxAction( TransferPlan plan, RobotSelection barSelection, TransferAction barAction )
        {
            int barRsaId = int.Parse( plan.getBaseEntityNativeId( barAction ) );
            barSelection.AddOne( barRsaId );

        }

        /// <summary>
        /// Beam, Column and Rod map to the Robot beam, column and cable types. Generic and every
        /// other value, Brace included, become the general bar type.
        /// </summary>
        private IRobotObjectStructuralType SmxStructuralType2Rsa( BarStructuralType smxBarStructuralType )
        {
            switch ( smxBarStructuralType )
            {
                case BarStructuralType.Beam:
                    return IRobotObjectStructuralType.I_OST_BAR_BEAM;
                case BarStructuralType.Column:
                    return IRobotObjectStructuralType.I_OST_BAR_COLUMN;
                case BarStructuralType.Rod:
                    return IRobotObjectStructuralType.I_OST_BAR_CABLE;
                case BarStructuralType.Generic:
                default:
                    return IRobotObjectStructuralType.I_OST_BAR_GENERAL;
            }
        }

        /// <summary>
        /// Column returns the predefined RC column label name, and every other structural type
        /// returns the RC beam name. Nothing is created; only a predefined name is looked up.
        /// </summary>
        private string EnsureConcreteMemberTypeLabel( Autodesk.SMX.Core.Schema.BarStructuralType barStructuralType )
        {
            RobotLabelServer labels = Import.Structure.Labels;
            string memberTypeLabel = "";
            if ( BarStructuralType.Column == barStructuralType )
            {
                memberTypeLabel = labels.GetPredefinedName( IRobotPredefinedLabel.I_PRE_LT_RC_COLUMN );
            }
            else
            {
                memberTypeLabel = labels.GetPredefinedName( IRobotPredefinedLabel.I_PRE_LT_RC_BEAM );
            }
            return memberTypeLabel;
        }

        /// <summary>
        /// Column returns the predefined timber column name, Beam and Brace return the timber beam
        /// name, and every other type returns the timber others name.
        /// </summary>
        private string EnsureWoodMemberTypeLabel( Autodesk.SMX.Core.Schema.BarStructuralType barStructuralType )
        {
            RobotLabelServer labels = Import.Structure.Labels;
            string memberTypeLabel = "";
            if ( BarStructuralType.Column == barStructuralType )
            {
                memberTypeLabel = labels.GetPredefinedName( IRobotPredefinedLabel.I_PRE_LT_TIMBER_COLUMN );
            }
            else if ( BarStructuralType.Beam == barStructuralType || BarStructuralType.Brace == barStructuralType )
            {
                memberTypeLabel = labels.GetPredefinedName( IRobotPredefinedLabel.I_PRE_LT_TIMBER_BEAM );
            }
            else
            {
                memberTypeLabel = labels.GetPredefinedName( IRobotPredefinedLabel.I_PRE_LT_TIMBER_OTHERS );
            }
            return memberTypeLabel;
        }

        /// <summary>
        /// Builds the steel label name from usage, type and AnalyzeAs. If no bar member type label
        /// with that name exists yet, it creates one, fills its code parameters through the
        /// SetRDimLabelData overload for the active design code, and stores it. An existing label
        /// with the same name is reused unchanged. Returns "" when creation or reading the label
        /// data fails.
        /// </summary>
        private string EnsureSteelMemberTypeLabel( StructuralInstanceUsage barStructuralInstanceUsage, BarStructuralType barStructuralType, AnalyzeAs barAnalyzeAs )
        {
            RobotLabelServer labels = Import.Structure.Labels;
            string memberTypeRdimLabel = CreateSteelRDimLabelName( barStructuralInstanceUsage, barStructuralType, barAnalyzeAs );

            if ( "" != memberTypeRdimLabel )
            {
                // Parameters are set only on a new label, so edits made in Robot to an existing
                // label of this name survive repeated imports.
                if ( !labels.IsAvailable( IRobotLabelType.I_LT_BAR_MEMBER_TYPE, memberTypeRdimLabel ) )
                {
                    IRobotLabel memberTypeRdim = labels.Create( IRobotLabelType.I_LT_BAR_MEMBER_TYPE,
                        memberTypeRdimLabel );
                    if ( null == memberTypeRdim )
                    {
                        return "";
                    }

                    IRDimMembDefData memberTypeRdimDefData;

                    memberTypeRdimDefData = ( IRDimMembDefData )memberTypeRdim.Data;
                    if ( null == memberTypeRdimDefData )
                        return "";
                    // Reading CodeParams is wrapped in try/catch; a throw or a null result ends
                    // with "" as the return value.
                    try
                    {
                        if ( null == memberTypeRdimDefData.CodeParams )
                            return "";
                    }
                    catch ( Exception )
                    {
                        return "";
                    }
                    // The runtime type of CodeParams selects the overload. When it matches none of
                    // the six interfaces, the label is stored with the parameter values Robot
                    // created.
                    if ( memberTypeRdimDefData.CodeParams is IRDimMembParamsLRFD )
                        SetRDimLabelData( barStructuralInstanceUsage, barStructuralType, barAnalyzeAs, (IRDimMembParamsLRFD)memberTypeRdimDefData.CodeParams );
                    else if ( memberTypeRdimDefData.CodeParams is IRDimMembParamsEC3 )
                        SetRDimLabelData( barStructuralInstanceUsage, barStructuralType, barAnalyzeAs, (IRDimMembParamsEC3)memberTypeRdimDefData.CodeParams );
                    else if ( memberTypeRdimDefData.CodeParams is IRDimMembParamsCM66 )
                        SetRDimLabelData( barStructuralInstanceUsage, barStructuralType, barAnalyzeAs, (IRDimMembParamsCM66)memberTypeRdimDefData.CodeParams );
                    else if ( memberTypeRdimDefData.CodeParams is IRDimMembParamsNS34 )
                        SetRDimLabelData( barStructuralInstanceUsage, barStructuralType, barAnalyzeAs, (IRDimMembParamsNS34)memberTypeRdimDefData.CodeParams );
                    else if ( memberTypeRdimDefData.CodeParams is IRDimMembParamsBS59 )
                        SetRDimLabelData( barStructuralInstanceUsage, barStructuralType, barAnalyzeAs, (IRDimMembParamsBS59)memberTypeRdimDefData.CodeParams );
                    else if ( memberTypeRdimDefData.CodeParams is IRDimMembParamsBS59_2000 )
                        SetRDimLabelData( barStructuralInstanceUsage, barStructuralType, barAnalyzeAs, (IRDimMembParamsBS59_2000)memberTypeRdimDefData.CodeParams );

                    // The label is stored only on the path where its data and parameters were read
                    // successfully.
                    labels.Store( memberTypeRdim );
                }
            }

            return memberTypeRdimLabel;
        }

        /// <summary>
        /// Builds the label name from usage first, and from structural type only for usages not
        /// listed. Examples: GravityColumn with Hanger gives "RevitColHanger", and with an unlisted
        /// AnalyzeAs gives "RevitColGravity". Girder with Lateral gives "RevitGirderLateral". A
        /// General usage with Brace gives "RevitBracing", and with Rod gives "RevitMember".
        /// Vertical and K bracing never take the lateral suffix.
        /// </summary>
        private string CreateSteelRDimLabelName( StructuralInstanceUsage barStructuralInstanceUsage, BarStructuralType barStructuralType, AnalyzeAs barAnalyzeAs )
        {
            switch ( barStructuralInstanceUsage )
            {
                case StructuralInstanceUsage.GravityColumn:
                    switch ( barAnalyzeAs )
                    {
                        case AnalyzeAs.Hanger:
                            return _rdimRevitColHanger;
                        case AnalyzeAs.Lateral:
                            return _rdimRevitColLateral;
                        case AnalyzeAs.Column:
                            return _rdimRevitColumn;
                        default:
                            return _rdimRevitColGravity;
                    }
                case StructuralInstanceUsage.Girder:
                    return _rdimRevitGirder + LateralStr( barAnalyzeAs );
                case StructuralInstanceUsage.HorizontalBracing:
                    return _rdimRevitHBracing + LateralStr( barAnalyzeAs );
                case StructuralInstanceUsage.Joist:
                    return _rdimRevitJoist + LateralStr( barAnalyzeAs );
                case StructuralInstanceUsage.Purlin:
                    return _rdimRevitPurlin + LateralStr( barAnalyzeAs );
                case StructuralInstanceUsage.VerticalBracing:
                    return _rdimRevitVBracing;
                case StructuralInstanceUsage.KBracing:
                    return _rdimRevitKBracing;
                default:
                    switch ( barStructuralType )
                    {
                        case BarStructuralType.Beam:
                            return _rdimRevitBeam + LateralStr( barAnalyzeAs );
                        case BarStructuralType.Brace:
                            return _rdimRevitBracing;
                        default:
                            return _rdimRevitMember;
                    }
            }
        }

        /// <summary>
        /// Returns the suffix only for AnalyzeAs.Lateral; every other value adds nothing to the
        /// name.
        /// </summary>
        private string LateralStr( AnalyzeAs analyzeAs )
        {
            if ( AnalyzeAs.Lateral == analyzeAs )
                return _rdimLateral;
            return "";
        }

        /// <summary>
        /// LRFD settings: buckling length coefficients, net area factor, Cb coefficient and both
        /// flange diagrams get fixed values first. Then beams, braces and columns get their own
        /// buckling diagrams. Rod and Generic types get only the common values. All branches set
        /// the same linear Cb diagram.
        /// </summary>
        private void SetRDimLabelData( StructuralInstanceUsage barStructuralInstanceUsage, BarStructuralType barStructuralType, AnalyzeAs barAnalyzeAs, IRDimMembParamsLRFD paramLRFD )
        {
            paramLRFD.BuckLenghtCoeffY = 1;
            paramLRFD.BuckLenghtCoeffZ = 1;

            paramLRFD.FactAnetto = 1;
            // LatBuck is 1 only for a lateral beam at this point. The column branch below also
            // sets it to 1 for lateral columns, so a Column with Lateral ends with 1 as well.
            if ( AnalyzeAs.Lateral == barAnalyzeAs && BarStructuralType.Beam == barStructuralType )
                paramLRFD.LatBuck = 1;
            else
                paramLRFD.LatBuck = 0;
            paramLRFD.LatBuckCbCoeff = 1;

            paramLRFD.LatBuckCoef_LowFlan = IRDimLatBuckCoefDiagramLRFD.I_LDC_LBCD_EQUAL_14;
            paramLRFD.LatBuckCoef_UppFlan = IRDimLatBuckCoefDiagramLRFD.I_LDC_LBCD_EQUAL_14;

            // Horizontal bracing beams get NONE buckling diagrams; every other beam usage gets
            // RECTANGULAR_1.
            if ( BarStructuralType.Beam == barStructuralType )
            {
                if ( StructuralInstanceUsage.Purlin == barStructuralInstanceUsage )
                {
                    paramLRFD.BucklingDiagramY = IRDimBuckDiagramLRFD.I_LDC_BD_RECTANGULAR_1;
                    paramLRFD.BucklingDiagramZ = IRDimBuckDiagramLRFD.I_LDC_BD_RECTANGULAR_1;
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LDC_LBCC_LINEAR_M;
                }
                else if ( StructuralInstanceUsage.Girder == barStructuralInstanceUsage )
                {
                    paramLRFD.BucklingDiagramY = IRDimBuckDiagramLRFD.I_LDC_BD_RECTANGULAR_1;
                    paramLRFD.BucklingDiagramZ = IRDimBuckDiagramLRFD.I_LDC_BD_RECTANGULAR_1;
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LDC_LBCC_LINEAR_M;
                }
                else if ( StructuralInstanceUsage.Joist == barStructuralInstanceUsage )
                {
                    paramLRFD.BucklingDiagramY = IRDimBuckDiagramLRFD.I_LDC_BD_RECTANGULAR_1;
                    paramLRFD.BucklingDiagramZ = IRDimBuckDiagramLRFD.I_LDC_BD_RECTANGULAR_1;
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LDC_LBCC_LINEAR_M;
                }
                else if ( StructuralInstanceUsage.HorizontalBracing == barStructuralInstanceUsage )
                {
                    paramLRFD.BucklingDiagramY = IRDimBuckDiagramLRFD.I_LDC_BD_NONE;
                    paramLRFD.BucklingDiagramZ = IRDimBuckDiagramLRFD.I_LDC_BD_NONE;
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LDC_LBCC_LINEAR_M;
                }
                else
                {
                    paramLRFD.BucklingDiagramY = IRDimBuckDiagramLRFD.I_LDC_BD_RECTANGULAR_1;
                    paramLRFD.BucklingDiagramZ = IRDimBuckDiagramLRFD.I_LDC_BD_RECTANGULAR_1;
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LDC_LBCC_LINEAR_M;
                }
            }

            // Every brace usage gets NONE buckling diagrams.
            if ( BarStructuralType.Brace == barStructuralType )
            {
                if ( StructuralInstanceUsage.VerticalBracing == barStructuralInstanceUsage )
                {
                    paramLRFD.BucklingDiagramY = IRDimBuckDiagramLRFD.I_LDC_BD_NONE;
                    paramLRFD.BucklingDiagramZ = IRDimBuckDiagramLRFD.I_LDC_BD_NONE;
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LDC_LBCC_LINEAR_M;
                }
                else if ( StructuralInstanceUsage.KBracing == barStructuralInstanceUsage )
                {
                    paramLRFD.BucklingDiagramY = IRDimBuckDiagramLRFD.I_LDC_BD_NONE;
                    paramLRFD.BucklingDiagramZ = IRDimBuckDiagramLRFD.I_LDC_BD_NONE;
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LDC_LBCC_LINEAR_M;
                }
                else
                {
                    paramLRFD.BucklingDiagramY = IRDimBuckDiagramLRFD.I_LDC_BD_NONE;
                    paramLRFD.BucklingDiagramZ = IRDimBuckDiagramLRFD.I_LDC_BD_NONE;
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LDC_LBCC_LINEAR_M;
                }
            }

            // Only hanger columns get RECTANGULAR_1 buckling diagrams; lateral, column and other
            // columns get NONE.
            if ( BarStructuralType.Column == barStructuralType )
            {
                if ( AnalyzeAs.Hanger == barAnalyzeAs )
                {

                    paramLRFD.BucklingDiagramY = IRDimBuckDiagramLRFD.I_LDC_BD_RECTANGULAR_1;
                    paramLRFD.BucklingDiagramZ = IRDimBuckDiagramLRFD.I_LDC_BD_RECTANGULAR_1;
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LDC_LBCC_LINEAR_M;
                }
                else if ( AnalyzeAs.Lateral == barAnalyzeAs )
                {
                    paramLRFD.LatBuck = 1;
                    paramLRFD.BucklingDiagramY = IRDimBuckDiagramLRFD.I_LDC_BD_NONE;
                    paramLRFD.BucklingDiagramZ = IRDimBuckDiagramLRFD.I_LDC_BD_NONE;
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LDC_LBCC_LINEAR_M;
                }
                else if ( AnalyzeAs.Column == barAnalyzeAs )
                {
                    paramLRFD.BucklingDiagramY = IRDimBuckDiagramLRFD.I_LDC_BD_NONE;
                    paramLRFD.BucklingDiagramZ = IRDimBuckDiagramLRFD.I_LDC_BD_NONE;
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LDC_LBCC_LINEAR_M;
                }
                else
                {
                    paramLRFD.BucklingDiagramY = IRDimBuckDiagramLRFD.I_LDC_BD_NONE;
                    paramLRFD.BucklingDiagramZ = IRDimBuckDiagramLRFD.I_LDC_BD_NONE;
                    paramLRFD.LatBuckCbCoeffDiagram = IRDimLatBuckCbCoeffDiagramLRFD.I_LDC_LBCC_LINEAR_M;
                }
            }
        }

        /// <summary>
        /// EC3 settings: unit buckling length coefficients, both material gamma coefficients 1.1
        /// and unit net/gross tension area are set first. Then each structural type sets buckling
        /// diagrams, lateral buckling type, load level and load types. Rod and Generic get only the
        /// common values.
        /// </summary>
        private void SetRDimLabelData( StructuralInstanceUsage barStructuralInstanceUsage, BarStructuralType barStructuralType, AnalyzeAs barAnalyzeAs, IRDimMembParamsEC3 paramEC3 )
        {
            paramEC3.BuckLengthCoeffY = 1;
            paramEC3.BuckLengthCoeffZ = 1;

            paramEC3.MaterCoeffGamma0 = 1.1;
            paramEC3.MaterCoeffGamma1 = 1.1;

            paramEC3.TensAreaNetGros = 1;

            // For beams, AnalyzeAs.Lateral picks the undeformed curvature lateral buckling type in
            // every usage. Horizontal bracing differs from the others: NONE buckling diagrams,
            // shear centre load level, and no flange coefficients set.
            if ( BarStructuralType.Beam == barStructuralType )
            {
                if ( StructuralInstanceUsage.Girder == barStructuralInstanceUsage )
                {
                    paramEC3.BucklingDiagramY = IRDimBuckDiagramEC3.I_LDC_BD_RECTANGULAR_1;
                    paramEC3.BucklingDiagramZ = IRDimBuckDiagramEC3.I_LDC_BD_RECTANGULAR_1;
                    if ( AnalyzeAs.Lateral == barAnalyzeAs )
                        paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBT_BENDING_CURVATURE_UNDEFORMED;
                    else
                        paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBT_B_UNIFORM_S_B_C_M;
                    paramEC3.LatCoeffLowerFlange = IRDimLatBuckCoeffDiagramEC3.I_LDC_LBCC_EQUAL_14;
                    paramEC3.LatCoeffUpperFlange = IRDimLatBuckCoeffDiagramEC3.I_LDC_LBCC_EQUAL_14;
                    paramEC3.LoadLevel = IRDimLoadLevelEC3.I_LT_BOTTOM_FLANGE;
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LT_POSITIVE_BENDING;
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LT_POSITIVE_BENDING;
                }
                else if ( StructuralInstanceUsage.Joist == barStructuralInstanceUsage )
                {
                    paramEC3.BucklingDiagramY = IRDimBuckDiagramEC3.I_LDC_BD_RECTANGULAR_1;
                    paramEC3.BucklingDiagramZ = IRDimBuckDiagramEC3.I_LDC_BD_RECTANGULAR_1;
                    if ( AnalyzeAs.Lateral == barAnalyzeAs )
                        paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBT_BENDING_CURVATURE_UNDEFORMED;
                    else
                        paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBT_B_UNIFORM_S_B_C_M;
                    paramEC3.LatCoeffLowerFlange = IRDimLatBuckCoeffDiagramEC3.I_LDC_LBCC_EQUAL_14;
                    paramEC3.LatCoeffUpperFlange = IRDimLatBuckCoeffDiagramEC3.I_LDC_LBCC_EQUAL_14;
                    paramEC3.LoadLevel = IRDimLoadLevelEC3.I_LT_BOTTOM_FLANGE;
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LT_POSITIVE_BENDING;
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LT_POSITIVE_BENDING;
                }
                else if ( StructuralInstanceUsage.Purlin == barStructuralInstanceUsage )
                {
                    paramEC3.BucklingDiagramY = IRDimBuckDiagramEC3.I_LDC_BD_RECTANGULAR_1;
                    paramEC3.BucklingDiagramZ = IRDimBuckDiagramEC3.I_LDC_BD_RECTANGULAR_1;
                    if ( AnalyzeAs.Lateral == barAnalyzeAs )
                        paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBT_BENDING_CURVATURE_UNDEFORMED;
                    else
                        paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBT_B_UNIFORM_S_B_C_M;
                    paramEC3.LatCoeffLowerFlange = IRDimLatBuckCoeffDiagramEC3.I_LDC_LBCC_EQUAL_14;
                    paramEC3.LatCoeffUpperFlange = IRDimLatBuckCoeffDiagramEC3.I_LDC_LBCC_EQUAL_14;
                    paramEC3.LoadLevel = IRDimLoadLevelEC3.I_LT_BOTTOM_FLANGE;
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LT_POSITIVE_BENDING;
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LT_POSITIVE_BENDING;
                }
                else if ( StructuralInstanceUsage.HorizontalBracing == barStructuralInstanceUsage )
                {
                    paramEC3.BucklingDiagramY = IRDimBuckDiagramEC3.I_LDC_BD_NONE;
                    paramEC3.BucklingDiagramZ = IRDimBuckDiagramEC3.I_LDC_BD_NONE;
                    if ( AnalyzeAs.Lateral == barAnalyzeAs )
                        paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBT_BENDING_CURVATURE_UNDEFORMED;
                    else
                        paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBT_B_UNIFORM_S_B_C_M;
                    paramEC3.LoadLevel = IRDimLoadLevelEC3.I_LT_SHEAR_CENTRE;
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LT_POSITIVE_BENDING;
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LT_POSITIVE_BENDING;
                }
                else
                {
                    paramEC3.BucklingDiagramY = IRDimBuckDiagramEC3.I_LDC_BD_RECTANGULAR_1;
                    paramEC3.BucklingDiagramZ = IRDimBuckDiagramEC3.I_LDC_BD_RECTANGULAR_1;
                    if ( AnalyzeAs.Lateral == barAnalyzeAs )
                        paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBT_BENDING_CURVATURE_UNDEFORMED;
                    else
                        paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBT_B_UNIFORM_S_B_C_M;
                    paramEC3.LatCoeffLowerFlange = IRDimLatBuckCoeffDiagramEC3.I_LDC_LBCC_EQUAL_14;
                    paramEC3.LatCoeffUpperFlange = IRDimLatBuckCoeffDiagramEC3.I_LDC_LBCC_EQUAL_14;
                    paramEC3.LoadLevel = IRDimLoadLevelEC3.I_LT_BOTTOM_FLANGE;
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LT_POSITIVE_BENDING;
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LT_POSITIVE_BENDING;
                }
            }

            // Every brace usage gets NONE diagrams, the same lateral buckling type and a shear
            // centre load level. Flange coefficients are not set here.
            if ( BarStructuralType.Brace == barStructuralType )
            {
                if ( StructuralInstanceUsage.VerticalBracing == barStructuralInstanceUsage )
                {
                    paramEC3.BucklingDiagramY = IRDimBuckDiagramEC3.I_LDC_BD_NONE;
                    paramEC3.BucklingDiagramZ = IRDimBuckDiagramEC3.I_LDC_BD_NONE;
                    paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBT_B_UNIFORM_S_B_C_M;
                    paramEC3.LoadLevel = IRDimLoadLevelEC3.I_LT_SHEAR_CENTRE;
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LT_POSITIVE_BENDING;
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LT_POSITIVE_BENDING;
                }
                else if ( StructuralInstanceUsage.KBracing == barStructuralInstanceUsage )
                {
                    paramEC3.BucklingDiagramY = IRDimBuckDiagramEC3.I_LDC_BD_NONE;
                    paramEC3.BucklingDiagramZ = IRDimBuckDiagramEC3.I_LDC_BD_NONE;
                    paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBT_B_UNIFORM_S_B_C_M;
                    paramEC3.LoadLevel = IRDimLoadLevelEC3.I_LT_SHEAR_CENTRE;
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LT_POSITIVE_BENDING;
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LT_POSITIVE_BENDING;
                }
                else
                {
                    paramEC3.BucklingDiagramY = IRDimBuckDiagramEC3.I_LDC_BD_NONE;
                    paramEC3.BucklingDiagramZ = IRDimBuckDiagramEC3.I_LDC_BD_NONE;
                    paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBT_B_UNIFORM_S_B_C_M;
                    paramEC3.LoadLevel = IRDimLoadLevelEC3.I_LT_SHEAR_CENTRE;
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LT_POSITIVE_BENDING;
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LT_POSITIVE_BENDING;
                }
            }

            // All columns load at the shear centre with NONE load types. Hanger columns get
            // RECTANGULAR_1 diagrams. Lateral and Column analysis use the undeformed curvature
            // lateral buckling type, and any other AnalyzeAs uses the uniform one.
            if ( BarStructuralType.Column == barStructuralType )
            {
                if ( AnalyzeAs.Hanger == barAnalyzeAs )
                {
                    paramEC3.BucklingDiagramY = IRDimBuckDiagramEC3.I_LDC_BD_RECTANGULAR_1;
                    paramEC3.BucklingDiagramZ = IRDimBuckDiagramEC3.I_LDC_BD_RECTANGULAR_1;
                    paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBT_B_UNIFORM_S_B_C_M;
                    paramEC3.LatCoeffLowerFlange = IRDimLatBuckCoeffDiagramEC3.I_LDC_LBCC_EQUAL_14;
                    paramEC3.LatCoeffUpperFlange = IRDimLatBuckCoeffDiagramEC3.I_LDC_LBCC_EQUAL_14;
                    paramEC3.LoadLevel = IRDimLoadLevelEC3.I_LT_SHEAR_CENTRE;
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LT_NONE;
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LT_NONE;
                }
                else if ( AnalyzeAs.Lateral == barAnalyzeAs )
                {
                    paramEC3.BucklingDiagramY = IRDimBuckDiagramEC3.I_LDC_BD_NONE;
                    paramEC3.BucklingDiagramZ = IRDimBuckDiagramEC3.I_LDC_BD_NONE;
                    paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBT_BENDING_CURVATURE_UNDEFORMED;
                    paramEC3.LatCoeffLowerFlange = IRDimLatBuckCoeffDiagramEC3.I_LDC_LBCC_EQUAL_14;
                    paramEC3.LatCoeffUpperFlange = IRDimLatBuckCoeffDiagramEC3.I_LDC_LBCC_EQUAL_14;
                    paramEC3.LoadLevel = IRDimLoadLevelEC3.I_LT_SHEAR_CENTRE;
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LT_NONE;
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LT_NONE;
                }
                else if ( AnalyzeAs.Column == barAnalyzeAs )
                {
                    paramEC3.BucklingDiagramY = IRDimBuckDiagramEC3.I_LDC_BD_NONE;
                    paramEC3.BucklingDiagramZ = IRDimBuckDiagramEC3.I_LDC_BD_NONE;
                    paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBT_BENDING_CURVATURE_UNDEFORMED;
                    paramEC3.LatCoeffLowerFlange = IRDimLatBuckCoeffDiagramEC3.I_LDC_LBCC_EQUAL_14;
                    paramEC3.LatCoeffUpperFlange = IRDimLatBuckCoeffDiagramEC3.I_LDC_LBCC_EQUAL_14;
                    paramEC3.LoadLevel = IRDimLoadLevelEC3.I_LT_SHEAR_CENTRE;
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LT_NONE;
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LT_NONE;
                }
                else
                {
                    paramEC3.BucklingDiagramY = IRDimBuckDiagramEC3.I_LDC_BD_NONE;
                    paramEC3.BucklingDiagramZ = IRDimBuckDiagramEC3.I_LDC_BD_NONE;
                    paramEC3.LatBuckType = IRDimLaterBuckTypeEC3.I_LBT_B_UNIFORM_S_B_C_M;
                    paramEC3.LatCoeffLowerFlange = IRDimLatBuckCoeffDiagramEC3.I_LDC_LBCC_EQUAL_14;
                    paramEC3.LatCoeffUpperFlange = IRDimLatBuckCoeffDiagramEC3.I_LDC_LBCC_EQUAL_14;
                    paramEC3.LoadLevel = IRDimLoadLevelEC3.I_LT_SHEAR_CENTRE;
                    paramEC3.LoadTypeY = IRDimLoadTypeEC3.I_LT_NONE;
                    paramEC3.LoadTypeZ = IRDimLoadTypeEC3.I_LT_NONE;
                }
            }
        }

        /// <summary>
        /// NS34 settings follow the same pattern as LRFD. LatBuck is 1 for lateral beams, and the
        /// column branch also sets it to 1 for lateral columns. The flange coefficients and
        /// net/gross area are common. Beams and braces then set diagrams, load level and load
        /// types; lateral buckling type is not set in this overload.
        /// </summary>
        private void SetRDimLabelData( StructuralInstanceUsage barStructuralInstanceUsage, BarStructuralType barStructuralType, AnalyzeAs barAnalyzeAs, IRDimMembParamsNS34 paramNS34 )
        {
            paramNS34.BuckLenghtCoeffY = 1;
            paramNS34.BuckLenghtCoeffZ = 1;
            if ( AnalyzeAs.Lateral == barAnalyzeAs && BarStructuralType.Beam == barStructuralType )
                paramNS34.LatBuck = 1;
            else
                paramNS34.LatBuck = 0;

            paramNS34.LatBuckCoef_LowFlan = IRDimLatBuckCoefDiagramNS34.I_LDC_LBCD_EQUAL_14;
            paramNS34.LatBuckCoef_UppFlan = IRDimLatBuckCoefDiagramNS34.I_LDC_LBCD_EQUAL_14;

            paramNS34.TensAreaNetGros = 1;

            // Horizontal bracing beams get NONE diagrams and shear centre loading; the other beam
            // usages get RECTANGULAR_1 with bottom flange loading.
            if ( BarStructuralType.Beam == barStructuralType )
            {
                if ( StructuralInstanceUsage.Girder == barStructuralInstanceUsage )
                {
                    paramNS34.BucklingDiagramY = IRDimBuckDiagramNS34.I_LDC_BD_RECTANGULAR_1;
                    paramNS34.BucklingDiagramZ = IRDimBuckDiagramNS34.I_LDC_BD_RECTANGULAR_1;
                    paramNS34.LoadLevel = IRDimLoadLevelNS34.I_LT_BOTTOM_FLANGE;
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LT_POSITIVE_BENDING;
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LT_POSITIVE_BENDING;
                }
                else if ( StructuralInstanceUsage.Joist == barStructuralInstanceUsage )
                {
                    paramNS34.BucklingDiagramY = IRDimBuckDiagramNS34.I_LDC_BD_RECTANGULAR_1;
                    paramNS34.BucklingDiagramZ = IRDimBuckDiagramNS34.I_LDC_BD_RECTANGULAR_1;
                    paramNS34.LoadLevel = IRDimLoadLevelNS34.I_LT_BOTTOM_FLANGE;
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LT_POSITIVE_BENDING;
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LT_POSITIVE_BENDING;
                }
                else if ( StructuralInstanceUsage.Purlin == barStructuralInstanceUsage )
                {
                    paramNS34.BucklingDiagramY = IRDimBuckDiagramNS34.I_LDC_BD_RECTANGULAR_1;
                    paramNS34.BucklingDiagramZ = IRDimBuckDiagramNS34.I_LDC_BD_RECTANGULAR_1;
                    paramNS34.LoadLevel = IRDimLoadLevelNS34.I_LT_BOTTOM_FLANGE;
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LT_POSITIVE_BENDING;
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LT_POSITIVE_BENDING;
                }
                else if ( StructuralInstanceUsage.HorizontalBracing == barStructuralInstanceUsage )
                {
                    paramNS34.BucklingDiagramY = IRDimBuckDiagramNS34.I_LDC_BD_NONE;
                    paramNS34.BucklingDiagramZ = IRDimBuckDiagramNS34.I_LDC_BD_NONE;
                    paramNS34.LoadLevel = IRDimLoadLevelNS34.I_LT_SHEAR_CENTRE;
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LT_POSITIVE_BENDING;
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LT_POSITIVE_BENDING;
                }
                else
                {
                    paramNS34.BucklingDiagramY = IRDimBuckDiagramNS34.I_LDC_BD_RECTANGULAR_1;
                    paramNS34.BucklingDiagramZ = IRDimBuckDiagramNS34.I_LDC_BD_RECTANGULAR_1;
                    paramNS34.LoadLevel = IRDimLoadLevelNS34.I_LT_BOTTOM_FLANGE;
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LT_POSITIVE_BENDING;
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LT_POSITIVE_BENDING;
                }
            }

            if ( BarStructuralType.Brace == barStructuralType )
            {
                if ( StructuralInstanceUsage.VerticalBracing == barStructuralInstanceUsage )
                {
                    paramNS34.BucklingDiagramY = IRDimBuckDiagramNS34.I_LDC_BD_NONE;
                    paramNS34.BucklingDiagramZ = IRDimBuckDiagramNS34.I_LDC_BD_NONE;
                    paramNS34.LoadLevel = IRDimLoadLevelNS34.I_LT_SHEAR_CENTRE;
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LT_POSITIVE_BENDING;
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LT_POSITIVE_BENDING;
                }
                else if ( StructuralInstanceUsage.KBracing == barStructuralInstanceUsage )
                {
                    paramNS34.BucklingDiagramY = IRDimBuckDiagramNS34.I_LDC_BD_NONE;
                    paramNS34.BucklingDiagramZ = IRDimBuckDiagramNS34.I_LDC_BD_NONE;
                    paramNS34.LoadLevel = IRDimLoadLevelNS34.I_LT_SHEAR_CENTRE;
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LT_POSITIVE_BENDING;
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LT_POSITIVE_BENDING;
                }
                else
                {
                    paramNS34.BucklingDiagramY = IRDimBuckDiagramNS34.I_LDC_BD_NONE;
                    paramNS34.BucklingDiagramZ = IRDimBuckDiagramNS34.I_LDC_BD_NONE;
                    paramNS34.LoadLevel = IRDimLoadLevelNS34.I_LT_SHEAR_CENTRE;
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LT_POSITIVE_BENDING;
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LT_POSITIVE_BENDING;
                }
            }

            // Only hangers get RECTANGULAR_1. All columns load at the shear centre with NONE load
            // types.
            if ( BarStructuralType.Column == barStructuralType )
            {
                if ( AnalyzeAs.Hanger == barAnalyzeAs )
                {
                    paramNS34.BucklingDiagramY = IRDimBuckDiagramNS34.I_LDC_BD_RECTANGULAR_1;
                    paramNS34.BucklingDiagramZ = IRDimBuckDiagramNS34.I_LDC_BD_RECTANGULAR_1;
                    paramNS34.LoadLevel = IRDimLoadLevelNS34.I_LT_SHEAR_CENTRE;
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LT_NONE;
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LT_NONE;
                }
                else if ( AnalyzeAs.Lateral == barAnalyzeAs )
                {
                    paramNS34.LatBuck = 1;
                    paramNS34.BucklingDiagramY = IRDimBuckDiagramNS34.I_LDC_BD_NONE;
                    paramNS34.BucklingDiagramZ = IRDimBuckDiagramNS34.I_LDC_BD_NONE;
                    paramNS34.LoadLevel = IRDimLoadLevelNS34.I_LT_SHEAR_CENTRE;
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LT_NONE;
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LT_NONE;
                }
                else if ( AnalyzeAs.Column == barAnalyzeAs )
                {
                    paramNS34.BucklingDiagramY = IRDimBuckDiagramNS34.I_LDC_BD_NONE;
                    paramNS34.BucklingDiagramZ = IRDimBuckDiagramNS34.I_LDC_BD_NONE;
                    paramNS34.LoadLevel = IRDimLoadLevelNS34.I_LT_SHEAR_CENTRE;
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LT_NONE;
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LT_NONE;
                }
                else
                {
                    paramNS34.BucklingDiagramY = IRDimBuckDiagramNS34.I_LDC_BD_NONE;
                    paramNS34.BucklingDiagramZ = IRDimBuckDiagramNS34.I_LDC_BD_NONE;
                    paramNS34.LoadLevel = IRDimLoadLevelNS34.I_LT_SHEAR_CENTRE;
                    paramNS34.LoadTypeY = IRDimLoadTypeNS34.I_LT_NONE;
                    paramNS34.LoadTypeZ = IRDimLoadTypeNS34.I_LT_NONE;
                }
            }
        }

        /// <summary>
        /// CM66 settings reverse the EC3 pattern: a lateral beam gets the uniform lateral buckling
        /// type, and a non-lateral beam gets STANDARD. Braces always use STANDARD. Horizontal
        /// bracing beams use NONE diagrams and shear centre loading.
        /// </summary>
        private void SetRDimLabelData( StructuralInstanceUsage barStructuralInstanceUsage, BarStructuralType barStructuralType, AnalyzeAs barAnalyzeAs, IRDimMembParamsCM66 paramCM66 )
        {
            paramCM66.BuckLenghtCoeffY = 1;
            paramCM66.BuckLenghtCoeffZ = 1;

            paramCM66.LatBuckCoef_LowFlan = IRDimLatBuckCoefDiagramCM66.I_LDC_LBCD_EQUAL_14;
            paramCM66.LatBuckCoef_UppFlan = IRDimLatBuckCoefDiagramCM66.I_LDC_LBCD_EQUAL_14;

            paramCM66.TensAreaNetGros = 1;

            if ( BarStructuralType.Beam == barStructuralType )
            {
                if ( StructuralInstanceUsage.Girder == barStructuralInstanceUsage )
                {
                    paramCM66.BucklingDiagramY = IRDimBuckDiagramCM66.I_LDC_BD_RECTANGULAR_1;
                    paramCM66.BucklingDiagramZ = IRDimBuckDiagramCM66.I_LDC_BD_RECTANGULAR_1;
                    if ( AnalyzeAs.Lateral == barAnalyzeAs )
                        paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBT_B_UNIFORM_S_B_C_M;
                    else
                        paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBT_STANDARD;
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LT_BOTTOM_FLANGE;
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LT_POSITIVE_BENDING;
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LT_POSITIVE_BENDING;
                }
                else if ( StructuralInstanceUsage.Joist == barStructuralInstanceUsage )
                {
                    paramCM66.BucklingDiagramY = IRDimBuckDiagramCM66.I_LDC_BD_RECTANGULAR_1;
                    paramCM66.BucklingDiagramZ = IRDimBuckDiagramCM66.I_LDC_BD_RECTANGULAR_1;
                    if ( AnalyzeAs.Lateral == barAnalyzeAs )
                        paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBT_B_UNIFORM_S_B_C_M;
                    else
                        paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBT_STANDARD;
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LT_BOTTOM_FLANGE;
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LT_POSITIVE_BENDING;
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LT_POSITIVE_BENDING;
                }
                else if ( StructuralInstanceUsage.Purlin == barStructuralInstanceUsage )
                {
                    paramCM66.BucklingDiagramY = IRDimBuckDiagramCM66.I_LDC_BD_RECTANGULAR_1;
                    paramCM66.BucklingDiagramZ = IRDimBuckDiagramCM66.I_LDC_BD_RECTANGULAR_1;
                    if ( AnalyzeAs.Lateral == barAnalyzeAs )
                        paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBT_B_UNIFORM_S_B_C_M;
                    else
                        paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBT_STANDARD;
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LT_BOTTOM_FLANGE;
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LT_POSITIVE_BENDING;
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LT_POSITIVE_BENDING;
                }
                else if ( StructuralInstanceUsage.HorizontalBracing == barStructuralInstanceUsage )
                {
                    paramCM66.BucklingDiagramY = IRDimBuckDiagramCM66.I_LDC_BD_NONE;
                    paramCM66.BucklingDiagramZ = IRDimBuckDiagramCM66.I_LDC_BD_NONE;
                    if ( AnalyzeAs.Lateral == barAnalyzeAs )
                        paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBT_B_UNIFORM_S_B_C_M;
                    else
                        paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBT_STANDARD;
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LT_SHEAR_CENTRE;
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LT_POSITIVE_BENDING;
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LT_POSITIVE_BENDING;
                }
                else
                {
                    paramCM66.BucklingDiagramY = IRDimBuckDiagramCM66.I_LDC_BD_RECTANGULAR_1;
                    paramCM66.BucklingDiagramZ = IRDimBuckDiagramCM66.I_LDC_BD_RECTANGULAR_1;
                    if ( AnalyzeAs.Lateral == barAnalyzeAs )
                        paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBT_B_UNIFORM_S_B_C_M;
                    else
                        paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBT_STANDARD;
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LT_BOTTOM_FLANGE;
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LT_POSITIVE_BENDING;
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LT_POSITIVE_BENDING;
                }
            }

            if ( BarStructuralType.Brace == barStructuralType )
            {
                if ( StructuralInstanceUsage.VerticalBracing == barStructuralInstanceUsage )
                {
                    paramCM66.BucklingDiagramY = IRDimBuckDiagramCM66.I_LDC_BD_NONE;
                    paramCM66.BucklingDiagramZ = IRDimBuckDiagramCM66.I_LDC_BD_NONE;
                    paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBT_STANDARD;
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LT_SHEAR_CENTRE;
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LT_POSITIVE_BENDING;
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LT_POSITIVE_BENDING;
                }
                else if ( StructuralInstanceUsage.KBracing == barStructuralInstanceUsage )
                {
                    paramCM66.BucklingDiagramY = IRDimBuckDiagramCM66.I_LDC_BD_NONE;
                    paramCM66.BucklingDiagramZ = IRDimBuckDiagramCM66.I_LDC_BD_NONE;
                    paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBT_STANDARD;
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LT_SHEAR_CENTRE;
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LT_POSITIVE_BENDING;
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LT_POSITIVE_BENDING;
                }
                else
                {
                    paramCM66.BucklingDiagramY = IRDimBuckDiagramCM66.I_LDC_BD_NONE;
                    paramCM66.BucklingDiagramZ = IRDimBuckDiagramCM66.I_LDC_BD_NONE;
                    paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBT_STANDARD;
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LT_SHEAR_CENTRE;
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LT_POSITIVE_BENDING;
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LT_POSITIVE_BENDING;
                }
            }

            // Hanger columns get RECTANGULAR_1 and STANDARD lateral buckling, and lateral columns
            // get the uniform type. The Column and other branches do not set LatBuckType, so those
            // labels keep the value Robot created.
            if ( BarStructuralType.Column == barStructuralType )
            {
                if ( AnalyzeAs.Hanger == barAnalyzeAs )
                {
                    paramCM66.BucklingDiagramY = IRDimBuckDiagramCM66.I_LDC_BD_RECTANGULAR_1;
                    paramCM66.BucklingDiagramZ = IRDimBuckDiagramCM66.I_LDC_BD_RECTANGULAR_1;
                    paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBT_STANDARD;
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LT_SHEAR_CENTRE;
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LT_NONE;
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LT_NONE;
                }
                else if ( AnalyzeAs.Lateral == barAnalyzeAs )
                {
                    paramCM66.BucklingDiagramY = IRDimBuckDiagramCM66.I_LDC_BD_NONE;
                    paramCM66.BucklingDiagramZ = IRDimBuckDiagramCM66.I_LDC_BD_NONE;
                    paramCM66.LatBuckType = IRDimLaterBuckTypeCM66.I_LBT_B_UNIFORM_S_B_C_M;
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LT_SHEAR_CENTRE;
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LT_NONE;
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LT_NONE;
                }
                else if ( AnalyzeAs.Column == barAnalyzeAs )
                {
                    paramCM66.BucklingDiagramY = IRDimBuckDiagramCM66.I_LDC_BD_NONE;
                    paramCM66.BucklingDiagramZ = IRDimBuckDiagramCM66.I_LDC_BD_NONE;
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LT_SHEAR_CENTRE;
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LT_NONE;
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LT_NONE;
                }
                else
                {
                    paramCM66.BucklingDiagramY = IRDimBuckDiagramCM66.I_LDC_BD_NONE;
                    paramCM66.BucklingDiagramZ = IRDimBuckDiagramCM66.I_LDC_BD_NONE;
                    paramCM66.LoadLevel = IRDimLoadLevelCM66.I_LT_SHEAR_CENTRE;
                    paramCM66.LoadTypeY = IRDimLoadTypeCM66.I_LT_NONE;
                    paramCM66.LoadTypeZ = IRDimLoadTypeCM66.I_LT_NONE;
                }
            }
        }

        /// <summary>
        /// BS59 settings fix unit buckling lengths and both flange length coefficients. AnalyzeAs
        /// plays no part for beams or braces; only usage and structural type decide. Girder, joist
        /// and purlin beams get RECTANGULAR_1 with STANDARD lateral buckling. Horizontal bracing
        /// and other beams get the uniform type, with NONE or RECTANGULAR_1 diagrams respectively.
        /// </summary>
        private void SetRDimLabelData( StructuralInstanceUsage barStructuralInstanceUsage, BarStructuralType barStructuralType, AnalyzeAs barAnalyzeAs, IRDimMembParamsBS59 paramBS59 )
        {
            paramBS59.BuckLengthCoeffY = 1;
            paramBS59.BuckLengthCoeffZ = 1;

            paramBS59.LatBuckLengthCoef_LowFlan = IRDimLatBuckLengthCoefDiagramBS59.I_LDC_LBLCD_EQUAL_12_B;
            paramBS59.LatBuckLengthCoef_UppFlan = IRDimLatBuckLengthCoefDiagramBS59.I_LDC_LBLCD_EQUAL_12_B;

            if ( BarStructuralType.Beam == barStructuralType )
            {
                if ( StructuralInstanceUsage.Girder == barStructuralInstanceUsage )
                {
                    paramBS59.BucklingDiagramY = IRDimBuckDiagramBS59.I_LDC_BD_RECTANGULAR_1;
                    paramBS59.BucklingDiagramZ = IRDimBuckDiagramBS59.I_LDC_BD_RECTANGULAR_1;
                    paramBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBT_STANDARD;
                }
                else if ( StructuralInstanceUsage.Joist == barStructuralInstanceUsage )
                {
                    paramBS59.BucklingDiagramY = IRDimBuckDiagramBS59.I_LDC_BD_RECTANGULAR_1;
                    paramBS59.BucklingDiagramZ = IRDimBuckDiagramBS59.I_LDC_BD_RECTANGULAR_1;
                    paramBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBT_STANDARD;
                }
                else if ( StructuralInstanceUsage.Purlin == barStructuralInstanceUsage )
                {
                    paramBS59.BucklingDiagramY = IRDimBuckDiagramBS59.I_LDC_BD_RECTANGULAR_1;
                    paramBS59.BucklingDiagramZ = IRDimBuckDiagramBS59.I_LDC_BD_RECTANGULAR_1;
                    paramBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBT_STANDARD;
                }
                else if ( StructuralInstanceUsage.HorizontalBracing == barStructuralInstanceUsage )
                {
                    paramBS59.BucklingDiagramY = IRDimBuckDiagramBS59.I_LDC_BD_NONE;
                    paramBS59.BucklingDiagramZ = IRDimBuckDiagramBS59.I_LDC_BD_NONE;
                    paramBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBT_B_UNIFORM_S_B_C_M;
                }
                else
                {
                    paramBS59.BucklingDiagramY = IRDimBuckDiagramBS59.I_LDC_BD_RECTANGULAR_1;
                    paramBS59.BucklingDiagramZ = IRDimBuckDiagramBS59.I_LDC_BD_RECTANGULAR_1;
                    paramBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBT_B_UNIFORM_S_B_C_M;
                }
            }

            if ( BarStructuralType.Brace == barStructuralType )
            {
                if ( StructuralInstanceUsage.VerticalBracing == barStructuralInstanceUsage )
                {
                    paramBS59.BucklingDiagramY = IRDimBuckDiagramBS59.I_LDC_BD_NONE;
                    paramBS59.BucklingDiagramZ = IRDimBuckDiagramBS59.I_LDC_BD_NONE;
                    paramBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBT_B_UNIFORM_S_B_C_M;
                }
                else if ( StructuralInstanceUsage.KBracing == barStructuralInstanceUsage )
                {
                    paramBS59.BucklingDiagramY = IRDimBuckDiagramBS59.I_LDC_BD_NONE;
                    paramBS59.BucklingDiagramZ = IRDimBuckDiagramBS59.I_LDC_BD_NONE;
                    paramBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBT_B_UNIFORM_S_B_C_M;
                }
                else
                {
                    paramBS59.BucklingDiagramY = IRDimBuckDiagramBS59.I_LDC_BD_NONE;
                    paramBS59.BucklingDiagramZ = IRDimBuckDiagramBS59.I_LDC_BD_NONE;
                    paramBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBT_B_UNIFORM_S_B_C_M;
                }
            }

            // Hanger columns get RECTANGULAR_1 diagrams; only lateral columns use STANDARD lateral
            // buckling.
            if ( BarStructuralType.Column == barStructuralType )
            {
                if ( AnalyzeAs.Hanger == barAnalyzeAs )
                {
                    paramBS59.BucklingDiagramY = IRDimBuckDiagramBS59.I_LDC_BD_RECTANGULAR_1;
                    paramBS59.BucklingDiagramZ = IRDimBuckDiagramBS59.I_LDC_BD_RECTANGULAR_1;
                    paramBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBT_B_UNIFORM_S_B_C_M;
                }
                else if ( AnalyzeAs.Lateral == barAnalyzeAs )
                {
                    paramBS59.BucklingDiagramY = IRDimBuckDiagramBS59.I_LDC_BD_NONE;
                    paramBS59.BucklingDiagramZ = IRDimBuckDiagramBS59.I_LDC_BD_NONE;
                    paramBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBT_STANDARD;
                }
                else if ( AnalyzeAs.Column == barAnalyzeAs )
                {
                    paramBS59.BucklingDiagramY = IRDimBuckDiagramBS59.I_LDC_BD_NONE;
                    paramBS59.BucklingDiagramZ = IRDimBuckDiagramBS59.I_LDC_BD_NONE;
                    paramBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBT_B_UNIFORM_S_B_C_M;
                }
                else
                {
                    paramBS59.BucklingDiagramY = IRDimBuckDiagramBS59.I_LDC_BD_NONE;
                    paramBS59.BucklingDiagramZ = IRDimBuckDiagramBS59.I_LDC_BD_NONE;
                    paramBS59.LatBuckType = IRDimLaterBuckTypeBS59.I_LBT_B_UNIFORM_S_B_C_M;
                }
            }
        }

        /// <summary>
        /// BS59_2000 follows BS59 branch for branch, with DOUBLE_SYMMETRIC_3 in every place BS59
        /// uses RECTANGULAR_1. Rod and Generic types get only the common coefficients.
        /// </summary>
        private void SetRDimLabelData( StructuralInstanceUsage barStructuralInstanceUsage, BarStructuralType barStructuralType, AnalyzeAs barAnalyzeAs, IRDimMembParamsBS59_2000 paramBS59_2000 )
        {
            paramBS59_2000.BuckLengthCoeffY = 1;
            paramBS59_2000.BuckLengthCoeffZ = 1;

            paramBS59_2000.LatBuckLengthCoef_LowFlan = IRDimLatBuckLengthCoefDiagramBS59_2000.I_LDC_LBLCD_EQUAL_12_B;
            paramBS59_2000.LatBuckLengthCoef_UppFlan = IRDimLatBuckLengthCoefDiagramBS59_2000.I_LDC_LBLCD_EQUAL_12_B;

            if ( BarStructuralType.Beam == barStructuralType )
            {
                if ( StructuralInstanceUsage.Girder == barStructuralInstanceUsage )
                {
                    paramBS59_2000.BucklingDiagramY = IRDimBuckDiagramBS59_2000.I_LDC_BD_DOUBLE_SYMMETRIC_3;
                    paramBS59_2000.BucklingDiagramZ = IRDimBuckDiagramBS59_2000.I_LDC_BD_DOUBLE_SYMMETRIC_3;
                    paramBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBT_STANDARD;
                }
                else if ( StructuralInstanceUsage.Joist == barStructuralInstanceUsage )
                {
                    paramBS59_2000.BucklingDiagramY = IRDimBuckDiagramBS59_2000.I_LDC_BD_DOUBLE_SYMMETRIC_3;
                    paramBS59_2000.BucklingDiagramZ = IRDimBuckDiagramBS59_2000.I_LDC_BD_DOUBLE_SYMMETRIC_3;
                    paramBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBT_STANDARD;
                }
                else if ( StructuralInstanceUsage.Purlin == barStructuralInstanceUsage )
                {
                    paramBS59_2000.BucklingDiagramY = IRDimBuckDiagramBS59_2000.I_LDC_BD_DOUBLE_SYMMETRIC_3;
                    paramBS59_2000.BucklingDiagramZ = IRDimBuckDiagramBS59_2000.I_LDC_BD_DOUBLE_SYMMETRIC_3;
                    paramBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBT_STANDARD;
                }
                else if ( StructuralInstanceUsage.HorizontalBracing == barStructuralInstanceUsage )
                {
                    paramBS59_2000.BucklingDiagramY = IRDimBuckDiagramBS59_2000.I_LDC_BD_NONE;
                    paramBS59_2000.BucklingDiagramZ = IRDimBuckDiagramBS59_2000.I_LDC_BD_NONE;
                    paramBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBT_B_UNIFORM_S_B_C_M;
                }
                else
                {
                    paramBS59_2000.BucklingDiagramY = IRDimBuckDiagramBS59_2000.I_LDC_BD_DOUBLE_SYMMETRIC_3;
                    paramBS59_2000.BucklingDiagramZ = IRDimBuckDiagramBS59_2000.I_LDC_BD_DOUBLE_SYMMETRIC_3;
                    paramBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBT_B_UNIFORM_S_B_C_M;
                }
            }

            if ( BarStructuralType.Brace == barStructuralType )
            {
                if ( StructuralInstanceUsage.VerticalBracing == barStructuralInstanceUsage )
                {
                    paramBS59_2000.BucklingDiagramY = IRDimBuckDiagramBS59_2000.I_LDC_BD_NONE;
                    paramBS59_2000.BucklingDiagramZ = IRDimBuckDiagramBS59_2000.I_LDC_BD_NONE;
                    paramBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBT_B_UNIFORM_S_B_C_M;
                }
                else if ( StructuralInstanceUsage.KBracing == barStructuralInstanceUsage )
                {
                    paramBS59_2000.BucklingDiagramY = IRDimBuckDiagramBS59_2000.I_LDC_BD_NONE;
                    paramBS59_2000.BucklingDiagramZ = IRDimBuckDiagramBS59_2000.I_LDC_BD_NONE;
                    paramBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBT_B_UNIFORM_S_B_C_M;
                }
                else
                {
                    paramBS59_2000.BucklingDiagramY = IRDimBuckDiagramBS59_2000.I_LDC_BD_NONE;
                    paramBS59_2000.BucklingDiagramZ = IRDimBuckDiagramBS59_2000.I_LDC_BD_NONE;
                    paramBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBT_B_UNIFORM_S_B_C_M;
                }
            }

            if ( BarStructuralType.Column == barStructuralType )
            {
                if ( AnalyzeAs.Hanger == barAnalyzeAs )
                {
                    paramBS59_2000.BucklingDiagramY = IRDimBuckDiagramBS59_2000.I_LDC_BD_DOUBLE_SYMMETRIC_3;
                    paramBS59_2000.BucklingDiagramZ = IRDimBuckDiagramBS59_2000.I_LDC_BD_DOUBLE_SYMMETRIC_3;
                    paramBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBT_B_UNIFORM_S_B_C_M;
                }
                else if ( AnalyzeAs.Lateral == barAnalyzeAs )
                {
                    paramBS59_2000.BucklingDiagramY = IRDimBuckDiagramBS59_2000.I_LDC_BD_NONE;
                    paramBS59_2000.BucklingDiagramZ = IRDimBuckDiagramBS59_2000.I_LDC_BD_NONE;
                    paramBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBT_STANDARD;
                }
                else if ( AnalyzeAs.Column == barAnalyzeAs )
                {
                    paramBS59_2000.BucklingDiagramY = IRDimBuckDiagramBS59_2000.I_LDC_BD_NONE;
                    paramBS59_2000.BucklingDiagramZ = IRDimBuckDiagramBS59_2000.I_LDC_BD_NONE;
                    paramBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBT_B_UNIFORM_S_B_C_M;
                }
                else
                {
                    paramBS59_2000.BucklingDiagramY = IRDimBuckDiagramBS59_2000.I_LDC_BD_NONE;
                    paramBS59_2000.BucklingDiagramZ = IRDimBuckDiagramBS59_2000.I_LDC_BD_NONE;
                    paramBS59_2000.LatBuckType = IRDimLaterBuckTypeBS59_2000.I_LBT_B_UNIFORM_S_B_C_M;
                }
            }
        }

        /// <summary>
        /// Replaces the bar's releases label with the one EnsureReleasesLabel returns for these two
        /// lists. Lists that don't hold exactly six values each leave the bar untouched. An
        /// existing releases label is removed first whenever HasLabel reports anything other than
        /// 0.
        /// </summary>
        public void SetRobotBarReleases(long rsaId, IList<long> startReleases, IList<long> endReleases)
        {
            if (6 != startReleases.Count || 6 != endReleases.Count)
                return;
            int barRsaIdRsa = Convert.ToInt32(rsaId);
            RobotBar barRsa = Import.Structure.Bars.Get(barRsaIdRsa) as RobotBar;
            IRobotLabelType labelType = IRobotLabelType.I_LT_BAR_RELEASES;

            if (0 != barRsa.HasLabel(labelType))
            {
                barRsa.RemoveLabel(labelType);
            }
            barRsa.SetLabel(labelType, Import.Labels.EnsureReleasesLabel(startReleases, endReleases));
        }

        /// <summary>
        /// Builds one SMX bar per selected Robot bar that has both end nodes. It creates SMX end
        /// nodes through EnsureSmxNode, stamps the Robot number and copies gamma and name. For
        /// superbars it adds a tessellation from the simple bars and marks the bar with the
        /// RobotSuperBar attribute. Then it exports type, releases, section, AnalyzeAs/usage and
        /// material.
        /// </summary>
        internal void ExportBarsToSmx()
        {
            SessionData sessionData = Export.SessionData;
            Model model = Export.SmxOutput;
            IRobotCollection barRsaIds = Export.Structure.Bars.GetAll();
            MessageStartElementsProcess(typeof(Bar), barRsaIds.Count);

            // The filter keeps all bars in ExportAll mode, and otherwise only numbers in
            // ObjectsSelection. GroupBy uses the key -1 for every bar, so all selected bars land
            // in a single group with Key -1.
            IEnumerable<IGrouping<int, RobotBar>> groupedBars =
                RobotCollection2Enumerable<RobotBar>(barRsaIds).Where(barRsa =>
                    ExportSettings.ExportSelectionMode.ExportAll == Export.Settings.SelectionMode
                    || Export.Settings.ObjectsSelection.Contains(barRsa.Number)).GroupBy(barRsa => -1);

            foreach (IGrouping<int, RobotBar> barSets in groupedBars)
            {
                int barSetId = barSets.Key;
                IEnumerable<RobotBar> supedBars;

                bool isSimpleBar = true;

                // With the key -1 this condition holds, so the group's bars are exported one by
                // one as simple bars.
                if (-1 == barSetId || 1 == barSets.Count())
                {
                    supedBars = barSets;
                }
                else
                {
                    supedBars = new[] { barSets.First() };
                    isSimpleBar = false;
                }

                foreach (RobotBar barRsa in supedBars)
                {
                    Bar bar;

                    if (isSimpleBar)
                    {
                        // A bar whose start or end node number is 0 produces no SMX bar.
                        if (0 == barRsa.StartNode || 0 == barRsa.EndNode)
                            continue;
                        Node smxBarStartNode = _strategy.Nodes.EnsureSmxNode(model.Data,
                            _strategy.Structure.Nodes.Get(barRsa.StartNode) as RobotNode);
                        Node smxBarEndNode = _strategy.Nodes.EnsureSmxNode(model.Data,
                            _strategy.Structure.Nodes.Get(barRsa.EndNode) as RobotNode);
                        bar = model.Data.AddBar(smxBarStartNode.Id, smxBarEndNode.Id);

                        long rsaBarId = barRsa.Number;
                        ExternalSmxParams.SetSmxRobotIds(bar, new long[] { rsaBarId });

                        bar.Gamma = barRsa.Gamma;
                        bar.Name = barRsa.Name;

                        // The tessellation runs the superbar's start node followed by the end node
                        // of each simple bar. For example, simple bars 5 (1→2) and 6 (2→3) give
                        // the SMX ids of nodes 1, 2 and 3.
                        if (barRsa.IsSuperBar) // servs as supper bar
                        {
                            RobotSelection simpleBars =  barRsa.GetSimpleBars();
                            for (int i = 1; i <= simpleBars.Count; i++)
                            {
                                RobotBar simpleBar = _strategy.Structure.Bars.Get( simpleBars.Get( i ) ) as RobotBar;
                                if ( null == simpleBar )
                                    continue;

                                // The start node is added once, just before the first simple bar's
                                // end node.
                                if ( 1 == i )
                                    bar.Tessellation.Add( smxBarStartNode.Id );

                                Node smxBarEndTessellationNode = _strategy.Nodes.EnsureSmxNode(model.Data,
                                    _strategy.Structure.Nodes.Get( simpleBar.EndNode ) as RobotNode);
                                bar.Tessellation.Add( smxBarEndTessellationNode.Id );
                            }

                            // The attribute value 1 is what the import and delete passes check for
                            // as "1", so re-importing turns this bar back into a superbar and
                            // delete actions skip it.
                            ExternalParameters.SetSmxAttribute(bar, "RobotSuperBar", 1);
                        }
                    }
                    else
                    {
                        // This branch rebuilds the SMX bar from the embedded SMX bar with the id
                        // barSetId. It copies its end nodes, tessellation nodes, Robot id and
                        // gamma, and takes the name from the Robot bar.
                        Bar barEmbeded = Export.EmbededSmx.Data.BarsById[barSetId];
                        bar = model.Data.AddBar(
                            model.Data.EnsureNode(Export.EmbededSmx.Data.NodesById[barEmbeded.StartNode]).Id,
                            model.Data.EnsureNode(Export.EmbededSmx.Data.NodesById[barEmbeded.EndNode]).Id);
                        ExternalSmxParams.SetSmxRobotId(bar, ExternalSmxParams.GetSmxRobotId(barEmbeded));

                        foreach (long embededTesselNodeId in barEmbeded.Tessellation)
                        {
                            bar.Tessellation.Add(
                                model.Data.EnsureNode(Export.EmbededSmx.Data.NodesById[embededTesselNodeId]).Id);
                        }

                        bar.Gamma = barEmbeded.Gamma;
                        bar.Name = barRsa.Name;
                    }

                    // Structural type is exported first because both the section map entry and the
                    // member type name comparison read bar.StructuralType.
                    ExportBarStructuralTypeToSmx(barRsa, bar);
                    ExportBarReleasesToSmx(barRsa, bar);
                    ExportBarSectionToSmx(sessionData, model, barRsa, bar);
                    ExportBarAnalyzeAsAndStructuralInstanceUsageToSmx(barRsa, bar);
                    ExportBarMaterialToSmx(barRsa, bar);
                }
            }
            MessageEndElementsProcess(typeof(Bar));
        }

        /// <summary>
        /// Fills both release lists from the bar's releases label. When GetReleasesFromLabel
        /// reports no releases, both are set to null, which AreReleasesDifferent treats the same as
        /// empty lists.
        /// </summary>
        private void ExportBarReleasesToSmx(RobotBar rsaBar, Bar bar)
        {
            List<long> startReleasesList = null;
            List<long> endReleasesList = null;
            if (Export.Labels.GetReleasesFromLabel(rsaBar, out startReleasesList, out endReleasesList))
            {
                bar.StartReleases = new System.Collections.ObjectModel.ObservableCollection<long>(startReleasesList);
                bar.EndReleases = new System.Collections.ObjectModel.ObservableCollection<long>(endReleasesList);
            }
            else
            {
                bar.StartReleases = null;
                bar.EndReleases = null;
            }
        }

        /// <summary>
        /// A material id is set only when the bar carries a material label; otherwise MaterialId
        /// keeps the value the new SMX bar was created with.
        /// </summary>
        private void ExportBarMaterialToSmx(RobotBar rsaBar, Bar bar)
        {
            if ( 0 != rsaBar.HasLabel( IRobotLabelType.I_LT_MATERIAL ) )
            {
                IRobotLabel rsaMatLabel = rsaBar.GetLabel( IRobotLabelType.I_LT_MATERIAL );
                long smxMaterialId = Export.Materials.EnsureSmxMaterial( rsaMatLabel );
                bar.MaterialId = smxMaterialId;
            }
        }

        /// <summary>
        /// Copies the member type label name to CodeLabel. When the name equals the one
        /// CreateSteelRDimLabelName builds from the bar's current fields, those fields are kept.
        /// Otherwise AnalyzeAs and usage are recovered from the name's prefix and lateral suffix.
        /// For example, "RevitPurlinLateral" gives Lateral and Purlin, and "RevitKBracing" gives
        /// Other and KBracing. A name matching no prefix gives Other and General.
        /// </summary>
        private void ExportBarAnalyzeAsAndStructuralInstanceUsageToSmx( RobotBar rsaBar, Bar bar )
        {
            if ( 0 != rsaBar.HasLabel( IRobotLabelType.I_LT_BAR_MEMBER_TYPE ) )
            {
                string rsaLabelName = rsaBar.GetLabel( IRobotLabelType.I_LT_BAR_MEMBER_TYPE ).Name;
                bar.CodeLabel = rsaLabelName;
                if ( rsaLabelName != CreateSteelRDimLabelName( bar.StructuralInstanceUsage, bar.StructuralType, bar.AnalyzeAs ) )
                {
                    if ( rsaLabelName.StartsWith( _rdimRevitColHanger ) )
                    {
                        bar.AnalyzeAs = AnalyzeAs.Hanger;
                        bar.StructuralInstanceUsage = StructuralInstanceUsage.GravityColumn;
                    }
                    else if ( rsaLabelName.StartsWith( _rdimRevitColLateral ) )
                    {
                        bar.AnalyzeAs = AnalyzeAs.Lateral;
                        bar.StructuralInstanceUsage = StructuralInstanceUsage.GravityColumn;
                    }
                    else if ( rsaLabelName.StartsWith( _rdimRevitColumn ) )
                    {
                        bar.AnalyzeAs = AnalyzeAs.Column;
                        bar.StructuralInstanceUsage = StructuralInstanceUsage.GravityColumn;
                    }
                    else if ( rsaLabelName.StartsWith( _rdimRevitColGravity ) )
                    {
                        bar.AnalyzeAs = AnalyzeAs.Other;
                        bar.StructuralInstanceUsage = StructuralInstanceUsage.GravityColumn;
                    }
                    else if ( rsaLabelName.StartsWith( _rdimRevitGirder ) )
                    {
                        if ( rsaLabelName.EndsWith( _rdimLateral ) )
                        {
                            bar.AnalyzeAs = AnalyzeAs.Lateral;
                        }
                        else
                        {
                            bar.AnalyzeAs = AnalyzeAs.Other;
                        }
                        bar.StructuralInstanceUsage = StructuralInstanceUsage.Girder;
                    }
                    else if ( rsaLabelName.StartsWith( _rdimRevitJoist ) )
                    {
                        if ( rsaLabelName.EndsWith( _rdimLateral ) )
                        {
                            bar.AnalyzeAs = AnalyzeAs.Lateral;
                        }
                        else
                        {
                            bar.AnalyzeAs = AnalyzeAs.Other;
                        }
                        bar.StructuralInstanceUsage = StructuralInstanceUsage.Joist;
                    }
                    else if ( rsaLabelName.StartsWith( _rdimRevitPurlin ) )
                    {
                        if ( rsaLabelName.EndsWith( _rdimLateral ) )
                        {
                            bar.AnalyzeAs = AnalyzeAs.Lateral;
                        }
                        else
                        {
                            bar.AnalyzeAs = AnalyzeAs.Other;
                        }
                        bar.StructuralInstanceUsage = StructuralInstanceUsage.Purlin;
                    }
                    else if ( rsaLabelName.StartsWith( _rdimRevitHBracing ) )
                    {
                        if ( rsaLabelName.EndsWith( _rdimLateral ) )
                        {
                            bar.AnalyzeAs = AnalyzeAs.Lateral;
                        }
                        else
                        {
                            bar.AnalyzeAs = AnalyzeAs.Other;
                        }
                        bar.StructuralInstanceUsage = StructuralInstanceUsage.HorizontalBracing;
                    }
                    else if ( rsaLabelName.StartsWith( _rdimRevitBeam ) )
                    {
                        if ( rsaLabelName.EndsWith( _rdimLateral ) )
                        {
                            bar.AnalyzeAs = AnalyzeAs.Lateral;
                        }
                        else
                        {
                            bar.AnalyzeAs = AnalyzeAs.Other;
                        }
                        bar.StructuralInstanceUsage = StructuralInstanceUsage.General;
                    }
                    else if ( rsaLabelName.StartsWith( _rdimRevitVBracing ) )
                    {
                        bar.AnalyzeAs = AnalyzeAs.Other;
                        bar.StructuralInstanceUsage = StructuralInstanceUsage.VerticalBracing;
                    }
                    else if ( rsaLabelName.StartsWith( _rdimRevitKBracing ) )
                    {
                        bar.AnalyzeAs = AnalyzeAs.Other;
                        bar.StructuralInstanceUsage = StructuralInstanceUsage.KBracing;
                    }
                    else if ( rsaLabelName.StartsWith( _rdimRevitBracing ) )
                    {
                        bar.AnalyzeAs = AnalyzeAs.Other;
                        bar.StructuralInstanceUsage = StructuralInstanceUsage.General;
                    }
                    else
                    {
                        bar.AnalyzeAs = AnalyzeAs.Other;
                        bar.StructuralInstanceUsage = StructuralInstanceUsage.General;
                    }
                }
            }
        }

        /// <summary>
        /// Reuses an SMX section already mapped to this Robot section label name in the session.
        /// Otherwise it creates one, adds it to the model, and maps it under the bar's exported
        /// structural type, so later bars with the same label name reuse it.
        /// </summary>
        private void ExportBarSectionToSmx(SessionData sessionData, Model model, RobotBar rsaBar, Bar bar)
        {
            if ( 0 != rsaBar.HasLabel( IRobotLabelType.I_LT_BAR_SECTION ) )
            {
                IRobotLabel rsaSectLabel = rsaBar.GetLabel( IRobotLabelType.I_LT_BAR_SECTION );
                long sectionId;
                BarStructuralType barSectionType;
                if ( !sessionData.SectionsMap.TryGetByRsa( rsaSectLabel.Name, out sectionId, out barSectionType ) ) //No -> create new section.
                {
                    const bool dontAttachMaterialToSection = false;
                    Section smxSectionNew = Export.Sections.CreateSmxSection( rsaSectLabel, dontAttachMaterialToSection, rsaBar );

                    model.Data.Sections.Add( smxSectionNew );
                    sessionData.SectionsMap.AddMap(smxSectionNew.Id, bar.StructuralType, rsaSectLabel.Name);
                    sectionId = smxSectionNew.Id;
                }
                bar.SectionId = sectionId;
            }
        }

        /// <summary>
        /// Overwrites the SMX type only when it disagrees with the Robot type, so SMX types without
        /// their own Robot type survive a round trip. For example, Brace maps to general, so a
        /// general Robot bar keeps Brace. A Robot beam turns it into Beam, and a general bar with
        /// an SMX Column becomes Other.
        /// </summary>
        private void ExportBarStructuralTypeToSmx(RobotBar rsaBar, Bar bar)
        {
            if ( rsaBar.StructuralType != SmxStructuralType2Rsa( bar.StructuralType ) )
            {
                BarStructuralType bst;
                switch ( rsaBar.StructuralType )
                {
                    case IRobotObjectStructuralType.I_OST_BAR_BEAM:
                        bst = BarStructuralType.Beam;
                        break;
                    case IRobotObjectStructuralType.I_OST_BAR_COLUMN:
                        bst = BarStructuralType.Column;
                        break;
                    case IRobotObjectStructuralType.I_OST_BAR_CABLE:
                        bst = BarStructuralType.Rod;
                        break;
                    case IRobotObjectStructuralType.I_OST_BAR_GENERAL:
                    default:
                        bst = BarStructuralType.Other;
                        break;
                }

                bar.StructuralType = bst;
            }
        }
    }
}
