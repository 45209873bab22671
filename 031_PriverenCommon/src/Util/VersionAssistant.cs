/*
 * Compares System.Version values against either a single installed version or a list of them,
 * judging a list by its highest entry.
 */
using System;
using System.Collections.Generic;

namespace Priveren.Common.Util
{
    /// <summary>
    /// Version query tool for server deployments.
    /// </summary>
    public class VersionAssistant
    {
        public static Version QueryMaxVersion(List<Version> installed)
        {
            Version maxver = new Version("0.0.0.0");

            foreach (Version ver in installed)
                if (ver > maxver)
                    maxver = ver;

            return maxver;
        }

        public static bool IsVersionAtLeast(string desired, Version installed)
        {
            // The string forms are parsed by the Version constructor, which throws on a malformed
            // string.
            return IsVersionAtLeast(new Version(desired), installed);
        }

        public static bool IsVersionAtLeast(string desired, List<Version> installed)
        {
            return IsVersionAtLeast(new Version(desired), installed);
        }

        public static bool IsVersionAtLeast(Version desired, List<Version> installed)
        {
            // Null arguments give false rather than an exception.
            if (desired == null || installed == null)
                return false;
            return (desired <= QueryMaxVersion(installed));
        }

        public static bool IsVersionAtLeast(Version desired, Version installed)
        {
            return desired <= installed;
        }

        public static bool IsVersionBetween(string min, string max, Version installed)
        {
            return IsVersionBetween(new Version(min), new Version(max), installed);
        }

        public static bool IsVersionBetween(string min, string max, List<Version> installed)
        {
            return IsVersionBetween(new Version(min), new Version(max), installed);
        }

        public static bool IsVersionBetween(Version min, Version max, List<Version> installed)
        {
            if (min == null || max == null || installed == null)
                return false;
            Version currentmax = QueryMaxVersion(installed);
            // Both bounds are inclusive, and only the highest installed version is tested, so a
            // list holding 5.1 and 6.0 fails a 5.0 to 5.9 check.
            return currentmax >= min && currentmax <= max;
        }

        public static bool IsVersionBetween(Version min, Version max, Version installed)
        {
            if (min == null || max == null || installed == null)
                return false;
            return installed >= min && installed <= max;
        }
    }
}
