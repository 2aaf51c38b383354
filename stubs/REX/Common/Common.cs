// Replacement of the extension framework's common library (REX.Common): the dedicated version name and the CAD host's product sub-name.
using Autodesk.Revit.ApplicationServices;

namespace REX.Common
{
    public static class REXConst
    {
        public static string ENG_DedicatedVersionName { get; } = "2027";
    }

    public static class REXDirectRevitAccess
    {
        /// <summary>The sub-name of the running CAD host product ("" without one).</summary>
        public static string GetRevitSubName(Application application) => application?.VersionName ?? "";
    }
}
