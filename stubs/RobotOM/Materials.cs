// Stand-in for the analysis host's material label data and its material database.
using System.Collections.Generic;
using System.Linq;

namespace RobotOM
{
    public interface IRobotMaterialData
    {
        IRobotMaterialType Type { get; }
    }

    /// <summary>Material properties in SI units (E, G, strengths in Pa; RO unit weight in N/m3; LX in 1/K).</summary>
    public partial class RobotMaterialData : IRobotMaterialData
    {
        public string Name { get; set; } = "";
        public string Nuance { get; set; } = "";
        public string SecondName { get; set; } = "";
        public IRobotMaterialType Type { get; set; }
        public double E { get; set; }
        public double NU { get; set; }
        public double Kirchoff { get; set; }
        public double LX { get; set; }
        public double RO { get; set; }
        public double RE { get; set; }
        public double RT { get; set; }
        public double CS { get; set; }
        public double DumpCoef { get; set; }
        public double RE_Bending { get; set; }
        public double RE_Shear { get; set; }
        public double RE_AxTens { get; set; }
        public double RE_TrTens { get; set; }
        public double RE_AxCompr { get; set; }
        public double RE_TrCompr { get; set; }
        public double GMean { get; set; }
        public int Steel_Thermal { get; set; }

        /// <summary>Fills the data from the material database.</summary>
        /// <returns>False when the database has no material of that name.</returns>
        public bool LoadFromDBase(string name)
        {
            RobotMaterialData found = MaterialDatabase.Find(name);
            if (found == null)
                return false;
            foreach (System.Reflection.PropertyInfo p in GetType().GetProperties().Where(p => p.CanWrite))
                p.SetValue(this, p.GetValue(found));
            return true;
        }
    }

    /// <summary>A small material database: one common material per type.</summary>
    internal static class MaterialDatabase
    {
        private static readonly List<RobotMaterialData> Materials = new List<RobotMaterialData>
        {
            new RobotMaterialData { Name = "S235", Type = IRobotMaterialType.I_MT_STEEL, E = 210e9, NU = 0.3, Kirchoff = 81e9,
                LX = 1.2e-5, RO = 77010, RE = 235e6, RT = 360e6, CS = 0.58, DumpCoef = 0.04 },
            new RobotMaterialData { Name = "C25/30", Type = IRobotMaterialType.I_MT_CONCRETE, E = 31e9, NU = 0.2, Kirchoff = 12.9e9,
                LX = 1e-5, RO = 24525, RE = 25e6, DumpCoef = 0.05 },
            new RobotMaterialData { Name = "C24", Type = IRobotMaterialType.I_MT_TIMBER, E = 11e9, NU = 0.3, Kirchoff = 0.69e9,
                LX = 5e-6, RO = 4120, RE_Bending = 24e6, RE_Shear = 4e6, RE_AxTens = 14e6, RE_TrTens = 0.4e6,
                RE_AxCompr = 21e6, RE_TrCompr = 2.5e6, GMean = 0.69e9, DumpCoef = 0.04 },
            new RobotMaterialData { Name = "ALUM", Type = IRobotMaterialType.I_MT_OTHER, E = 70e9, NU = 0.33, Kirchoff = 26e9,
                LX = 2.3e-5, RO = 26500, RE = 160e6, DumpCoef = 0.04 },
        };

        internal const string Name = "EUROCODE";

        internal static RobotMaterialData Find(string name) => Materials.FirstOrDefault(m => m.Name == name);

        /// <summary>The names of the materials of a type (I_MT_ALL: of every type).</summary>
        internal static IEnumerable<string> Names(IRobotMaterialType type) =>
            Materials.Where(m => type == IRobotMaterialType.I_MT_ALL || m.Type == type).Select(m => m.Name);
    }
}
