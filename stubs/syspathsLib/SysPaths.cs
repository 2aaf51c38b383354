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
    public class REPClass : IREP
    {
        private const int ApplicationPathType = 257;
        private const int DataPathCode = 19;

        private SYSNProductEnum _product;
        private string _mnemonic = "";
        private string _registryPath = "";
        private string _version = "";
        private bool _initialized;

        public void InitProductByEnum(SYSNProductEnum product) => _product = product;

        /// <summary>The product's registry key: Software\&lt;mnemonic&gt;\&lt;version&gt;[\&lt;subKey&gt;].</summary>
        public string CreateProductAppRegPath(string version, string mnemonic, string subKey)
        {
            _mnemonic = mnemonic ?? "";
            string path = @"Software\" + _mnemonic + @"\" + version;
            return string.IsNullOrEmpty(subKey) ? path : path + @"\" + subKey;
        }

        public void SetRegistryPath(string registryPath) => _registryPath = registryPath ?? "";

        public void InitProductVersion(string version, string displayVersion, string patch, long build) => _version = version ?? "";

        public void Init()
        {
            if (_product == 0 || string.IsNullOrEmpty(_registryPath) || string.IsNullOrEmpty(_version))
                throw new InvalidOperationException("The product, its registry path and its version must be set before Init.");
            _initialized = true;
        }

        /// <summary>
        /// The folder of a path type and code, made when create is "1"; false with an empty path for a
        /// type and code this library does not know.
        /// </summary>
        public bool Repert(int pathType, int pathCode, string create, ref string path)
        {
            if (!_initialized)
                throw new InvalidOperationException("The paths service is not initialized.");
            string folder;
            if (pathType == ApplicationPathType && pathCode == DataPathCode)
                folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), _mnemonic, _version, "Data");
            else if (pathType == (int)SYSNPathTypeDummy.I_PT_TIM && pathCode == (int)SYSNPaths.I_PN_USERDIR)
                folder = Path.Combine(Path.GetTempPath(), _mnemonic, _version);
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
