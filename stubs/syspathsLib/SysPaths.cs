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

        private string _mnemonic = "";
        private string _version = "";

        /// <summary>The folders depend on the mnemonic and the version only, not on the product or the registry.</summary>
        public void InitProductByEnum(SYSNProductEnum product) { }

        /// <summary>The product's registry key: Software\&lt;mnemonic&gt;\&lt;version&gt; (the callers give no subkey).</summary>
        public string CreateProductAppRegPath(string version, string mnemonic, string subKey)
        {
            _mnemonic = mnemonic ?? "";
            return @"Software\" + _mnemonic + @"\" + version;
        }

        public void SetRegistryPath(string registryPath) { }

        public void InitProductVersion(string version, string displayVersion, string patch, long build) => _version = version ?? "";

        public void Init() { }

        /// <summary>
        /// The folder of a path type and code, made when create is "1"; false with an empty path for a
        /// type and code this library does not know.
        /// </summary>
        public bool Repert(int pathType, int pathCode, string create, ref string path)
        {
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
