using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;

namespace Autodesk.SMX.Core
{
    /// <summary>
    /// A message of a transfer to its observer. Its text form (SerializeToText / ParseFromText) carries
    /// it, and the subclasses of this assembly, from one process to another.
    /// </summary>
    public class Message
    {
        public enum MessageType
        {
            Unknown,
            Info,
            Warning,
            Error,
            Progress
        }

        public MessageType Type { get; set; }

        /// <summary>
        /// Free content, usually the text to show; only its text survives SerializeToText.
        /// </summary>
        public object Data { get; set; }

        const string TextElementName = "SmxMessage";

        public static string SerializeToText(Message message)
        {
            var text = new StringBuilder();
            using (var writer = XmlWriter.Create(text, new XmlWriterSettings { OmitXmlDeclaration = true, CheckCharacters = false }))
            {
                writer.WriteStartElement(TextElementName);
                Type ownType = message.GetType();
                while (ownType.Assembly != typeof(Message).Assembly) ownType = ownType.BaseType;
                writer.WriteAttributeString("Class", ownType.Name);
                writer.WriteAttributeString("Type", message.Type.ToString());
                object data = message.Data;
                if (data == null && ownType != message.GetType())
                {
                    // a message class of another assembly travels as a plain message with its text
                    data = message.ToString();
                }
                if (data != null) writer.WriteAttributeString("Data", data.ToString());
                message.WriteAttributes(writer);
                writer.WriteEndElement();
            }
            return text.ToString();
        }

        /// <summary>
        /// Reads the text of SerializeToText back; text of another form gives a plain message carrying that text.
        /// </summary>
        public static Message ParseFromText(string text)
        {
            var attributes = new Dictionary<string, string>();
            try
            {
                using (var reader = XmlReader.Create(new StringReader(text), new XmlReaderSettings { CheckCharacters = false }))
                {
                    reader.MoveToContent();
                    if (reader.Name != TextElementName) return new Message { Data = text };
                    while (reader.MoveToNextAttribute()) attributes[reader.Name] = reader.Value;
                }
            }
            catch (XmlException)
            {
                return new Message { Data = text };
            }

            Message message;
            switch (Attribute(attributes, "Class"))
            {
                case nameof(ProgressMessage): message = new ProgressMessage(); break;
                case nameof(ExportMessage): message = new ExportMessage(); break;
                case nameof(ModelMessage): message = new ModelMessage(); break;
                case nameof(TransferActionMessage): message = new TransferActionMessage(); break;
                case nameof(TransferMessageOverflow): message = new TransferMessageOverflow(); break;
                default: message = new Message(); break;
            }
            message.Type = ParseEnum<MessageType>(attributes, "Type");
            message.Data = Attribute(attributes, "Data");
            message.ReadAttributes(attributes);
            return message;
        }

        /// <summary>
        /// Writes the members of the subclass as attributes of the text form.
        /// </summary>
        internal virtual void WriteAttributes(XmlWriter writer)
        {
        }

        /// <summary>
        /// Reads the members written by WriteAttributes.
        /// </summary>
        internal virtual void ReadAttributes(Dictionary<string, string> attributes)
        {
        }

        internal static string Attribute(Dictionary<string, string> attributes, string name)
        {
            string value;
            return attributes.TryGetValue(name, out value) ? value : null;
        }

        internal static T ParseEnum<T>(Dictionary<string, string> attributes, string name) where T : struct
        {
            T value;
            return Enum.TryParse(Attribute(attributes, name), out value) ? value : default(T);
        }

        internal static string JoinIds(IEnumerable<long> ids)
        {
            return string.Join(" ", ids);
        }

        internal static List<long> SplitIds(string ids)
        {
            return (ids ?? "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).Select(long.Parse).ToList();
        }
    }
}
