// Replacement of the extension framework's context and environment (Autodesk.REX.Framework): product data, references, the loaded engine.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Threading;
using Microsoft.Win32;

namespace Autodesk.REX.Framework
{
    public enum REXMode
    {
        Standalone,
        REXModeInteractive,
    }

    public enum REXControlMode
    {
        Full,
        REXTransferWithEngineControl,
    }

    public enum REXResultType
    {
        REXOK,
        REXESC,
        REXERR,
    }

    /// <summary>How the extension runs: mode, parent window, culture and units the host asks for.</summary>
    public class REXControl
    {
        public REXMode Mode { get; set; }
        public REXControlMode ControlMode { get; set; }

        /// <summary>The host's main window: an IntPtr handle or an IWin32Window; null for none.</summary>
        public object Parent { get; set; }

        public string CultureInfoName { get; set; } = "";
        public long Language { get; set; }
        public string EngineVersion { get; set; } = "";
        public REXUnitsSystemType UnitsSystem { get; set; }
        public Dictionary<string, object> References { get; } = new Dictionary<string, object>();
    }

    public class REXProduct
    {
        public REXInterfaceType Type { get; set; }
        public string VersionName { get; set; } = "";
        public Dictionary<string, string> Data { get; } = new Dictionary<string, string>();

        /// <summary>Host objects handed to the extension (command data, the host application...).</summary>
        public Dictionary<string, object> Objects { get; } = new Dictionary<string, object>();
    }

    public class REXExtensionInfo
    {
        public Dictionary<string, object> References { get; } = new Dictionary<string, object>();

        /// <summary>How the extension ended.</summary>
        public REXResultType Result { get; set; }
    }

    /// <summary>The engine an environment loads into a context.</summary>
    public class REXEngine
    {
        internal REXEngine(REXEnvironment environment)
        {
            System = new REXSystem(environment);
        }

        public REXUnitsEngine Units { get; } = new REXUnitsEngine();

        public REXSystem System { get; }

        public IREXPreferences2 Preferences { get; } = new REXPreferences();
    }

    /// <summary>What a host that hosts extensions itself hands one; no such host is here, so it carries nothing.</summary>
    public class REXApplicationContext { }

    public class REXContext
    {
        public REXContext() { }

        /// <summary>A copy of another context: its own control, product and extension data, the same engine.</summary>
        public REXContext(REXContext context)
        {
            if (context == null)
                return;
            Control.Mode = context.Control.Mode;
            Control.ControlMode = context.Control.ControlMode;
            Control.Parent = context.Control.Parent;
            Control.CultureInfoName = context.Control.CultureInfoName;
            Control.Language = context.Control.Language;
            Control.EngineVersion = context.Control.EngineVersion;
            Control.UnitsSystem = context.Control.UnitsSystem;
            foreach (var r in context.Control.References)
                Control.References[r.Key] = r.Value;
            Product.Type = context.Product.Type;
            Product.VersionName = context.Product.VersionName;
            foreach (var d in context.Product.Data)
                Product.Data[d.Key] = d.Value;
            foreach (var o in context.Product.Objects)
                Product.Objects[o.Key] = o.Value;
            foreach (var r in context.Extension.References)
                Extension.References[r.Key] = r.Value;
            Extension.Result = context.Extension.Result;
            Engine = context.Engine;
        }

        /// <summary>A context of an application context, which carries nothing: an empty one.</summary>
        public REXContext(REXApplicationContext applicationContext) { }

        public REXControl Control { get; } = new REXControl();
        public REXProduct Product { get; } = new REXProduct();
        public REXExtensionInfo Extension { get; } = new REXExtensionInfo();

        /// <summary>Null until an environment loads the engine.</summary>
        public REXEngine Engine { get; internal set; }
    }

    /// <summary>
    /// The installation of one framework version: its folders (under the user's local application data,
    /// REX/&lt;version&gt;), the modules registered with it, its UI culture and its registry data
    /// (HKCU\Software\REX\&lt;version&gt;). Environments of one version share the registrations and the culture.
    /// </summary>
    public class REXEnvironment
    {
        public enum PathType
        {
            Config,
            Dat,
            ProgramExtension,
            AddinAppData,
        }

        private class Installation
        {
            internal readonly Dictionary<string, string> ModulePaths = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            internal string CultureInfoName;
        }

        private static readonly Dictionary<string, Installation> Installations = new Dictionary<string, Installation>();
        private static REXEnvironment _current;

        public REXEnvironment() : this(global::REX.Common.REXConst.ENG_DedicatedVersionName) { }

        public REXEnvironment(string versionName)
        {
            VersionName = string.IsNullOrEmpty(versionName) ? global::REX.Common.REXConst.ENG_DedicatedVersionName : versionName;
            lock (Installations)
            {
                if (!Installations.TryGetValue(VersionName, out Installation installation))
                    Installations[VersionName] = installation = new Installation();
                State = installation;
            }
        }

