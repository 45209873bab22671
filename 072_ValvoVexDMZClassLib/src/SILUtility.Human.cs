using System.Web;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Helpers of the browser pages.</summary>
    public partial class SILUtility
    {
        /// <summary>A status line of a page: kind Info, Warning or Error and its (HTML-encoded) message.</summary>
        public static string MakeStatusHTML(string kind, string message)
        {
            return "<p class=\"status" + HttpUtility.HtmlAttributeEncode(kind) + "\"><b>" + HttpUtility.HtmlEncode(kind) + ":</b> " + HttpUtility.HtmlEncode(message ?? string.Empty) + "</p>";
        }
    }
}
