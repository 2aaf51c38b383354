// Replacement of the extension framework's preferences (Autodesk.REX.Framework): regional settings and the catalogues of databases per region.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace Autodesk.REX.Framework
{
    public interface IREXPreferences2
    {
        REXRegionalSettings RegionalSettings { get; }
    }

    public class REXPreferences : IREXPreferences2
    {
        public REXRegionalSettings RegionalSettings { get; } = new REXRegionalSettings();
    }

    /// <summary>A region: its name, its country and the country's telephone code.</summary>
    public class REXRegional
    {
        public REXRegional(string name, string country, int countryCode, string isoRegion)
        {
            Name = name;
            Country = country;
            CountryCode = countryCode;
            IsoRegion = isoRegion;
        }

        public string Name { get; }
        public string Country { get; }
        public int CountryCode { get; }

        /// <summary>Two-letter region code of the culture the region goes with.</summary>
        public string IsoRegion { get; }
    }

    /// <summary>The regions known, the one selected and the catalogues of databases per region.</summary>
    public class REXRegionalSettings
    {
        private static readonly IReadOnlyList<REXRegional> Regions = new List<REXRegional>
        {
            new REXRegional("United States", "United States", 1, "US"),
            new REXRegional("United Kingdom", "United Kingdom", 44, "GB"),
            new REXRegional("France", "France", 33, "FR"),
            new REXRegional("Germany", "Germany", 49, "DE"),
            new REXRegional("Poland", "Poland", 48, "PL"),
        };

        /// <summary>Null until settings are loaded.</summary>
        public REXRegional Selected { get; private set; }

        public REXCatalogues Catalogues { get; } = new REXCatalogues();

        /// <summary>Selects the region of the user's culture, the first region when none goes with it.</summary>
        public void LoadDefaults()
        {
            string iso = "";
            try
            {
                iso = new RegionInfo(CultureInfo.CurrentCulture.Name).TwoLetterISORegionName;
            }
            catch (ArgumentException)
            {
            }
            Selected = Regions.FirstOrDefault(r => string.Equals(r.IsoRegion, iso, StringComparison.OrdinalIgnoreCase)) ?? Regions[0];
        }

        /// <summary>Selects the region of that name; false (nothing changes) when there is none.</summary>
        public bool Select(string regionName)
        {
            REXRegional region = Regions.FirstOrDefault(r => string.Equals(r.Name, regionName, StringComparison.OrdinalIgnoreCase));
            if (region == null)
                return false;
            Selected = region;
            return true;
        }
    }

    public class REXCatalogues
    {
        public enum KnownNames
        {
            Robot,
        }

        private readonly Dictionary<KnownNames, REXCatalogue> _catalogues = new Dictionary<KnownNames, REXCatalogue>
        {
            [KnownNames.Robot] = new REXCatalogue(new[]
            {
                new REXDatabase("AISCPro", "United States"),
                new REXDatabase("BSPro", "United Kingdom"),
                new REXDatabase("EUROPro", "United Kingdom"),
                new REXDatabase("EUROPro", "France"),
                new REXDatabase("EUROPro", "Germany"),
                new REXDatabase("DINPro", "Germany"),
                new REXDatabase("EUROPro", "Poland"),
            }),
        };

        public REXCatalogue GetOne(KnownNames name) => _catalogues[name];
    }

    /// <summary>The databases of one program, each for a region.</summary>
    public class REXCatalogue
    {
        internal REXCatalogue(IEnumerable<REXDatabase> databases)
        {
            Databases = new REXDatabases(databases);
        }

        public REXDatabases Databases { get; }
    }

    public class REXDatabases
    {
        private readonly List<REXDatabase> _databases;

        internal REXDatabases(IEnumerable<REXDatabase> databases)
        {
            _databases = databases.ToList();
        }

        public List<REXDatabase> GetByRegion(string regionName) =>
            _databases.Where(d => string.Equals(d.Region, regionName, StringComparison.OrdinalIgnoreCase)).ToList();
    }

    public class REXDatabase
    {
        public REXDatabase(string name, string region)
        {
            Name = name;
            Region = region;
        }

        public string Name { get; }
        public string Region { get; }
    }
}
