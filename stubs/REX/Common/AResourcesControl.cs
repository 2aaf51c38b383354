// Replacement of the framework's resource-language managers (Autodesk.Common.AResourcesControl): which language an assembly's resources load in.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;

namespace Autodesk.Common.AResourcesControl
{
    /// <summary>
    /// The resources of an assembly in one language. The assembly's own resources are its neutral,
    /// en-US ones; another language is there when a satellite assembly for it is (beside the assembly,
    /// or in a sub-folder of it). Languages are numbered as in Languages (1 = en-US).
    /// </summary>
    public class Manager
    {
        /// <summary>The language numbers of the cultures the framework knows.</summary>
        private static readonly IReadOnlyDictionary<long, string> Languages = new Dictionary<long, string>
        {
            [1] = "en-US", [2] = "fr-FR", [3] = "de-DE", [4] = "es-ES", [5] = "it-IT", [6] = "nl-NL", [7] = "pl-PL", [8] = "ru-RU",
            [9] = "cs-CZ", [10] = "hu-HU", [11] = "ja-JP", [12] = "ko-KR", [13] = "zh-CN", [14] = "zh-TW", [15] = "pt-BR",
        };

        private const string NeutralCulture = "en-US";

        public Manager(Assembly assembly, long language, string subPath) : this(assembly, GetCultureInfoName(language), subPath) { }

        protected Manager(Assembly assembly, string cultureInfoName, string subPath)
        {
            Assembly = assembly;
            CultureInfoName = string.IsNullOrEmpty(cultureInfoName) ? NeutralCulture : cultureInfoName;
            SubPath = subPath ?? "";
            Loaded = HasResources(Assembly, CultureInfoName, SubPath);
        }

        private Assembly Assembly { get; }
        private string SubPath { get; }
        protected string CultureInfoName { get; private set; }
        public bool Loaded { get; private set; }

        /// <summary>The language's number; setting it takes effect on Load.</summary>
        public long Language
        {
            get => GetLanguage(CultureInfoName);
            set => CultureInfoName = GetCultureInfoName(value);
        }

        /// <summary>The number of a culture's language; 1 (en-US) for a culture not known here.</summary>
        public static long GetLanguage(string cultureInfoName)
        {
            foreach (var l in Languages)
                if (string.Equals(l.Value, cultureInfoName, StringComparison.OrdinalIgnoreCase))
                    return l.Key;
            return 1;
        }

        /// <summary>The culture of a language number; en-US for a number not known here.</summary>
        public static string GetCultureInfoName(long language) => Languages.TryGetValue(language, out string name) ? name : NeutralCulture;

        /// <summary>Looks the resources of the current language up again.</summary>
        public virtual bool Load()
        {
            Loaded = HasResources(Assembly, CultureInfoName, SubPath);
            return Loaded;
        }

        private static bool HasResources(Assembly assembly, string cultureInfoName, string subPath)
        {
            if (assembly == null)
                return false;
            if (string.Equals(cultureInfoName, NeutralCulture, StringComparison.OrdinalIgnoreCase))
                return assembly.GetManifestResourceNames().Any(n => n.EndsWith(".resources", StringComparison.Ordinal));
            string dir = Path.GetDirectoryName(assembly.Location);
            if (string.IsNullOrEmpty(dir))
                return false;
            string file = assembly.GetName().Name + ".resources.dll";
            return File.Exists(Path.Combine(dir, cultureInfoName, file)) || (subPath.Length > 0 && File.Exists(Path.Combine(dir, subPath, cultureInfoName, file)));
        }
    }

    /// <summary>
    /// A Manager that also makes its culture the thread's UI culture when the resources of it are there,
    /// so the assembly's resources are read in that language.
    /// </summary>
    public class CultureManager : Manager
    {
        public CultureManager(Assembly assembly, long language) : this(assembly, GetCultureInfoName(language)) { }

        public CultureManager(Assembly assembly, string cultureInfoName) : base(assembly, cultureInfoName, "")
        {
            UseCulture();
        }

        public override bool Load()
        {
            base.Load();
            UseCulture();
            return Loaded;
        }

        private void UseCulture()
        {
            if (Loaded)
                Thread.CurrentThread.CurrentUICulture = CultureInfo.GetCultureInfo(CultureInfoName);
        }
    }
}
