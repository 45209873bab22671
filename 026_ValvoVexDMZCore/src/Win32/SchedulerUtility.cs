using System;
using System.Diagnostics;

namespace ValvoVex.DMZ.Core.Win32
{
    /// <summary>
    /// The product's scheduled tasks, through the Windows schtasks tool. Where that tool is absent,
    /// no task is found.
    /// </summary>
    public static class SchedulerUtility
    {
        /// <summary>
        /// The scheduled tasks of the product.
        /// </summary>
        internal static readonly string[] ProductTasks = { "ValvoVexDayTimeTask", "ValvoVexNightlyTask" };

        /// <summary>
        /// True when every named task exists and is enabled.
        /// </summary>
        public static bool GetTasksEnabled(string[] taskNames)
        {
            foreach (string taskName in taskNames)
            {
                string output;
                if (RunSchtasks("/Query /TN \"" + taskName + "\" /FO LIST", out output) != 0)
                    return false;
                if (output.IndexOf("Disabled", StringComparison.OrdinalIgnoreCase) >= 0)
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Enables or disables the named tasks. Returns false when any could not be changed.
        /// </summary>
        public static bool SetTasksEnabled(string[] taskNames, bool enabled)
        {
            bool ok = true;
            foreach (string taskName in taskNames)
            {
                string output;
                ok &= RunSchtasks("/Change /TN \"" + taskName + "\" " + (enabled ? "/ENABLE" : "/DISABLE"), out output) == 0;
            }
            return ok;
        }

        private static int RunSchtasks(string arguments, out string output)
        {
            output = string.Empty;
            try
            {
                var startInfo = new ProcessStartInfo("schtasks.exe", arguments)
                {
                    UseShellExecute = false,
                    CreateNoWindow = true,
                    RedirectStandardOutput = true
                };
                using (Process process = Process.Start(startInfo))
                {
                    output = process.StandardOutput.ReadToEnd();
                    process.WaitForExit();
                    return process.ExitCode;
                }
            }
            catch (Exception ex)
            {
                output = ex.Message;
                return -1;
            }
        }
    }
}
