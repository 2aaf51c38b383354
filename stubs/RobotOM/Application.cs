// Stand-in for the analysis host's application and project objects (RobotApplication, RobotProject, preferences).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace RobotOM
{
    public interface IRobotApplication
    {
        RobotProject Project { get; }
        IRobotPreferences Preferences { get; }
        IRobotComponentFactory CmpntFactory { get; }
        int Interactive { get; set; }
        int Visible { get; set; }
        bool UserControl { get; set; }
        string ProgramVersion { get; }
        double Version { get; }
        bool Is360 { get; }
        IRobotLicenseEntitlementStatus LicenseCheckEntitlement(IRobotLicenseEntitlement entitlement);
    }

    /// <summary>
    /// The analysis host as an in-memory application: one project with one structure, no solver. Once an application
    /// is shown (Visible) or handed to the user (UserControl) it is the running program, and every application made
    /// later connects to it; until then each application runs on its own.
    /// A program running outside this process is a project file named by the environment variable
    /// ANALYSIS_HOST_PROJECT: when the file exists, the first application opens it as the running program's project;
    /// the running program's project is written to that file when it is handed to the user and when the process ends.
    /// </summary>
    public partial class RobotApplication : IRobotApplication
    {
        /// <summary>The version of the host's API the stand-in serves.</summary>
        internal const double ApiVersion = 30.0;

        /// <summary>The environment variable naming the file of the running program's open project.</summary>
        public const string RunningProjectVariable = "ANALYSIS_HOST_PROJECT";

        private static Host s_running;
        private readonly Host _host;

        static RobotApplication()
        {
            AppDomain.CurrentDomain.ProcessExit += (sender, e) => SaveRunning();
        }

        public RobotApplication()
        {
            _host = s_running ?? OpenRunning() ?? new Host();
            CmpntFactory = new RobotComponentFactory(this);
        }

        private static string RunningProjectFile => Environment.GetEnvironmentVariable(RunningProjectVariable);

        /// <summary>The program running outside this process, shown, with the project of its file; null when there is no file.</summary>
        private static Host OpenRunning()
        {
            string path = RunningProjectFile;
            if (string.IsNullOrEmpty(path) || !File.Exists(path))
                return null;
            var host = new Host { Visible = -1 };
            host.Project.Open(path);
            return s_running = host;
        }

        private static void SaveRunning()
        {
            string path = RunningProjectFile;
            if (s_running != null && !string.IsNullOrEmpty(path))
                s_running.Project.SaveToFormat(IRobotProjectSaveFormat.I_PSF_STR, path);
        }

        /// <summary>The state all applications connected to one program share.</summary>
        private class Host
        {
            internal readonly RobotProject Project = new RobotProject();
            internal readonly RobotPreferences Preferences = new RobotPreferences();
            internal int Interactive = 1;
            internal int Visible;
            internal bool UserControl;
        }

        public RobotProject Project => _host.Project;
        public IRobotPreferences Preferences => _host.Preferences;
        public IRobotComponentFactory CmpntFactory { get; }

        public int Interactive
        {
            get => _host.Interactive;
            set => _host.Interactive = value;
        }

        /// <summary>Nonzero when the program is shown (-1 as set by the callers).</summary>
        public int Visible
        {
            get => _host.Visible;
            set
            {
                _host.Visible = value;
                if (value != 0)
                    s_running = s_running ?? _host;
            }
        }

        /// <summary>True when the user controls the program, which then stays running.</summary>
        public bool UserControl
        {
            get => _host.UserControl;
            set
            {
                _host.UserControl = value;
                if (value)
                {
                    s_running = s_running ?? _host;
                    SaveRunning();
                }
            }
        }

        /// <summary>Version, patch and build, as "30.0.0.0".</summary>
        public string ProgramVersion => ApiVersion.ToString("0.0", System.Globalization.CultureInfo.InvariantCulture) + ".0.0";
        public double Version => ApiVersion;

        /// <summary>The program runs without an online subscription here.</summary>
        public bool Is360 => false;

        /// <summary>There is no licence server here: every entitlement is refused.</summary>
        public IRobotLicenseEntitlementStatus LicenseCheckEntitlement(IRobotLicenseEntitlement entitlement) =>
            IRobotLicenseEntitlementStatus.I_LEST_IS_NOT_ENTITLED;

        /// <summary>No protection kernel exists here, so no session is opened.</summary>
        public RobotAppKernel Kernel => null;

        public RobotWindow Window { get; } = new RobotWindow();
    }

    /// <summary>The creatable application class.</summary>
    public partial class RobotApplicationClass : RobotApplication { }

    /// <summary>The protection kernel; the application never has one here (Kernel is null).</summary>
    public partial class RobotAppKernel
    {
        private RobotAppKernel() { }

        public RobotAuthenticateService AuthenticateService => null;
    }

    /// <summary>Session protection of the kernel; unreachable here since no kernel exists.</summary>
    public partial class RobotAuthenticateService
    {
        private RobotAuthenticateService() { }

        public void Hello(string client, ref long sessionId, ref long random, ref string serverId) =>
            throw new InvalidOperationException("No protection kernel in the stand-in.");

        public void OpenSession(long sessionId, string password) => throw new InvalidOperationException("No protection kernel in the stand-in.");

        public void CloseSession(long sessionId) => throw new InvalidOperationException("No protection kernel in the stand-in.");
    }

    /// <summary>The program's window; the stand-in has none on screen (handle 0), so activating it does nothing.</summary>
    public partial class RobotWindow
    {
        public int Handle => 0;
        public string Caption => "";

        public void Activate() { }
    }

    public interface IRobotPreferences
    {
        string GetDirectory(IRobotDirectory directory);
        int GetLanguage(IRobotLanguage language);
    }

    public partial class RobotPreferences : IRobotPreferences
    {
        /// <summary>The program's folders, all the folder of the stand-in, ending with a separator.</summary>
        public string GetDirectory(IRobotDirectory directory)
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            return dir.EndsWith(Path.DirectorySeparatorChar.ToString()) ? dir : dir + Path.DirectorySeparatorChar;
        }

        /// <summary>The interface language and the regional settings are English (code 1).</summary>
        public int GetLanguage(IRobotLanguage language) => 1;
    }

    public interface IRobotCalcEngine
    {
        bool AutoFreezeResults { get; set; }
        bool AutoGenerateModel { get; set; }
        bool UseStatusWindow { get; set; }
        RobotCalcAnalysisParams AnalysisParams { get; }
        RobotCalcGenerationParams GenerationParams { get; }
        void Calculate();
        void GenerateModel();
    }

    /// <summary>
    /// The calculation settings of the project. No solver and no calculation model exist here: Calculate and
    /// GenerateModel leave the structure and the results read from the project file as they are.
    /// </summary>
    public partial class RobotCalcEngine : IRobotCalcEngine
    {
        public bool AutoFreezeResults { get; set; }
        public bool AutoGenerateModel { get; set; } = true;
        public bool UseStatusWindow { get; set; } = true;
        public RobotCalcAnalysisParams AnalysisParams { get; private set; } = new RobotCalcAnalysisParams();
        public RobotCalcGenerationParams GenerationParams { get; private set; } = new RobotCalcGenerationParams();

        public void Calculate() { }

        public void GenerateModel() { }
    }

    public partial class RobotCalcAnalysisParams
    {
        public bool AutoBarMerging { get; set; }
        public int AutoVerification { get; set; }
        public int DSCAlgorithm { get; set; }
        public int EquationSolvingMethod { get; set; }
        public double FictitiousRigidityCoeff { get; set; }
        public bool IgnoreWarnings { get; set; }
        public int ModalParticipationCoeff { get; set; }
        public RobotCalcIterativeParams IterativeParams { get; private set; } = new RobotCalcIterativeParams();
        public RobotCalcSparseMParams SparseMParams { get; private set; } = new RobotCalcSparseMParams();
    }

    public partial class RobotCalcIterativeParams
    {
        public int AggregationLevelsCount { get; set; }
        public bool AnalyseDiagonale { get; set; }
        public bool CalcKMatrix { get; set; }
        public int InternalIterationsCount { get; set; }
        public int MemoryUsage { get; set; }
        public int Method { get; set; }
        public bool Multilevel { get; set; }
        public int PrediconditionerType { get; set; }
        public double Tolerance { get; set; }
    }

    public partial class RobotCalcSparseMParams
    {
        public int Method { get; set; }
    }

    /// <summary>Settings of the calculation model; nodes closer than ToleranceValue [m] are one node.</summary>
    public partial class RobotCalcGenerationParams
    {
        public int AssemblingCase { get; set; }
        public bool GenerateNodes_BarsAndFiniteElems { get; set; }
        public bool GenerateNodes_DiagonalBars { get; set; }
        public bool GenerateNodes_VertHorizBars { get; set; }
        public double MaxElementLength { get; set; }
        public string NeglectedBars { get; set; } = "";
        public string NeglectedGeoObjects { get; set; } = "";
        public bool ToleranceAutomatic { get; set; } = true;
        public double ToleranceValue { get; set; } = RobotStructure.NodeTolerance;
    }

    /// <summary>The project seen through its exchange interface.</summary>
    public interface _IRobotSMX { }

    public partial class RobotProject : _IRobotSMX
    {
        private RobotStructure _structure = new RobotStructure(IRobotProjectType.I_PT_BUILDING);

        public RobotProjectPreferences Preferences { get; private set; } = new RobotProjectPreferences();
        public IRobotStructure Structure => _structure;
        public IRobotCalcEngine CalcEngine => Preferences.CalcEngine;
        public string FileName { get; private set; } = "";
        public bool IsActive { get; private set; } = true;

        /// <summary>The project's name: its file name without folder and extension, empty for an unsaved project.</summary>
        public string Name => Path.GetFileNameWithoutExtension(FileName);

        public RobotViewMngr ViewMngr { get; } = new RobotViewMngr();
        public RobotStructuralAxisGridMngr AxisMngr => _structure.AxisGrids;
        public RobotBackgroundMngr Backgrounds => _structure.Backgrounds;
        public RobotProjectComponentMngr ComponentMngr => _structure.Components;
        public IRJointConnectionServer Connections => _structure.Connections;
        public RobotConcrReinfEngine ConcrReinfEngine => new RobotConcrReinfEngine(_structure);

        /// <summary>Replaces the structure by an empty one of the given type.</summary>
        public void New(IRobotProjectType type)
        {
            _structure = new RobotStructure(type);
            Preferences = new RobotProjectPreferences();
            FileName = "";
            IsActive = true;
        }

        /// <summary>A new project from a template: a project file in the program's folder, or at the given path.</summary>
        public void NewFromTemplate(string templateName)
        {
            string path = Path.IsPathRooted(templateName) ? templateName
                : Path.Combine(new RobotPreferences().GetDirectory(IRobotDirectory.I_DIRECTORY_BINARY), templateName);
            Open(path);
            FileName = "";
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

        /// <summary>Saves to the project's file.</summary>
        public void Save()
        {
            if (FileName == "")
                throw new InvalidOperationException("The project has no file yet.");
            SaveAs(FileName);
        }

        /// <summary>Writes a copy of the project to a file; the stand-in knows one format, its project file.</summary>
        public void SaveToFormat(IRobotProjectSaveFormat format, string fileName) => ProjectFile.Save(fileName, Preferences, _structure);

        public void Close()
        {
            New(IRobotProjectType.I_PT_BUILDING);
            IsActive = false;
        }
    }

    public interface IRobotProjectPreferences
    {
        RobotMaterialDatabase Materials { get; }
        RobotMeshParams MeshParams { get; }
        RobotSectionDatabaseList SectionsActive { get; }
        RobotUnitMngr Units { get; }
        bool MeshAutoAdjust { get; set; }
        bool CalcModelCoherence { get; set; }
        bool KinematicConstraints { get; set; }
    }

    public partial class RobotProjectPreferences : IRobotProjectPreferences
    {
        private Dictionary<IRobotCodeType, string> _codes = new Dictionary<IRobotCodeType, string>
        {
            { IRobotCodeType.I_CT_STEEL_STRUCTURES, "EN 1993-1:2005" },
            { IRobotCodeType.I_CT_STEEL_CONNECTIONS, "EN 1993-1-8:2005" },
            { IRobotCodeType.I_CT_TIMBER_STRUCTURES, "EN 1995-1:2004" },
            { IRobotCodeType.I_CT_RC_REAL_REINF, "EN 1992-1-1:2004" },
            { IRobotCodeType.I_CT_RC_THEORETICAL_REINF, "EN 1992-1-1:2004" },
            { IRobotCodeType.I_CT_FOUNDATIONS_DESIGN, "EN 1997-1:2004" },
            { IRobotCodeType.I_CT_SNOW_WIND_LOADS, "EN 1991-1-3/4" },
            { IRobotCodeType.I_CT_SEISMIC_LOADS, "EN 1998-1:2004" },
            { IRobotCodeType.I_CT_MOVING_LOADS, "EN 1991-2:2003" },
            { IRobotCodeType.I_CT_CODE_COMBINATIONS, "EN 1990:2002" },
        };
        private string _profileDatabase = SectionDatabase.DatabaseNames[0];

        public RobotMaterialDatabase Materials { get; private set; } = new RobotMaterialDatabase();
        public RobotMeshParams MeshParams { get; private set; } = new RobotMeshParams();
        public RobotSectionDatabaseList SectionsActive { get; private set; } = new RobotSectionDatabaseList();

        /// <summary>All section databases the program knows.</summary>
        public RobotSectionDatabaseList SectionsFound => new RobotSectionDatabaseList();

        public RobotUnitMngr Units { get; private set; } = new RobotUnitMngr();
        public bool MeshAutoAdjust { get; set; }
        public bool CalcModelCoherence { get; set; } = true;
        public bool KinematicConstraints { get; set; }

        internal RobotCalcEngine CalcEngine { get; private set; } = new RobotCalcEngine();

        /// <summary>The design code active for a kind of design.</summary>
        public string GetActiveCode(IRobotCodeType type) => _codes.TryGetValue(type, out string code) ? code : "";

        public void SetActiveCode(IRobotCodeType type, string code) => _codes[type] = code;

        /// <summary>The database new sections are taken from.</summary>
        public string GetCurrentDatabase(IRobotDatabaseType type) => _profileDatabase;

        /// <summary>Makes an active section database the current one; other names are refused.</summary>
        public void SetCurrentDatabase(IRobotDatabaseType type, string name)
        {
            int index = SectionsActive.Find(name);
            if (index == 0)
                throw new ArgumentException("Not an active section database: " + name);
            _profileDatabase = SectionsActive.Get(index);
        }
    }

    public interface IRobotMaterialDatabase
    {
        string GetDefault(IRobotMaterialType type);
        void SetDefault(IRobotMaterialType type, string name);
    }

    /// <summary>The material database of the project and the default material per material type.</summary>
    public partial class RobotMaterialDatabase : IRobotMaterialDatabase
    {
        private Dictionary<IRobotMaterialType, string> _defaults = new Dictionary<IRobotMaterialType, string>();

        public string Name => MaterialDatabase.Name;

        /// <summary>The names of the database's materials of a type (I_MT_ALL: all), 1-based.</summary>
        public RobotNamesArray Get(IRobotMaterialType type) => new RobotNamesArray(MaterialDatabase.Names(type));

        /// <summary>The default material of a type, the first of the database unless set; empty when there is none.</summary>
        public string GetDefault(IRobotMaterialType type) =>
            _defaults.TryGetValue(type, out string name) ? name : MaterialDatabase.Names(type).FirstOrDefault() ?? "";

        /// <summary>Sets the default material of a type; a name the database has not for that type is ignored.</summary>
        public void SetDefault(IRobotMaterialType type, string name)
        {
            if (MaterialDatabase.Names(type).Contains(name))
                _defaults[type] = name;
        }
    }

    public interface IRobotMeshParams
    {
        int Flag { get; set; }
        int MeshType { get; set; }
        RobotMeshSurfaceParams SurfaceParams { get; }
    }

    public partial class RobotMeshParams : IRobotMeshParams
    {
        public int Flag { get; set; }
        public int MeshType { get; set; }
        public RobotMeshSurfaceParams SurfaceParams { get; private set; } = new RobotMeshSurfaceParams();
    }

    public partial class RobotMeshSurfaceParams
    {
        public RobotMeshGeneration Generation { get; private set; } = new RobotMeshGeneration();
        public RobotMeshCoons Coons { get; private set; } = new RobotMeshCoons();
        public RobotMeshDelaunay Delaunay { get; private set; } = new RobotMeshDelaunay();
        public RobotMeshFiniteElems FiniteElems { get; private set; } = new RobotMeshFiniteElems();
        public RobotMeshMethod Method { get; private set; } = new RobotMeshMethod();
    }

    public partial class RobotMeshGeneration
    {
        public IRobotMeshGenerationType Type { get; set; }
        public double ElementSize { get; set; }
        public int Division1 { get; set; }
        public int Division2 { get; set; }
    }

    public partial class RobotMeshCoons
    {
        public int ForcingRatio { get; set; }
        public int PanelDivisionType { get; set; }
    }

    public partial class RobotMeshDelaunay
    {
        public bool EmittersDefault { get; set; } = true;
        public bool EmittersSmoothing { get; set; }
        public bool EmittersUser { get; set; }
        public double H0 { get; set; }
        public double H_max { get; set; }
        public double Q { get; set; }
        public int Type { get; set; }
        public bool RegularMesh { get; set; }
    }

    public partial class RobotMeshFiniteElems
    {
        public double ConversionCoeff { get; set; }
        public int ForcingRatio { get; set; }
        public int Type { get; set; }
    }

    public partial class RobotMeshMethod
    {
        public int ForcingRatio { get; set; }
        public int ImplementDegree { get; set; }
        public int Method { get; set; }
    }

    /// <summary>A section database: its short name, full name and description.</summary>
    public partial class RobotSectionDatabase
    {
        internal RobotSectionDatabase(SectionDatabase.Database database)
        {
            Name = database.Name;
            FullName = database.FullName;
            Description = database.Description;
        }

        public string Name { get; }
        public string FullName { get; }
        public string Description { get; }
    }

    /// <summary>Section databases in order (the first ones are searched first), 1-based.</summary>
    public partial class RobotSectionDatabaseList
    {
        private List<string> _names = new List<string>(SectionDatabase.DatabaseNames);

        public int Count => _names.Count;
        public string Get(int index) => _names[index - 1];

        public RobotSectionDatabase GetDatabase(int index) =>
            index >= 1 && index <= _names.Count ? new RobotSectionDatabase(SectionDatabase.FindDatabase(_names[index - 1])) : null;

        /// <returns>The 1-based index of the database, 0 when it is not in the list.</returns>
        public int Find(string name) => _names.FindIndex(n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase)) + 1;

        /// <returns>The index of the added database, 0 when the database is unknown.</returns>
        public int Add(string name)
        {
            SectionDatabase.Database database = SectionDatabase.FindDatabase(name);
            if (database == null)
                return 0;
            if (Find(name) == 0)
                _names.Add(database.Name);
            return Find(name);
        }

        public void Remove(int index)
        {
            if (index >= 1 && index <= _names.Count)
                _names.RemoveAt(index - 1);
        }

        /// <summary>Moves the database at one index to another.</summary>
        public void ChangeIndex(int index, int newIndex)
        {
            string name = _names[index - 1];
            _names.RemoveAt(index - 1);
            _names.Insert(newIndex - 1, name);
        }
    }

    public interface IRobotUnitData
    {
        string Name { get; set; }
        int Precision { get; set; }
        bool E { get; set; }
    }

    /// <summary>A unit: its name, the decimals shown and whether values are shown with an exponent.</summary>
    public partial class RobotUnitData : IRobotUnitData
    {
        public string Name { get; set; } = "";
        public int Precision { get; set; }
        public bool E { get; set; }
    }

    public interface IRobotUnitMngr
    {
        double GetCoeff(IRobotUnitType type);
    }

    /// <summary>
    /// The units of the project, 1-based by unit type (1 structure lengths, 2 section dimensions, 3 forces, 4 moments,
    /// 5 stresses, 6 displacements, 7 rotations, 8 masses, 9 temperatures, 10 angles, 11 areas, 12 moments of inertia,
    /// 13 unit weights, 14 accelerations, 15 stiffnesses, 16 times, 17 densities); metric or imperial by default.
    /// </summary>
    public partial class RobotUnitMngr : IRobotUnitMngr
    {
        private static readonly string[] Metric = { "m", "cm", "kN", "kNm", "MPa", "cm", "Rad", "kg", "C", "Deg", "cm2", "cm4", "kN/m3", "m/s2", "kN/m", "s", "kg/m3" };
        private static readonly string[] Imperial = { "ft", "in", "kip", "kip*ft", "ksi", "in", "Rad", "lb", "F", "Deg", "in2", "in4", "kip/ft3", "ft/s2", "kip/in", "s", "lb/ft3" };
        private static readonly int[] Precisions = { 3, 2, 2, 2, 2, 4, 3, 2, 1, 2, 2, 2, 2, 2, 2, 2, 2 };

        /// <summary>Length unit names and their value in metres (only lengths are asked for).</summary>
        private static readonly Dictionary<string, double> Coefficients = new Dictionary<string, double>(StringComparer.OrdinalIgnoreCase)
        {
            { "m", 1 }, { "cm", 0.01 }, { "mm", 0.001 }, { "ft", 0.3048 }, { "in", 0.0254 },
        };

        private List<RobotUnitData> _units = Defaults(true);

        public bool UseMetricAsDefault { get; set; } = true;

        private static List<RobotUnitData> Defaults(bool metric) =>
            (metric ? Metric : Imperial).Select((n, i) => new RobotUnitData { Name = n, Precision = Precisions[i] }).ToList();

        /// <summary>A copy of the unit of a type.</summary>
        public RobotUnitData Get(IRobotUnitType type) => ProjectFile.Copy(_units[(int)type - 1]);

        public void Set(IRobotUnitType type, IRobotUnitData data) =>
            _units[(int)type - 1] = new RobotUnitData { Name = data.Name ?? "", Precision = data.Precision, E = data.E };

        /// <summary>The size of the length unit of a type in metres; 1 for a unit not known.</summary>
        public double GetCoeff(IRobotUnitType type) => Coefficients.TryGetValue(_units[(int)type - 1].Name, out double c) ? c : 1;

        /// <summary>Units still at the other system's default take the default of the system now chosen.</summary>
        public void Refresh()
        {
            List<RobotUnitData> now = Defaults(UseMetricAsDefault), other = Defaults(!UseMetricAsDefault);
            for (int i = 0; i < _units.Count; i++)
                if (_units[i].Name == other[i].Name && _units[i].Precision == other[i].Precision && !_units[i].E)
                    _units[i] = now[i];
        }
    }
}
