using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;

namespace Autodesk.SMX.Core
{
    public static class Objects
    {
        const BindingFlags PublicInstance = BindingFlags.Public | BindingFlags.Instance;

        /// <summary>
        /// Copies the value of every public property (or field) of source to the public writable property
        /// (or field) of the same name of destination; values are converted when the types differ
        /// (numbers, enums by name), members without a counterpart are left alone.
        /// </summary>
        public static void UpdateProperties(object destination, object source)
        {
            if (destination == null || source == null) return;
            var values = source.GetType().GetProperties(PublicInstance)
                .Where(p => p.CanRead && p.GetGetMethod() != null && p.GetIndexParameters().Length == 0)
                .Select(p => new KeyValuePair<string, object>(p.Name, p.GetValue(source, null)))
                .Concat(source.GetType().GetFields(PublicInstance).Select(f => new KeyValuePair<string, object>(f.Name, f.GetValue(source))));
            foreach (var value in values)
            {
                object converted;
                PropertyInfo property = destination.GetType().GetProperty(value.Key, PublicInstance);
                if (property != null)
                {
                    if (property.GetSetMethod() != null && property.GetIndexParameters().Length == 0 && TryConvert(value.Value, property.PropertyType, out converted))
                        property.SetValue(destination, converted, null);
                    continue;
                }
                FieldInfo field = destination.GetType().GetField(value.Key, PublicInstance);
                if (field != null && !field.IsInitOnly && !field.IsLiteral && TryConvert(value.Value, field.FieldType, out converted))
                    field.SetValue(destination, converted);
            }
        }

        /// <summary>
        /// The member of toEnum named like value (a member of fromEnum); any alias of value counts, case is
        /// ignored when nothing matches exactly. Without a match: toEnum's Unknown member, else its zero value.
        /// </summary>
        public static object GetEnumType(object value, Type fromEnum, Type toEnum)
        {
            object fromValue = Enum.ToObject(fromEnum, value);
            var names = Enum.GetNames(fromEnum).Where(n => Enum.Parse(fromEnum, n).Equals(fromValue)).ToList();
            var toNames = Enum.GetNames(toEnum);
            string match = names.FirstOrDefault(n => toNames.Contains(n))
                ?? names.Select(n => toNames.FirstOrDefault(t => string.Equals(t, n, StringComparison.OrdinalIgnoreCase))).FirstOrDefault(t => t != null)
                ?? toNames.FirstOrDefault(t => string.Equals(t, "Unknown", StringComparison.OrdinalIgnoreCase));
            return match != null ? Enum.Parse(toEnum, match) : Enum.ToObject(toEnum, 0);
        }

        static bool TryConvert(object value, Type type, out object converted)
        {
            converted = value;
            Type target = Nullable.GetUnderlyingType(type) ?? type;
            if (value == null) return !type.IsValueType || target != type;
            if (target.IsInstanceOfType(value)) return true;
            try
            {
                if (target.IsEnum)
                    converted = value.GetType().IsEnum ? GetEnumType(value, value.GetType(), target) : Enum.ToObject(target, value);
                else if (value is IConvertible && typeof(IConvertible).IsAssignableFrom(target))
                    converted = Convert.ChangeType(value, target, CultureInfo.InvariantCulture);
                else
                    return false;
                return true;
            }
            catch (Exception e) when (e is InvalidCastException || e is FormatException || e is OverflowException || e is ArgumentException)
            {
                return false;
            }
        }
    }
}
