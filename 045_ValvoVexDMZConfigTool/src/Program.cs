using System;
using System.Windows.Forms;

namespace ValvoVex.DMZ.ConfigTool
{
    /// <summary>
    /// Starts the configuration tool: ValvoVex.DMZ.ConfigTool.exe (no arguments). It reads and
    /// writes this server's registry settings, so it runs as an administrator (root under Mono).
    /// </summary>
    static class Program
    {
        [STAThread]
        static void Main()
        {
            System.Windows.Forms.Application.EnableVisualStyles();
            System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(false);
            System.Windows.Forms.Application.Run(new MainWindow());
        }
    }
}
