using System;
using System.Globalization;
using System.IO;
using System.Net.Mail;
using System.Text;
using System.Xml;
using System.Xml.Xsl;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Notification mail: the notification's XML is turned into the message body by the XSL template
    /// of the notification (XSLPath\[lang\]notification&lt;id&gt;.xsl; a text view's lines sent as HTML stand in a pre) and sent over SMTP (registry
    /// EmailServer, EmailServerPort, EmailServerConnectionTimeout, EmailServerSSL).
    /// </summary>
    public partial class SILEngine
    {
        /// <summary>Result code: no SMTP server is configured.</summary>
        public const int ERR_NO_SMTP_SERVER = 3510;
        /// <summary>Result code: the notification's template is missing or fails.</summary>
        public const int ERR_TEMPLATE = 3520;
        /// <summary>Result code: the SMTP server refused or could not be reached.</summary>
        public const int ERR_SMTP_SEND = 3500;

        /// <summary>The organization's e-mail note flags as XML: one element NoteFlag&lt;bit&gt; per set bit.</summary>
        public string MakeEmailNoteFlagsXML(int flags)
        {
            var sb = new StringBuilder();
            for (int bit = 0; bit < 31; bit++)
                if ((flags & (1 << bit)) != 0)
                    SILUtility.MakeTag(sb, "NoteFlag" + bit, "1");
            return sb.ToString();
        }

        /// <summary>
        /// Sends a notification. <paramref name="errCode"/> is 0 on success, 3510 without an SMTP
        /// server, 3520 when the template is missing or fails, 3500 when sending fails; <paramref name="errMsg"/> says why.
        /// format 1 sends HTML, any other value plain text.
        /// </summary>
        public void SendNotification(string xml, object templateId, string stylesheet, string username, string toAddress,
            string fromAddress, string subject, int format, string s1, string s2, string s3, string s4,
            ref int errCode, ref string errMsg, int x1 = -1, object x2 = null, object x3 = null, string x4 = "", object x5 = null, object x6 = null)
        {
            errCode = 0;
            errMsg = string.Empty;
            string server = RegUtility.GetSILRegValueDef("EmailServer", string.Empty);
            if (server.Length == 0)
            {
                errCode = ERR_NO_SMTP_SERVER;
                errMsg = "No SMTP server is configured";
                return;
            }

            string body;
            try
            {
                body = TransformNotification(xml, Convert.ToString(templateId, CultureInfo.InvariantCulture), format == 1);
            }
            catch (Exception ex)
            {
                errCode = ERR_TEMPLATE;
                errMsg = "Notification template " + templateId + ": " + ex.Message;
                m_globs.objDebug.Log(LogLev.Error, "SILEngine.SendNotification: " + errMsg);
                return;
            }

            try
            {
                using (var message = new MailMessage(new MailAddress(fromAddress), new MailAddress(toAddress)))
                {
                    message.Subject = subject ?? string.Empty;
                    message.Body = body;
                    message.IsBodyHtml = format == 1;
                    message.BodyEncoding = Encoding.UTF8;
                    message.SubjectEncoding = Encoding.UTF8;
                    SendMail(message);
                }
            }
            catch (Exception ex)
            {
                errCode = ERR_SMTP_SEND;
                errMsg = "Unable to send mail to " + toAddress + ": " + ex.Message;
                m_globs.objDebug.Log(LogLev.Error, "SILEngine.SendNotification: " + errMsg);
            }
        }

        /// <summary>Sends a message through the configured SMTP server.</summary>
        internal static void SendMail(MailMessage message)
        {
            using (var client = new SmtpClient(RegUtility.GetSILRegValueDef("EmailServer", string.Empty), RegUtility.GetSILRegIntValue("EmailServerPort", 25)))
            {
                client.Timeout = RegUtility.GetSILRegIntValue("EmailServerConnectionTimeout", 30) * 1000;
                client.EnableSsl = RegUtility.GetSILRegIntValue("EmailServerSSL", 0) == 1;
                client.Send(message);
            }
        }

        private string TransformNotification(string xml, string templateId, bool html)
        {
            string root = m_globs.objUtility.XSLPath;
            if (string.IsNullOrEmpty(root))
                root = SystemSettings.XSLPathRoot;
            string file = "notification" + templateId + ".xsl";
            string path = Path.Combine(root, m_globs.objI11N.GetLang(), file);
            if (!File.Exists(path))
                path = Path.Combine(root, file);
            if (!File.Exists(path))
                throw new FileNotFoundException("template not found", path);
            var transform = new XslCompiledTransform();
            transform.Load(path);
            using (var reader = XmlReader.Create(new StringReader(xml)))
            using (var writer = new StringWriter(CultureInfo.InvariantCulture))
            {
                transform.Transform(reader, null, writer);
                if (html && transform.OutputSettings.OutputMethod == XmlOutputMethod.Text)
                    return "<pre>" + System.Net.WebUtility.HtmlEncode(writer.ToString()) + "</pre>";
                return writer.ToString();
            }
        }
    }
}
