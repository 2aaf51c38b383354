// Replacement of the extension framework's CAD-side settings storage (REX.Common.Revit.Storage): the regional settings chosen for a host version.
using Autodesk.REX.Framework;

namespace REX.Common.Revit.Storage
{
    /// <summary>
    /// Settings kept for the CAD host's version: the region chosen is the "RegionalSettings" value
    /// (a region name) of the framework's registry data of that version.
    /// </summary>
    public class REXStorageGeneral
    {
        private Autodesk.Revit.ApplicationServices.Application _application;

        public void Setup(Autodesk.Revit.ApplicationServices.Application application) => _application = application;

        /// <summary>Selects the stored region; false when there is none stored (or it is not known, or Setup was not called).</summary>
        public bool LoadRegionalSettings(IREXPreferences2 preferences)
        {
            if (_application == null || preferences == null)
                return false;
            string region = new REXEnvironment(_application.VersionNumber).GetRegistryData("RegionalSettings") as string;
            return !string.IsNullOrEmpty(region) && preferences.RegionalSettings.Select(region);
        }
    }
}
