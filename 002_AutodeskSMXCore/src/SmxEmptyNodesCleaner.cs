/*
 * Temporarily nulls empty ObservableCollection fields, and ExternalParams whose Any list is empty,
 * across an object graph. Each change is recorded so Dispose can restore it, which suits wrapping
 * a write of the model in a using block.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Reflection;
using Autodesk.SMX.Core.Schema;

namespace Autodesk.SMX.Core
{
    /// <summary>
    /// While in use, empty collections and empty external params of the model are set to null so that they are not written;
    /// Dispose puts them back.
    /// </summary>
    internal class SmxEmptyNodesCleaner : IDisposable
    {
        /// <summary>
        /// Each entry holds the field, the object that owns it and the original value, which is
        /// enough to put the value back.
        /// </summary>
        private readonly List<Tuple<FieldInfo, object, object>> _removed = new List<Tuple<FieldInfo, object, object>>();

        public SmxEmptyNodesCleaner(object smx)
        {
            Clean(smx);
        }

        private void Clean(object obj)
        {
            foreach (FieldInfo field in Model.GetFields(obj.GetType()))
            {
                object value = field.GetValue(obj);
                if (value == null) continue;

                bool isCollection = value.GetType().IsGenericType && value.GetType().GetGenericTypeDefinition() == typeof(ObservableCollection<>);
                // Because && binds tighter than ||, either an empty collection or an
                // ExternalParams with an empty Any is cleared; cleared values are not walked
                // further.
                if (isCollection && ((ICollection)value).Count == 0 || value is ExternalParams && ((ExternalParams)value).Any.Count == 0)
                {
                    _removed.Add(Tuple.Create(field, obj, value));
                    field.SetValue(obj, null);
                }
                else if (isCollection)
                {
                    foreach (object item in (IEnumerable)value)
                    {
                        // Only items whose type comes from Model's assembly are walked, so
                        // elements such as long ids are skipped.
                        if (item != null && item.GetType().Assembly == typeof(Model).Assembly) Clean(item);
                    }
                }
                else if (value.GetType().Assembly == typeof(Model).Assembly && !value.GetType().IsEnum)
                {
                    Clean(value);
                }
            }
        }

        public void Dispose()
        {
            foreach (var removed in _removed)
            {
                removed.Item1.SetValue(removed.Item2, removed.Item3);
            }
        }
    }
}
