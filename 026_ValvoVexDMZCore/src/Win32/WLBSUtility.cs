using System;
using System.Diagnostics;

namespace ValvoVex.DMZ.Core.Win32
{
    /// <summary>
    /// Windows Network Load Balancing (WLBS) on this host, through the wlbs tool.
    /// </summary>
    public static class WLBSUtility
    {
        public enum WLBSStatus
        {
            /// <summary>
            /// WLBS is not installed here or does not answer.
            /// </summary>
            WLBS_ICFGONFLICT,
            Stopped,
            Running,
            Converged
        }

        // Exit codes of "wlbs query".
        private const int WLBS_STOPPED = 1005;
        private const int WLBS_CONVERGING = 1006;
        private const int WLBS_CONVERGED = 1007;
        private const int WLBS_DEFAULT = 1008;

        public static WLBSStatus GetWLBSStatus()
        {
            int exitCode = RunWlbs("query");
            switch (exitCode)
            {
                case WLBS_STOPPED: return WLBSStatus.Stopped;
                case WLBS_CONVERGED:
                case WLBS_DEFAULT: return WLBSStatus.Converged;
                case WLBS_CONVERGING: return WLBSStatus.Running;
                default: return exitCode >= 1000 ? WLBSStatus.Running : WLBSStatus.WLBS_ICFGONFLICT;
            }
        }

        public static bool StartWLBS()
        {
            RunWlbs("start");
            return GetWLBSStatus() != WLBSStatus.Stopped && GetWLBSStatus() != WLBSStatus.WLBS_ICFGONFLICT;
        }

        public static bool StopWLBS()
        {
            RunWlbs("stop");
            return GetWLBSStatus() == WLBSStatus.Stopped;
        }

        private static int RunWlbs(string command)
        {
            try
            {
                var startInfo = new ProcessStartInfo("wlbs.exe", command)
                {
                    UseShellExecute = false,
                    CreateNoWindow = true,
                    RedirectStandardOutput = true
                };
                using (Process process = Process.Start(startInfo))
                {
                    process.StandardOutput.ReadToEnd();
                    process.WaitForExit();
                    return process.ExitCode;
                }
            }
            catch (Exception)
            {
                return -1;
            }
        }
    }
}
