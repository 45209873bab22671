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
        private static Version g_Ver50Max;
        private static Version g_Ver51Min;
        private static Version g_Ver51Max;
        private static Version g_Ver52Min;
        private static Version g_Ver52Max;
        private static Version g_Ver55Min;
        private static Version g_Ver55Max;
        private static Version g_Ver60Min;
        private static Version g_Ver60Max;
        private static bool g_IsVer50;
        private static bool g_IsVer51;
        private static bool g_IsVer52;
        private static bool g_IsVer55;
        private static bool g_IsVer60;

        static DMZVersionAssistant()
        {
            g_Current = null;
            g_Ver50Min = new Version(5,0);
            g_Ver50Max = new Version(5,0,999,999);
            g_Ver51Min = new Version(5,1);
            g_Ver51Max = new Version(5,1,999,999);
            g_Ver52Min = new Version(5,2);
            g_Ver52Max = new Version(5,2,999,999);
            g_Ver55Min = new Version(5,5);
            g_Ver55Max = new Version(5,5,999,999);
            g_Ver60Min = new Version(6,0);
            g_Ver60Max = new Version(6,999,999,999);
            g_IsVer50 = false;
            g_IsVer51 = false;
            g_IsVer52 = false;
            g_IsVer55 = false;
            g_IsVer60 = false;

            ResetVersionCache();
        }

        public static void ResetVersionCache()
        {
            g_Current = QueryMaxVersion();
            g_IsVer50 = IsVersionBetween(g_Ver50Min,g_Ver50Max,g_Current);
            g_IsVer51 = IsVersionBetween(g_Ver51Min,g_Ver51Max,g_Current);
            g_IsVer52 = IsVersionBetween(g_Ver52Min,g_Ver52Max,g_Current);
            g_IsVer55 = IsVersionBetween(g_Ver55Min,g_Ver55Max,g_Current);
            g_IsVer60 = IsVersionBetween(g_Ver60Min,g_Ver60Max,g_Current);
        }

        public static Version CurrentVersion
        {
            get { return g_Current; }
        }

        public static bool IsAtLeastVer50
        {
            get { return g_Current != null && g_Current.CompareTo(g_Ver50Min) >= 0; }
        }

        public static bool IsAtLeastVer51
        {
            get { return g_Current != null && g_Current.CompareTo(g_Ver51Min) >= 0; }
        }

        public static bool IsAtLeastVer52
        {
            get { return g_Current != null && g_Current.CompareTo(g_Ver52Min) >= 0; }
        }

        public static bool IsAtLeastVer55
        {
            get { return g_Current != null && g_Current.CompareTo(g_Ver55Min) >= 0; }
        }

        public static bool IsAtLeastVer60
        {
            get { return g_Current != null && g_Current.CompareTo(g_Ver60Min) >= 0; }
        }

        public static List<Version> QueryVersions()
        {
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
