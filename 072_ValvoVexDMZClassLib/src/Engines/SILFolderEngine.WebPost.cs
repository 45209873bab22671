using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Mail;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILFolderEngine
    {
        /// <summary>
        /// Notes of a new web post (webpost.aspx): for the folder the form names first, the reply
        /// (subject and message) goes to the address the poster gave; the users with rights on the
        /// folder are told of the new post in any case. Sent through the SMTP server of the settings.
        /// </summary>
        public void FolderSendImmediateNewWebPostNotes(string folderId, int fileId, string posterEmail, string post, string subject, string message, bool isPrimary)
        {
            var from = new MailAddress(FromAddress());
            if (isPrimary && SILUtility.isValidEmail(posterEmail) && (subject ?? string.Empty).Length + (message ?? string.Empty).Length > 0)
                if (Globs.objUtility.SendEmail(string.Empty, posterEmail, from, subject, message) != (int)ErrLev.eSuccess)
                    Globs.objDebug.Log(30, "FolderSendImmediateNewWebPostNotes: reply to " + posterEmail + " was not sent");
            DataTable users = Rows("SELECT DISTINCT users.Email FROM " + EntryRights("@f") + " INNER JOIN users ON users.Username=folderperms.Username " +
                "WHERE users.Deleted=0 AND users.Email<>''", P("@f", folderId ?? string.Empty));
            string path = Value("SELECT FolderPath FROM folders WHERE ID=@f", P("@f", folderId ?? string.Empty));
            foreach (string email in users?.Rows.Cast<DataRow>().Select(r => S(r, "Email")) ?? Enumerable.Empty<string>())
                Globs.objUtility.SendEmail(string.Empty, email, from, "New web post in " + path,
                    "A web form was posted into " + path + " (file " + fileId.ToString(CultureInfo.InvariantCulture) + ").\r\n\r\n" + post);
        }

        /// <summary>Whether the folder has a banner image (images/FolderBanners/&lt;ID&gt;.* under the web root).</summary>
        public bool FolderBannerExists(int folderId) => FolderBannerPath(folderId) != string.Empty;

        /// <summary>The site-relative path of the folder's banner image, or "".</summary>
        public string FolderBannerPath(int folderId)
        {
            string dir = Path.Combine(SystemSettings.WebRoot, "images", "FolderBanners");
            string file = Directory.Exists(dir) ? Directory.GetFiles(dir, folderId.ToString(CultureInfo.InvariantCulture) + ".*").FirstOrDefault() : null;
            return file == null ? string.Empty : "images/FolderBanners/" + Path.GetFileName(file);
        }
    }

    public partial class SILFolder
    {
        /// <summary>How a web post folder answers the poster: 0 the web page at once, else after ResponseTime.</summary>
        public int ResponseType { get; set; }

        /// <summary>The page a web post folder sends the poster on to (by language, as GetSubstrForLang reads it).</summary>
        public string ResponsePath { get; set; } = string.Empty;

        /// <summary>Subject of the reply mail to the poster ([field] macros of the form).</summary>
        public string ResponseSubject { get; set; } = string.Empty;

        /// <summary>Text of the reply mail to the poster ([field] macros of the form).</summary>
        public string ResponseText { get; set; } = string.Empty;
    }
}
