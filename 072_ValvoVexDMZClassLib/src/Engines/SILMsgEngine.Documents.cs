using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Xml;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// A package as a document for the guest access page: its head and body, subject, reply
    /// rule, the reply body quoting it, and the attachments of the package being written.
    /// </summary>
    public partial class SILMsgEngine
    {
        private const string PackageSelect = "SELECT messages.*, 0 AS MailboxID, 0 AS IsNew, users.Username AS SenderID, users.LoginName, users.RealName, users.Email, users.InstID AS SenderInst, users.Permission AS SenderPermission " +
                                             "FROM messages LEFT JOIN users ON users.Username=messages.Sender WHERE messages.ID=@m AND messages.Recalled=0";

        /// <summary>The package (not recalled) as &lt;Message&gt; without its body; "" (and the error set) when there is none.</summary>
        public string MsgGetMessageInfo(string msgId, string mailboxId, string owner, bool withRecipients, bool markRead)
        {
            Engine.ClearError();
            DataRow r = Row(PackageSelect, P("@m", msgId ?? string.Empty));
            if (r == null)
            {
                if (Engine.ErrorCode == 0)
                    Fail(ErrUserNotFound, "Package " + msgId + " was not found");
                return string.Empty;
            }
            SILMsgInfo m = FromRow(r, withRecipients);
            m.Body = null;
            return MessageXml(m, owner);
        }

        /// <summary>The package (not recalled) as an XML document: &lt;Message&gt; with its head and body and &lt;NoReply&gt;; null when there is none.</summary>
        public XmlDocument MsgGetDoc(string msgId, bool markRead)
        {
            Engine.ClearError();
            DataRow r = Row(PackageSelect, P("@m", msgId ?? string.Empty));
            if (r == null)
            {
                if (Engine.ErrorCode == 0)
                    Fail(ErrUserNotFound, "Package " + msgId + " was not found");
                return null;
            }
            var doc = new XmlDocument();
            doc.LoadXml(MessageXml(FromRow(r, true), string.Empty));
            XmlElement noReply = doc.CreateElement("NoReply");
            noReply.InnerText = I(r, "NoReply").ToString(System.Globalization.CultureInfo.InvariantCulture);
            doc.DocumentElement.AppendChild(noReply);
            return doc;
        }

        /// <summary>The package's reply rule (NoReply: 0 any, 1 no reply to all, 2 no reply); 0 without a document.</summary>
        public int MsgGetNoReplyAllFromDoc(XmlDocument doc)
        {
            int.TryParse(doc?.SelectSingleNode("/Message/NoReply")?.InnerText, out int value);
            return value;
        }

        /// <summary>The package's body from its document; "" without one.</summary>
        public string MsgGetBodyFromDoc(XmlDocument doc) => doc?.SelectSingleNode("/Message/MsgXML/msg/body")?.InnerText ?? string.Empty;

        /// <summary>The package's subject; "" when there is none.</summary>
        public string MsgGetSubject(string msgId) => Value("SELECT Subject FROM messages WHERE ID=@m", P("@m", msgId ?? string.Empty));

        /// <summary>The body of an answer: a line naming the package (sender, time, subject), then the package's body.</summary>
        public string MsgMakeForwardReplyBody(string msgId, string body)
        {
            DataRow r = Row(PackageSelect, P("@m", msgId ?? string.Empty));
            if (r == null)
                return body ?? string.Empty;
            string from = S(r, "RealName").Length > 0 ? S(r, "RealName") : S(r, "Sender");
            return "<br/><br/>----- " + SILUtility.XHTMLClean(from) + ", " + SILUtility.MakeStandardTimeDate(D(r, "SendStamp")) + ": " +
                   SILUtility.XHTMLClean(S(r, "Subject")) + " -----<br/>" + (body ?? string.Empty);
        }

        /// <summary>
        /// For a package sent by the wizard (action sendauto), the subject and body the page kept
        /// in the user's temporary file (MsgSaveToTempFile) when the form left them empty; the
        /// file is then removed.
        /// </summary>
        public void MsgGetSubjectAndBodyIfNec(ref string subject, ref string body, string action)
        {
            if (action != "sendauto" || !string.IsNullOrEmpty(subject) || !string.IsNullOrEmpty(body))
                return;
            string name = new string(("msgbody-" + User.Username).Select(c => System.IO.Path.GetInvalidFileNameChars().Contains(c) ? '_' : c).ToArray()) + ".txt";
            string path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), name);
            if (!System.IO.File.Exists(path))
                return;
            string text = System.IO.File.ReadAllText(path, Encoding.UTF8);
            int nl = text.IndexOf('\n');
            subject = nl < 0 ? text : text.Substring(0, nl);
            body = nl < 0 ? string.Empty : text.Substring(nl + 1);
            System.IO.File.Delete(path);
        }

        /// <summary>Removes each attachment of the comma-separated list (the package being written).</summary>
        public void MsgRemoveAllAttachments(string attachments)
        {
            foreach (string f in (attachments ?? string.Empty).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(x => x.Trim()))
            {
                string msgId = string.Empty;
                MsgRemoveAttachment(f, ref msgId);
            }
        }

        /// <summary>The files of the comma-separated list (attachments of the package being written) as &lt;Attachments&gt; with the package's temporary ID.</summary>
        public string MsgMakeAttachmentListXML(string attachments, string reserved, string tempPackageId)
        {
            var sb = new StringBuilder();
            SILUtility.StartTag(sb, "Attachments");
            SILUtility.MakeTag(sb, "TempPackageID", tempPackageId ?? string.Empty);
            foreach (string f in (attachments ?? string.Empty).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(x => x.Trim()))
            {
                DataRow r = Row("SELECT ID, OriginalFilename, FileSize FROM files WHERE ID=@f AND Deleted=0", P("@f", f));
                if (r == null)
                    continue;
                SILUtility.StartTag(sb, "attachment");
                SILUtility.MakeTag(sb, "ID", S(r, "ID"));
                SILUtility.MakeTag(sb, "OriginalFilename", S(r, "OriginalFilename"));
                SILUtility.MakeTag(sb, "FileSize", S(r, "FileSize"));
                SILUtility.EndTag(sb, "attachment");
            }
            SILUtility.EndTag(sb, "Attachments");
            return sb.ToString();
        }
    }
}
