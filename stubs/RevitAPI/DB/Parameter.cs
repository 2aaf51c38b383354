// Stand-in for the CAD host's parameters: Parameter, ParameterSet, Definition, ForgeTypeId, SpecTypeId, UnitTypeId, UnitUtils.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public enum StorageType
    {
        None,
        Integer,
        Double,
        String,
        ElementId
    }

    /// <summary>Identifier of a data type or a unit.</summary>
    public class ForgeTypeId
    {
        public string TypeId { get; }

        public ForgeTypeId(string typeId)
        {
            TypeId = typeId ?? "";
        }

        public static bool operator ==(ForgeTypeId a, ForgeTypeId b) =>
            ReferenceEquals(a, b) || (!(a is null) && !(b is null) && a.TypeId == b.TypeId);

        public static bool operator !=(ForgeTypeId a, ForgeTypeId b) => !(a == b);

        public override bool Equals(object obj) => obj is ForgeTypeId f && f.TypeId == TypeId;

        public override int GetHashCode() => TypeId.GetHashCode();

        public override string ToString() => TypeId;
    }

    public static class SpecTypeId
    {
        public static ForgeTypeId Length { get; } = new ForgeTypeId("spec:length");
        public static ForgeTypeId Number { get; } = new ForgeTypeId("spec:number");
        public static ForgeTypeId Angle { get; } = new ForgeTypeId("spec:angle");

        public static class Boolean
        {
            public static ForgeTypeId YesNo { get; } = new ForgeTypeId("spec:bool");
        }

        public static class Int
        {
            public static ForgeTypeId Integer { get; } = new ForgeTypeId("spec:int");
        }

        public static class String
        {
            public static ForgeTypeId Text { get; } = new ForgeTypeId("spec:text");
        }

        public static class Reference
        {
            public static ForgeTypeId Material { get; } = new ForgeTypeId("spec:reference.material");
            public static ForgeTypeId Element { get; } = new ForgeTypeId("spec:reference.element");
        }
    }

    public static class UnitTypeId
    {
        public static ForgeTypeId KilonewtonMetersPerDegree { get; } = new ForgeTypeId("unit:kilonewtonMetersPerDegree");
        public static ForgeTypeId KilonewtonMetersPerDegreePerMeter { get; } = new ForgeTypeId("unit:kilonewtonMetersPerDegreePerMeter");
    }

    public static class UnitUtils
    {
        // internal units: feet, kg*ft/s^2 for forces, radians for angles
        private const double FootInMeters = 0.3048;

        public static double ConvertFromInternalUnits(double value, ForgeTypeId unit)
        {
            if (unit == UnitTypeId.KilonewtonMetersPerDegree)
                return value * FootInMeters * FootInMeters * (Math.PI / 180.0) / 1000.0;
            if (unit == UnitTypeId.KilonewtonMetersPerDegreePerMeter)
                return value * FootInMeters * (Math.PI / 180.0) / 1000.0;
            // Only the two units above convert in this stub and any other unit throws, unlike the
            // host's UnitUtils, which converts every unit it defines.
            throw new Exceptions.ArgumentException("Unit not known to the stand-in: " + unit);
        }
    }

    public abstract class Definition
    {
        public string Name { get; }

        private readonly ForgeTypeId _dataType;

        protected Definition(string name, ForgeTypeId dataType)
        {
            Name = name;
            _dataType = dataType;
        }

        public ForgeTypeId GetDataType() => _dataType;

        /// <summary>The group the parameter shows under: the stand-in shows every parameter under "general" (the group of a binding is kept in the BindingMap only).</summary>
        public ForgeTypeId GetGroupTypeId() => new ForgeTypeId("group:general");

        /// <summary>How values of a data type are held.</summary>
        internal static StorageType StorageOf(ForgeTypeId dataType)
        {
            string id = dataType?.TypeId ?? "";
            if (id == SpecTypeId.String.Text.TypeId)
                return StorageType.String;
            if (id == SpecTypeId.Int.Integer.TypeId || id == SpecTypeId.Boolean.YesNo.TypeId)
                return StorageType.Integer;
            if (id.StartsWith("spec:reference", StringComparison.Ordinal))
                return StorageType.ElementId;
            return StorageType.Double;
        }
    }

    public class InternalDefinition : Definition
    {
        public BuiltInParameter BuiltInParameter { get; }

        internal InternalDefinition(string name, ForgeTypeId dataType, BuiltInParameter bip) : base(name, dataType)
        {
            BuiltInParameter = bip;
        }
    }

    /// <summary>A parameter defined outside the host: a shared parameter (with its GUID) or a plain named one (empty GUID).</summary>
    public class ExternalDefinition : Definition
    {
        internal ExternalDefinition(string name, ForgeTypeId dataType) : this(name, dataType, Guid.Empty, null) { }

        internal ExternalDefinition(string name, ForgeTypeId dataType, Guid guid, DefinitionGroup group) : base(name, dataType)
        {
            GUID = guid;
            OwnerGroup = group;
        }

        public Guid GUID { get; }

        public DefinitionGroup OwnerGroup { get; }
    }

    public class Parameter
    {
        private object _value;

        public Element Element { get; }
        public Definition Definition { get; }
        public StorageType StorageType { get; }
        public bool IsReadOnly { get; internal set; }
        public bool HasValue => _value != null;

        internal BuiltInParameter BuiltIn => (Definition as InternalDefinition)?.BuiltInParameter ?? BuiltInParameter.INVALID;

        internal Parameter(Element owner, Definition definition, StorageType storageType, object initial, bool readOnly)
        {
            Element = owner;
            Definition = definition;
            StorageType = storageType;
            _value = initial;
            IsReadOnly = readOnly;
        }

        public double AsDouble() => StorageType == StorageType.Double && _value != null ? (double)_value : 0.0;

        public int AsInteger() => StorageType == StorageType.Integer && _value != null ? (int)_value : 0;

        public string AsString() => StorageType == StorageType.String ? (string)_value : null;

        /// <summary>The id held; an integer parameter gives its value as an id.</summary>
        public ElementId AsElementId() => StorageType == StorageType.ElementId ? (ElementId)_value ?? ElementId.InvalidElementId
            : StorageType == StorageType.Integer ? new ElementId(AsInteger()) : null;

        public string AsValueString()
        {
            switch (StorageType)
            {
                // Doubles come out in internal units with at most three decimals and no unit
                // symbol, so 2.5 feet gives "2.5"; the host's AsValueString formats the value in
                // the document's display units.
                case StorageType.Double: return AsDouble().ToString("0.###", CultureInfo.InvariantCulture);
                case StorageType.Integer: return AsInteger().ToString(CultureInfo.InvariantCulture);
                case StorageType.ElementId: return AsElementId().ToString();
                default: return AsString();
            }
        }

        public bool Set(double value) => SetValue(StorageType.Double, value);

        public bool Set(int value) => SetValue(StorageType.Integer, value);

        public bool Set(string value) => SetValue(StorageType.String, value);

        public bool Set(ElementId value) => SetValue(StorageType.ElementId, value);

        private bool SetValue(StorageType type, object value)
        {
            if (type != StorageType)
                throw new Exceptions.InvalidOperationException("The parameter " + Definition.Name + " does not hold " + type + " values.");
            if (IsReadOnly)
                throw new Exceptions.InvalidOperationException("The parameter " + Definition.Name + " is read-only.");
            Element.CheckModifiable();
            object old = _value;
            _value = value;
            if (!Element.OnParameterChanged(this))
            {
                _value = old;
                return false;
            }
            return true;
        }

        /// <summary>Sets the value without the checks and notifications of Set (element's own bookkeeping, model file).</summary>
        internal void SetRaw(object value) => _value = value;

        internal string ValueToText()
        {
            if (_value == null) return null;
            switch (StorageType)
            {
                case StorageType.Double: return ((double)_value).ToString("R", CultureInfo.InvariantCulture);
                case StorageType.Integer: return ((int)_value).ToString(CultureInfo.InvariantCulture);
                case StorageType.ElementId: return ((ElementId)_value).ToString();
                default: return (string)_value;
            }
        }

        internal void ValueFromText(string text)
        {
            if (text == null) { _value = null; return; }
            switch (StorageType)
            {
                case StorageType.Double: _value = double.Parse(text, CultureInfo.InvariantCulture); break;
                case StorageType.Integer: _value = int.Parse(text, CultureInfo.InvariantCulture); break;
                case StorageType.ElementId: _value = new ElementId(long.Parse(text, CultureInfo.InvariantCulture)); break;
                default: _value = text; break;
            }
        }
    }

    public class ParameterSet : IEnumerable<Parameter>, IEnumerable
    {
        private readonly List<Parameter> _items;

        internal ParameterSet(IEnumerable<Parameter> items)
        {
            _items = new List<Parameter>(items);
        }

        public int Size => _items.Count;

        public IEnumerator ForwardIterator() => ((IEnumerable)_items).GetEnumerator();

        public IEnumerator ReverseIterator() => ((IEnumerable)Enumerable.Reverse(_items).ToList()).GetEnumerator();

        public IEnumerator<Parameter> GetEnumerator() => _items.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
