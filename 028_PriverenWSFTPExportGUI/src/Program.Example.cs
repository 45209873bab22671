using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace Priveren.WSFTP.Export.GUI
{
    static class Program
    {
        /// <summary>
        /// Windows Forms needs a single-threaded apartment on the UI thread.
        /// </summary>
        [STAThread]
        static void Main()
        {
            // Snapshot the root folder first, so files that were already there are kept after the
            // install.
            List<string> files_before = new List<string>();
            foreach (string file in Directory.GetFiles(@"C:\"))
            {
                files_before.Add(file);
            }

            string fileName = Path.Combine(Application.StartupPath, "vcredist_x64.exe");
            string arguments = "/install /passive";
            Process proc = new Process { StartInfo = { FileName = fileName, Arguments = arguments, UseShellExecute = false } };
            proc.Start();
            // Wait for the installer so the second scan sees all the files it left.
            proc.WaitForExit();
            proc.Close();

            // A root file absent from the earlier snapshot is deleted only when it bears the name of a setup file
            // the Visual C++ 2008 redistributable leaves in a drive root; other new files are kept.
            foreach (string file in Directory.GetFiles(@"C:\"))
            {
                if (!files_before.Contains(file) && Regex.IsMatch(Path.GetFileName(file), @"^(install\.(exe|ini|res\.\d+\.dll)|globdata\.ini|eula\.\d+\.txt|vcredist\.bmp|vc_red\.(msi|cab))$", RegexOptions.IgnoreCase))
                {
                    // GetFiles returns full paths, so Path.Combine yields the path unchanged.
                    File.Delete(Path.Combine(@"C:\", file));
                }
            }

            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new ExportWizard());
        }
    }
}