        /// <summary>The environment whose engine was loaded last (one of the dedicated version before any).</summary>
        public static REXEnvironment Current
        {
            get => _current ?? (_current = new REXEnvironment());
        }

        private Installation State { get; }

        public string VersionName { get; }

        /// <summary>Gives the context an engine (it keeps the one it has) and the product's version; false without a context.</summary>
        public bool LoadEngine(ref REXContext context)
        {
            if (context == null)
                return false;
            if (context.Engine == null)
                context.Engine = new REXEngine(this);
            if (string.IsNullOrEmpty(context.Control.EngineVersion))
                context.Control.EngineVersion = VersionName;
            LoadProduct(context);
            _current = this;
            return true;
        }

        /// <summary>Fills in the product's version name when the context has none.</summary>
        public void LoadProduct(REXContext context)
        {
            if (context != null && string.IsNullOrEmpty(context.Product.VersionName))
                context.Product.VersionName = VersionName;
        }

        /// <summary>There are no stored settings here; the defaults stay.</summary>
        public void LoadSettings() { }

        /// <summary>Nothing here tells internal modules from others; their folders are kept by RegisterModulePath.</summary>
        public void RegisterInternalModuleName(string moduleName) { }

        public void RegisterModulePath(string moduleName, string modulePath)
        {
            lock (State)
                State.ModulePaths[moduleName] = modulePath;
        }

        /// <summary>The folder a module was registered with; null for a module not registered.</summary>
        internal string GetRegisteredModulePath(string moduleName)
        {
            lock (State)
                return State.ModulePaths.TryGetValue(moduleName ?? "", out string path) ? path : null;
        }

        /// <summary>The environment's UI culture: the one set last, else the thread's UI culture (en-US when it has no name).</summary>
        public string GetCultureInfo()
        {
            string name = State.CultureInfoName;
            if (string.IsNullOrEmpty(name))
                name = Thread.CurrentThread.CurrentUICulture.Name;
            return string.IsNullOrEmpty(name) ? "en-US" : name;
        }

        /// <summary>Makes a culture the environment's and the thread's UI culture; an empty or unknown name changes nothing.</summary>
        public void SetCultureInfo(string cultureInfoName)
        {
            if (string.IsNullOrEmpty(cultureInfoName))
                return;
            CultureInfo culture;
            try
            {
                culture = CultureInfo.GetCultureInfo(cultureInfoName);
            }
            catch (CultureNotFoundException)
            {
                return;
            }
            State.CultureInfoName = culture.Name;
            Thread.CurrentThread.CurrentUICulture = culture;
        }

        private string Root => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "REX", VersionName);

        /// <summary>The folder of a kind (&lt;root&gt;/&lt;kind&gt;), or of a part of it.</summary>
        public string GetPath(PathType pathType, string subPath = null)
        {
            string path = Path.Combine(Root, pathType.ToString());
            return string.IsNullOrEmpty(subPath) ? path : Path.Combine(path, subPath);
        }

        public string GetModulePath(PathType pathType, string moduleName) => GetPath(pathType, moduleName);

        /// <summary>Data shared by the version's extensions: the user's (or, for all users, the machine's) folder; made when asked to.</summary>
        public string GetCommonDataLocation(bool allUsers, bool create)
        {
            Environment.SpecialFolder folder = allUsers ? Environment.SpecialFolder.CommonApplicationData : Environment.SpecialFolder.LocalApplicationData;
            string path = Path.Combine(Environment.GetFolderPath(folder), "REX", VersionName, "Common");
            if (create)
                Directory.CreateDirectory(path);
            return path;
        }

        /// <summary>A value of the version's registry key; null when it is not there.</summary>
        public object GetRegistryData(string name)
        {
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(@"Software\REX\" + VersionName))
                return key?.GetValue(name);
        }
    }

    public static class REXAssemblies
    {
        /// <summary>Finds a missing assembly beside the requesting one; null when it is not there.</summary>
        public static Assembly Resolve(object sender, ResolveEventArgs args, Assembly requesting)
        {
            string dir = Path.GetDirectoryName(requesting?.Location ?? "");
            if (string.IsNullOrEmpty(dir))
                return null;
            string file = Path.Combine(dir, new AssemblyName(args.Name).Name + ".dll");
            return File.Exists(file) ? Assembly.LoadFrom(file) : null;
        }

        /// <summary>As above, then in the shared assemblies of that framework version (&lt;Config&gt;/Assemblies).</summary>
        public static Assembly Resolve(object sender, ResolveEventArgs args, string versionName, Assembly requesting)
        {
            Assembly found = Resolve(sender, args, requesting);
            if (found != null)
                return found;
            string file = Path.Combine(new REXEnvironment(versionName).GetPath(REXEnvironment.PathType.Config, "Assemblies"), new AssemblyName(args.Name).Name + ".dll");
            return File.Exists(file) ? Assembly.LoadFrom(file) : null;
        }
    }
}
