using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.SessionState;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Cryptography;
using ValvoVex.DMZ.Core.Session;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// The browser interface of the site (human.aspx, humancc.aspx): one request, one page. The
    /// request names what it wants with "transaction" (signon, signoff, upload, download,
    /// passchange) or, as the links of notification mails and of the other pages do, with Arg12
    /// (msghistory, msgattchview, instkeymanagement, showstatus ...); Arg06 and Arg07 carry the folder, file or
    /// package the page is about, OrgID the organization. The pages are plain HTML written from
    /// the engines' answers; a download writes the file itself and gives back no page.
    /// </summary>
    public partial class SILHuman
    {
        /// <summary>The page the forms and links go back to: human.aspx, or humancc.aspx for a client certificate.</summary>
        private string Page_ = "human.aspx";

        private SILGlobals siGlobs;
        private string m_status = string.Empty;

        /// <summary>Runs the request and gives back the page to write (empty when the response was written already).</summary>
        public string GetHumanHTMLNew(HttpRequest request, HttpResponse response, HttpSessionState session, HttpApplicationState application)
        {
            siGlobs = new SILGlobals();
            siGlobs.InitGlobals(request, response, session, application);
            string self = Path.GetFileName(request.FilePath ?? string.Empty);
            if (self.EndsWith(".aspx", StringComparison.OrdinalIgnoreCase))
                Page_ = self;
            try
            {
                siGlobs.objUtility.SetCultureToEnglish();
                // A request redirected here (certtouser.aspx) left its arguments in the session.
                siGlobs.GetIncomingVariables(true);
                siGlobs.InitVariables(true);
                siGlobs.AspName = "Human:";
                siGlobs.objUser.ComputeIpAddress();
                siGlobs.GetOrgID();
                string lang = siGlobs.GetLangCode();
                if (lang != string.Empty)
                    siGlobs.objI11N.SetLang(lang);
                siGlobs.objDebug.Log(50, "---------------------- human.aspx starting ------------------------");
                if (!siGlobs.DBConnected())
                    return MakePage("Error", Status("Error", "The database is not available.") + string.Empty);

                m_status = siGlobs.objSession.GetValue("MyStatus");
                siGlobs.objSession.RemoveValue("MyStatus");

                string transaction = siGlobs.Transaction.ToLowerInvariant();
                string page = siGlobs.Arg12.ToLowerInvariant();
                if (transaction == "signon")
                    return Signon(page);
                bool signedOn = ResumeSession();
                if (transaction == "signoff")
                    return Signoff(signedOn);
                if (!signedOn)
                    return SignonForm(page);
                if (transaction != string.Empty && transaction != "showstatus" && siGlobs.objUtility.GetCT() != siGlobs.CsrfTokenIncoming)
                {
                    // As on the site's other pages: a transaction must carry the session's form token
                    // (showstatus, where the single sign-on handlers send the user back, only shows).
                    siGlobs.objDebug.Log(50, "Human: invalid CsrfToken value; will not run the transaction.");
                    m_status = Status("Error", Msg(20271, "The request was refused: it did not come from a page of this session."));
                    return ShowPage(string.Empty);
                }
                switch (transaction)
                {
                    case "upload":
                        return Upload();
                    case "download":
                        return Download();
                    case "passchange":
                        return PassChange();
                    case "instkeyresume":
                        return KeyManagement(siGlobs.Arg06, true);
                }
                return ShowPage(page);
            }
            finally
            {
                siGlobs.CleanupVariables();
            }
        }

        /// <summary>Keeps a warning for the next page of the session (the single sign-on handlers set it before sending the user here).</summary>
        public static void SetWarningStatusInSession(ISession session, string message)
        {
            session.SetValue("MyStatus", SILUtility.MakeStatusHTML("Warning", message));
        }

        #region Sign-on and session

        /// <summary>The session's signed-on user (its session row), acted as; false when there is none.</summary>
        private bool ResumeSession()
        {
            string instId = string.Empty, accessCode = string.Empty;
            string username = siGlobs.objUser.LookupActiveSession(siGlobs.objSession.GetValue("MyUsername"), siGlobs.objSession.SessionId, ref instId, ref accessCode);
            if (username == string.Empty || username == "Anonymous" || username == SILCurrentUser.GUEST_USERNAME)
                return false;
            if (!siGlobs.objUser.ActAs(username))
                return false;
            siGlobs.objUser.SetIPAddress(siGlobs.objSession.GetValue("MyIPAddress"));
            siGlobs.objUser.UpdateSession();
            if (siGlobs.objUtility.GetCT() == string.Empty)
                siGlobs.objSession.SetValue("CsrfToken", Guid.NewGuid().ToString("N"));
            return true;
        }

        private string Signon(string page)
        {
            // The user of a client certificate (certtouser.aspx) signs on without a password.
            bool fromCertToUser = siGlobs.FromCertToUser != string.Empty;
            if (siGlobs.objUser.SignonWithCredentials(siGlobs.LoginName, siGlobs.Password, false, siGlobs.OrgID, "", 1, -1, "", fromCertToUser))
            {
                siGlobs.objSession.SetValue("MyUsername", siGlobs.objUser.Username);
                siGlobs.objSession.SetValue("CsrfToken", Guid.NewGuid().ToString("N"));
                siGlobs.objUser.LogSignon(siGlobs.objUser.Username, "", fromCertToUser);
                if (siGlobs.objUser.IsRequiredChangePassword())
                    return PassChangeForm(Status("Info", "You must change your password before you go on."));
                return ShowPage(page);
            }
            siGlobs.objDebug.Log(30, "Human: sign-on of '" + siGlobs.LoginName + "' refused: " + siGlobs.objUser.ErrorDescription);
            m_status = Status("Error", Msg(20006, "Your username or password was not correct."));
            return SignonForm(page);
        }

        private string Signoff(bool signedOn)
        {
            if (signedOn)
                siGlobs.objUser.LogSignoff(siGlobs.objUser.Username, siGlobs.objUser.IPAddress);
            siGlobs.objUser.RemoveSession();
            siGlobs.objSession.Abandon();
            m_status = Status("Info", Msg(29000, "You have signed off."));
            return SignonForm(string.Empty);
        }

        /// <summary>The sign-on form; the page asked for (Arg12, Arg06, Arg07) is carried through it.</summary>
        private string SignonForm(string page)
        {
            var sb = new StringBuilder();
            sb.Append("<form method=\"post\" action=\"").Append(Page_).Append("\">");
            Hidden(sb, "transaction", "signon");
            Hidden(sb, "OrgID", siGlobs.OrgID);
            if (page != string.Empty)
            {
                Hidden(sb, "Arg12", page);
                Hidden(sb, "Arg06", siGlobs.Arg06);
                Hidden(sb, "Arg07", siGlobs.Arg07);
            }
            sb.Append("<p><label>Username <input type=\"text\" name=\"username\" value=\"").Append(H(siGlobs.LoginName)).Append("\"></label></p>");
            sb.Append("<p><label>Password <input type=\"password\" name=\"password\"></label></p>");
            sb.Append("<p><input type=\"submit\" value=\"Sign On\"></p></form>");
            return MakePage("Sign On", sb.ToString());
        }

        #endregion

        #region Pages

        private string ShowPage(string page)
        {
            switch (page)
            {
                case "folder":
                    return FolderView(ToInt(siGlobs.Arg06));
                case "filedetails":
                    return FileDetails(siGlobs.Arg06);
                case "msglist":
                    return MessageList();
                case "msgview":
                case "msghistory":
                    return MessageView(siGlobs.Arg06);
                case "msgattchview":
                    // Notification mails name the package in Arg07 (Arg06 is its folder's path).
                    return MessageView(siGlobs.Arg07);
                case "passchange":
                    return PassChangeForm(string.Empty);
                case "instkeymanagement":
                    return KeyManagement(siGlobs.Arg06, false);
                default:
                    // Home (and showstatus, which only shows the status kept in the session).
                    return FolderView((int)siGlobs.objUser.HomeFolderID);
            }
        }

        /// <summary>A folder's subfolders and files, with the upload form when the user may upload there; without a folder, the folders the user sees.</summary>
        private string FolderView(int folderId)
        {
            var engine = siGlobs.objEngine.folderEngine;
            var sb = new StringBuilder();
            var info = new OutCollectionInfo();
            if (folderId <= 0)
            {
                IEnumerable<SILFolder> all = engine.FolderListSummary(ref info, 1, 100, "FolderPath", true, siGlobs.OrgID, "", "", null, false, false);
                sb.Append("<h2>Folders</h2>");
                AppendFolders(sb, all);
                return MakePage("Home", EngineStatus() + sb.ToString());
            }
            SILFolder folder = engine.FolderGetDetails(folderId);
            if (folder == null)
                return MakePage("Folder", EngineStatus());
            sb.Append("<h2>Folder ").Append(H(folder.FolderPath)).Append("</h2>");
            if (folder.ParentID > 0)
                sb.Append("<p><a href=\"").Append(Link("folder", folder.ParentID.ToString(CultureInfo.InvariantCulture))).Append("\">Up</a></p>");
            sb.Append("<h3>Subfolders</h3>");
            AppendFolders(sb, engine.SubFolderListSummary(folderId, 1, 100, new OutCollectionInfo(), "Name", true));
            sb.Append("<h3>Files</h3>");
            IEnumerable<SILFile> files = engine.FolderListFilesIn(folderId, "", ref info, 1, 100, "OriginalFilename", true, false, "");
            if (files == null)
                sb.Append(EngineStatus());
            else
            {
                sb.Append("<table><tr><th>Name</th><th>Size</th><th>Uploaded</th><th>By</th><th></th></tr>");
                foreach (SILFile f in files)
                {
                    sb.Append("<tr><td><a href=\"").Append(Link("filedetails", f.ID)).Append("\">").Append(H(f.OriginalFilename)).Append("</a></td>");
                    sb.Append("<td>").Append(f.FileSize).Append("</td><td>").Append(H(SILUtility.MakeStandardTimeDate(f.UploadStamp))).Append("</td>");
                    sb.Append("<td>").Append(H(f.UploadUsername)).Append("</td>");
                    sb.Append("<td><a href=\"").Append(Page_).Append("?transaction=download&amp;csrftoken=").Append(U(siGlobs.objUtility.GetCT())).Append("&amp;Arg06=").Append(U(f.ID)).Append("\">Download</a></td></tr>");
                }
                sb.Append("</table>");
            }
            if (SILUtility.BitIsSet(folder.Relationship, SILCurrentUser.FolderActionBit("upload")))
            {
                sb.Append("<h3>Upload</h3><form method=\"post\" enctype=\"multipart/form-data\" action=\"").Append(Page_).Append("\">");
                Hidden(sb, "transaction", "upload");
                Hidden(sb, "csrftoken", siGlobs.objUtility.GetCT());
                Hidden(sb, "Arg06", folderId.ToString(CultureInfo.InvariantCulture));
                sb.Append("<p><input type=\"file\" name=\"file\"></p><p><label>Comment <input type=\"text\" name=\"Arg07\"></label></p>");
                sb.Append("<p><input type=\"submit\" value=\"Upload\"></p></form>");
            }
            return MakePage(folder.Name, sb.ToString());
        }

        private void AppendFolders(StringBuilder sb, IEnumerable<SILFolder> folders)
        {
            if (folders == null)
            {
                sb.Append(EngineStatus());
                return;
            }
            sb.Append("<ul>");
            foreach (SILFolder f in folders)
                sb.Append("<li><a href=\"").Append(Link("folder", f.ID.ToString(CultureInfo.InvariantCulture))).Append("\">").Append(H(f.FolderPath)).Append("</a></li>");
            sb.Append("</ul>");
        }

        private string FileDetails(string fileId)
        {
            SILFile f = siGlobs.objEngine.fileEngine.FileGetDetails(fileId);
            if (f == null)
                return MakePage("File", EngineStatus());
            var sb = new StringBuilder("<h2>File ").Append(H(f.OriginalFilename)).Append("</h2><table>");
            Row(sb, "Folder", "<a href=\"" + Link("folder", f.FolderID) + "\">" + H(f.Path) + "</a>");
            Row(sb, "Size", f.FileSize.ToString(CultureInfo.InvariantCulture));
            Row(sb, "Uploaded", H(SILUtility.MakeStandardTimeDate(f.UploadStamp)));
            Row(sb, "Uploaded by", H(f.UploadUsername));
            Row(sb, "Comment", H(f.UploadComment));
            Row(sb, "Downloads", f.DownloadCount.ToString(CultureInfo.InvariantCulture));
            Row(sb, "Hash", H(f.Hash));
            sb.Append("</table><p><a href=\"").Append(Page_).Append("?transaction=download&amp;csrftoken=").Append(U(siGlobs.objUtility.GetCT())).Append("&amp;Arg06=").Append(U(f.ID)).Append("\">Download</a></p>");
            return MakePage(f.OriginalFilename, sb.ToString());
        }

        /// <summary>The user's packages (all mailboxes), newest first.</summary>
        private string MessageList()
        {
            var info = new OutCollectionInfo();
            List<SILMsgInfo> list = siGlobs.objEngine.msgEngine.MsgGetMessagesInfo(string.Empty, ref info, "SendStamp", false, 1, 100);
            if (list == null)
                return MakePage("Packages", EngineStatus());
            var sb = new StringBuilder("<h2>Packages</h2><table><tr><th>Subject</th><th>From</th><th>Sent</th><th>Files</th></tr>");
            foreach (SILMsgInfo m in list)
            {
                string id = m.Id?.ToString(CultureInfo.InvariantCulture) ?? string.Empty;
                sb.Append("<tr><td><a href=\"").Append(Link("msgview", id)).Append("\">").Append(H(m.Subject)).Append(m.IsNew ? " (new)" : string.Empty).Append("</a></td>");
                sb.Append("<td>").Append(H(m.From?.Realname ?? string.Empty)).Append("</td><td>").Append(H(SILUtility.MakeStandardTimeDate(m.TimeStamp))).Append("</td>");
                sb.Append("<td>").Append(m.Attachments?.Count ?? 0).Append("</td></tr>");
            }
            sb.Append("</table>");
            return MakePage("Packages", sb.ToString());
        }

        /// <summary>One package: its note, recipients and files (opening it marks it read).</summary>
        private string MessageView(string msgId)
        {
            SILMsgInfo m = siGlobs.objEngine.msgEngine.MsgGetMessageObj(msgId, string.Empty, string.Empty, true);
            if (m == null)
                return MakePage("Package", EngineStatus());
            var sb = new StringBuilder("<h2>Package ").Append(H(m.Subject)).Append("</h2><table>");
            Row(sb, "From", H(m.From?.Realname ?? string.Empty));
            Row(sb, "To", H(string.Join(", ", m.Recipients.Select(r => r.Name))));
            Row(sb, "Sent", H(SILUtility.MakeStandardTimeDate(m.TimeStamp)));
            sb.Append("</table><pre>").Append(H(m.Body)).Append("</pre><h3>Files</h3><ul>");
            foreach (SILFile f in m.Attachments)
                sb.Append("<li><a href=\"").Append(Page_).Append("?transaction=download&amp;csrftoken=").Append(U(siGlobs.objUtility.GetCT())).Append("&amp;Arg06=").Append(U(f.ID)).Append("&amp;Arg07=").Append(U(msgId))
                  .Append("\">").Append(H(f.OriginalFilename)).Append("</a> (").Append(f.FileSize).Append(" bytes)</li>");
            sb.Append("</ul>");
            return MakePage(m.Subject, sb.ToString());
        }

        private string PassChangeForm(string status)
        {
            var sb = new StringBuilder(status);
            sb.Append("<h2>Change Password</h2><form method=\"post\" action=\"").Append(Page_).Append("\">");
            Hidden(sb, "transaction", "passchange");
            Hidden(sb, "csrftoken", siGlobs.objUtility.GetCT());
            sb.Append("<p><label>Current password <input type=\"password\" name=\"Arg01\"></label></p>");
            sb.Append("<p><label>New password <input type=\"password\" name=\"Arg02\"></label></p>");
            sb.Append("<p><label>New password again <input type=\"password\" name=\"Arg03\"></label></p>");
            sb.Append("<p><input type=\"submit\" value=\"Change\"></p></form>");
            return MakePage("Change Password", sb.ToString());
        }

        #endregion

        #region Transactions

        /// <summary>
        /// A new password for the signed-on user (Arg02, again in Arg03) after the current one
        /// (Arg01) is checked as at sign-on.
        /// </summary>
        private string PassChange()
        {
            string username = siGlobs.objUser.Username;
            if (!siGlobs.objUser.SignonWithCredentials(siGlobs.objUser.LoginName, siGlobs.Arg01, false, siGlobs.objUser.InstID.ToString(CultureInfo.InvariantCulture), "", 1, -1, "", false, true))
            {
                siGlobs.objUser.ActAs(username);
                return PassChangeForm(Status("Error", "The current password is not correct."));
            }
            string oldHash = string.Empty, newPass = siGlobs.Arg02, newPass2 = siGlobs.Arg03, mustChange = "0", flags = string.Empty, r2 = string.Empty, r3 = string.Empty;
            bool rb = false;
            int ri = 0;
            if (!siGlobs.objEngine.userEngine.UserChangePassword(ref username, ref oldHash, ref newPass, ref newPass2, ref mustChange, -2, ref flags, ref rb, ref r2, ref r3, ref ri, ""))
                return PassChangeForm(EngineStatus());
            m_status = Status("Info", "Your password has been changed.");
            return FolderView((int)siGlobs.objUser.HomeFolderID);
        }

        /// <summary>The posted file ("file") into the folder Arg06 with the comment Arg07, through the transfer engine (rights, overwrite, audit).</summary>
        private string Upload()
        {
            HttpPostedFile posted = siGlobs.MyRequest.Files["file"];
            string folderId = siGlobs.Arg06;
            if (posted == null || string.IsNullOrEmpty(posted.FileName))
            {
                m_status = Status("Error", "No file was sent.");
                return FolderView(ToInt(folderId));
            }
            string fileName = Path.GetFileName(posted.FileName.Replace('\\', '/'));
            var xfer = new SILLargeXfer(ref siGlobs);
            string fileId = string.Empty, error = string.Empty, type = string.Empty, description = string.Empty, folderPath = string.Empty, state = string.Empty;
            DataFilePath filePath = null;
            int folderType = 0;
            DateTime start = DateTime.Now;
            if (!xfer.StartLargeFileUpload(folderId, false, fileName, posted.ContentLength, siGlobs.objWrap.NiceNow(true), "Web", string.Empty,
                    siGlobs.objUser.IPAddress, siGlobs.Arg07, ref fileId, ref error, ref filePath, ref type, ref description, ref folderPath, ref state, ref folderType))
            {
                m_status = Status("Error", xfer.ErrorDescription);
                return FolderView(ToInt(folderId));
            }
            byte[] hash;
            try
            {
                using (var es = Encryption.OpenFileForEncryption(filePath, siGlobs.FileSystemFactory.Create()))
                {
                    posted.InputStream.CopyTo(es);
                    hash = es.Finish();
                }
            }
            catch (Exception ex)
            {
                siGlobs.objDebug.LogException(30, ex);
                xfer.AbortLargeFileUpload(fileId, folderId, fileName, "3000", ex.Message, string.Empty, false, string.Empty, string.Empty);
                m_status = Status("Error", "The file could not be stored: " + ex.Message);
                return FolderView(ToInt(folderId));
            }
            string dlp = string.Empty;
            if (!xfer.EndLargeFileUpload(fileId, folderId, posted.ContentLength, "", "", "", fileName, siGlobs.Arg07, ByteArrayUtility.Convert.ToHex(hash), true, "",
                    (DateTime.Now - start).TotalSeconds, false, "", false, false, "", "", "", "", "", "", ref dlp, "SHA1"))
                m_status = Status("Error", xfer.ErrorDescription);
            else
                m_status = Status("Info", "Uploaded " + fileName + ".");
            return FolderView(ToInt(folderId));
        }

        /// <summary>
        /// Writes the file Arg06 to the response: a file the user may read in its folder, or (with
        /// the package in Arg07) an attachment of a package sent to the user. Gives back no page.
        /// </summary>
        private string Download()
        {
            string fileId = siGlobs.Arg06;
            var xfer = new SILLargeXfer(ref siGlobs);
            int folderId;
            string owner, fileName, number, notificationId, logStatus, ownerName, ownerEmail;
            DataFilePath filePath;
            int folderType;
            if (!xfer.StartLargeFileDownload(fileId, "", "Web", "", siGlobs.objUser.IPAddress, siGlobs.objUser.Username, out folderId, out owner, out fileName,
                    out filePath, out number, out notificationId, out logStatus, out ownerName, out ownerEmail, out folderType))
            {
                SILFile attachment = siGlobs.Arg07 == string.Empty ? null : siGlobs.objEngine.fileEngine.FileTempAttachmentGetDetails(fileId);
                if (attachment == null)
                {
                    m_status = Status("Error", xfer.ErrorDescription);
                    return FolderView((int)siGlobs.objUser.HomeFolderID);
                }
                folderId = ToInt(attachment.FolderID);
                fileName = attachment.OriginalFilename;
                filePath = new DataFilePath(ToInt(attachment.OrgID), folderId, attachment.ID);
            }
            string folder = folderId.ToString(CultureInfo.InvariantCulture);
            DateTime start = DateTime.Now;
            HttpResponse response = siGlobs.MyResponse;
            try
            {
                using (var es = Encryption.OpenFileForDecryption(filePath, siGlobs.FileSystemFactory.Create()))
                {
                    var content = new MemoryStream();
                    es.CopyTo(content);
                    es.Finish();
                    response.Clear();
                    response.ContentType = "application/octet-stream";
                    response.AddHeader("Content-Disposition", "attachment; filename=\"" + fileName.Replace("\"", string.Empty) + "\"");
                    response.BinaryWrite(content.ToArray());
                }
            }
            catch (Exception ex)
            {
                siGlobs.objDebug.LogException(30, ex);
                xfer.AbortLargeFileDownload(fileId, folder, "Web", "", ex.Message, false, "", "3000");
                m_status = Status("Error", "The file could not be read: " + ex.Message);
                return FolderView(folderId);
            }
            xfer.EndLargeFileDownload(fileId, folder, "Web", "", logStatus ?? string.Empty, false, "", (DateTime.Now - start).TotalSeconds, "", out string _, false);
            return string.Empty;
        }

        #endregion

        #region HTML

        private string MakePage(string title, string body)
        {
            var sb = new StringBuilder();
            sb.Append("<!DOCTYPE html>\n<html><head><meta charset=\"utf-8\"><title>").Append(H(title)).Append("</title></head><body>");
            string user = siGlobs.objSession?.GetValue("MyUsername") ?? string.Empty;
            if (user != string.Empty && user != "Anonymous")
            {
                sb.Append("<p>Signed on as ").Append(H(siGlobs.objUser.Realname == string.Empty ? siGlobs.objUser.LoginName : siGlobs.objUser.Realname))
                  .Append(" (").Append(H(siGlobs.objUser.InstName)).Append(") | <a href=\"").Append(Page_).Append("\">Home</a> | <a href=\"")
                  .Append(Link("msglist", string.Empty)).Append("\">Packages</a> | <a href=\"").Append(Link("passchange", string.Empty))
                  .Append("\">Change Password</a> | <a href=\"").Append(Page_).Append("?transaction=signoff\">Sign Off</a></p>");
            }
            sb.Append(m_status).Append("<h1>").Append(H(title)).Append("</h1>").Append(body).Append("</body></html>");
            return sb.ToString();
        }

        private string Status(string kind, string message) => SILUtility.MakeStatusHTML(kind, message);

        /// <summary>The last engine error as a status line (empty when there is none).</summary>
        private string EngineStatus()
        {
            return siGlobs.objEngine.ErrorCode == 0 ? string.Empty : Status("Error", siGlobs.objEngine.ErrorDescription);
        }

        /// <summary>A message of the language catalog; the text given when the catalog has none.</summary>
        private string Msg(int number, string text)
        {
            string msg = siGlobs.objI11N.GetMsg(number);
            return msg == string.Empty ? text : msg;
        }

        private string Link(string page, string arg06)
        {
            string link = Page_ + "?Arg12=" + U(page);
            return arg06 == string.Empty ? link : link + "&amp;Arg06=" + U(arg06);
        }

        private static void Hidden(StringBuilder sb, string name, string value)
        {
            sb.Append("<input type=\"hidden\" name=\"").Append(name).Append("\" value=\"").Append(H(value)).Append("\">");
        }

        private static void Row(StringBuilder sb, string label, string html)
        {
            sb.Append("<tr><th>").Append(label).Append("</th><td>").Append(html).Append("</td></tr>");
        }

        private static string H(string text) => HttpUtility.HtmlEncode(text ?? string.Empty);

        private static string U(string text) => HttpUtility.UrlEncode(text ?? string.Empty);

        private static int ToInt(string text)
        {
            int.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out int value);
            return value;
        }

        #endregion
    }
}
