using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.SMX.Core
{
    /// <summary>
    /// A list of elements with indexes by keys computed from the elements. The XmlSerializer writes it as a
    /// list of its elements and reads it back through Add, which rebuilds the indexes the constructor declared.
    /// An int key is the same key as the long of that value (5 and 5L).
    /// </summary>
    [Serializable]
    public class IndexedTable<T> : IEnumerable<T>
    {
        protected List<T> _elements = new List<T>();

        readonly List<IndexedTableAccess<T>> _indexes = new List<IndexedTableAccess<T>>();

        public void Add(T element)
        {
            _elements.Add(element);
            foreach (var index in _indexes) index.Insert(element);
        }

        public bool Remove(T element)
        {
            if (!_elements.Remove(element)) return false;
            foreach (var index in _indexes) index.Delete(element);
            return true;
        }

        public IndexedTableUniqueAccess<T> AddUniqueIndex<TKey>(Func<T, TKey> keySelector)
        {
            return AddIndex(new IndexedTableUniqueAccess<T>(e => keySelector(e)));
        }

        public IndexedTableNonuniqueAccess<T> AddNonuniqueIndex<TKey>(Func<T, TKey> keySelector)
        {
            return AddIndex(new IndexedTableNonuniqueAccess<T>(e => keySelector(e)));
        }

        public IEnumerator<T> GetEnumerator()
        {
            return _elements.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return _elements.GetEnumerator();
        }

        TAccess AddIndex<TAccess>(TAccess index) where TAccess : IndexedTableAccess<T>
        {
            foreach (var element in _elements) index.Insert(element);
            _indexes.Add(index);
            return index;
        }
    }

    /// <summary>
    /// An index of an IndexedTable: the elements of each key.
    /// </summary>
    [Serializable]
    public abstract class IndexedTableAccess<T>
    {
        static readonly object NullKey = new object();

        readonly Func<T, object> _keySelector;
        readonly Dictionary<object, List<T>> _elementsByKey = new Dictionary<object, List<T>>();

        internal IndexedTableAccess(Func<T, object> keySelector)
        {
            _keySelector = keySelector;
        }

        public bool ContainsKey(object key)
        {
            return _elementsByKey.ContainsKey(NormalizeKey(key));
        }

        internal List<T> Find(object key)
        {
            List<T> elements;
            return _elementsByKey.TryGetValue(NormalizeKey(key), out elements) ? elements : null;
        }

        internal void Insert(T element)
        {
            object key = NormalizeKey(_keySelector(element));
            List<T> elements;
            if (!_elementsByKey.TryGetValue(key, out elements))
            {
                elements = new List<T>();
                _elementsByKey.Add(key, elements);
            }
            elements.Add(element);
        }

        internal void Delete(T element)
        {
            object key = NormalizeKey(_keySelector(element));
            List<T> elements;
            if (_elementsByKey.TryGetValue(key, out elements) && elements.Remove(element) && elements.Count == 0)
            {
                _elementsByKey.Remove(key);
            }
        }

        static object NormalizeKey(object key)
        {
            return key == null ? NullKey : key is int i ? (long)i : key;
        }
    }

    /// <summary>
    /// An index with one element a key: the indexer gives that element, or the default (null) when the key is absent.
    /// </summary>
    [Serializable]
    public class IndexedTableUniqueAccess<T> : IndexedTableAccess<T>
    {
        internal IndexedTableUniqueAccess(Func<T, object> keySelector) : base(keySelector)
        {
        }

        public T this[object key]
        {
            get
            {
                var elements = Find(key);
                return elements == null ? default(T) : elements[elements.Count - 1];
            }
        }
    }

    /// <summary>
    /// An index with any number of elements a key: the indexer gives them (empty when the key is absent).
    /// </summary>
    [Serializable]
    public class IndexedTableNonuniqueAccess<T> : IndexedTableAccess<T>
    {
        internal IndexedTableNonuniqueAccess(Func<T, object> keySelector) : base(keySelector)
        {
        }

        public IEnumerable<T> this[object key]
        {
            get
            {
                var elements = Find(key);
                return elements == null ? new T[0] : elements.ToArray();
            }
        }
    }
}
