using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using Xunit;

namespace ValvoVex.DMZ.ConfigTool.Tests
{
    /// <summary>
    /// Opens the tool's window on the server of setup.sh (display :45), edits settings in it as a user
    /// would, and reads the message boxes it shows. The run works on its own copy of the machine
    /// registry (MONO_REGISTRY_PATH, set before this process first reads the registry), so the
    /// server's settings that other tests read stay as they are.
    /// </summary>
    public class MainWindowTests
    {
        static readonly string Work = Path.Combine(Path.GetTempPath(), "configtool-test-" + Process.GetCurrentProcess().Id);

        static MainWindowTests()
        {
            string machineStore = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH") ?? "/etc/mono/registry";
            Directory.CreateDirectory(Work);
            using (Process p = Process.Start(new ProcessStartInfo("cp", "-r \"" + Path.Combine(machineStore, "LocalMachine") + "\" \"" + Work + "\"") { UseShellExecute = false }))
                p.WaitForExit();
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Work);
            Environment.SetEnvironmentVariable("DISPLAY", ":45");
        }

        private MainWindow m_Window;
        private readonly List<string> m_Messages = new List<string>();
        private Action<Form> m_DialogHandler;

        private T Field<T>(string name)
        {
            return (T)typeof(MainWindow).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(m_Window);
        }

        private void OnUI(Action action)
        {
            m_Window.Invoke(action);
        }

        /// <summary>
        /// Answers every dialog the window opens: message boxes are read and closed with OK, other
        /// dialogs go to the current handler.
        /// </summary>
        private void AnswerDialogs(object state)
        {
            if (m_Window == null || !m_Window.IsHandleCreated)
                return;
            m_Window.BeginInvoke(new MethodInvoker(() =>
            {
                foreach (Form form in System.Windows.Forms.Application.OpenForms.Cast<Form>().ToList())
                {
                    if (form == m_Window || !form.Visible)
                        continue;
                    FieldInfo text = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
                    if (text != null)
                    {
                        lock (m_Messages) m_Messages.Add((string)text.GetValue(form));
                        form.DialogResult = DialogResult.OK;
                    }
                    else if (m_DialogHandler != null)
                    {
                        m_DialogHandler(form);
                    }
                }
            }));
        }

        private string WaitForMessage()
        {
            for (int i = 0; i < 200; i++)
            {
                lock (m_Messages)
                {
                    if (m_Messages.Count > 0)
                    {
                        string message = m_Messages[0];
                        m_Messages.RemoveAt(0);
                        return message;
                    }
                }
                Thread.Sleep(100);
            }
            throw new TimeoutException("No message box was shown");
        }

