using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Autodesk.SMX.Core.Schema;

namespace Autodesk.SMX.Core
{
    /// <summary>
    /// Which side sends progress: the transfer running in the CAD host, or the changes made in the
    /// analysis host. The parts name the sides differently; those names are aliases of the same value
    /// (the first name of each group is the canonical one).
    /// </summary>
    public enum MessageOriginContext
    {
        RevitSimulation,
        REXREVITCONTEXT = RevitSimulation,
        TransferProcess = RevitSimulation,

        RobotModification
    }

    /// <summary>
    /// Progress of a transfer: a stage for one element type begins, an element is processed, the stage ends.
    /// </summary>
    public class ProgressMessage : Message
    {
        /// <summary>
        /// The observers name the steps differently; those names are aliases of the same value.
        /// </summary>
        public enum ProgressMessageType
        {
            BeginScope,

            BeginStage,
            Start = BeginStage,

            EndStage,
            Finish = EndStage,

            Update,
            Progress = Update
        }

        internal ProgressMessage()
        {
            Type = MessageType.Progress;
        }

        public ProgressMessageType Action { get; private set; }

        /// <summary>
        /// BeginStage: the number of elements of the stage; Update: the number of steps done since the last message.
        /// </summary>
        public int Count { get; private set; }

        public MessageOriginContext Origin { get; private set; }

        /// <summary>
        /// The SMX element type of the stage.
        /// </summary>
        public Type ElementType { get; private set; }

        public string ElementName { get; private set; }

        public static ProgressMessage MessageStartElementsProcess(Type elementType, int count, MessageOriginContext origin)
        {
            return new ProgressMessage { Action = ProgressMessageType.BeginStage, ElementType = elementType, Count = count, Origin = origin };
        }

        public static ProgressMessage MessageProcessElement(Type elementType, string name, int steps)
        {
            return new ProgressMessage { Action = ProgressMessageType.Update, ElementType = elementType, ElementName = name, Count = steps };
        }

        public static ProgressMessage MessageEndElementsProcess(Type elementType)
        {
            return new ProgressMessage { Action = ProgressMessageType.EndStage, ElementType = elementType };
        }

        internal override void WriteAttributes(XmlWriter writer)
        {
            writer.WriteAttributeString("Action", Action.ToString());
            writer.WriteAttributeString("Count", Count.ToString());
            writer.WriteAttributeString("Origin", Origin.ToString());
            if (ElementType != null) writer.WriteAttributeString("ElementType", ElementType.AssemblyQualifiedName);
            if (ElementName != null) writer.WriteAttributeString("ElementName", ElementName);
        }

        internal override void ReadAttributes(Dictionary<string, string> attributes)
        {
            int count;
            Action = ParseEnum<ProgressMessageType>(attributes, "Action");
            Count = int.TryParse(Attribute(attributes, "Count"), out count) ? count : 0;
            Origin = ParseEnum<MessageOriginContext>(attributes, "Origin");
            ElementType = FindType(Attribute(attributes, "ElementType"));
            ElementName = Attribute(attributes, "ElementName");
        }

