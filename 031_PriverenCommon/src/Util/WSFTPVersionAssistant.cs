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
        private static Version g_Ver50Max;
        private static Version g_Ver60Min;
        private static Version g_Ver60Max;
        private static Version g_Ver61Min;
        private static Version g_Ver61Max;
        private static Version g_Ver70Min;
        private static Version g_Ver70Max;
        private static Version g_Ver80Min;
        private static Version g_Ver80Max;
        private static bool g_IsVer50;
        private static bool g_IsVer60;
        private static bool g_IsVer61;
        private static bool g_IsVer70;
        private static bool g_IsVer80;

        static WSFTPVersionAssistant()
        {
            g_Current = null;
            g_Ver50Min = new Version(5,0);
            g_Ver50Max = new Version(5,999,999,999);
            g_Ver60Min = new Version(6,0);
            g_Ver60Max = new Version(6,0,999,999);
            g_Ver61Min = new Version(6,1);
            g_Ver61Max = new Version(6,1,999,999);
            g_Ver70Min = new Version(7,0);
            g_Ver70Max = new Version(7,999,999,999);
            g_Ver80Min = new Version(8,0);
            g_Ver80Max = new Version(8,999,999,999);
            g_IsVer50 = false;
            g_IsVer60 = false;
            g_IsVer61 = false;
            g_IsVer70 = false;
            g_IsVer80 = false;

            ResetVersionCache();
        }

        public static void ResetVersionCache()
        {
            g_Current = QueryVersion();
            g_IsVer50 = VersionAssistant.IsVersionBetween(g_Ver50Min,g_Ver50Max,g_Current);
            g_IsVer60 = VersionAssistant.IsVersionBetween(g_Ver60Min,g_Ver60Max,g_Current);
            g_IsVer61 = VersionAssistant.IsVersionBetween(g_Ver61Min,g_Ver61Max,g_Current);
            g_IsVer70 = VersionAssistant.IsVersionBetween(g_Ver70Min,g_Ver70Max,g_Current);
            g_IsVer80 = VersionAssistant.IsVersionBetween(g_Ver80Min,g_Ver80Max,g_Current);
        }

        public static Version CurrentVersion
        {
            get { return g_Current; }
        }

        public static bool IsAtLeastVer50
        {
            get { return g_Current != null && g_Current >= g_Ver50Min; }
        }

        public static bool IsAtLeastVer60
        {
            get { return g_Current != null && g_Current >= g_Ver60Min; }
        }

        public static bool IsAtLeastVer61
        {
            get { return g_Current != null && g_Current >= g_Ver61Min; }
        }

        public static bool IsAtLeastVer70
        {
            get { return g_Current != null && g_Current >= g_Ver70Min; }
        }

        public static Version QueryVersion()
        {
            if (g_Current != null)
                return g_Current;

            using (RegistryKey rkFTP = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\WOW6432Node\Priveren\iFtpSvc"))
            {
                if (rkFTP != null)
                {
                    g_Current = new Version((string)rkFTP.GetValue("Version"));
                    return g_Current;
                }
            }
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