        [Fact]
        public void SavesTheEmailAndDatabaseSettingsAndTestsTheDatabaseConnection()
        {
            // What the installer of a set-up server writes beyond 072's setup.
            using (RegistryKey sil = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Standard Networks\siLock", true))
            {
                sil.SetValue("ISAPIDir", Path.Combine(Work, "isapi"));
                sil.SetValue("URLMachine", "https://localhost/machine.aspx");
                sil.SetValue("URLHuman", "https://localhost/");
                sil.SetValue("EmailAddrForErrors", "errors@localhost");
            }
            using (RegistryKey tls = Registry.LocalMachine.CreateSubKey(@"SYSTEM\CurrentControlSet\Control\SecurityProviders\SCHANNEL\Protocols\TLS 1.2\Server"))
                tls.SetValue("Enabled", 1, RegistryValueKind.DWord);

            var ui = new Thread(() =>
            {
                m_Window = new MainWindow();
                System.Windows.Forms.Application.Run(m_Window);
            });
            ui.SetApartmentState(ApartmentState.STA);
            ui.Start();
            using (new System.Threading.Timer(AnswerDialogs, null, 500, 200))
            {
                try
                {
                    // Without a licence the licence tab reports it, and the window finishes loading.
                    Assert.Equal("Error reading license key: The licence could not be verified", WaitForMessage());
                    for (int i = 0; i < 100 && Field<bool>("m_DuringLoad"); i++)
                        Thread.Sleep(100);
                    Assert.False(Field<bool>("m_DuringLoad"));

                    OnUI(() =>
                    {
                        Field<TextBox>("txtEmailServer").Text = "smtp.cfgtool.test";
                        Field<TextBox>("txtEmailPort").Text = "2525";
                        Field<TextBox>("txtDBMyDBName").Text = "vvdmz_cfgtool";
                        Field<TextBox>("txtDBMyServer").Text = "127.0.0.1";
                        Field<Button>("btnApply").PerformClick();
                    });
                    using (RegistryKey sil = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Standard Networks\siLock"))
                    using (RegistryKey mysql = sil.OpenSubKey("MySQL"))
                    {
                        Assert.Equal("smtp.cfgtool.test", sil.GetValue("EmailServer"));
                        Assert.Equal("2525", sil.GetValue("EmailServerPort").ToString());
                        Assert.Equal("vvdmz_cfgtool", mysql.GetValue("Database"));
                        Assert.Equal("127.0.0.1", mysql.GetValue("Server"));
                    }

                    OnUI(() =>
                    {
                        Field<TabControl>("tabControl1").SelectedTab = Field<TabPage>("tabDatabase");
                        Field<TextBox>("rootPwdTxt").Text = "cfgtool-root";
                        Field<TextBox>("rootPwdConfirmTxt").Text = "cfgtool-root";
                        Field<Button>("btnDBMyTest").PerformClick();
                    });
                    Assert.Equal("All database connection tests succeeded.", WaitForMessage());

                    // The advanced dialog points the connection strings at a port nothing listens on.
                    m_DialogHandler = form =>
                    {
                        foreach (TextBox box in AllControls(form).OfType<TextBox>())
                            box.Text = box.Text.Replace("Server={0};", "Server={0};Port=3399;");
                        form.AcceptButton.PerformClick();
                    };
                    OnUI(() => Field<Button>("btnDBMyAdvanced").PerformClick());
                    m_DialogHandler = null;
                    OnUI(() => Field<Button>("btnDBMyTest").PerformClick());
                    Assert.Equal("All database connection tests failed.", WaitForMessage());

                    // Changing only the share's user name keeps a local files path.
                    string filesPath = null, filesPathAfter = null;
                    OnUI(() => filesPath = Field<TextBox>("txtPathFiles").Text);
                    m_DialogHandler = form =>
                    {
                        AllControls(form).OfType<TextBox>().ElementAt(1).Text = "cfgtool-share";
                        form.AcceptButton.PerformClick();
                    };
                    OnUI(() =>
                    {
                        Field<TabControl>("tabControl1").SelectedTab = Field<TabPage>("tabPaths");
                        Field<Button>("btnPathsFilesAdvanced").PerformClick();
                    });
                    m_DialogHandler = null;
                    OnUI(() => filesPathAfter = Field<TextBox>("txtPathFiles").Text);
                    Assert.False(string.IsNullOrEmpty(filesPath));
                    Assert.Equal(filesPath, filesPathAfter);
                    Assert.Equal("cfgtool-share", Field<ValvoVex.DMZ.Core.ConfigEditor>("m_Config").PathFilesUsername);
                }
                finally
                {
                    if (m_Window != null)
                        m_Window.BeginInvoke(new MethodInvoker(() => System.Windows.Forms.Application.ExitThread()));
                    ui.Join(10000);
                    Directory.Delete(Work, true);
                }
            }
        }

        private static IEnumerable<Control> AllControls(Control parent)
        {
            foreach (Control child in parent.Controls)
            {
                yield return child;
                foreach (Control grandChild in AllControls(child))
                    yield return grandChild;
            }
        }
    }
}
