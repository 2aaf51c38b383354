using Autodesk.SMX.Core.Schema;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.SMX.Core
{
    /// <summary>
    /// The actions that turn the base model into the incoming one (see TransferPlanner), with the
    /// queries the importers use to reach the elements of an action.
    /// </summary>
    public class TransferPlan
    {
        /// <summary>
        /// Share of the touched bars and panels that must be inserted or deleted (not updated) for the
        /// incoming model to count as an almost whole new model.
        /// </summary>
        const double AlmostWholeModelShare = 0.9;

        readonly Dictionary<ETable, HashSet<long>> _baseIdsInActions = new Dictionary<ETable, HashSet<long>>();
        readonly Dictionary<ETable, HashSet<long>> _incomingIdsInActions = new Dictionary<ETable, HashSet<long>>();

        public TransferPlan(string nativeIdName, string foreignIdName, Model baseModel, Model incomingModel)
        {
            NativeIdName = nativeIdName;
            ForeignIdName = foreignIdName;
            BaseModel = baseModel;
            IncomingModel = incomingModel;
            Actions = new List<TransferAction>();
        }

        /// <summary>
        /// Name of the attribute holding the id of an element in the destination (the base model's application).
        /// </summary>
        public string NativeIdName { get; }

        /// <summary>
        /// Name of the attribute holding the id of an element in the application the incoming model comes from.
        /// </summary>
        public string ForeignIdName { get; }

        public Model BaseModel { get; }

        public Model IncomingModel { get; }

        public List<TransferAction> Actions { get; }

        public void Add(TransferAction action)
        {
            Actions.Add(action);
            Index(action);
        }

        /// <summary>
        /// True when an action added through Add takes the incoming element of this table and id.
        /// </summary>
        public bool ContainsActionFromIncomingSmxId(ETable table, long incomingSmxId)
        {
            HashSet<long> ids;
            return _incomingIdsInActions.TryGetValue(table, out ids) && ids.Contains(incomingSmxId);
        }

        /// <summary>
        /// True when an action added through Add changes the base element of this table and id.
        /// </summary>
        public bool ContainsActionToBaseSmxId(ETable table, long baseSmxId)
        {
            HashSet<long> ids;
            return _baseIdsInActions.TryGetValue(table, out ids) && ids.Contains(baseSmxId);
        }

        public IEnumerable<T> getIncomingEntities<T>(TransferAction action) where T : Element
        {
            return GetEntities<T>(IncomingModel, action.AffectedTable, action.IncomingSmxIds);
        }

        public IEnumerable<T> getBaseEntities<T>(TransferAction action) where T : Element
        {
            return GetEntities<T>(BaseModel, action.AffectedTable, action.BaseSmxIds);
        }

        /// <summary>
        /// The (first) incoming element of the action, or null.
        /// </summary>
        public Element getIncomingEntity(TransferAction action)
        {
            return getIncomingEntities<Element>(action).FirstOrDefault();
        }

        /// <summary>
        /// The (first) base element of the action, or null.
        /// </summary>
        public Element getBaseEntity(TransferAction action)
        {
            return getBaseEntities<Element>(action).FirstOrDefault();
        }

        /// <summary>
        /// The native id attribute of the (first) base element of the action, or null.
        /// </summary>
        public string getBaseEntityNativeId(TransferAction action)
        {
            Element element = getBaseEntity(action);
            return element == null ? null : element.GetSmxAttribute(NativeIdName);
        }

        /// <summary>
        /// The native ids of all base elements of the action (an attribute holding a list gives each of its ids).
        /// </summary>
        public List<string> getBaseEntitiesNativeIds(TransferAction action)
        {
            return getBaseEntities<Element>(action)
                .SelectMany(e => SplitIds(e.GetSmxAttribute(NativeIdName)))
                .Distinct()
                .ToList();
        }

        /// <summary>
        /// True when the incoming model has almost nothing in common with a non-empty base model: of the
        /// bars and panels the plan touches, at least 90% are inserted or deleted and only the rest are
        /// matched by updates.
        /// </summary>
        public bool IsAlmostWholeModelChanging()
        {
            if (BaseModel.IsModelEmpty()) return false;

            long kept = 0, changed = 0;
            foreach (var action in Actions.Where(a => a.AffectedTable == ETable.Bars || a.AffectedTable == ETable.Panels))
            {
                switch (action.Kind)
                {
                    case TransferAction.ActionKind.update: kept += action.BaseSmxIds.Count; break;
                    case TransferAction.ActionKind.delete: changed += action.BaseSmxIds.Count; break;
                    default: changed += action.IncomingSmxIds.Count; break;
                }
            }
            return changed > 0 && changed >= AlmostWholeModelShare * (kept + changed);
        }

        /// <summary>
        /// Replaces every update by a delete of its base elements and an insert of its incoming
        /// elements, so the destination elements are recreated instead of updated.
        /// </summary>
        public void ChangeUpdatesToInserts()
        {
            var actions = new List<TransferAction>();
            foreach (var action in Actions)
            {
                if (action.Kind == TransferAction.ActionKind.update)
                {
                    if (action.BaseSmxIds.Count > 0)
                        actions.Add(new TransferAction(TransferAction.ActionKind.delete, action.AffectedTable, action.Context, action.BaseSmxIds, null, action.Key));
                    if (action.IncomingSmxIds.Count > 0)
                        actions.Add(new TransferAction(TransferAction.ActionKind.insert, action.AffectedTable, action.Context, null, action.IncomingSmxIds, action.Key));
                }
                else
                {
                    actions.Add(action);
                }
            }
            ReplaceActions(actions);
        }

        /// <summary>
        /// Keeps only the actions that change a base element whose native id is one of the given ids;
        /// inserts (which change no base element) and changes of other elements are dropped.
        /// </summary>
        public void RestrictChangesToBaseNativeIds(IEnumerable<string> baseNativeIds)
        {
            var allowed = new HashSet<string>(baseNativeIds);
            ReplaceActions(Actions.Where(a => getBaseEntitiesNativeIds(a).Any(allowed.Contains)).ToList());
        }

        /// <summary>
        /// Levels are not deleted in the destination (elements placed on them would go too): a level delete
        /// becomes an update. When an insert of the same grouping key exists (as ChangeUpdatesToInserts leaves
        /// it), the base level is updated from that incoming level; otherwise it is kept as it is.
        /// </summary>
        public void ChangeLevelDeletesToUpdates()
        {
            var levelDeletes = Actions.Where(a => a.AffectedTable == ETable.Levels && a.Kind == TransferAction.ActionKind.delete).ToList();
            if (levelDeletes.Count == 0) return;

            var actions = new List<TransferAction>(Actions);
            foreach (var delete in levelDeletes)
            {
                var insert = actions.FirstOrDefault(a => a.AffectedTable == ETable.Levels && a.Kind == TransferAction.ActionKind.insert
                                                         && a.Context == delete.Context && a.Key == delete.Key);
                if (insert != null) actions.Remove(insert);
                actions[actions.IndexOf(delete)] = new TransferAction(TransferAction.ActionKind.update, ETable.Levels, delete.Context,
                    delete.BaseSmxIds, insert == null ? null : insert.IncomingSmxIds, delete.Key);
            }
            ReplaceActions(actions);
        }

        static IEnumerable<string> SplitIds(string ids)
        {
            return ids == null ? new string[0] : ids.Split(ExternalParameters.ExternalAttributeListSeparators, StringSplitOptions.RemoveEmptyEntries);
        }

        /// <summary>
        /// The elements of the given ids; ids no longer in the model are skipped.
        /// </summary>
        static IEnumerable<T> GetEntities<T>(Model model, ETable table, List<long> ids) where T : Element
        {
            var result = new List<T>();
            foreach (long id in ids)
            {
                Element element;
                try
                {
                    element = model.GetEntity(table, id);
                }
                catch (KeyNotFoundException)
                {
                    continue;
                }
                result.Add((T)element);
            }
            return result;
        }

        void ReplaceActions(List<TransferAction> actions)
        {
            Actions.Clear();
            _baseIdsInActions.Clear();
            _incomingIdsInActions.Clear();
            foreach (var action in actions) Add(action);
        }

        void Index(TransferAction action)
        {
            IndexIds(_baseIdsInActions, action.AffectedTable, action.BaseSmxIds);
            IndexIds(_incomingIdsInActions, action.AffectedTable, action.IncomingSmxIds);
        }

        static void IndexIds(Dictionary<ETable, HashSet<long>> index, ETable table, List<long> ids)
        {
            HashSet<long> tableIds;
            if (!index.TryGetValue(table, out tableIds))
            {
                tableIds = new HashSet<long>();
                index.Add(table, tableIds);
            }
            tableIds.UnionWith(ids);
        }
    }
}
