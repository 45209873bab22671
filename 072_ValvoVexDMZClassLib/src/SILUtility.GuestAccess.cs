using System;
using System.Globalization;
using System.Text.RegularExpressions;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Helpers of the guest access page: the upload/download wizard's availability, dates for scripts, paths, tags.</summary>
    public partial class SILUtility
    {
        /// <summary>The Java wizard is offered: registry WizardJava is 1 and the browser has not turned the wizard off.</summary>
        public bool WizardAvailableJava => WizardAllowed("WizardJava");

        /// <summary>The ActiveX wizard is offered: registry WizardActiveX is 1, the browser is Internet Explorer and has not turned the wizard off.</summary>
        public bool WizardAvailableActiveX => WizardAllowed("WizardActiveX") && string.Equals(m_globs?.AgentBrand, "MSIE", StringComparison.OrdinalIgnoreCase);

        /// <summary>The JavaScript wizard is offered: registry WizardJS is 1 and the browser has not turned the wizard off.</summary>
        public bool WizardAvailableJS => WizardAllowed("WizardJS");

        private bool WizardAllowed(string setting) =>
            (m_globs == null || m_globs.NoWiz == 0) && Core.RegUtility.GetSILRegValueDef(setting, "0") == "1";

        /// <summary>Whether the page first offers the wizard (one is available); the chosen form is then kept for after it.</summary>
        public bool ShouldSendToWizInitial(bool isGuest) => WizardAvailableActiveX || WizardAvailableJava;

        /// <summary>
        /// The numeric version (a.b.c.d) of the oldest wizard the server accepts, out of the list
        /// "version#classid#name|...": the first listed version not older than <paramref name="minVersion"/>;
        /// the first listed when no minimum is set.
        /// </summary>
        public string GetMinWizVersionNumeric(string minVersion, string versionList)
        {
            string[] entries = (versionList ?? string.Empty).Split(new[] { '|' }, StringSplitOptions.RemoveEmptyEntries);
            Version.TryParse(NormalVersion(minVersion), out Version min);
            foreach (string e in entries)
            {
                string v = e.Split('#')[0];
                if (min == null || (Version.TryParse(NormalVersion(v), out Version have) && have >= min))
                    return v;
            }
            return entries.Length > 0 ? entries[entries.Length - 1].Split('#')[0] : string.Empty;
        }

        private static string NormalVersion(string v)
        {
            string[] p = (v ?? string.Empty).Trim().Split(new[] { '.' }, StringSplitOptions.RemoveEmptyEntries);
            if (p.Length == 0)
                return string.Empty;
            Array.Resize(ref p, Math.Max(2, p.Length));
            for (int i = 0; i < p.Length; i++)
                p[i] = p[i] ?? "0";
            return string.Join(".", p);
        }

        /// <summary>The date as JavaScript's Date parses it (RFC 1123, GMT).</summary>
        public string FormatDateForJS(DateTime date) => date.ToUniversalTime().ToString("r", CultureInfo.InvariantCulture);

        /// <summary>The folder part of a request path, with its trailing slash ("/dir/page.aspx" gives "/dir/").</summary>
        public static string GetBasePathFromPathInfo(string pathInfo)
        {
            string p = pathInfo ?? string.Empty;
            int slash = p.LastIndexOf('/');
            return slash < 0 ? "/" : p.Substring(0, slash + 1);
        }

        /// <summary>Whether the ActiveX wizard's class ID is a GUID and its object name a plain identifier.</summary>
        public static bool IsValidActiveXWizardInfo(string classId, string objectName) =>
            Guid.TryParse(classId ?? string.Empty, out _) && Regex.IsMatch(objectName ?? string.Empty, "^[A-Za-z_][A-Za-z0-9_.]*$");

        /// <summary>The text with its HTML/XML tags replaced by <paramref name="replacement"/>.</summary>
        public static string StripTags(string text, string replacement) =>
            Regex.Replace(text ?? string.Empty, "<[^>]*>", replacement ?? string.Empty);
    }
}
