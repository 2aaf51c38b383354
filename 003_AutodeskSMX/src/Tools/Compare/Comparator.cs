/*
 * Produces a content hash of a model. A clone of the model has every double reached in its data
 * rounded to six decimal places, then it is exported to XML, and the UTF-8 bytes of that XML are
 * hashed with MD5 and written as lowercase hex. Comparator has only an empty constructor.
 */
using System;
using System.Security.Cryptography;
using System.Text;
using Autodesk.SMX.Core;

namespace Autodesk.SMX.Tools.Compare
{
    //-----------------------------------------------------------------------------
    public class Comparator
    {
        public Comparator()
        {
            // Empty constructor so that we can create object of type Comparator to call non-static functions.
        }
    }

    //-----------------------------------------------------------------------------
    public class ModelHash
    {
        public enum Scope
        {
            wholeSmx
        }

        public static string ComputeHash(Model model)
        {
            var m = model.Clone();
            // Six digits makes values differing only further down hash alike, e.g. 1.0000001 and
            // 1.0000004 both become 1.0.
            RoundModelDoubles(m, 6);
            string xml = m.ExportToXmlString(true);
            System.Security.Cryptography.MD5CryptoServiceProvider csp = new System.Security.Cryptography.MD5CryptoServiceProvider();
            var hash = csp.ComputeHash(System.Text.Encoding.UTF8.GetBytes(xml));
            string hexHash = "";
            foreach (var b in hash)
            {
                // Two hex digits per byte, so the 16-byte MD5 result gives a 32-character string.
                hexHash += b.ToString("x2").ToLower();
            }
            return hexHash;
        }

        //-------------------------------------------------------------------------------------------
        private static void RoundModelDoubles(Model modelRounded, int digits)
        {
            RoundDoubles(modelRounded.Data, digits);
        }

        /// <summary>
        /// Walks the fields from Model.GetFields recursively and rounds doubles in place. Strings
        /// are excluded though enumerable, and only items or values whose type comes from Model's
        /// assembly are descended into.
        /// </summary>
        private static void RoundDoubles(object obj, int digits)
        {
            foreach (var field in Model.GetFields(obj.GetType()))
            {
                object value = field.GetValue(obj);
                if (value is double)
                    field.SetValue(obj, Math.Round((double)value, digits));
                else if (value is System.Collections.IEnumerable && !(value is string))
                {
                    foreach (var item in (System.Collections.IEnumerable)value)
                        if (item != null && item.GetType().Assembly == typeof(Model).Assembly) RoundDoubles(item, digits);
                }
                else if (value != null && value.GetType().IsClass && value.GetType().Assembly == typeof(Model).Assembly)
                    RoundDoubles(value, digits);
            }
        }
    }
}
