using System;
using System.Collections;
using System.Text.RegularExpressions;
using System.Web;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Helpers of the site's pages: path-info redirects, request cleaning, browser detection, the session's CSRF token.</summary>
    public partial class SILUtility
    {
        /// <summary>
        /// A page asked for with extra path after its name (page.aspx/more) is sent to the page
        /// itself; true when the request was redirected and the page must stop.
        /// </summary>
        public static bool RedirectIfPathInfo(HttpRequest request, HttpResponse response, HttpApplication application)
        {
            if (string.IsNullOrEmpty(request.PathInfo))
                return false;
            string target = request.FilePath + (request.QueryString.Count > 0 ? "?" + request.QueryString : string.Empty);
            response.Redirect(target, false);
            application?.CompleteRequest();
            return true;
        }

        /// <summary>The text without the characters that open markup, script or attribute values.</summary>
        public static string RemoveHarmfulXSSChars(string text)
        {
            return string.IsNullOrEmpty(text) ? string.Empty : Regex.Replace(text, "[<>\"'%;()&+\\\\]", string.Empty);
        }

        /// <summary>The text without single and double quotes.</summary>
        public string RemoveQuotes(string text)
        {
            return (text ?? string.Empty).Replace("\"", string.Empty).Replace("'", string.Empty);
        }

        /// <summary>
        /// The browser of a User-Agent header: its brand (MSIE, Edge, Chrome, Firefox, Safari,
        /// Opera, else Other), its version, the client's system (Windows, Mac, Linux, Other) and its
        /// language tag when the header names one.
        /// </summary>
        public void DetectBrowser(string userAgent, ref string brand, ref string version, ref string clientOS, ref string language, bool log)
        {
            string ua = userAgent ?? string.Empty;
            string[,] brands = { { "Edg/", "Edge" }, { "Edge/", "Edge" }, { "OPR/", "Opera" }, { "Opera/", "Opera" }, { "Chrome/", "Chrome" },
                { "Firefox/", "Firefox" }, { "MSIE ", "MSIE" }, { "Trident/", "MSIE" }, { "Version/", "Safari" } };
            brand = "Other";
            version = string.Empty;
            for (int i = 0; i < brands.GetLength(0); i++)
            {
                int at = ua.IndexOf(brands[i, 0], StringComparison.Ordinal);
                if (at < 0)
                    continue;
                brand = brands[i, 1];
                Match v = Regex.Match(ua.Substring(at + brands[i, 0].Length), @"^[0-9][0-9.]*");
                version = brands[i, 0] == "Trident/" ? (Regex.Match(ua, @"rv:([0-9.]+)").Groups[1].Value) : v.Value;
                break;
            }
            clientOS = ua.Contains("Windows") ? "Windows" : ua.Contains("Mac OS") ? "Mac" : ua.Contains("Linux") ? "Linux" : "Other";
            Match lang = Regex.Match(ua, @"[;(]\s*([a-z]{2}(-[A-Za-z]{2})?)\s*[;)]");
            language = lang.Success ? lang.Groups[1].Value : string.Empty;
            if (log)
                m_globs?.objDebug?.Log(60, "DetectBrowser: " + brand + " " + version + " on " + clientOS);
        }

        /// <summary>The CSRF token of the caller's session (made at sign-on), or empty.</summary>
        public string GetCT()
        {
            return m_globs?.objSession?.GetValue("CsrfToken") ?? string.Empty;
        }

        /// <summary>ProcessMacros, with the values escaped for XHTML when <paramref name="xhtmlClean"/> is set.</summary>
        public string ProcessMacros(string template, Hashtable values, ProcessMacros_UseMask mask, bool xhtmlClean)
        {
            if (!xhtmlClean || values == null)
                return ProcessMacros(template, values, mask);
            var clean = new Hashtable();
            foreach (DictionaryEntry e in values)
                clean[e.Key] = e.Value is string s ? XHTMLClean(s) : e.Value;
            return ProcessMacros(template, clean, mask);
        }

        /// <summary>
        /// A Content-Disposition value for the file name: the plain name (quotes and line breaks
        /// taken out, non-ASCII as '_') and the name in UTF-8 (RFC 5987) for browsers that read it.
        /// </summary>
        public static string MakeContentDispositionAttachmentValue(string fileName, string disposition)
        {
            string name = CRLFClean(fileName ?? string.Empty).Replace("\"", string.Empty);
            var plain = new System.Text.StringBuilder();
            foreach (char c in name)
                plain.Append(c < 32 || c > 126 ? '_' : c);
            return disposition + "; filename=\"" + plain + "\"; filename*=UTF-8''" + Uri.EscapeDataString(name);
        }

        /// <summary>
        /// The text without carriage returns and line feeds (for headers and file names): taken
        /// out, or each replaced by a space when <paramref name="remove"/> is false.
        /// </summary>
        public static string CRLFClean(string text, bool remove = true)
        {
            string by = remove ? string.Empty : " ";
            return (text ?? string.Empty).Replace("\r", by).Replace("\n", by);
        }

        /// <summary>The number with thousands separators (1,234,567); a fraction keeps its digits.</summary>
        public static string CommaNotateNumber(object number)
        {
            string text = Convert.ToString(number, System.Globalization.CultureInfo.InvariantCulture) ?? string.Empty;
            if (!decimal.TryParse(text, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out decimal value))
                return text;
            int at = text.IndexOf('.');
            int digits = at < 0 ? 0 : text.Length - at - 1;
            return value.ToString("N" + digits, System.Globalization.CultureInfo.InvariantCulture);
        }
    }
}
