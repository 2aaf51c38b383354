// Replacement of the extension framework's common library (REX.Common): the dedicated version name and the CAD host's product sub-name.
using System.Linq;
using Autodesk.Revit.ApplicationServices;

namespace REX.Common
{
    public static class REXConst
    {
        public static string ENG_DedicatedVersionName { get; } = "2027";
    }

    public static class REXDirectRevitAccess
    {
        /// <summary>The discipline the running CAD host product's name carries (Structure, Architecture or MEP); "" for none.</summary>
        public static string GetRevitSubName(Application application) =>
            new[] { "Structure", "Architecture", "MEP" }.FirstOrDefault(d => (application?.VersionName ?? "").IndexOf(d, System.StringComparison.OrdinalIgnoreCase) >= 0) ?? "";
    }
}
