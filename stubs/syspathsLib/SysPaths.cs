// Stand-in for the analysis host's system-paths library (syspathsLib): the folders of a product, by path type and path code.
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace syspathsLib
{
    public enum SYSNProductEnum
    {
        FOUNDATION = 1,
    }

    /// <summary>Path types; the application's general type is asked for by its number, 257.</summary>
    public enum SYSNPathTypeDummy
    {
        I_PT_TIM = 262,
    }

    /// <summary>Path codes; the application's data folder is asked for by its number, 19.</summary>
    public enum SYSNPaths
    {
        I_PN_USERDIR = 2,
    }

    public interface ISysn
    {
        IREP REP { get; }
    }

    public interface IREP
    {
        void InitProductByEnum(SYSNProductEnum product);
        string CreateProductAppRegPath(string version, string mnemonic, string subKey);
        void SetRegistryPath(string registryPath);
        void InitProductVersion(string version, string displayVersion, string patch, long build);
        void Init();
        bool Repert(int pathType, int pathCode, string create, ref string path);
    }

    /// <summary>The paths service; created by ProgId or directly.</summary>
    [ComVisible(true)]
    [ProgId("syspathsLib.SysN")]
    public class SysNClass : ISysn
    {
        public IREP REP { get; } = new REPClass();
    }

    /// <summary>
    /// The folders of one product version: its data folder (type 257, code 19) under the user's local
    /// application data, &lt;mnemonic&gt;/&lt;version&gt;/Data, and its temporary folder (I_PT_TIM,
    /// I_PN_USERDIR) under the system's temporary folder, &lt;mnemonic&gt;/&lt;version&gt;. A path comes
    /// back as the library hands out strings: ending with the separator and a terminating NUL.
    /// </summary>
    [ComVisible(true)]
    public class REPClass : IREP
    {
        private const int ApplicationPathType = 257;
        private const int DataPathCode = 19;

        public SYSNProductEnum Product { get; private set; }
        public string Mnemonic { get; private set; } = "";
        public string RegistryPath { get; private set; } = "";
        public string Version { get; private set; } = "";
        public string Patch { get; private set; } = "";
        public long Build { get; private set; }
        public bool Initialized { get; private set; }

        public void InitProductByEnum(SYSNProductEnum product) => Product = product;

        /// <summary>The product's registry key: Software\&lt;mnemonic&gt;\&lt;version&gt;[\&lt;subKey&gt;].</summary>
        public string CreateProductAppRegPath(string version, string mnemonic, string subKey)
        {
            Mnemonic = mnemonic ?? "";
            string path = @"Software\" + Mnemonic + @"\" + version;
            return string.IsNullOrEmpty(subKey) ? path : path + @"\" + subKey;
        }

        public void SetRegistryPath(string registryPath) => RegistryPath = registryPath ?? "";

        public void InitProductVersion(string version, string displayVersion, string patch, long build)
        {
            Version = version ?? "";
            Patch = patch ?? "";
            Build = build;
        }

        public void Init()
        {
            if (Product == 0 || string.IsNullOrEmpty(RegistryPath) || string.IsNullOrEmpty(Version))
                throw new InvalidOperationException("The product, its registry path and its version must be set before Init.");
            Initialized = true;
        }

        /// <summary>
        /// The folder of a path type and code, made when create is "1"; false with an empty path for a
        /// type and code this library does not know.
        /// </summary>
        public bool Repert(int pathType, int pathCode, string create, ref string path)
        {
            if (!Initialized)
                throw new InvalidOperationException("The paths service is not initialized.");
            string folder;
            if (pathType == ApplicationPathType && pathCode == DataPathCode)
                folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), Mnemonic, Version, "Data");
            else if (pathType == (int)SYSNPathTypeDummy.I_PT_TIM && pathCode == (int)SYSNPaths.I_PN_USERDIR)
                folder = Path.Combine(Path.GetTempPath(), Mnemonic, Version);
            else
            {
                path = "";
                return false;
            }
            if (create == "1")
                Directory.CreateDirectory(folder);
            path = folder + Path.DirectorySeparatorChar + "\0";
            return true;
        }
    }
}
