using System;
using System.Windows.Forms;

namespace CheckDatabase
{
	static class Program
	{
		/// <summary>
		/// Runs the wizard from the folder that holds DatabaseSchema.xml. The exit code is the
		/// wizard's ReturnCode: 1 when the check did not complete, otherwise the number of issues
		/// still listed.
		/// </summary>
		[STAThread]
		static int Main()
		{
			Application.EnableVisualStyles();
			Application.SetCompatibleTextRenderingDefault(false);
			var wizard = new CheckDatabaseWizard();
			Application.Run(wizard);
			return wizard.ReturnCode;
		}
	}
}
