using System;
using System.Windows.Forms;

namespace ConsistencyRepair
{
    static class Program
    {
        /// <summary>
        /// Shows the repair form; it loads the fix files that ConsistencyCheck left in the
        /// Scheduler folder when it is first shown.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new Form1());
        }
    }
}
