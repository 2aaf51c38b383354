// Replacement of the extension framework's content-generator family converter: database lookup and family templates.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using REX.ContentGenerator.Families;

namespace REX.ContentGenerator.Converters
{
    public class REXFamilyConverterSettings
    {
        public EDBAccess DatabaseAccess { get; set; }
        public bool MultiSearch { get; set; }
        public bool MultiThread { get; set; }
        public bool ReleaseDBAfterEachAction { get; set; }
        public bool SupportUserDatabases { get; set; }

        /// <summary>Whether bare section names (labels) take part in mapping.</summary>
        public bool Labels { get; set; }
    }

    /// <summary>
    /// Gives families: sections of the section database (a small built-in one; the user database is empty) looked up
    /// by name, and empty templates of parametric sections.
    /// </summary>
    public partial class REXFamilyConverter
    {
        private class DBSection
        {
            internal string Name, NameRevit, DBName;
            internal EMaterial Material;
            internal double H, B, Tw;
        }

        private static readonly List<DBSection> Database = new List<DBSection>
        {
            new DBSection { Name = "IPE 100", NameRevit = "IPE100", DBName = "EUROPro", Material = EMaterial.eSteelS235, H = 0.100, B = 0.055, Tw = 0.0041 },
            new DBSection { Name = "IPE 200", NameRevit = "IPE200", DBName = "EUROPro", Material = EMaterial.eSteelS235, H = 0.200, B = 0.100, Tw = 0.0056 },
            new DBSection { Name = "IPE 300", NameRevit = "IPE300", DBName = "EUROPro", Material = EMaterial.eSteelS235, H = 0.300, B = 0.150, Tw = 0.0071 },
            new DBSection { Name = "HEA 200", NameRevit = "HEA200", DBName = "EUROPro", Material = EMaterial.eSteelS235, H = 0.190, B = 0.200, Tw = 0.0065 },
            new DBSection { Name = "HEB 200", NameRevit = "HEB200", DBName = "EUROPro", Material = EMaterial.eSteelS235, H = 0.200, B = 0.200, Tw = 0.0090 },
        };

        public REXFamilyConverter()
        {
            ContentMapper = new Common.ContentMapper();
            ContentMapper.SetREXConverter(this);
        }

        public REXFamilyConverterSettings Settings { get; } = new REXFamilyConverterSettings();

        /// <summary>Maps sections the program does not know to ones it does.</summary>
        public Common.ContentMapper ContentMapper { get; }

        /// <summary>The converter holds no database open: nothing to close.</summary>
        public void Close() { }

        /// <summary>The sections of a database (its name with or without the "Pro"/"Jst" ending), for the mapping dialog.</summary>
        internal List<REXFamilyType_DBSection> GetDBSections(string dbName) =>
            Database.Where(s => SameDatabase(s.DBName, dbName))
                .Select(s => GetFamilyDBSection(EElementType.eStructFraming, s.Material, s.Name, s.DBName, GetDatabaseDirectory(ECategoryType.eDB_System))).ToList();

        /// <summary>The databases (in order of first use) that hold the given database families.</summary>
        public List<REXDBDescription> GetDBList(List<REXFamilyType> families, string path, ECategoryType category) =>
            (families ?? new List<REXFamilyType>()).OfType<REXFamilyType_DBSection>().Select(f => f.Parameters.DBName)
                .Where(n => !string.IsNullOrEmpty(n)).Distinct(StringComparer.OrdinalIgnoreCase).Select(n => new REXDBDescription(n)).ToList();

        private static bool SameDatabase(string dbName, string name)
        {
            if (string.IsNullOrEmpty(name))
                return false;
            if (string.Equals(dbName, name, StringComparison.OrdinalIgnoreCase))
                return true;
            string suffix = dbName.Length > name.Length && dbName.StartsWith(name, StringComparison.OrdinalIgnoreCase) ? dbName.Substring(name.Length) : "";
            return string.Equals(suffix, "Pro", StringComparison.OrdinalIgnoreCase) || string.Equals(suffix, "Jst", StringComparison.OrdinalIgnoreCase);
        }

        public string GetDatabaseDirectory(ECategoryType category) =>
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ContentGenerator", "Databases", category.ToString());

        public string GetUserDatabaseDirectory(ECategoryType category) =>
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ContentGenerator", "UserDatabases", category.ToString());

        /// <summary>The section of that name (database or CAD name) in the database, null when there is none.</summary>
        public REXFamilyType_DBSection GetFamilyDBSection(EElementType elementType, EMaterial material, string name, string path) =>
            GetFamilyDBSection(elementType, material, name, "", path);

        /// <summary>The section of that name in the database of that name (any database when empty), null when there is none.</summary>
        public REXFamilyType_DBSection GetFamilyDBSection(EElementType elementType, EMaterial material, string name, string dbName, string path)
        {
            if (path != GetDatabaseDirectory(ECategoryType.eDB_System))
                return null;
            DBSection found = Database.FirstOrDefault(s => s.Material == material && (s.Name == name || s.NameRevit == name)
                && (string.IsNullOrEmpty(dbName) || string.Equals(s.DBName, dbName, StringComparison.OrdinalIgnoreCase)));
            if (found == null)
                return null;
            var family = new REXFamilyType_DBSection { ElementType = elementType, Material = found.Material, TypeName = found.Name, Certified = true };
            family.Parameters.DBName = found.DBName;
            family.Parameters.Description.NAME = found.Name;
            family.Parameters.Description.DIM1 = found.H;
            family.Parameters.Description.DIM2 = found.B;
            family.Parameters.Description.DIM3 = found.Tw;
            family.Parameters.Description.NAME_REVIT = found.NameRevit;
            family.Description = family.Parameters.Description;
            return family;
        }

        /// <summary>An empty family of the category, to be filled by the caller.</summary>
        public REXFamilyType GetFamilyTemplate(EElementType elementType, EMaterial material, ECategoryType category)
        {
            REXFamilyType family;
            switch (category)
            {
                case ECategoryType.eParametric: family = new REXFamilyType_ParamSection(); break;
                case ECategoryType.eDB_System: family = new REXFamilyType_DBSection(); break;
                case ECategoryType.MATERIAL_BASED: family = new REXFamilyType_Material(); break;
                default: return null;
            }
            family.ElementType = elementType;
            family.Material = material;
            return family;
        }
    }
}
