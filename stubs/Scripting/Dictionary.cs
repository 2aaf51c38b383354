// Stand-in for the scripting runtime's Dictionary (ProgId "Scripting.Dictionary"): keyed items in insertion order.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Scripting
{
    /// <summary>
    /// Items by key, kept in the order they were added. Numeric keys are equal when their values are
    /// (an Integer 5 finds the Long 5). Reading a missing key adds it with an empty item, writing one
    /// adds it.
    /// </summary>
    [ProgId("Scripting.Dictionary")]
    public class Dictionary
    {
        private readonly List<object> _keys = new List<object>();
        private readonly List<object> _items = new List<object>();
        private readonly Dictionary<object, int> _index = new Dictionary<object, int>();

        public int Count => _keys.Count;

        public object this[object key]
        {
            get
            {
                if (!_index.TryGetValue(Normalize(key), out int i))
                {
                    Add(key, null);
                    return null;
                }
                return _items[i];
            }
            set
            {
                if (_index.TryGetValue(Normalize(key), out int i))
                    _items[i] = value;
                else
                    Add(key, value);
            }
        }

        public void Add(object key, object item)
        {
            object k = Normalize(key);
            if (_index.ContainsKey(k))
                throw new ArgumentException("This key is already associated with an element of this collection.");
            _index.Add(k, _keys.Count);
            _keys.Add(key);
            _items.Add(item);
        }

        public bool Exists(object key) => _index.ContainsKey(Normalize(key));

        public object[] Keys() => _keys.ToArray();

        public object[] Items() => _items.ToArray();

        public void RemoveAll()
        {
            _keys.Clear();
            _items.Clear();
            _index.Clear();
        }

        /// <summary>Numbers of any type stand by their value; everything else by itself.</summary>
        private static object Normalize(object key)
        {
            switch (key)
            {
                case null: return DBNull.Value;
                case byte _: case sbyte _: case short _: case ushort _: case int _: case uint _:
                case long _: case ulong _: case float _: case double _: case decimal _:
                    return Convert.ToDouble(key);
                default: return key;
            }
        }
    }
}
