// Stand-in for the analysis host's application and project objects (RobotApplication, RobotProject, preferences).
using System;
using System.Collections.Generic;
using System.IO;

namespace RobotOM
{
    public interface IRobotApplication
    {
        RobotProject Project { get; }
        IRobotPreferences Preferences { get; }
        IRobotComponentFactory CmpntFactory { get; }
        int Interactive { get; set; }
        string ProgramVersion { get; }
    }

    /// <summary>The analysis host as an in-memory application: one project with one structure, no solver.</summary>
    public partial class RobotApplication : IRobotApplication
    {
        public RobotProject Project { get; } = new RobotProject();
        public IRobotPreferences Preferences { get; } = new RobotPreferences();
        public IRobotComponentFactory CmpntFactory { get; } = new RobotComponentFactory();
        public int Interactive { get; set; } = 1;
        public string ProgramVersion => "1.0 (stand-in)";
    }

    public interface IRobotPreferences
    {
        string GetDirectory(IRobotDirectory directory);
    }

    public partial class RobotPreferences : IRobotPreferences
    {
        public string GetDirectory(IRobotDirectory directory) => AppDomain.CurrentDomain.BaseDirectory;
    }

    /// <summary>No calculation engine exists here; the object only stands for it.</summary>
    public interface IRobotCalcEngine { }

    public partial class RobotCalcEngine : IRobotCalcEngine { }

    public interface IRobotProject
    {
        RobotProjectPreferences Preferences { get; }
        IRobotStructure Structure { get; }
        IRobotCalcEngine CalcEngine { get; }
        void New(IRobotProjectType type);
        void Open(string fileName);
        void SaveAs(string fileName);
        void Close();
    }

    public partial class RobotProject : IRobotProject
    {
        private RobotStructure _structure = new RobotStructure(IRobotProjectType.I_PT_BUILDING);

        public RobotProjectPreferences Preferences { get; private set; } = new RobotProjectPreferences();
        public IRobotStructure Structure => _structure;
        public IRobotCalcEngine CalcEngine { get; } = new RobotCalcEngine();
        public string FileName { get; private set; } = "";
        public bool IsActive { get; private set; } = true;

        /// <summary>Replaces the structure by an empty one of the given type.</summary>
        public void New(IRobotProjectType type)
        {
            _structure = new RobotStructure(type);
            Preferences = new RobotProjectPreferences();
            FileName = "";
            IsActive = true;
        }

        public void Open(string fileName)
        {
            ProjectFile.Load(fileName, out RobotProjectPreferences preferences, out RobotStructure structure);
            Preferences = preferences;
            _structure = structure;
            FileName = Path.GetFullPath(fileName);
            IsActive = true;
        }

        public void SaveAs(string fileName)
        {
            ProjectFile.Save(fileName, Preferences, _structure);
            FileName = Path.GetFullPath(fileName);
        }

        public void Close()
        {
            New(IRobotProjectType.I_PT_BUILDING);
            IsActive = false;
        }
    }

    public interface IRobotProjectPreferences
    {
        RobotMaterialPreferences Materials { get; }
        RobotMeshParams MeshParams { get; }
        RobotSectionDatabaseList SectionsActive { get; }
    }

    public partial class RobotProjectPreferences : IRobotProjectPreferences
    {
        public RobotMaterialPreferences Materials { get; private set; } = new RobotMaterialPreferences();
        public RobotMeshParams MeshParams { get; private set; } = new RobotMeshParams();
        public RobotSectionDatabaseList SectionsActive { get; private set; } = new RobotSectionDatabaseList();
    }

    /// <summary>Default material (a name of the material database) per material type.</summary>
    public partial class RobotMaterialPreferences
    {
        public string GetDefault(IRobotMaterialType type) => MaterialDatabase.DefaultName(type);
    }

    public partial class RobotMeshParams
    {
        public RobotMeshSurfaceParams SurfaceParams { get; private set; } = new RobotMeshSurfaceParams();
    }

    public partial class RobotMeshSurfaceParams
    {
        public RobotMeshGeneration Generation { get; private set; } = new RobotMeshGeneration();
    }

    public partial class RobotMeshGeneration
    {
        public IRobotMeshGenerationType Type { get; set; }
        public double ElementSize { get; set; }
    }

    /// <summary>The section databases active in the project, 1-based.</summary>
    public partial class RobotSectionDatabaseList
    {
        private List<string> _names = new List<string>(SectionDatabase.DatabaseNames);

        public int Count => _names.Count;
        public string Get(int index) => _names[index - 1];

        /// <returns>The 1-based index of the database, 0 when it is not active.</returns>
        public int Find(string name) => _names.FindIndex(n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase)) + 1;

        /// <returns>The index of the added database, 0 when the database is unknown.</returns>
        public int Add(string name)
        {
            if (!SectionDatabase.IsDatabase(name))
                return 0;
            if (Find(name) == 0)
                _names.Add(name);
            return Find(name);
        }
    }
}
