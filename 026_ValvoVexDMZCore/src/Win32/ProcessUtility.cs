using System.Diagnostics;

namespace ValvoVex.DMZ.Core.Win32
{
    public static class ProcessUtility
    {
        /// <summary>
        /// Runs the program with the arguments, without a window, and waits for it to end.
        /// Returns its exit code.
        /// </summary>
        public static int Run(string fileName, string arguments)
        {
            var startInfo = new ProcessStartInfo(fileName, arguments)
            {
                UseShellExecute = false,
                CreateNoWindow = true
            };
            using (Process process = Process.Start(startInfo))
            {
                process.WaitForExit();
                return process.ExitCode;
            }
        }
    }
}
