using System;
using System.Linq;
using System.Xml.Serialization;

namespace Autodesk.SMX.Core
{
    /// <summary>
    /// One pair of an id map: the SMX id of an element and the id of its counterpart in the application.
    /// </summary>
    [Serializable]
    public class IdMapElem
    {
        public IdMapElem()
        {
        }

        public IdMapElem(long smxId, long nativeId)
        {
            SmxId = smxId;
            NativeId = nativeId;
        }

        [XmlAttribute]
        public long SmxId { get; set; }

        [XmlAttribute]
        public long NativeId { get; set; }
    }

    /// <summary>
    /// Pairs of SMX ids and application ids, kept in session data. The subclasses tell on which side an id
    /// may have several partners; adding a pair drops the pairs it would make ambiguous on the other side.
    /// </summary>
    [Serializable]
    public abstract class IdMap : IndexedTable<IdMapElem>
    {
        readonly IndexedTableNonuniqueAccess<IdMapElem> _allBySmxId;
        readonly IndexedTableNonuniqueAccess<IdMapElem> _allByNativeId;
        readonly bool _smxIdUnique;
        readonly bool _nativeIdUnique;

        protected IdMap(bool smxIdUnique, bool nativeIdUnique)
        {
            _smxIdUnique = smxIdUnique;
            _nativeIdUnique = nativeIdUnique;
            _allBySmxId = AddNonuniqueIndex(e => e.SmxId);
            _allByNativeId = AddNonuniqueIndex(e => e.NativeId);
        }

        public void AddMap(long smxId, long nativeId)
        {
            if (_smxIdUnique) RemovElementOfSMXId(smxId);
            if (_nativeIdUnique) RemovElementOfNativeId(nativeId);
            if (_allBySmxId[smxId].Any(e => e.NativeId == nativeId)) return;
            Add(new IdMapElem(smxId, nativeId));
        }

        public void RemoveElement(IdMapElem element)
        {
            Remove(element);
        }

        public void RemovElementOfNativeId(long nativeId)
        {
            foreach (var element in _allByNativeId[nativeId]) Remove(element);
        }

        public void RemovElementOfSMXId(long smxId)
        {
            foreach (var element in _allBySmxId[smxId]) Remove(element);
        }
    }

    /// <summary>
    /// Each SMX id and each application id has at most one partner.
    /// </summary>
    [Serializable]
    public class IdMap1To1 : IdMap
    {
        public IdMap1To1() : base(true, true)
        {
            BySmxId = AddUniqueIndex(e => e.SmxId);
            ByNativeId = AddUniqueIndex(e => e.NativeId);
        }

        public IndexedTableUniqueAccess<IdMapElem> BySmxId { get; private set; }

        public IndexedTableUniqueAccess<IdMapElem> ByNativeId { get; private set; }
    }

    /// <summary>
    /// Several SMX elements may stand for one application element.
    /// </summary>
    [Serializable]
    public class IdMapNTo1 : IdMap
    {
        public IdMapNTo1() : base(true, false)
        {
            BySmxId = AddUniqueIndex(e => e.SmxId);
            ByNativeId = AddNonuniqueIndex(e => e.NativeId);
        }

        public IndexedTableUniqueAccess<IdMapElem> BySmxId { get; private set; }

        public IndexedTableNonuniqueAccess<IdMapElem> ByNativeId { get; private set; }
    }

    /// <summary>
    /// One SMX element may stand for several application elements.
    /// </summary>
    [Serializable]
    public class IdMap1ToN : IdMap
    {
        public IdMap1ToN() : base(false, true)
        {
            BySmxId = AddNonuniqueIndex(e => e.SmxId);
            ByNativeId = AddUniqueIndex(e => e.NativeId);
        }

        public IndexedTableNonuniqueAccess<IdMapElem> BySmxId { get; private set; }

        public IndexedTableUniqueAccess<IdMapElem> ByNativeId { get; private set; }
    }

    /// <summary>
    /// Any number of partners on both sides.
    /// </summary>
    [Serializable]
    public class IdMapNToN : IdMap
    {
        public IdMapNToN() : base(false, false)
        {
            BySmxId = AddNonuniqueIndex(e => e.SmxId);
            ByNativeId = AddNonuniqueIndex(e => e.NativeId);
        }

        public IndexedTableNonuniqueAccess<IdMapElem> BySmxId { get; private set; }

        public IndexedTableNonuniqueAccess<IdMapElem> ByNativeId { get; private set; }
    }
}
