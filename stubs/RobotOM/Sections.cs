// Stand-in for the analysis host's bar section label data (user, concrete and database sections) and its section database.
using System;
using System.Collections.Generic;
using System.Linq;

namespace RobotOM
{
    public interface IRobotBarSectionData
    {
        IRobotBarSectionShapeType ShapeType { get; set; }
        string MaterialName { get; set; }
        bool IsJoist { get; }
        double GetValue(IRobotBarSectionDataValue value);
        bool LoadFromDBase(string name);
    }

    /// <summary>
    /// A bar section: its shape, dimensions of a user section per relative position along the bar (non-standard
    /// data, 1-based by position), concrete dimensions, computed values and, for a database section, its aliases.
    /// </summary>
    public partial class RobotBarSectionData : IRobotBarSectionData
    {
        private List<RobotBarSectionNonstdData> _nonstd = new List<RobotBarSectionNonstdData>();
        private Dictionary<IRobotBarSectionDataValue, double> _values = new Dictionary<IRobotBarSectionDataValue, double>();
        private Dictionary<string, string> _aliases = new Dictionary<string, string>();
        private string _database = "";

        public IRobotBarSectionType Type { get; set; }
        public IRobotBarSectionShapeType ShapeType { get; set; }
        public string MaterialName { get; set; } = "";
        public bool IsJoist { get; private set; }
        public bool IsConcrete => ShapeType.ToString().StartsWith("I_BSST_CONCR_", StringComparison.Ordinal);
        public RobotBarSectionConcreteData Concrete { get; private set; } = new RobotBarSectionConcreteData();
        public int NonstdCount => _nonstd.Count;

        /// <summary>The dimensions at a relative position (0 start, 1 end), new when none are there yet.</summary>
        public IRobotBarSectionNonstdData CreateNonstd(double relativePosition)
        {
            int index = FindNonstd(relativePosition);
            if (index > 0)
                return _nonstd[index - 1];
            var data = new RobotBarSectionNonstdData { Position = relativePosition };
            _nonstd.Add(data);
            _nonstd.Sort((a, b) => a.Position.CompareTo(b.Position));
            return data;
        }

        /// <returns>The 1-based index of the dimensions at the position, 0 when there are none.</returns>
        public int FindNonstd(double relativePosition) => _nonstd.FindIndex(d => Math.Abs(d.Position - relativePosition) < 1e-9) + 1;

        public RobotBarSectionNonstdData GetNonstd(int index) => index >= 1 && index <= _nonstd.Count ? _nonstd[index - 1] : null;

        /// <summary>Computes a user section's values from its dimensions; none of those values is read here, so none is kept.</summary>
        public void CalcNonstdGeometry() { }

        public double GetValue(IRobotBarSectionDataValue value) => _values.TryGetValue(value, out double v) ? v : 0;

        /// <summary>Fills the data from the section database.</summary>
        /// <returns>False when the active databases have no section of that name.</returns>
        public bool LoadFromDBase(string name)
        {
            SectionDatabase.Entry entry = SectionDatabase.Find(name);
            if (entry == null)
                return false;
            Type = IRobotBarSectionType.I_BST_STANDARD;
            ShapeType = IRobotBarSectionShapeType.I_BSST_ROLLED_I;
            IsJoist = false;
            _database = entry.Database;
            _values[IRobotBarSectionDataValue.I_BSDV_ALUX_Y] = entry.ShearAreaY;
            _aliases["NAME_REVIT"] = entry.Name.Replace(" ", "");
            return true;
        }

        /// <summary>The number of the section's other names (aliases 1 to AliasCount).</summary>
        public int AliasCount => _aliases.Count;

        /// <summary>Alias 0 is the database a database section comes from; 1 to AliasCount the other names, by kind.</summary>
        public string GetAlias(int index) =>
            index == 0 ? _database : index <= _aliases.Count ? _aliases.OrderBy(a => a.Key, StringComparer.Ordinal).ElementAt(index - 1).Value : "";

        public bool FindAlias(string name, out string value) => _aliases.TryGetValue(name, out value);
    }

    public interface IRobotBarSectionNonstdData
    {
        void SetValue(IRobotBarSectionNonstdDataValue value, double v);
    }

    public partial class RobotBarSectionNonstdData : IRobotBarSectionNonstdData
    {
        private Dictionary<IRobotBarSectionNonstdDataValue, double> _values = new Dictionary<IRobotBarSectionNonstdDataValue, double>();

        internal double Position { get; set; }

        public void SetValue(IRobotBarSectionNonstdDataValue value, double v) => _values[value] = v;

        public double GetValue(IRobotBarSectionNonstdDataValue value) => _values.TryGetValue(value, out double v) ? v : 0;
    }

    /// <summary>Dimensions of a concrete section, and the end height of a tapered one.</summary>
    public partial class RobotBarSectionConcreteData
    {
        private Dictionary<IRobotBarSectionConcreteDataValue, double> _values = new Dictionary<IRobotBarSectionConcreteDataValue, double>();
        private double _taperedEndHeight;

        public void SetValue(IRobotBarSectionConcreteDataValue value, double v) => _values[value] = v;

        public double GetValue(IRobotBarSectionConcreteDataValue value) => _values.TryGetValue(value, out double v) ? v : 0;

        public void SetTapered(double endHeight) => _taperedEndHeight = endHeight;

        public bool GetTapered(out double endHeight)
        {
            endHeight = _taperedEndHeight;
            return _taperedEndHeight > 0;
        }
    }

    /// <summary>A small database of rolled steel I sections (dimensions in m).</summary>
    internal static class SectionDatabase
    {
        internal class Entry
        {
            internal string Name, Database;
            internal double B, Tf;
            /// <summary>Shear area along the local y axis (the flanges).</summary>
            internal double ShearAreaY => 2 * B * Tf;
        }

        internal class Database
        {
            internal string Name, FullName, Description;
        }

        private static readonly List<Database> Databases = new List<Database>
        {
            new Database { Name = "EURO", FullName = "European sections", Description = "Rolled I and H sections" },
        };

        internal static readonly string[] DatabaseNames = Databases.Select(d => d.Name).ToArray();

        private static readonly List<Entry> Entries = new List<Entry>
        {
            new Entry { Name = "IPE 100", Database = "EURO", B = 0.055, Tf = 0.0057 },
            new Entry { Name = "IPE 200", Database = "EURO", B = 0.100, Tf = 0.0085 },
            new Entry { Name = "IPE 300", Database = "EURO", B = 0.150, Tf = 0.0107 },
            new Entry { Name = "HEA 200", Database = "EURO", B = 0.200, Tf = 0.0100 },
            new Entry { Name = "HEB 200", Database = "EURO", B = 0.200, Tf = 0.0150 },
        };

        internal static Database FindDatabase(string name) => Databases.FirstOrDefault(d => string.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase));

        internal static Entry Find(string name) => Entries.FirstOrDefault(e => e.Name == name);
    }
}
