/*
 * Works out how to turn a base model into an incoming model by comparing their elements table by
 * table and recording update, insert and delete actions in one TransferPlan. The constructor
 * captures both models, the native ids selected in the incoming model and whether the base model
 * is empty. CreatePlan then calls Difference once per table. Within a table, Difference matches
 * elements first by native id and then by foreign id, and only afterwards turns what is left into
 * inserts and deletes, so each later pass depends on the actions the earlier ones have already
 * added.
 */
using Autodesk.SMX.Core.Schema;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.SMX.Core
{
    /// <summary>
    ///  A class to build a TransferPlan - a set of actions about how to merge an incoming model into a model
    ///  The container for a set of actions on how to turn the changes from one model into another
    ///  Actions are
    ///  Insert(id)               new object
    ///  Delete(id)               delete an existing object
    ///  Update(oldId, newId)     update an existing object with (possibly) new properties
    /// </summary>
    public class TransferPlanner
    {
        public TransferPlanner(Model model, Model incomingModel,
            IEnumerable<string> destRangeSelection,
            string nativeIdName,
            IObserver observer)
        {
            baseModel = model;
            this.incomingModel = incomingModel;
            // These are the native ids that the incoming model reports as selected, copied once
            // here. The native-id delete pass only removes base elements whose native id is in
            // this set, and the last delete pass also accepts equal contexts.
            nativeSelectionInIncoming = new HashSet<string>(incomingModel.GetSelection(nativeIdName));
            if (destRangeSelection != null)
            {
                this.destRangeSelection = new HashSet<string>(destRangeSelection);
            }

            this.nativeIdName = nativeIdName;
            this.observer = observer;
            // This is computed once at construction. When it is true, the insert passes accept
            // every unmatched incoming element whatever its native id.
            this.baseModelEmpty = model.IsModelEmpty();
        }

        /// <summary>
        /// Constructs a TransferPlan containing a plan to convert the base model into the incoming model
        /// which is the model that has been changed
        /// </summary>
        public TransferPlan CreatePlan()
        {
            // The foreign id attribute name comes from the incoming model's data, while the native
            // one is fixed in the constructor.
            string foreignIdAttribute = incomingModel.Data.ForeignIdName;

            TransferPlan result = new TransferPlan(nativeIdName, foreignIdAttribute, baseModel, incomingModel);

            // calculate changes to elements
            Difference(ETable.Nodes, result);
            Difference(ETable.Bars, result);
            Difference(ETable.Panels, result);
            Difference(ETable.PointSupports, result);
            Difference(ETable.LineSupports, result);
            Difference(ETable.AreaSupports, result);
            Difference(ETable.Levels, result);
            Difference(ETable.Loads, result);
            Difference(ETable.LoadCases, result);
            Difference(ETable.LoadCombinations, result);
            Difference(ETable.RigidLinks, result);

            return result;
        }

        /// <summary>
        /// Drops update actions on bars and panels that do not pair exactly one base element with
        /// exactly one incoming element. Updates on other tables keep any number of ids on either
        /// side.
        /// </summary>
        private void RemoveNon1to1Updates(TransferPlan transferActions)
        {
            var oneToOneTables = new HashSet<ETable>() { ETable.Bars, ETable.Panels};

            transferActions.Actions.RemoveAll((a) => oneToOneTables.Contains(a.AffectedTable) && a.Kind == TransferAction.ActionKind.update &&
                                                     (a.BaseSmxIds.Count != 1|| a.IncomingSmxIds.Count != 1));
        }

        /// <summary>
        /// Adds actions for one table in a fixed order of passes: native-id updates, foreign-id
        /// updates, inserts grouped by native id, inserts grouped by foreign id, ungrouped inserts,
        /// and finally deletes. Each later pass skips elements that the plan already reports as
        /// having an action, so a native-id match takes precedence over a foreign-id match.
        /// </summary>
        private void Difference(ETable table, TransferPlan transferActions)
        {
            string foreignIdAttribute = incomingModel.Data.ForeignIdName;

            Func<Element, long> idSelector = (e) => e.Id;
            Func<Element, string> nativeIdSelector = (e) => e.GetSmxAttribute(nativeIdName);
            Func<Element, string> foreignIdSelector = (e) => e.GetSmxAttribute(foreignIdAttribute);
            Func<Element, bool> hasNativeId = (e) => nativeIdSelector(e) != null;
            Func<Element, bool> hasForeignId = (e) => foreignIdSelector(e) != null;

            var oldTable = baseModel.GetTable(table);
            var newTable = incomingModel.GetTable(table);

            // Create dictionaries to join elements with the same keys
            var newWithNativeIdByNativeId = newTable.Where(hasNativeId)
                                                     .GroupBy(nativeIdSelector)
                                                     .ToDictionary((e) => e.Key, (e) => e.ToList());
            var newWithForeignIdByForeignId = newTable.Where(hasForeignId)
                                                     .GroupBy(foreignIdSelector)
                                                     .ToDictionary((e) => e.Key, (e) => e.ToList());
            var oldByNativeIdWithId = oldTable.Where(hasNativeId)
                                              .GroupBy(nativeIdSelector)
                                              .ToDictionary((e) => e.Key, (e) => e.ToList());
            var oldByForeignId = oldTable.Where(hasForeignId)
                                         .GroupBy(foreignIdSelector)
                                         .ToDictionary((e) => e.Key, (e) => e.ToList());

            // This is true when both id attributes have the same name. The insert passes and the
            // last delete pass then stop requiring an unknown native id or a selected native id.
            bool equalContexts = foreignIdAttribute == nativeIdName;
            // When the incoming model holds only a selection, none of the delete passes run, so no
            // delete actions are produced for this table.
            bool incomingSelectionOnly = incomingModel.Data.Selection;

            // loop over groups in incoming based on native id
            foreach (var collectionFromOther in newWithNativeIdByNativeId)
            {
                var otherNativeKey = collectionFromOther.Key;
                // A native key can hold several ids joined by the external separators, and each
                // non-empty piece is looked up among the base native ids. For example, a key that
                // splits into two pieces, each existing in the base with one element, gives one
                // update with two base ids.
                var otherNativeKeySplit = otherNativeKey.Split(ExternalParameters.ExternalAttributeListSeparators, StringSplitOptions.RemoveEmptyEntries);
                var collThisByIds = otherNativeKeySplit.Where((collBNativeKey) => oldByNativeIdWithId.ContainsKey(collBNativeKey)).ToList();
                if (collThisByIds.Count > 0)
                {
                    var incomingIds = collectionFromOther.Value.Select(idSelector).ToList();
                    var baseIds = new List<long>();
                    foreach (var otherId in collThisByIds)
                    {
                        baseIds.AddRange(oldByNativeIdWithId[otherId].Select(idSelector));
                    }

                    // The action stores the whole unsplit key, not the pieces that matched.
                    transferActions.Add(new TransferAction(TransferAction.ActionKind.update, table, TransferAction.GroupByContext.NativeId, baseIds, incomingIds, otherNativeKey));
                }
            }

            foreach (var collectionFromThis in newWithForeignIdByForeignId)
            {
                // Incoming elements already used in a native-id update are dropped, so one
                // incoming element is not matched twice.
                var otherForeignIds = collectionFromThis.Value.Where((f) => !transferActions.ContainsActionFromIncomingSmxId(table, f.Id));
                var otherForeignKey = collectionFromThis.Key;
                if (otherForeignIds.Count() > 0 && oldByForeignId.ContainsKey(otherForeignKey))
                {
                    // Base elements that are already the base of an earlier action are excluded
                    // too. If none remain, this foreign key produces no update.
                    var otherNativeFiltered = oldByForeignId[otherForeignKey].Where((e) => !transferActions.ContainsActionToBaseSmxId(table, e.Id));
                    if (otherNativeFiltered.Count() > 0)
                    {
                        var otherIncomingIds = otherForeignIds.Select(idSelector).ToList();
                        var otherBaseIds = otherNativeFiltered.Select(idSelector).ToList();
                        transferActions.Add(new TransferAction(TransferAction.ActionKind.update, table, TransferAction.GroupByContext.ForeignId, otherBaseIds, otherIncomingIds, otherForeignKey));
                    }
                }
            }

            // loop over remaining new elements with showing native id
            foreach (var thisKeyWithIds in newWithNativeIdByNativeId)
            {
                // Unmatched incoming elements become inserts only if their native id is the
                // unknown marker, the id attributes share a name, or the base is empty; otherwise
                // they get no action. The null test cannot succeed here, because these groups only
                // contain elements that have a native id.
                var otherNativeWithIdsFiltered = thisKeyWithIds.Value.Where((e) => !transferActions.ContainsActionFromIncomingSmxId(table, e.Id) && ((nativeIdSelector(e) == null || nativeIdSelector(e) == Model.UNKNOWN_FOR_NATIVE_ID) || equalContexts || baseModelEmpty)).ToList();
                if (otherNativeWithIdsFiltered.Count() > 0)
                {
                    var otherKey = thisKeyWithIds.Key;
                    var otherNewIds = otherNativeWithIdsFiltered.Select(idSelector).ToList();
                    transferActions.Add(new TransferAction(TransferAction.ActionKind.insert, table, TransferAction.GroupByContext.NativeId, null, otherNewIds, otherKey));
                }

            }
            // loop over remaining newElements with  showing foreign id
            foreach (var thisKeyWithIds in newWithForeignIdByForeignId)
            {
                // Elements inserted by the native-id pass are skipped here through the same
                // incoming-id check, so an element with both ids gets one insert.
                var otherNativeWithIdsFiltered = thisKeyWithIds.Value.Where((e) => !transferActions.ContainsActionFromIncomingSmxId(table, e.Id) && ((nativeIdSelector(e) == null || nativeIdSelector(e) == Model.UNKNOWN_FOR_NATIVE_ID) || equalContexts || baseModelEmpty)).ToList();
                if (otherNativeWithIdsFiltered.Count() > 0)
                {
                    var otherKey = thisKeyWithIds.Key;
                    var otherNewIds = otherNativeWithIdsFiltered.Select(idSelector).ToList();
                    transferActions.Add(new TransferAction(TransferAction.ActionKind.insert, table, TransferAction.GroupByContext.ForeignId, null, otherNewIds, otherKey));
                }

            }

            // loop over remaining new in  with showing no id
            foreach (var element in newTable.Where((e) => !transferActions.ContainsActionFromIncomingSmxId(table, e.Id)))
            {
                // This uses the same admission test as the grouped insert passes. The stored key
                // is the element's foreign id, which may be null.
                if ((nativeIdSelector(element) == null || nativeIdSelector(element) == Model.UNKNOWN_FOR_NATIVE_ID) || equalContexts || baseModelEmpty)
                {
                    var otherKey = foreignIdSelector(element);
                    var otherNewIds = new List<long>() { element.Id };
                    transferActions.Add(new TransferAction(TransferAction.ActionKind.insert, table, TransferAction.GroupByContext.None, null, otherNewIds, otherKey));
                }
            }

            if (!incomingSelectionOnly)
            {
                // loop over remaining elements to delete consider selection
                foreach (var thisKeyWithIds in oldByNativeIdWithId)
                {
                    // Only base elements whose native id is in the incoming selection are deleted
                    // here, so unmatched base elements outside that selection survive this pass.
                    var otherIdsFiltered = thisKeyWithIds.Value.Where((e) => !transferActions.ContainsActionToBaseSmxId(table, e.Id) && nativeSelectionInIncoming.Contains(nativeIdSelector(e))).ToList();
                    if (otherIdsFiltered.Count() > 0)
                    {
                        var otherKey = thisKeyWithIds.Key;
                        var otherIds = otherIdsFiltered.Select(idSelector).ToList();
                        transferActions.Add(new TransferAction(TransferAction.ActionKind.delete, table, TransferAction.GroupByContext.NativeId, otherIds, null, otherKey));
                    }

                }
                // loop over remaining elements to delete
                foreach (var thisKeyWithIds in oldByForeignId)
                {
                    // Unlike the native-id pass, this pass does not consult the selection: any
                    // base element with a foreign id that no earlier action used as a base is
                    // deleted.
                    var otherIdsFiltered = thisKeyWithIds.Value.Where((e) => !transferActions.ContainsActionToBaseSmxId(table, e.Id)).ToList();
                    if (otherIdsFiltered.Count() > 0)
                    {
                        var otherKey = thisKeyWithIds.Key;
                        var otherIds = otherIdsFiltered.Select(idSelector).ToList();
                        transferActions.Add(new TransferAction(TransferAction.ActionKind.delete, table, TransferAction.GroupByContext.ForeignId, otherIds, null, otherKey));
                    }

                }

                // loop over remaining items to delete
                foreach (var element in oldTable.Where((e) => !transferActions.ContainsActionToBaseSmxId(table, e.Id)))
                {
                    // This catches base elements that are still unhandled, including those with
                    // neither id. They are deleted only if their native id is in the selection or
                    // the id attributes share a name.
                    if (nativeSelectionInIncoming.Contains(nativeIdSelector(element)) || equalContexts)
                    {
                        var otherKey = nativeIdSelector(element);
                        var otherIds = new List<long>() { element.Id };
                        transferActions.Add(new TransferAction(TransferAction.ActionKind.delete, table, TransferAction.GroupByContext.None, otherIds, null, otherKey));
                    }
                }
            }

        }

        /// <summary>
        /// The base model is the one the plan changes, and the incoming model supplies the new
        /// state.
        /// </summary>
        Model baseModel;
        Model incomingModel;

        HashSet<string> destRangeSelection;
        string nativeIdName;
        IObserver observer;
        HashSet<string> nativeSelectionInIncoming;
        bool baseModelEmpty;
    }
}
