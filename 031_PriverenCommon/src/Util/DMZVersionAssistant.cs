/*
 * Finds which versions of a product are installed by reading subkey names under four keys in the
 * 32-bit registry view of HKEY_LOCAL_MACHINE. The highest version found is cached in g_Current
 * when the type is first used and again on ResetVersionCache. The IsAtLeastVerXX properties
 * compare fixed minimums against that cache. The IsVersionAtLeast, IsVersionBetween and
 * QueryMaxVersion overloads instead read the registry afresh on every call and hand the list to
 * the VersionAssistant base.
 */
using System;
using System.Collections.Generic;
using Microsoft.Win32;

namespace Priveren.Common.Util
{
    /// <summary>
    /// Summary description for DMZVersionAssistant.
    /// </summary>
    public class DMZVersionAssistant : VersionAssistant
    {
        private static Version g_Current;
        private static Version g_Ver50Min;
        private static Version g_Ver51Min;
        private static Version g_Ver52Min;
        private static Version g_Ver55Min;
        private static Version g_Ver60Min;

        static DMZVersionAssistant()
        {
            g_Current = null;
            g_Ver50Min = new Version(5,0);
            g_Ver51Min = new Version(5,1);
            g_Ver52Min = new Version(5,2);
            g_Ver55Min = new Version(5,5);
            g_Ver60Min = new Version(6,0);

            ResetVersionCache();
        }

        public static void ResetVersionCache()
        {
            // Registry changes made after type initialization are seen by the IsAtLeast properties
            // only after this runs.
            g_Current = QueryMaxVersion();
        }

        public static Version CurrentVersion
        {
            get { return g_Current; }
        }

        public static bool IsAtLeastVer50
        {
            get { return IsVersionAtLeast(g_Ver50Min, g_Current); }
        }

        public static bool IsAtLeastVer51
        {
            get { return IsVersionAtLeast(g_Ver51Min, g_Current); }
        }

        public static bool IsAtLeastVer52
        {
            get { return IsVersionAtLeast(g_Ver52Min, g_Current); }
        }

        public static bool IsAtLeastVer55
        {
            get { return IsVersionAtLeast(g_Ver55Min, g_Current); }
        }

        public static bool IsAtLeastVer60
        {
            get { return IsVersionAtLeast(g_Ver60Min, g_Current); }
        }

        public static List<Version> QueryVersions()
        {
            // Lists from all four keys are concatenated without removing duplicates, so a version
            // present under two keys appears twice.
            List<Version> versions = QueryVersionKey(@"SOFTWARE\WOW6432Node\Priveren, Inc.\ValvoVex DMZ");
            versions.AddRange(QueryVersionKey(@"SOFTWARE\WOW6432Node\Standard Networks, Inc.\ValvoVex DMZ"));

            versions.AddRange(QueryVersionKey(@"SOFTWARE\WOW6432Node\Priveren, Inc.\ValvoVex Transfer"));
            versions.AddRange(QueryVersionKey(@"SOFTWARE\WOW6432Node\Progress Software Corporation\ValvoVex Transfer"));

            return versions;
        }

        public static bool IsVersionAtLeast(string ver)
        {
            return IsVersionAtLeast(ver, QueryVersions());
        }

        public static bool IsVersionAtLeast(Version ver)
        {
            return IsVersionAtLeast(ver, QueryVersions());
        }

        public static bool IsVersionBetween(string min, string max)
        {
            return IsVersionBetween(min, max, QueryVersions());
        }

        public static bool IsVersionBetween(Version min, Version max)
        {
            return IsVersionBetween(min, max, QueryVersions());
        }

        public static Version QueryMaxVersion()
        {
            return QueryMaxVersion(QueryVersions());
        }

        public static List<Version> QueryVersionKey(string key)
        {
            List<Version> vers = new List<Version>();
            try {
                // A missing key makes rkDMZ null, so GetSubKeyNames throws. The empty catch below
                // turns that into an empty list.
                using (RegistryKey rkDMZ = Registry.LocalMachine.OpenSubKey(key))
                {
                    string[] subvers = rkDMZ.GetSubKeyNames();
                    foreach (string subver in subvers)
                        vers.Add(new Version(subver));
                }
            } catch {}
            return vers;
        }
    }
}
