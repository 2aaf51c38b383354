// Replacement of the extension framework's context and environment (Autodesk.REX.Framework): product data, references, the loaded engine.
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;

namespace Autodesk.REX.Framework
{
    public class REXProduct
    {
        public REXInterfaceType Type { get; set; }
        public string VersionName { get; set; } = "";
        public Dictionary<string, string> Data { get; } = new Dictionary<string, string>();
    }

    public class REXExtensionInfo
    {
        public Dictionary<string, object> References { get; } = new Dictionary<string, object>();
    }

    /// <summary>The engine an environment loads into a context.</summary>
    public class REXEngine
    {
        internal REXEngine() { }

        public REXUnitsEngine Units { get; } = new REXUnitsEngine();
    }

    public class REXContext
    {
        public REXProduct Product { get; } = new REXProduct();
        public REXExtensionInfo Extension { get; } = new REXExtensionInfo();

        /// <summary>Null until an environment loads the engine.</summary>
        public REXEngine Engine { get; internal set; }
    }

    public class REXEnvironment
    {
        public REXEnvironment(string versionName)
        {
            VersionName = versionName;
        }

        public string VersionName { get; }

        public bool SettingsLoaded { get; private set; }

        public void LoadEngine(ref REXContext context)
        {
            if (context == null)
                throw new ArgumentNullException(nameof(context));
            if (context.Engine == null)
                context.Engine = new REXEngine();
            if (string.IsNullOrEmpty(context.Product.VersionName))
                context.Product.VersionName = VersionName;
        }

        /// <summary>There are no stored settings here; the defaults stay.</summary>
        public void LoadSettings() => SettingsLoaded = true;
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
    }
}
