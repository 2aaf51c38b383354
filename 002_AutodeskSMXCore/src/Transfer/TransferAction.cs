using System.Collections.Generic;

namespace Autodesk.SMX.Core
{
    /// <summary>
    /// One step of a TransferPlan: insert incoming elements, update base elements from incoming ones,
    /// or delete base elements, all of one table. Ids are SMX ids of the base and incoming models.
    /// </summary>
    public class TransferAction
    {
        /// <summary>
        /// The parts name the kinds differently; those names are aliases of the same value
        /// (the first name of each group is the canonical one).
        /// </summary>
        public enum ActionKind
        {
            insert,
            Insert = insert,
            INSERT = insert,
            Add = insert,
            ADD = insert,
            Create = insert,
            CREATE = insert,
            CreateNew = insert,
            NEW = insert,
            eInsert = insert,
            akInsert = insert,

            update,
            Update = update,
            UPDATE = update,
            UPD = update,
            UpdateInPlace = update,
            Modify = update,
            Edit = update,
            Replace = update,
            eSet = update,
            Register = update,
            akUpdate = update,

            delete,
            Delete = delete,
            DELETE = delete,
            Remove = delete,
            eDelete = delete,
            akDelete = delete
        }

        /// <summary>
        /// How the elements of the action were grouped: by the native id, by the foreign id, or not at all.
        /// </summary>
        public enum GroupByContext
        {
            NativeId,
            ForeignId,
            None,
            GROUPBYCONTEXT_OFF = None,
            Table = None
        }

        public TransferAction(ActionKind kind, ETable table, GroupByContext context, List<long> baseSmxIds, List<long> incomingSmxIds, string key)
        {
            Kind = kind;
            AffectedTable = table;
            Context = context;
            BaseSmxIds = baseSmxIds ?? new List<long>();
            IncomingSmxIds = incomingSmxIds ?? new List<long>();
            Key = key;
        }

        public ActionKind Kind { get; }

        public ETable AffectedTable { get; }

        public GroupByContext Context { get; }

        /// <summary>
        /// SMX ids of the affected elements of the base model (empty for inserts).
        /// </summary>
        public List<long> BaseSmxIds { get; }

        /// <summary>
        /// SMX ids of the affected elements of the incoming model (empty for deletes).
        /// </summary>
        public List<long> IncomingSmxIds { get; }

        /// <summary>
        /// The native or foreign id the elements were grouped by.
        /// </summary>
        public string Key { get; }
    }
}
