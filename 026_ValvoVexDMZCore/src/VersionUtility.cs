using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Win32;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// The installed product versions, as the installer records them in the registry (the
    /// "Version" value of the SIL root key), and the platform's word size.
    /// </summary>
    public static class VersionUtility
    {
        public static bool Is64BitWindows()
        {
            return Environment.Is64BitOperatingSystem;
        }

        /// <summary>
        /// The product versions installed on this host (none when nothing is recorded).
        /// </summary>
        public static List<string> QueryDMZVersions()
        {
            var versions = new List<string>();
            string recorded = RegUtility.GetSILRegValueDef("Version", string.Empty);
            if (!string.IsNullOrEmpty(recorded) && TryParse(recorded, out _))
                versions.Add(recorded);
            return versions;
        }

        /// <summary>
        /// The highest installed version, or an empty string when none is recorded.
        /// </summary>
        public static string QueryMaxDMZVersion()
        {
            return QueryDMZVersions().OrderByDescending(v => Parse(v)).FirstOrDefault() ?? string.Empty;
        }

        public static bool IsDMZVersionAtLeast(string minimum)
        {
            string max = QueryMaxDMZVersion();
            return max.Length > 0 && Parse(max) >= Parse(minimum);
        }

        public static bool IsDMZVersionBetween(string minimum, string maximum)
        {
            string max = QueryMaxDMZVersion();
            return max.Length > 0 && Parse(max) >= Parse(minimum) && Parse(max) <= Parse(maximum);
        }

        private static bool TryParse(string text, out Version version)
        {
            return Version.TryParse(text.Trim(), out version)
                || (int.TryParse(text.Trim(), out int major) && (version = new Version(major, 0)) != null);
        }

        private static Version Parse(string text)
        {
            return TryParse(text, out Version version) ? version : new Version(0, 0);
        }
    }
}
