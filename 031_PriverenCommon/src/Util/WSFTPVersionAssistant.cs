/*
 * Reads one installed product version from the "Version" value of a single registry key and caches
 * it in g_Current. QueryVersion returns the cache whenever it is set, so once a version has been
 * read, the IsAtLeastVerXX properties and the IsVersionAtLeast and IsVersionBetween overloads all
 * compare against that same value.
 */
using System;
using Microsoft.Win32;

namespace Priveren.Common.Util
{
    /// <summary>
    /// Summary description for WSFTPVersionAssistant.
    /// </summary>
    public class WSFTPVersionAssistant : VersionAssistant
    {
        private static Version g_Current;
        private static Version g_Ver50Min;
        private static Version g_Ver60Min;
        private static Version g_Ver61Min;
        private static Version g_Ver70Min;

        static WSFTPVersionAssistant()
        {
            g_Current = null;
            g_Ver50Min = new Version(5,0);
            g_Ver60Min = new Version(6,0);
            g_Ver61Min = new Version(6,1);
            g_Ver70Min = new Version(7,0);

            ResetVersionCache();
        }

        public static void ResetVersionCache()
        {
            // Because QueryVersion returns g_Current when it is non-null, this reads the registry
            // again only while no version has been found yet.
            g_Current = QueryVersion();
        }

        public static Version CurrentVersion
        {
            get { return g_Current; }
        }

        public static bool IsAtLeastVer50
        {
            get { return IsVersionAtLeast(g_Ver50Min, g_Current); }
        }

        public static bool IsAtLeastVer60
        {
            get { return IsVersionAtLeast(g_Ver60Min, g_Current); }
        }

        public static bool IsAtLeastVer61
        {
            get { return IsVersionAtLeast(g_Ver61Min, g_Current); }
        }

        public static bool IsAtLeastVer70
        {
            get { return IsVersionAtLeast(g_Ver70Min, g_Current); }
        }

        public static Version QueryVersion()
        {
            if (g_Current != null)
                return g_Current;

            using (RegistryKey rkFTP = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\WOW6432Node\Priveren\iFtpSvc"))
            {
                if (rkFTP != null)
                {
                    // GetValue yields null for a missing value, and a null or unparsable string
                    // makes the Version constructor throw. Nothing here catches it, so when
                    // reached from the static constructor it surfaces as a type initialization
                    // failure.
                    g_Current = new Version((string)rkFTP.GetValue("Version"));
                    return g_Current;
                }
            }
            // A missing key returns null and leaves the cache empty, so the next call tries the
            // registry again.
            return null;
        }

        public static bool IsVersionAtLeast(string ver)
        {
            return IsVersionAtLeast(ver, QueryVersion());
        }

        public static bool IsVersionAtLeast(Version ver)
        {
            return IsVersionAtLeast(ver, QueryVersion());
        }

        public static bool IsVersionBetween(string min, string max)
        {
            return IsVersionBetween(min, max, QueryVersion());
        }

        public static bool IsVersionBetween(Version min, Version max)
        {
            return IsVersionBetween(min, max, QueryVersion());
        }
    }
}
