using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Xunit;

namespace Priveren.InstallUI.Tests
{
    /// <summary>
    /// The message dialog shown on the X display of setup.sh (Xvfb :41); a timer in the dialog's
    /// message loop clicks its button and closes any other window that opens.
    /// </summary>
    public class MessageDialogTests
    {
        public MessageDialogTests()
        {
            if (Environment.GetEnvironmentVariable("DISPLAY") == null)
                Environment.SetEnvironmentVariable("DISPLAY", ":41");
        }

        [Fact]
        public void ShowMessageDialog_ShowsOnlyTheMessageWindow()
        {
            List<string> otherWindows = new List<string>();
            Timer timer = new Timer { Interval = 300 };
            timer.Tick += delegate
            {
                foreach (Form form in Application.OpenForms.Cast<Form>().ToList())
                {
                    if (form.Text == "Setup")
                    {
                        ((Button)form.Controls.Find("button_1", true)[0]).PerformClick();
                    }
                    else
                    {
                        otherWindows.Add(form.GetType().Name);
                        form.Close();
                    }
                }
            };
            timer.Start();
            string clicked = "", err = "";
            int result = new DlgFunctions().IUCS_ShowMessageDialog(0, "Setup", "", "The files are installed.", "OK", ref clicked, ref err);
            timer.Stop();

            Assert.Equal(0, result);
            Assert.Equal("OK", clicked);
            Assert.Empty(otherWindows);
        }
    }
}
