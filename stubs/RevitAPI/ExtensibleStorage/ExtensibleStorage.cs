// Stand-in for the CAD host's extensible storage: schemas (one registry for the process), fields, and entities kept on elements.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB.ExtensibleStorage
{
    /// <summary>
    /// Revit's ContainerType also has Array, for list fields; this stub offers only simple and map
    /// fields.
    /// </summary>
    public enum ContainerType
    {
        Simple,
        Map
    }

    public class Field
    {
        internal Field(Schema schema, string name, ContainerType container, Type valueType, Type keyType)
        {
            Schema = schema;
            FieldName = name;
            ContainerType = container;
            ValueType = valueType;
            KeyType = keyType;
        }

        public Schema Schema { get; }
        public string FieldName { get; }
        public ContainerType ContainerType { get; }
        public Type ValueType { get; }
        public Type KeyType { get; }
    }

    public class Schema
    {
        private static readonly Dictionary<Guid, Schema> Registry = new Dictionary<Guid, Schema>();
        private readonly List<Field> _fields = new List<Field>();

        internal Schema(Guid guid, string name, string documentation)
        {
            GUID = guid;
            SchemaName = name;
            Documentation = documentation;
        }

        public Guid GUID { get; }
        public string SchemaName { get; }
        public string Documentation { get; }

        public static Schema Lookup(Guid guid)
        {
            lock (Registry)
            {
                Registry.TryGetValue(guid, out Schema s);
                return s;
            }
        }

        public Field GetField(string name) => _fields.FirstOrDefault(f => f.FieldName == name);

        public IList<Field> ListFields() => _fields.ToList();

        internal void AddField(string name, ContainerType container, Type valueType, Type keyType) =>
            _fields.Add(new Field(this, name, container, valueType, keyType));

        internal static Schema Register(Schema schema)
        {
            lock (Registry)
            {
                if (Registry.TryGetValue(schema.GUID, out Schema existing))
                    return existing;
                Registry.Add(schema.GUID, schema);
                return schema;
            }
        }
    }

    /// <summary>
    /// Revit's FieldBuilder also sets a field's documentation and, for floating-point fields, its
    /// unit spec; this stub's builder only keeps the name and offers none of that.
    /// </summary>
    public class FieldBuilder
    {
        internal FieldBuilder(string name)
        {
            FieldName = name;
        }

        internal string FieldName { get; }
    }

    public class SchemaBuilder
    {
        /// <summary>
        /// Revit also accepts XYZ, UV, byte and sub-entity (Entity) fields; this stub rejects those
        /// with ArgumentException.
        /// </summary>
        private static readonly Type[] AllowedTypes = { typeof(string), typeof(int), typeof(short), typeof(bool), typeof(double), typeof(float), typeof(Guid), typeof(ElementId) };
        private readonly Guid _guid;
        private readonly List<Tuple<string, ContainerType, Type, Type>> _fields = new List<Tuple<string, ContainerType, Type, Type>>();
        private string _name;
        private string _documentation;

        public SchemaBuilder(Guid guid)
        {
            _guid = guid;
        }

        /// <summary>
        /// Revit checks that a schema name is an acceptable identifier and throws otherwise; this
        /// stub stores any string, and only Finish rejects a null or empty one.
        /// </summary>
        public SchemaBuilder SetSchemaName(string name)
        {
            _name = name;
            return this;
        }

        public SchemaBuilder SetDocumentation(string documentation)
        {
            _documentation = documentation;
            return this;
        }

        public FieldBuilder AddSimpleField(string name, Type type) => Add(name, ContainerType.Simple, type, null);

        public FieldBuilder AddMapField(string name, Type keyType, Type valueType) => Add(name, ContainerType.Map, valueType, keyType);

        private FieldBuilder Add(string name, ContainerType container, Type valueType, Type keyType)
        {
            // Revit takes map keys only of integral, bool, ElementId, Guid or string type; this
            // stub also accepts double and float keys.
            if (!AllowedTypes.Contains(valueType) || (keyType != null && !AllowedTypes.Contains(keyType)))
                throw new Exceptions.ArgumentException("The field type is not supported.");
            if (_fields.Any(f => f.Item1 == name))
                throw new Exceptions.ArgumentException("The field " + name + " is defined twice.");
            _fields.Add(Tuple.Create(name, container, valueType, keyType));
            return new FieldBuilder(name);
        }

        public Schema Finish()
        {
            if (Schema.Lookup(_guid) != null)
                throw new Exceptions.InvalidOperationException("A schema with this GUID already exists.");
            if (string.IsNullOrEmpty(_name))
                throw new Exceptions.InvalidOperationException("The schema has no name.");
            var schema = new Schema(_guid, _name, _documentation);
            foreach (var f in _fields)
                schema.AddField(f.Item1, f.Item2, f.Item3, f.Item4);
            return Schema.Register(schema);
        }
    }

    /// <summary>Values of a schema's fields; an entity without a schema is invalid (what GetEntity gives when the element has none).</summary>
    public class Entity
    {
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>();

        public Entity()
        {
        }

        public Entity(Schema schema)
        {
            Schema = schema ?? throw new Exceptions.ArgumentException("The schema is null.");
        }

        internal Entity(Entity other)
        {
            Schema = other.Schema;
            foreach (var kv in other._values)
                _values[kv.Key] = Copy(kv.Value);
        }

        public Schema Schema { get; }

        public Guid SchemaGUID => Schema?.GUID ?? Guid.Empty;

        public bool IsValid() => Schema != null;

        public T Get<T>(string fieldName) => Get<T>(FieldOf(fieldName));

        /// <summary>
        /// Revit's Get and Set for double and float fields take a display-unit argument; this stub
        /// has no such overloads and reads and writes those values without units.
        /// </summary>
        public T Get<T>(Field field)
        {
            if (!_values.TryGetValue(field.FieldName, out object value))
            {
                if (field.ContainerType == ContainerType.Map)
                    value = Activator.CreateInstance(typeof(Dictionary<,>).MakeGenericType(field.KeyType, field.ValueType));
                else
                    value = field.ValueType == typeof(string) ? "" : (field.ValueType.IsValueType ? Activator.CreateInstance(field.ValueType) : null);
            }
            return (T)Copy(value);
        }

        public void Set<T>(string fieldName, T value) => Set(FieldOf(fieldName), value);

        public void Set<T>(Field field, T value)
        {
            if (field.ContainerType == ContainerType.Simple && value != null && !field.ValueType.IsInstanceOfType(value))
                throw new Exceptions.ArgumentException("The value does not fit the field " + field.FieldName + ".");
            _values[field.FieldName] = Copy(value);
        }

        private Field FieldOf(string name)
        {
            if (Schema == null)
                throw new Exceptions.InvalidOperationException("The entity is not valid.");
            return Schema.GetField(name) ?? throw new Exceptions.ArgumentException("No field " + name + " in the schema.");
        }

        /// <summary>Maps are held and handed out as copies (as the host does).</summary>
        private static object Copy(object value)
        {
            if (!(value is System.Collections.IDictionary map))
                return value;
            var copy = (System.Collections.IDictionary)Activator.CreateInstance(typeof(Dictionary<,>).MakeGenericType(value.GetType().GetGenericArguments()));
            foreach (System.Collections.DictionaryEntry e in map)
                copy.Add(e.Key, e.Value);
            return copy;
        }

        #region model file
        internal XElement ToXml()
        {
            var x = new XElement("Entity", new XAttribute("schema", SchemaGUID.ToString()), new XAttribute("schemaName", Schema.SchemaName ?? ""),
                new XAttribute("documentation", Schema.Documentation ?? ""));
            foreach (Field f in Schema.ListFields())
            {
                var fx = new XElement("Field", new XAttribute("name", f.FieldName), new XAttribute("container", f.ContainerType.ToString()),
                    new XAttribute("type", TypeName(f.ValueType)));
                if (f.KeyType != null)
                    fx.Add(new XAttribute("keyType", TypeName(f.KeyType)));
                if (_values.TryGetValue(f.FieldName, out object v) && v != null)
                {
                    if (v is System.Collections.IDictionary map)
                        foreach (System.Collections.DictionaryEntry e in map)
                            fx.Add(new XElement("Item", new XAttribute("key", ToText(e.Key)), ToText(e.Value)));
                    else
                        fx.Add(new XAttribute("value", ToText(v)));
                }
                x.Add(fx);
            }
            return x;
        }

        /// <summary>Reads an entity, registering its schema when the process does not know it yet.</summary>
        internal static Entity FromXml(XElement x)
        {
            var guid = new Guid((string)x.Attribute("schema"));
            Schema schema = Schema.Lookup(guid);
            if (schema == null)
            {
                schema = new Schema(guid, (string)x.Attribute("schemaName"), (string)x.Attribute("documentation"));
                foreach (XElement f in x.Elements("Field"))
                {
                    string key = (string)f.Attribute("keyType");
                    schema.AddField((string)f.Attribute("name"), (ContainerType)Enum.Parse(typeof(ContainerType), (string)f.Attribute("container")),
                        TypeOf((string)f.Attribute("type")), key == null ? null : TypeOf(key));
                }
                schema = Schema.Register(schema);
            }
            var entity = new Entity(schema);
            foreach (XElement fx in x.Elements("Field"))
            {
                Field f = schema.GetField((string)fx.Attribute("name"));
                if (f == null)
                    continue;
                if (f.ContainerType == ContainerType.Map)
                {
                    var map = (System.Collections.IDictionary)Activator.CreateInstance(typeof(Dictionary<,>).MakeGenericType(f.KeyType, f.ValueType));
                    foreach (XElement item in fx.Elements("Item"))
                        map[FromText((string)item.Attribute("key"), f.KeyType)] = FromText(item.Value, f.ValueType);
                    entity._values[f.FieldName] = map;
                }
                else if (fx.Attribute("value") != null)
                    entity._values[f.FieldName] = FromText((string)fx.Attribute("value"), f.ValueType);
            }
            return entity;
        }

        private static string TypeName(Type t) => t == typeof(ElementId) ? t.Name : t.FullName;

        private static Type TypeOf(string name) => name == "ElementId" ? typeof(ElementId) : Type.GetType(name, true);

        private static string ToText(object v)
        {
            switch (v)
            {
                case ElementId id: return id.ToString();
                case double d: return d.ToString("R", CultureInfo.InvariantCulture);
                case IFormattable f: return f.ToString(null, CultureInfo.InvariantCulture);
                default: return v?.ToString() ?? "";
            }
        }

        private static object FromText(string s, Type t)
        {
            if (t == typeof(string)) return s;
            if (t == typeof(ElementId)) return new ElementId(long.Parse(s, CultureInfo.InvariantCulture));
            if (t == typeof(Guid)) return new Guid(s);
            return Convert.ChangeType(s, t, CultureInfo.InvariantCulture);
        }
        #endregion
    }
}
