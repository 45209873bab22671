using System;
using System.Collections.Generic;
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
            return "<html><head><title>Error</title></head><body><h1>Error</h1><p>" + HttpUtility.HtmlEncode(ex.Message) + "</p>"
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

        /// <summary>
        /// Splits a selection of the download handler ("file123,folder456": IDs marked file or folder)
        /// into its file and folder IDs.
        /// </summary>
        public void MakeFileFolderCollections(string selection, List<string> fileIds, List<string> folderIds)
        {
            foreach (string item in (selection ?? string.Empty).Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string entry = item.Trim();
                if (entry.StartsWith("folder", StringComparison.OrdinalIgnoreCase))
                    folderIds.Add(entry.Substring(6));
                else if (entry.StartsWith("file", StringComparison.OrdinalIgnoreCase))
                    fileIds.Add(entry.Substring(4));
            }
        }

        /// <summary>The name with the characters a file name may not hold (in a zip entry or on disk) replaced by "_".</summary>
        public static string ReplaceInvalidCharsInFilename(string name)
        {
            string path = (name ?? string.Empty).Replace('\\', '/');
            var parts = path.Split('/');
            for (int i = 0; i < parts.Length; i++)
                parts[i] = ReplaceChars(parts[i], System.IO.Path.GetInvalidFileNameChars());
            return string.Join("/", parts);
        }

        /// <summary>The folder name with the characters a folder name may not hold replaced by "_".</summary>
        public static string ReplaceInvalidCharsInFoldername(string name)
        {
            return ReplaceChars(name ?? string.Empty, System.IO.Path.GetInvalidFileNameChars());
        }

        private static string ReplaceChars(string text, char[] invalid)
        {
            var sb = new System.Text.StringBuilder(text);
            for (int i = 0; i < sb.Length; i++)
                if (Array.IndexOf(invalid, sb[i]) >= 0 || sb[i] == '\\' || sb[i] == ':' || sb[i] == '*' || sb[i] == '?' || sb[i] == '"' || sb[i] == '<' || sb[i] == '>' || sb[i] == '|')
                    sb[i] = '_';
            return sb.ToString();
        }

        /// <summary>Requests are handled in the invariant English culture (dates, numbers).</summary>
        public void SetCultureToEnglish()
        {
            Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
        }
    }
}
