using System;
using System.Web;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Request values and reply headers of the site's pages (testsettings, viewaddrbook, ViewGraph, DownloadReport ...).</summary>
    public partial class SILGlobals
    {
        public string Opt09 { get => O(8); set => m_opts[8] = value; }
        public string Opt10 => O(9);
        public string Opt11 => O(10);
        public string Opt12 => O(11);
        public string Opt19 => O(18);

        /// <summary>The CSRF token the page's form sent back (form or query value csrftoken).</summary>
        public string CsrfTokenIncoming { get; set; } = string.Empty;

        /// <summary>
        /// Reads a page request: transaction, arg01..arg14, opt01..opt19, orgid, language and the
        /// CSRF token, from the form or the query string. With <paramref name="fromRedirect"/> the
        /// arguments a redirected request left in the session are taken back instead.
        /// </summary>
        public void GetIncomingVariables(bool fromRedirect = false)
        {
            GetIncomingMachineVariables();
            CsrfTokenIncoming = MyRequest?["csrftoken"] ?? string.Empty;
            if (fromRedirect && objSession != null)
                LoadArgumentsFromSessionIfNeeded();
        }

        /// <summary>The reply must not be kept by the browser or a proxy.</summary>
        public void SetHTTPToNoCaching()
        {
            if (MyResponse == null)
                return;
            MyResponse.Cache.SetCacheability(HttpCacheability.NoCache);
            MyResponse.Cache.SetNoStore();
            MyResponse.Expires = -1;
        }

        /// <summary>Headers that keep the page out of other sites' frames and stop content sniffing.</summary>
        public void SetHTTPSecurityHeaders()
        {
            if (MyResponse == null)
                return;
            MyResponse.AppendHeader("X-Frame-Options", "SAMEORIGIN");
            MyResponse.AppendHeader("X-Content-Type-Options", "nosniff");
            MyResponse.AppendHeader("X-XSS-Protection", "1; mode=block");
        }
    }
}
