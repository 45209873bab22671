using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Mail;
using System.Text;
using System.Text.RegularExpressions;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Cryptography;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Helpers of the programs: XML tags and escaping, macros, lists, bit sets, booleans as stored
    /// ("1"/"0"), result-code comparison (40 good, 20 error, 10 fatal), new record IDs and mail.
    /// </summary>
    public partial class SILUtility
    {
        private readonly SILGlobals m_globs;

        public SILUtility(SILGlobals globs)
        {
            m_globs = globs;
        }

        /// <summary>Folder of the XSL templates used for notifications (set by the programs from SystemSettings.XSLPathRoot).</summary>
        public string XSLPath { get; set; } = string.Empty;

        #region XML

        /// <summary>Escapes text for XML/XHTML; with <paramref name="keepNewLines"/> line breaks stay as they are, else they become &amp;#10;.</summary>
        public static string XHTMLClean(string text, bool keepNewLines = true)
        {
            if (string.IsNullOrEmpty(text))
                return string.Empty;
            var sb = new StringBuilder(text.Length + 16);
            foreach (char c in text)
            {
                switch (c)
                {
                    case '&': sb.Append("&amp;"); break;
                    case '<': sb.Append("&lt;"); break;
                    case '>': sb.Append("&gt;"); break;
                    case '"': sb.Append("&quot;"); break;
                    case '\'': sb.Append("&#39;"); break;
                    case '\n': sb.Append(keepNewLines ? "\n" : "&#10;"); break;
                    case '\r': sb.Append(keepNewLines ? "\r" : "&#13;"); break;
                    default:
                        // Control characters are not allowed in XML 1.0 text.
                        if (c < ' ' && c != '\t') break;
                        sb.Append(c);
                        break;
                }
            }
            return sb.ToString();
        }

        /// <summary>Reverses XHTMLClean (named and numeric entities).</summary>
        public static string XHTMLUnClean(string text)
        {
            if (string.IsNullOrEmpty(text))
                return string.Empty;
            return System.Net.WebUtility.HtmlDecode(text);
        }

        /// <summary>
        /// &lt;name&gt;escaped value&lt;/name&gt;; a value that is markup already (tags made by MakeTag,
        /// nested by the callers) goes in as it is.
        /// </summary>
        public static string MakeTag(string name, object value)
        {
            string v = Convert.ToString(value, CultureInfo.InvariantCulture);
            return "<" + name + ">" + (IsMarkup(v) ? v : XHTMLClean(v)) + "</" + name + ">";
        }

        private static bool IsMarkup(string text)
        {
            if (string.IsNullOrEmpty(text) || text[0] != '<' || text[text.Length - 1] != '>')
                return false;
            try
            {
                using (var reader = System.Xml.XmlReader.Create(new StringReader(text), new System.Xml.XmlReaderSettings { ConformanceLevel = System.Xml.ConformanceLevel.Fragment }))
                    while (reader.Read()) { }
                return true;
            }
            catch (System.Xml.XmlException)
            {
                return false;
            }
        }

        /// <summary>Appends &lt;name&gt;escaped value&lt;/name&gt; to the builder.</summary>
        public static void MakeTag(StringBuilder sb, string name, object value)
        {
            sb.Append(MakeTag(name, value));
        }

        /// <summary>A tag whose value is escaped only when <paramref name="clean"/>.</summary>
        public static string MakeTag(string name, object value, bool clean)
        {
            string v = Convert.ToString(value, CultureInfo.InvariantCulture);
            return "<" + name + ">" + (clean ? XHTMLClean(v) : v) + "</" + name + ">";
        }

        public static void MakeTag(StringBuilder sb, string name, object value, bool clean)
        {
            sb.Append(MakeTag(name, value, clean));
        }

        /// <summary>A tag around several parts that are markup already (made by MakeTag), joined as they are.</summary>
        public static string MakeTag(string name, object first, object second, params object[] more)
        {
            var sb = new StringBuilder();
            MakeTag(sb, name, first, second, more);
            return sb.ToString();
        }

        /// <summary>Appends a tag around several parts that are markup already.</summary>
        public static void MakeTag(StringBuilder sb, string name, object first, object second, params object[] more)
        {
            StartTag(sb, name);
            sb.Append(Convert.ToString(first, CultureInfo.InvariantCulture)).Append(Convert.ToString(second, CultureInfo.InvariantCulture));
            foreach (object part in more ?? new object[0])
                sb.Append(Convert.ToString(part, CultureInfo.InvariantCulture));
            EndTag(sb, name);
        }

        public static void StartTag(StringBuilder sb, string name)
        {
            sb.Append('<').Append(name).Append('>');
        }

        public static void EndTag(StringBuilder sb, string name)
        {
            sb.Append("</").Append(name).Append('>');
        }

        #endregion

        #region Macros

        /// <summary>Replaces every [MACRO] (any case) in the text with the value.</summary>
        public static string ProcessSingleMacro(string text, string macro, string value)
        {
            if (string.IsNullOrEmpty(text))
                return text ?? string.Empty;
            return Regex.Replace(text, Regex.Escape("[" + macro + "]"), (value ?? string.Empty).Replace("$", "$$"), RegexOptions.IgnoreCase);
        }

        #endregion

        #region Lists

        /// <summary>The values, each wrapped in <paramref name="quote"/>, joined by <paramref name="delim"/>.</summary>
        public static string MakeQuotedDelimString(string delim, string quote, params string[] values)
        {
            return string.Join(delim, values.Select(v => quote + v + quote));
        }

        /// <summary>The entries joined by the delimiter; no list (msgpost without target folders) joins to "".</summary>
        public static string ListJoin(IEnumerable<string> list, string delim)
        {
            return list == null ? string.Empty : string.Join(delim, list);
        }

        public static string ListJoinAndQuote(IEnumerable list, string delim, string quote)
        {
            return string.Join(delim, list.Cast<object>().Select(v => quote + Convert.ToString(v, CultureInfo.InvariantCulture) + quote));
        }

        /// <summary>The list without repeats, first occurrence kept, order kept.</summary>
        public static List<string> GetDistinctList(List<string> list)
        {
            return list.Distinct().ToList();
        }

        #endregion

        #region Bits and booleans

        /// <summary>The bit set with the given bit numbers set.</summary>
        public static long BitSum(int[] bits)
        {
            long sum = 0;
            foreach (int b in bits)
                sum |= 1L << b;
            return sum;
        }

        /// <summary>The bit set plus the given bit numbers.</summary>
        public static long BitsAdd(long value, int[] bits)
        {
            return value | BitSum(bits);
        }

        public static long BitsAdd(long value, int bit)
        {
            return value | (1L << bit);
        }

        /// <summary>True when bit number <paramref name="bit"/> is set in the value.</summary>
        public static bool BitIsSet(long value, long bit)
        {
            return (value & (1L << (int)bit)) != 0;
        }

        /// <summary>"1" for true, "0" for false, as booleans are stored.</summary>
        public static string BoolToStr(bool value)
        {
            return value ? "1" : "0";
        }

        /// <summary>
        /// "1", "true", "yes", "on" (any case) and any other nonzero number are true; everything else,
        /// empty and null included, is false.
        /// </summary>
        public static bool StrToBool(object value)
        {
            string s = Convert.ToString(value, CultureInfo.InvariantCulture)?.Trim() ?? string.Empty;
            switch (s.ToLowerInvariant())
            {
                case "true":
                case "yes":
                case "on":
                    return true;
            }
            return double.TryParse(s, NumberStyles.Any, CultureInfo.InvariantCulture, out double d) && d != 0;
        }

        public static bool IntToBool(int value)
        {
            return value != 0;
        }

        public static bool IsAlphaNum(string value)
        {
            return !string.IsNullOrEmpty(value) && value.All(char.IsLetterOrDigit);
        }

        #endregion

        #region Console and dates

        public static void SetConsoleToUTF8()
        {
            try
            {
                Console.OutputEncoding = new UTF8Encoding(false);
            }
            catch (IOException)
            {
                // no console attached
            }
        }

        /// <summary>A date as "yyyy-MM-dd HH:mm:ss".</summary>
        public static string MakeStandardTimeDate(DateTime value)
        {
            return value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
        }

        #endregion

        #region Organization texts and URLs

        /// <summary>
        /// The part of a multi-language text for the current language. Such texts hold parts marked
        /// "[lang:xx]..." (one per language); the current language's part is taken, else the
        /// default language's, else the text before the first marker. Text without markers is returned as it is.
        /// </summary>
        public string GetSubstrForLang(string text)
        {
            if (string.IsNullOrEmpty(text) || text.IndexOf("[lang:", StringComparison.OrdinalIgnoreCase) < 0)
                return text ?? string.Empty;
            var parts = Regex.Split(text, @"\[lang:([A-Za-z\-]+)\]", RegexOptions.IgnoreCase);
            string current = m_globs?.objI11N?.GetLang() ?? SILI11N.DEFAULT_LANG;
            string fallback = null;
            for (int i = 1; i + 1 < parts.Length; i += 2)
            {
                if (string.Equals(parts[i], current, StringComparison.OrdinalIgnoreCase))
                    return parts[i + 1];
                if (string.Equals(parts[i], SILI11N.DEFAULT_LANG, StringComparison.OrdinalIgnoreCase))
                    fallback = parts[i + 1];
            }
            return fallback ?? parts[0];
        }

        /// <summary>
        /// A folder path in the form the folders table stores ("/A/B": forward slashes, one leading
        /// slash, no trailing one); an empty path stays empty.
        /// </summary>
        public string NormalizeFolderPath(string path, bool reserved)
        {
            if (string.IsNullOrWhiteSpace(path))
                return string.Empty;
            return "/" + path.Replace('\\', '/').Trim().Trim('/');
        }

        /// <summary>
        /// The XML turned into text by an XSL template of the template folder (XSLPath, else the
        /// settings' XSLPathRoot; the current language's subfolder first). "" when the template is
        /// missing or fails.
        /// </summary>
        public string XMerge(string xml, string xslFile)
        {
            try
            {
                string root = string.IsNullOrEmpty(XSLPath) ? SystemSettings.XSLPathRoot : XSLPath;
                string path = Path.Combine(root, m_globs?.objI11N?.GetLang() ?? string.Empty, xslFile);
                if (!File.Exists(path))
                    path = Path.Combine(root, xslFile);
                var transform = new System.Xml.Xsl.XslCompiledTransform();
                transform.Load(path);
                using (var reader = System.Xml.XmlReader.Create(new StringReader(xml)))
                using (var writer = new StringWriter(CultureInfo.InvariantCulture))
                {
                    transform.Transform(reader, null, writer);
                    return writer.ToString();
                }
            }
            catch (Exception ex)
            {
                m_globs?.objDebug?.Log(LogLev.Error, "SILUtility.XMerge: template " + xslFile + ": " + ex.Message);
                return string.Empty;
            }
        }

        /// <summary>The file name of a command line's program (the first word, or the quoted first part).</summary>
        public string GetBaseFilename(string commandLine)
        {
            string cmd = (commandLine ?? string.Empty).Trim();
            string program;
            if (cmd.StartsWith("\"", StringComparison.Ordinal))
            {
                int end = cmd.IndexOf('"', 1);
                program = end < 0 ? cmd.Substring(1) : cmd.Substring(1, end - 1);
            }
            else
            {
                int space = cmd.IndexOf(' ');
                program = space < 0 ? cmd : cmd.Substring(0, space);
            }
            int slash = program.LastIndexOfAny(new[] { '\\', '/' });
            return slash < 0 ? program : program.Substring(slash + 1);
        }

        /// <summary>
        /// The address users reach the site at: the organization's base URL when it has one, else the
        /// server's (registry BaseURL), with the trailing slash removed.
        /// </summary>
        public string GetURLHuman(string orgBaseUrl)
        {
            string url = string.IsNullOrEmpty(orgBaseUrl) ? RegUtility.GetSILRegValueDef("BaseURL", string.Empty) : orgBaseUrl;
            return url.TrimEnd('/');
        }

        #endregion

        #region Result codes (40 success, 30 warning, 20 error, 10 fatal; lower is worse)

        public bool IsWorseThan(ref int code, ref int reference)
        {
            return code < reference;
        }

        public int WorseOf(int a, int b)
        {
            return Math.Min(a, b);
        }

        public int LesserOf(int a, int b)
        {
            return Math.Min(a, b);
        }

        #endregion

        #region Macros of directory entries

        /// <summary>How ProcessMacros takes an entry's values: trimmed, and only an attribute's first value (else all, joined by ", ").</summary>
        [Flags]
        public enum ProcessMacros_UseMask
        {
            None = 0,
            TrimValues = 1,
            FirstValueOnly = 4,
            All = TrimValues | FirstValueOnly,
        }

        /// <summary>The names of the [macros] in the text, lower case, each once, in order.</summary>
        public static ArrayList GetMacroList(string text)
        {
            var list = new ArrayList();
            foreach (Match m in Regex.Matches(text ?? string.Empty, @"\[([^\[\]]+)\]"))
            {
                string name = m.Groups[1].Value.ToLowerInvariant();
                if (!list.Contains(name))
                    list.Add(name);
            }
            return list;
        }

        /// <summary>True when the text is one [macro] and nothing else.</summary>
        public static bool ValueIsSingleMacro(string text)
        {
            return !string.IsNullOrEmpty(text) && Regex.IsMatch(text, @"^\[[^\[\]]+\]$");
        }

        /// <summary>
        /// The template with each [macro] replaced by the entry's attribute of that name (any case;
        /// attribute values may be single values or arrays). A macro the entry lacks gives "".
        /// </summary>
        public string ProcessMacros(string template, Hashtable values, ProcessMacros_UseMask mask = ProcessMacros_UseMask.None)
        {
            if (string.IsNullOrEmpty(template))
                return string.Empty;
            return Regex.Replace(template, @"\[([^\[\]]+)\]", m =>
            {
                string name = m.Groups[1].Value;
                object value = null;
                if (values != null)
                    foreach (DictionaryEntry e in values)
                        if (string.Equals(Convert.ToString(e.Key, CultureInfo.InvariantCulture), name, StringComparison.OrdinalIgnoreCase))
                        {
                            value = e.Value;
                            break;
                        }
                IEnumerable<string> parts = value is string || value == null
                    ? new[] { Convert.ToString(value, CultureInfo.InvariantCulture) ?? string.Empty }
                    : value is IEnumerable list ? list.Cast<object>().Select(o => Convert.ToString(o, CultureInfo.InvariantCulture)) : new[] { Convert.ToString(value, CultureInfo.InvariantCulture) };
                if ((mask & ProcessMacros_UseMask.TrimValues) != 0)
                    parts = parts.Select(p => p.Trim());
                if ((mask & ProcessMacros_UseMask.FirstValueOnly) != 0)
                    parts = parts.Take(1);
                return string.Join(", ", parts);
            });
        }

        /// <summary>
        /// Whether an item (a group name) passes the comma-separated masks (* and ? wildcards, any
        /// case) under the rule: "0" the masks exclude, "1" only the masks are allowed, any other rule
        /// allows everything.
        /// </summary>
        public bool ItemAllowedByMask(string item, string masks, string rule)
        {
            bool matches = (masks ?? string.Empty).Split(',').Select(m => m.Trim()).Where(m => m.Length > 0)
                .Any(m => Regex.IsMatch(item ?? string.Empty, "^" + Regex.Escape(m).Replace("\\*", ".*").Replace("\\?", ".") + "$", RegexOptions.IgnoreCase));
            switch (rule)
            {
                case "0": return !matches;
                case "1": return matches;
                default: return true;
            }
        }

        /// <summary>One field (CN, O, ...) of a certificate subject such as "CN=Jane, O=Example" ("" when absent).</summary>
        public string ExtractFieldFromCertSubject(string subject, string field)
        {
            foreach (Match m in Regex.Matches(subject ?? string.Empty, @"(?:^|,)\s*([A-Za-z0-9.]+)\s*=\s*(""(?:[^""]|"""")*""|[^,]*)"))
                if (string.Equals(m.Groups[1].Value, field, StringComparison.OrdinalIgnoreCase))
                {
                    string v = m.Groups[2].Value.Trim();
                    return v.StartsWith("\"") && v.EndsWith("\"") && v.Length > 1 ? v.Substring(1, v.Length - 2).Replace("\"\"", "\"") : v;
                }
            return string.Empty;
        }

        /// <summary>The certificates held in an entry's attribute (DER values; values that are no certificate are skipped).</summary>
        public System.Security.Cryptography.X509Certificates.X509Certificate[] GetCertsFromLDAPUserHash(Hashtable user, string field)
        {
            var certs = new List<System.Security.Cryptography.X509Certificates.X509Certificate>();
            object value = null;
            if (user != null && !string.IsNullOrEmpty(field))
                value = user[field.ToLowerInvariant()] ?? user[field];
            IEnumerable values = value is byte[] single ? new object[] { single } : value as IEnumerable;
            if (values != null && !(value is string))
                foreach (object v in values)
                    if (v is byte[] der)
                    {
                        try { certs.Add(new System.Security.Cryptography.X509Certificates.X509Certificate(der)); }
                        catch (System.Security.Cryptography.CryptographicException) { }
                    }
            return certs.ToArray();
        }

        /// <summary>
        /// A random password for a new user: at least the organization's length (and 12), with upper
        /// and lower case letters, digits and, for a strength above 0, other characters; never holding
        /// the username.
        /// </summary>
        public string MakeRandomPassword(string username, string length, string strength)
        {
            int.TryParse(length, out int len);
            int.TryParse(strength, out int str);
            len = Math.Max(len, 12);
            const string lower = "abcdefghijkmnopqrstuvwxyz", upper = "ABCDEFGHJKLMNPQRSTUVWXYZ", digits = "23456789", other = "!#$%*+-=?@_";
            string all = lower + upper + digits + (str > 0 ? other : string.Empty);
            while (true)
            {
                var sb = new StringBuilder();
                sb.Append(lower[(int)ValvoVex.DMZ.Core.Cryptography.RNG.GenerateRandomInt(lower.Length)]);
                sb.Append(upper[(int)ValvoVex.DMZ.Core.Cryptography.RNG.GenerateRandomInt(upper.Length)]);
                sb.Append(digits[(int)ValvoVex.DMZ.Core.Cryptography.RNG.GenerateRandomInt(digits.Length)]);
                if (str > 0)
                    sb.Append(other[(int)ValvoVex.DMZ.Core.Cryptography.RNG.GenerateRandomInt(other.Length)]);
                while (sb.Length < len)
                    sb.Append(all[(int)ValvoVex.DMZ.Core.Cryptography.RNG.GenerateRandomInt(all.Length)]);
                string pw = sb.ToString();
                if (string.IsNullOrEmpty(username) || pw.IndexOf(username, StringComparison.OrdinalIgnoreCase) < 0)
                    return pw;
            }
        }

        #endregion

        #region Licence

        /// <summary>
        /// Whether the licence allows the feature, with the licence's limit for it (for example the
        /// number of licensed users), the days left and its serial. The licence (registry LicenseType
        /// 1 = key, 2 = file) is read through Core's decoders; without a valid licence the answer is no.
        /// </summary>
        public bool FeatureIsValid(int feature, ref string serial, ref int daysLeft, ref int limit)
        {
            bool production = false;
            string licSerial = string.Empty;
            int licLimit = 0, licDaysLeft = 0;
            bool valid;
            if (RegUtility.GetSILRegIntValue("LicenseType", 1) == 2)
            {
                var file = new ValvoVex.DMZ.Core.Win32.LicenseFileDecoder();
                valid = file.LoadFile(RegUtility.GetSILRegValueDef("LicenseFile", string.Empty)) == 0
                    && file.CheckFeature(feature, ref licLimit, ref licDaysLeft, ref production, ref licSerial) == 0;
            }
            else
            {
                var key = new ValvoVex.DMZ.Core.Win32.LicenseKeyDecoder();
                valid = key.LoadKey(RegUtility.GetSILRegValueDef("LicenseKey", string.Empty), 0) == 0
                    && key.CheckFeature(feature, ref licLimit, ref licDaysLeft, ref production, ref licSerial) == 0;
            }
            if (valid)
            {
                serial = licSerial;
                daysLeft = licDaysLeft;
                limit = licLimit;
            }
            return valid;
        }

        #endregion

        #region Mail

        /// <summary>Sends a plain-text mail (the short form).</summary>
        public int SendEmail(string sessionId, string toAddress, MailAddress from, string subject, string body)
        {
            string textBody = string.Empty, cc = string.Empty, bcc = string.Empty, replyTo = string.Empty, headers = string.Empty, errMsg = string.Empty;
            bool isHtml = false;
            return SendEmail(sessionId, toAddress, from, subject, ref body, ref textBody, ref isHtml, ref cc, ref bcc, ref replyTo, ref headers, ref errMsg, string.Empty, null, null, string.Empty);
        }

        /// <summary>
        /// Sends a mail through the SMTP server of the settings (EmailServer, EmailServerPort) to one
        /// or more addresses (separated by commas or semicolons), with an HTML or text body, an
        /// optional alternative text body, copies, reply address and a file attachment. Returns 40
        /// when sent, else 30 with <paramref name="errMsg"/> telling why.
        /// </summary>
        public int SendEmail(string sessionId, string toAddress, MailAddress from, string subject, ref string body, ref string textBody,
            ref bool isHtml, ref string cc, ref string bcc, ref string replyTo, ref string headers, ref string errMsg,
            string attachmentPath, object attachmentData, object attachmentName, string messageId)
        {
            errMsg = string.Empty;
            string[] recipients = SplitAddresses(toAddress);
            if (recipients.Length == 0)
            {
                errMsg = "No recipient address";
                return 30;
            }
            if (string.IsNullOrEmpty(RegUtility.GetSILRegValueDef("EmailServer", string.Empty)))
            {
                errMsg = "No SMTP server configured";
                return 30;
            }
            try
            {
                using (var message = new MailMessage())
                {
                    message.From = from;
                    foreach (string to in recipients)
                        message.To.Add(to);
                    foreach (string a in SplitAddresses(cc))
                        message.CC.Add(a);
                    foreach (string a in SplitAddresses(bcc))
                        message.Bcc.Add(a);
                    if (!string.IsNullOrEmpty(replyTo))
                        message.ReplyToList.Add(replyTo);
                    message.Subject = subject ?? string.Empty;
                    message.SubjectEncoding = Encoding.UTF8;
                    message.Body = body ?? string.Empty;
                    message.BodyEncoding = Encoding.UTF8;
                    message.IsBodyHtml = isHtml;
                    if (isHtml && !string.IsNullOrEmpty(textBody))
                        message.AlternateViews.Add(AlternateView.CreateAlternateViewFromString(textBody, Encoding.UTF8, "text/plain"));
                    if (!string.IsNullOrEmpty(attachmentPath) && File.Exists(attachmentPath))
                        message.Attachments.Add(new Attachment(attachmentPath));
                    SILEngine.SendMail(message);
                }
                return (int)ErrLev.eSuccess;
            }
            catch (Exception ex)
            {
                errMsg = "Unable to send mail to " + toAddress + ": " + ex.Message;
                m_globs?.objDebug?.Log(LogLev.Error, "SILUtility.SendEmail: " + errMsg);
                return (int)ErrLev.eWarning;
            }
        }

        private static string[] SplitAddresses(string list)
        {
            return (list ?? string.Empty).Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(a => a.Trim()).Where(a => a.Length > 0).ToArray();
        }

        #endregion

        #region New record IDs

        /// <summary>
        /// Sets <paramref name="newId"/> to one more than the highest ID in the table (1 for an empty
        /// table). Returns 40, or 10 when the table cannot be read.
        /// </summary>
        private int MakeNewID(string table, ref string newId)
        {
            string max = m_globs.objWrap.GetValue("SELECT MAX(ID) FROM " + table, "");
            if (max == SILDBWrap.ERROR_VALUE)
                return (int)SILConst.EXIT_ERROR;
            long.TryParse(max, out long n);
            newId = (n + 1).ToString(CultureInfo.InvariantCulture);
            return (int)SILConst.EXIT_SUCCESS;
        }

        public int MakeNewAuthSourceID(ref string newId) => MakeNewID("authsources", ref newId);

        public int MakeNewCertID(ref string newId) => MakeNewID("certinfo", ref newId);

        public int MakeNewExpirationPolicyID(ref string newId) => MakeNewID("expirationpolicies", ref newId);

        public int MakeNewPasswordPolicyID(ref string newId) => MakeNewID("passwordpolicies", ref newId);

        #endregion

        #region Random passwords

        private const string PasswordLetters = "abcdefghijkmnopqrstuvwxyzABCDEFGHJKLMNPQRSTUVWXYZ";
        private const string PasswordDigits = "23456789";

        /// <summary>
        /// A random password of letters and digits, between <paramref name="minLength"/> and
        /// <paramref name="maxLength"/> characters long, with at least one digit.
        /// </summary>
        public string MakeNewRandomPassword(ref int maxLength, ref int minLength)
        {
            int min = Math.Max(2, Math.Min(minLength, maxLength));
            int length = min + (int)RNG.GenerateRandomInt(Math.Max(maxLength, min) - min + 1);
            var sb = new StringBuilder(length);
            string all = PasswordLetters + PasswordDigits;
            for (int i = 0; i < length - 1; i++)
                sb.Append(all[(int)RNG.GenerateRandomInt(all.Length)]);
            sb.Insert((int)RNG.GenerateRandomInt(length), PasswordDigits[(int)RNG.GenerateRandomInt(PasswordDigits.Length)]);
            return sb.ToString();
        }

        /// <summary>A random passphrase for a new organization's key: 24 letters and digits.</summary>
        public string MakeRandomPassphrase()
        {
            int max = 24, min = 24;
            return MakeNewRandomPassword(ref max, ref min);
        }

        #endregion

        #region Field encryption

        /// <summary>Prefix that marks a field value encrypted with an organization key.</summary>
        public const string DB_CRYPT_FIELD_PREFIX = "#@";

        /// <summary>Encrypts a field value with the organization's key (Core crypto and the registry's org keys).</summary>
        public static string DBFieldEncryptByOrg(string value, int orgId)
        {
            if (string.IsNullOrEmpty(value))
                return string.Empty;
            var key = new OrgKeyRegistryProvider(new RegUtilityServiceWrapper()).GetOrgKey(orgId);
            return DB_CRYPT_FIELD_PREFIX + ValvoVex.DMZ.Core.Cryptography.Encryption.EncryptString(value, Convert.ToBase64String(key.KeyBytes));
        }

        /// <summary>Decrypts a field value of the current organization (see DBFieldDecryptByOrg).</summary>
        public string DBFieldDecrypt(string value)
        {
            return DBFieldDecryptByOrg(value, m_globs?.objUser?.InstID ?? 0);
        }

        /// <summary>
        /// Decrypts a field value stored encrypted with the organization's key: the database forms of
        /// Core's Encryption ("#%", "#@%", ...) or DBFieldEncryptByOrg's "#@" form. A value without
        /// such a prefix is plain and comes back as it is.
        /// </summary>
        public string DBFieldDecryptByOrg(string value, int orgId)
        {
            if (string.IsNullOrEmpty(value))
                return string.Empty;
            if (ValvoVex.DMZ.Core.Cryptography.Encryption.GetPrefixForEncryptedDatabaseValue(value) != null)
                return Encoding.UTF8.GetString(ValvoVex.DMZ.Core.Cryptography.Encryption.DecryptBytesForDatabase(value, orgId));
            if (!value.StartsWith(DB_CRYPT_FIELD_PREFIX, StringComparison.Ordinal))
                return value;
            var key = new OrgKeyRegistryProvider(new RegUtilityServiceWrapper()).GetOrgKey(orgId);
            return ValvoVex.DMZ.Core.Cryptography.Encryption.DecryptString(value.Substring(DB_CRYPT_FIELD_PREFIX.Length), Convert.ToBase64String(key.KeyBytes));
        }

        /// <summary>
        /// Decrypts a RADIUS secret stored by older versions. Those secrets were sealed with a key held
        /// hidden in the product, which is not available here: every call fails plainly.
        /// </summary>
        public string RADIUSDecrypt(string value)
        {
            if (string.IsNullOrEmpty(value))
                return string.Empty;
            throw new SILException("RADIUSDecrypt: the key for stored RADIUS secrets is not available");
        }

        #endregion
    }
}
