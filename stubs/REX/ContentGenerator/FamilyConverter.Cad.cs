// Replacement of the extension framework's content-generator family converter, CAD side: database sections by name, alias or dimensions.
using System;
using System.Linq;
using REX.ContentGenerator.Families;

namespace REX.ContentGenerator.Converters
{
    public partial class REXFamilyConverter
    {
        /// <summary>A name as sections are compared: case, spaces and underscores ignored.</summary>
        internal static string Key(string name) => (name ?? "").Replace(" ", "").Replace("_", "").ToUpperInvariant();

        /// <summary>The database name of the section a name or alias stands for ("IPE200", "ipe 200" give "IPE 200"); "" when none.</summary>
        public string GetNameForAlias(string alias, ECategoryType category)
        {
            if (category != ECategoryType.eDB_System || string.IsNullOrEmpty(alias))
                return "";
            DBSection found = Database.FirstOrDefault(s => Key(s.Name) == Key(alias) || Key(s.NameRevit) == Key(alias));
            return found?.Name ?? "";
        }

        /// <summary>The database family of that name, in the database's own material.</summary>
        public REXFamilyType GetEmptyFamilyOfAlias(EElementType elementType, string name, ECategoryType category)
        {
            DBSection found = category == ECategoryType.eDB_System ? Database.FirstOrDefault(s => Key(s.Name) == Key(name)) : null;
            return found == null ? null : GetFamilyDBSection(elementType, found.Material, found.Name, GetDatabaseDirectory(ECategoryType.eDB_System));
        }

        /// <summary>The section of that name (or alias) in the system database.</summary>
        public REXFamilyType_DBSection GetFamilyDBSection(EElementType elementType, EMaterial material, string name)
        {
            string dbName = GetNameForAlias(name, ECategoryType.eDB_System);
            return string.IsNullOrEmpty(dbName) ? null : GetFamilyDBSection(elementType, material, dbName, GetDatabaseDirectory(ECategoryType.eDB_System));
        }

        /// <summary>The section of that name in that database; failing the name, the one with these main dimensions [m].</summary>
        public REXFamilyType_DBSection GetFamilyDBSection(EElementType elementType, EMaterial material, string name, double dim1, double dim2, double dim3, string dbName, string path)
        {
            REXFamilyType_DBSection byName = GetFamilyDBSection(elementType, material, name, dbName, path);
            if (byName != null || path != GetDatabaseDirectory(ECategoryType.eDB_System))
                return byName;
            const double tolerance = 1e-4;
            DBSection found = Database.FirstOrDefault(s => s.Material == material && Math.Abs(s.H - dim1) < tolerance && Math.Abs(s.B - dim2) < tolerance
                && Math.Abs(s.Tw - dim3) < tolerance && (string.IsNullOrEmpty(dbName) || string.Equals(s.DBName, dbName, StringComparison.OrdinalIgnoreCase)));
            return found == null ? null : GetFamilyDBSection(elementType, material, found.Name, found.DBName, path);
        }
    }
}
