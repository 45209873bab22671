using System;
using System.Windows.Forms;

namespace LocalFsToAzureBlobs
{
    static class Program
    {
        /// <summary>
        /// Shows the conversion wizard; it reads the server's file store settings and checks the
        /// installed version when it is created.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new ConvertWizard());
        }
    }
}
