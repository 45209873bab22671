using System;
using System.Reflection;
using System.Windows.Forms;
using Xunit;

namespace Priveren.InstallUI.Tests
{
    /// <summary>
    /// Dialogs on the X display of setup.sh (Xvfb :41), initialised as the install script does,
    /// not shown.
    /// </summary>
    public class DialogInitTests
    {
        public DialogInitTests()
        {
            if (Environment.GetEnvironmentVariable("DISPLAY") == null)
                Environment.SetEnvironmentVariable("DISPLAY", ":41");
        }

        private static T Field<T>(object dlg, string name)
        {
            for (Type t = dlg.GetType(); t != null; t = t.BaseType)
            {
                FieldInfo f = t.GetField(name, BindingFlags.NonPublic | BindingFlags.Instance);
                if (f != null)
                    return (T)f.GetValue(dlg);
            }
            throw new MissingFieldException(name);
        }

        [Fact]
        public void Finish3_TaggedExplanation_KeepsWindowsPath()
        {
            using (var dlg = new DlgFinish3())
            {
                dlg.m_strExplanation = "Installed to <b>C:\\Program Files\\Priveren</b>.";
                Assert.Equal(0, dlg.InitDialogInstance());
                Assert.Contains("Installed to C:\\Program Files\\Priveren", Field<RichTextBox>(dlg, "richTextBox_Explanation").Text);
            }
        }

        [Fact]
        public void FailoverScenario_ExplanationOnly_KeepsDesignerCaptions()
        {
            using (var dlg = new DlgFailoverScenario())
            {
                dlg.m_strExplanation = "Choose the failover scenario.";
                Assert.Equal(0, dlg.InitDialogInstance());
                Assert.Equal("Failover Scenario 1", Field<RadioButton>(dlg, "radioButton_Option1").Text);
            }
        }
    }
}
