/*
 * Holds build identity strings as compile-time constants: Version joins the four numeric parts
 * with dots, and Trademark repeats Company.
 */
using System;

namespace REX.Common
{
    class REXFileProperties
    {
        public const string Major = "2027";
        public const string Minor = "0";
        public const string Patch = "0";
        public const string Compilation = "5402";
        public const string Version = Major + "." + Minor + "." + Patch + "." + Compilation;
        public const string Company = "Autodesk, Inc.";
        public const string Copyright = "© 2026 Autodesk, Inc. All rights reserved.";
        public const string Trademark = Company;
    }
}
