// Stand-in for the scripting runtime's Dictionary (ProgId "Scripting.Dictionary"): keyed items in insertion order.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Scripting
{
    public enum CompareMethod
    {
        BinaryCompare = 0,
        TextCompare = 1,
    }

    /// <summary>
    /// Items by key, kept in the order they were added. Numeric keys are equal when their values are
    /// (an Integer 5 finds the Long 5); string keys compare by CompareMode. Reading a missing key adds
    /// it with an empty item, writing one adds it.
    /// </summary>
    [ComVisible(true)]
    [ProgId("Scripting.Dictionary")]
    public class Dictionary : IEnumerable
    {
        private readonly List<object> _keys = new List<object>();
        private readonly List<object> _items = new List<object>();
        private Dictionary<object, int> _index;
        private CompareMethod _compareMode = CompareMethod.BinaryCompare;

        public Dictionary()
        {
            _index = new Dictionary<object, int>(new KeyComparer(_compareMode));
        }

        /// <summary>Can change only while the dictionary is empty.</summary>
        public CompareMethod CompareMode
        {
            get => _compareMode;
            set
            {
                if (_keys.Count > 0)
                    throw new InvalidOperationException("The compare mode of a dictionary that holds items cannot change.");
                _compareMode = value;
                _index = new Dictionary<object, int>(new KeyComparer(value));
            }
        }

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

        public void Remove(object key)
        {
            if (!_index.TryGetValue(Normalize(key), out int i))
                throw new ArgumentException("Element not found.");
            _keys.RemoveAt(i);
            _items.RemoveAt(i);
            Reindex();
        }

        public void RemoveAll()
        {
            _keys.Clear();
            _items.Clear();
            _index.Clear();
        }

        /// <summary>Enumerates the keys, as the scripting runtime does.</summary>
        public IEnumerator GetEnumerator() => _keys.ToArray().GetEnumerator();

        private void Reindex()
        {
            _index.Clear();
            for (int i = 0; i < _keys.Count; i++)
                _index.Add(Normalize(_keys[i]), i);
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

        private class KeyComparer : IEqualityComparer<object>
        {
            private readonly StringComparer _strings;

            internal KeyComparer(CompareMethod mode)
            {
                _strings = mode == CompareMethod.TextCompare ? StringComparer.OrdinalIgnoreCase : StringComparer.Ordinal;
            }

            public new bool Equals(object x, object y) =>
                x is string sx && y is string sy ? _strings.Equals(sx, sy) : object.Equals(x, y);

            public int GetHashCode(object obj) => obj is string s ? _strings.GetHashCode(s) : obj.GetHashCode();
        }
    }
}
