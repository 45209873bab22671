using System;
using System.Globalization;
using System.Threading;
using System.Web;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Helpers of the web pages.</summary>
    public partial class SILUtility
    {
        /// <summary>
        /// The page shown for an unhandled error: its message, and the details only when the
        /// registry setting ShowSystemErrorMessages allows them.
        /// </summary>
        public string MakeExceptionPage(Exception ex)
        {
            string details = string.Empty;
            if (StrToBool(ValvoVex.DMZ.Core.RegUtility.GetSILRegValueDef("ShowSystemErrorMessages", "0")))
                details = "<pre>" + HttpUtility.HtmlEncode(ex.ToString()) + "</pre>";
            return "<html><head><title>Error</title></head><body><h1>Error</h1><p>An error occurred while processing the request.</p>"
                + details + "</body></html>";
        }

        /// <summary>The page for an unhandled error (the second form names no page to return to).</summary>
        public string MakeExceptionPage(Exception ex, string returnPage) => MakeExceptionPage(ex);

        /// <summary>
        /// Redirects to the URL and ends the request without the ThreadAbortException that
        /// Response.Redirect raises.
        /// </summary>
        public static void RedirectWithoutException(string url, HttpResponse response, HttpApplication application)
        {
            response.Redirect(url, false);
            application?.CompleteRequest();
        }

        /// <summary>Requests are handled in the invariant English culture (dates, numbers).</summary>
        public void SetCultureToEnglish()
        {
            Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
        }
    }
}
