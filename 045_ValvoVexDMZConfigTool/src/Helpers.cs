using System;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace ValvoVex.DMZ.ConfigTool
{
    public delegate void GenericDelegate();

    /// <summary>
    /// Reports whether a service runs, with an optional status text replacing "Running"/"Stopped",
    /// and whether its start/stop button may be used.
    /// </summary>
    public delegate bool ServiceStatusQuery(out string statusMessage, out bool enableButton);

    /// <summary>
    /// A settings test the testing window runs: its messages before and after, and its result.
    /// </summary>
    public interface IConfigTest
    {
        string BeginMessage { get; }
        string EndMessage { get; }
        bool RunTest();
    }

    internal static class Utilities
    {
        /// <summary>
        /// TLS 1.1 and 1.2 are there from Windows 7 / Server 2008 R2 (6.1) on, and on other
        /// platforms.
        /// </summary>
        public static bool OSSupportsTLS11And12()
        {
            OperatingSystem os = Environment.OSVersion;
            return os.Platform != PlatformID.Win32NT || os.Version >= new Version(6, 1);
        }

        public static void LaunchHelpURL(string url)
        {
            try
            {
                Process.Start(url);
            }
            catch (Exception ex)
            {
                MessageBox.Show("Unable to open the help page " + url + ": " + ex.Message, "Help", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }
    }

    internal static class MIDMZUtility
    {
        /// <summary>
        /// The version of the installed class library at that path, or "(not installed)".
        /// </summary>
        public static string GetDMZVersion(string path)
        {
            try
            {
                return FileVersionInfo.GetVersionInfo(path).FileVersion ?? AssemblyName.GetAssemblyName(path).Version.ToString();
            }
            catch (Exception)
            {
                return "(not installed)";
            }
        }
    }

    internal static class StringExtensions
    {
        /// <summary>
        /// True when the text holds any of the values, ignoring case.
        /// </summary>
        public static bool CaseInsensitiveContains(this string text, params string[] values)
        {
            return text != null && values.Any(v => text.IndexOf(v, StringComparison.OrdinalIgnoreCase) >= 0);
        }
    }

    /// <summary>
    /// A text box that takes digits only.
    /// </summary>
    public class NumericTextBox : TextBox
    {
        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            if (!char.IsDigit(e.KeyChar) && !char.IsControl(e.KeyChar))
                e.Handled = true;
            base.OnKeyPress(e);
        }
    }
}

namespace ValvoVex.DMZ.Core.Licensing
{
    /// <summary>
    /// Licence feature numbers the tool looks for: the base licence carries the licence serial.
    /// </summary>
    internal static class LicenseFeatures
    {
        public const int LicenseSerial = 1;
    }
}
