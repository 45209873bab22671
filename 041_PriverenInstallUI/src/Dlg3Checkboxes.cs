/*
 * Shows a template page that adds only an explanation label.
 */
using System.Windows.Forms;
using Priveren.InstallUI.Properties;

namespace Priveren.InstallUI {
	public partial class Dlg3Checkboxes : Dlg_Template {
		public Dlg3Checkboxes() {
			InitializeComponent();
		}
	}
}