        /// <summary>
        /// The type of an assembly qualified name, also when the assembly version differs; null if not loaded.
        /// </summary>
        static Type FindType(string assemblyQualifiedName)
        {
            if (assemblyQualifiedName == null) return null;
            Type type = System.Type.GetType(assemblyQualifiedName, false);
            if (type != null) return type;
            string fullName = assemblyQualifiedName.Split(',')[0].Trim();
            return AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType(fullName, false)).FirstOrDefault(t => t != null);
        }
    }

    /// <summary>
    /// A problem met while exporting elements of a table.
    /// </summary>
    public class ExportMessage : Message
    {
        /// <summary>
        /// Producers and the plug-in name the problems differently; those names are aliases of the same value.
        /// </summary>
        public enum ExportMessageType
        {
            SomeLoadTypesNotSupported,
            INCOMPATIBLE_ELEMENT_TYPE = SomeLoadTypesNotSupported,

            SomeElementsPinned,
            PinnedElements = SomeElementsPinned,

            RefPointNotFound
        }

        public ExportMessage()
        {
            Type = MessageType.Warning;
        }

        public ExportMessageType ExportMessageContent { get; set; }

        public ETable Table { get; set; }

        internal override void WriteAttributes(XmlWriter writer)
        {
            writer.WriteAttributeString("ExportMessageContent", ExportMessageContent.ToString());
            writer.WriteAttributeString("Table", Table.ToString());
        }

        internal override void ReadAttributes(Dictionary<string, string> attributes)
        {
            ExportMessageContent = ParseEnum<ExportMessageType>(attributes, "ExportMessageContent");
            Table = ParseEnum<ETable>(attributes, "Table");
        }
    }

    /// <summary>
    /// A problem of the model itself found during a transfer.
    /// </summary>
    public class ModelMessage : Message
    {
        public enum ModelMessageType
        {
            MultipleBoundaryConditionsOnSingleNode
        }

        public ModelMessage()
        {
            Type = MessageType.Warning;
        }

        public ModelMessageType ModelMessageContent { get; set; }

        internal override void WriteAttributes(XmlWriter writer)
        {
            writer.WriteAttributeString("ModelMessageContent", ModelMessageContent.ToString());
        }

        internal override void ReadAttributes(Dictionary<string, string> attributes)
        {
            ModelMessageContent = ParseEnum<ModelMessageType>(attributes, "ModelMessageContent");
        }
    }

    /// <summary>
    /// A transfer action that failed or was skipped. Two messages are equal when they say the same of the same action.
    /// </summary>
    public class TransferActionMessage : Message
    {
        internal TransferActionMessage()
        {
        }

        /// <summary>
        /// The action failed with the exception (an error whose Data is the exception's message).
        /// </summary>
        public TransferActionMessage(TransferPlan plan, TransferAction action, Exception exception)
            : this(plan, action, MessageType.Error)
        {
            Data = exception.Message;
        }

        public TransferActionMessage(TransferPlan plan, TransferAction action, MessageType type)
        {
            Type = type;
            Action = action;
            BaseNativeIds = string.Join(" ", plan.getBaseEntitiesNativeIds(action));
            IncomingNativeIds = string.Join(" ", plan.getIncomingEntities<Element>(action)
                .Select(e => e.GetSmxAttribute(plan.ForeignIdName)).Where(id => id != null).Distinct());
        }

        /// <summary>
        /// About one incoming element outside any plan: its SMX id and its id in the application it comes from.
        /// </summary>
        public TransferActionMessage(TransferAction.ActionKind kind, ETable table, long smxId, string foreignId, MessageType type)
        {
            Type = type;
            Action = new TransferAction(kind, table, TransferAction.GroupByContext.None, null, new List<long> { smxId }, foreignId);
            BaseNativeIds = "";
            IncomingNativeIds = foreignId ?? "";
        }

        public TransferAction Action { get; private set; }

        /// <summary>
        /// Ids (space separated) of the base elements in the destination application.
        /// </summary>
        public string BaseNativeIds { get; private set; }

        /// <summary>
        /// Ids (space separated) of the incoming elements in the application they come from.
        /// </summary>
        public string IncomingNativeIds { get; private set; }

        public override bool Equals(object obj)
        {
            var other = obj as TransferActionMessage;
            return other != null && other.Type == Type && Equals(other.Data?.ToString(), Data?.ToString())
                && other.Action.Kind == Action.Kind && other.Action.AffectedTable == Action.AffectedTable
                && other.Action.BaseSmxIds.SequenceEqual(Action.BaseSmxIds) && other.Action.IncomingSmxIds.SequenceEqual(Action.IncomingSmxIds)
                && other.BaseNativeIds == BaseNativeIds && other.IncomingNativeIds == IncomingNativeIds;
        }

        public override int GetHashCode()
        {
            return (int)Type ^ ((int)Action.Kind << 4) ^ ((int)Action.AffectedTable << 8)
                ^ (BaseNativeIds ?? "").GetHashCode() ^ (IncomingNativeIds ?? "").GetHashCode() ^ (Data?.ToString() ?? "").GetHashCode();
        }

        internal override void WriteAttributes(XmlWriter writer)
        {
            writer.WriteAttributeString("Kind", Action.Kind.ToString());
            writer.WriteAttributeString("Table", Action.AffectedTable.ToString());
            writer.WriteAttributeString("Context", Action.Context.ToString());
            if (Action.Key != null) writer.WriteAttributeString("Key", Action.Key);
            writer.WriteAttributeString("BaseSmxIds", JoinIds(Action.BaseSmxIds));
            writer.WriteAttributeString("IncomingSmxIds", JoinIds(Action.IncomingSmxIds));
            writer.WriteAttributeString("BaseNativeIds", BaseNativeIds);
            writer.WriteAttributeString("IncomingNativeIds", IncomingNativeIds);
        }

        internal override void ReadAttributes(Dictionary<string, string> attributes)
        {
            Action = new TransferAction(ParseEnum<TransferAction.ActionKind>(attributes, "Kind"), ParseEnum<ETable>(attributes, "Table"),
                ParseEnum<TransferAction.GroupByContext>(attributes, "Context"),
                SplitIds(Attribute(attributes, "BaseSmxIds")), SplitIds(Attribute(attributes, "IncomingSmxIds")), Attribute(attributes, "Key"));
            BaseNativeIds = Attribute(attributes, "BaseNativeIds") ?? "";
            IncomingNativeIds = Attribute(attributes, "IncomingNativeIds") ?? "";
        }
    }

    /// <summary>
    /// Sent once, instead of further TransferActionMessages, when too many actions failed.
    /// </summary>
    public class TransferMessageOverflow : Message
    {
        public TransferMessageOverflow()
        {
            Type = MessageType.Warning;
            Data = "Too many transfer errors; further errors are not reported.";
        }
    }
}
