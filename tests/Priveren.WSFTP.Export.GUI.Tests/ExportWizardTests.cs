using System;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using Xunit;

namespace Priveren.WSFTP.Export.GUI.Tests
{
    /// <summary>
    /// The wizard on the X display of setup.sh (Xvfb :13): the settings page goes into the runner's
    /// config and the export runs; here it ends at the source server's encrypted connection string,
    /// and the finish page says so with the log file.
    /// </summary>
    public class ExportWizardTests
    {
        [Fact]
        public void WizardRunsTheExportAndShowsItsResult()
        {
            if (Environment.GetEnvironmentVariable("DISPLAY") == null)
                Environment.SetEnvironmentVariable("DISPLAY", ":13");
            using (RegistryKey k = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\WOW6432Node\Priveren\Common\iFtpSvc\Server Access Method"))
                k.SetValue("ParamValue_1", "stored-by-the-source-server");
            string result = null;
            Exception error = null;
            var ui = new Thread(() =>
            {
                try
                {
                    using (var wizard = new ExportWizard())
                    {
                        wizard.Shown += (s, e) =>
                        {
                            wizard.Next();
                            Assert.Equal(1, wizard.Page);
                            Find<CheckBox>(wizard, "Review only").Checked = false;
                            Find<TextBox>(wizard, null).Text = Path.Combine(Path.GetTempPath(), "export-wizard-" + Guid.NewGuid().ToString("N"));
                            wizard.Next();
                            Assert.Equal(2, wizard.Page);
                        };
                        var timer = new System.Windows.Forms.Timer { Interval = 100 };
                        timer.Tick += (s, e) => { if (wizard.Page == 3) { result = wizard.Result; timer.Stop(); wizard.Next(); } };
                        timer.Start();
                        Application.Run(wizard);
                    }
                }
                catch (Exception ex) { error = ex; }
            });
            ui.SetApartmentState(ApartmentState.STA);
            ui.Start();
            Assert.True(ui.Join(TimeSpan.FromSeconds(60)), "wizard did not finish");
            Assert.Null(error);
            Assert.StartsWith("The export did not complete: Failed to connect", result);
            Assert.Contains("WS_FTP_Export.log", result);
        }

        private static T Find<T>(Control parent, string text) where T : Control
        {
            foreach (Control c in parent.Controls)
            {
                if (c is T && (text == null || c.Text == text) && c.Visible)
                    return (T)c;
                T inner = Find<T>(c, text);
                if (inner != null)
                    return inner;
            }
            return null;
        }
    }
}
