using System.Globalization;
using ValvoVex.DMZ.Application.Contracts.PublicLink;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>The landing page of a public download link (publiclinks.aspx).</summary>
    public partial class SILPublicLinkEngine
    {
        /// <summary>
        /// The link as the landing page's XML: its file and the download address (download?Arg04=link,
        /// which the download handler serves to a caller not signed on); without a link, the engine's
        /// error of the lookup.
        /// </summary>
        public string BuildFilePublicLinkXml(FilePublicLinkDto link)
        {
            if (link == null || link.File == null)
                return SILUtility.MakeTag("FilePublicLink", SILUtility.MakeTag("Error", Engine.ErrorDescription));
            return SILUtility.MakeTag("FilePublicLink",
                SILUtility.MakeTag("ID", link.Id)
                + SILUtility.MakeTag("FileName", link.File.Name)
                + SILUtility.MakeTag("FileSize", link.File.Size.ToString(CultureInfo.InvariantCulture))
                + SILUtility.MakeTag("ExpirationDate", link.ExpirationDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
                + SILUtility.MakeTag("DownloadsLeft", link.DownloadLimit.HasValue ? (link.DownloadLimit.Value - link.DownloadCount).ToString(CultureInfo.InvariantCulture) : string.Empty)
                + SILUtility.MakeTag("DownloadURL", "download?Arg04=" + System.Uri.EscapeDataString(link.Id ?? string.Empty)));
        }
    }
}
