using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Xsl;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Helpers of webpost.aspx: list tests, host permits, reply messages built from an XSL text.</summary>
    public partial class SILUtility
    {
        /// <summary>Whether the item is one of the entries of the list (separated by the character, any case, trimmed).</summary>
        public bool ItemIsInString(string list, char separator, string item)
        {
            return (list ?? string.Empty).Split(separator).Any(e => string.Equals(e.Trim(), (item ?? string.Empty).Trim(), StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Whether the address is matched by the permit's host entry: an address with * wildcards
        /// (10.1.*.*), a range (10.1.1.1-10.1.1.9) or a network in CIDR form (10.1.0.0/16).
        /// </summary>
        public bool isIPincluded(string ip, string mask)
        {
            mask = (mask ?? string.Empty).Trim();
            if (!IPAddress.TryParse(ip ?? string.Empty, out IPAddress address) || mask.Length == 0)
                return false;
            if (mask.Contains("/"))
            {
                string[] parts = mask.Split('/');
                if (!IPAddress.TryParse(parts[0], out IPAddress net) || !int.TryParse(parts[1], out int bits))
                    return false;
                byte[] a = address.GetAddressBytes(), n = net.GetAddressBytes();
                if (a.Length != n.Length)
                    return false;
                for (int i = 0; i < a.Length && bits > 0; i++, bits -= 8)
                {
                    int m = bits >= 8 ? 0xFF : (0xFF << (8 - bits)) & 0xFF;
                    if ((a[i] & m) != (n[i] & m))
                        return false;
                }
                return true;
            }
            if (mask.Contains("-"))
            {
                string[] parts = mask.Split('-');
                if (!IPAddress.TryParse(parts[0].Trim(), out IPAddress low) || !IPAddress.TryParse(parts[1].Trim(), out IPAddress high))
                    return false;
                string k = Key(address);
                return string.CompareOrdinal(k, Key(low)) >= 0 && string.CompareOrdinal(k, Key(high)) <= 0;
            }
            return Regex.IsMatch(ip, "^" + Regex.Escape(mask).Replace("\\*", "[0-9a-fA-F:.]*").Replace("\\?", ".") + "$");
        }

        private static string Key(IPAddress a) => string.Concat(a.GetAddressBytes().Select(b => b.ToString("x2", CultureInfo.InvariantCulture)));

        /// <summary>Whether the host name is matched by the permit's host entry (* and ? wildcards, any case).</summary>
        public bool isHostnameIncluded(string hostname, string mask)
        {
            if (string.IsNullOrEmpty(hostname) || string.IsNullOrEmpty(mask))
                return false;
            return Regex.IsMatch(hostname, "^" + Regex.Escape(mask.Trim()).Replace("\\*", ".*").Replace("\\?", ".") + "$", RegexOptions.IgnoreCase);
        }

        /// <summary>The XML turned into text by an XSL stylesheet given as text; "" when the stylesheet fails.</summary>
        public string XMerge2(string xml, string xsl)
        {
            try
            {
                var transform = new XslCompiledTransform();
                using (var xslReader = XmlReader.Create(new StringReader(xsl ?? string.Empty)))
                    transform.Load(xslReader);
                using (var reader = XmlReader.Create(new StringReader(xml ?? string.Empty)))
                using (var writer = new StringWriter(CultureInfo.InvariantCulture))
                {
                    transform.Transform(reader, null, writer);
                    return writer.ToString();
                }
            }
            catch (Exception ex) when (ex is XmlException || ex is XsltException)
            {
                m_globs?.objDebug?.Log(30, "SILUtility.XMerge2: " + ex.Message);
                return string.Empty;
            }
        }

        /// <summary>The text without a leading XML declaration.</summary>
        public string StripXMLHead(string text)
        {
            return Regex.Replace(text ?? string.Empty, @"^\s*<\?xml[^>]*\?>\s*", string.Empty);
        }

        /// <summary>
        /// Expands the placeholders the reply templates carry: ###P### a paragraph break, ###BR###
        /// a line break; as HTML, or as text line breaks when <paramref name="asHtml"/> is false.
        /// </summary>
        public string ExpandKruftTags(string text, bool asHtml)
        {
            return (text ?? string.Empty).Replace("###P###", asHtml ? "<p/>" : "\r\n\r\n").Replace("###BR###", asHtml ? "<br/>" : "\r\n");
        }

        /// <summary>
        /// The text of an HTML reply for a mail: line and paragraph breaks as line breaks, other
        /// tags taken out and entities decoded; with <paramref name="trim"/> surrounding blanks go.
        /// </summary>
        public string NonWebFormat(string html, bool trim)
        {
            string text = Regex.Replace(html ?? string.Empty, @"<\s*(br|p)\s*/?\s*>", "\r\n", RegexOptions.IgnoreCase);
            text = System.Web.HttpUtility.HtmlDecode(Regex.Replace(text, "<[^>]*>", string.Empty));
            return trim ? text.Trim() : text;
        }
    }

    public partial class SILSNIUtil
    {
        /// <summary>The host name of the address (reverse DNS), or "" when there is none.</summary>
        public string ReverseIPLookup(string ip)
        {
            try
            {
                return IPAddress.TryParse(ip ?? string.Empty, out IPAddress a) ? Dns.GetHostEntry(a).HostName : string.Empty;
            }
            catch (System.Net.Sockets.SocketException)
            {
                return string.Empty;
            }
        }
    }

    public partial class SILCrypt
    {
        /// <summary>The MD5 of the text's UTF-8 bytes as hex (spots a form posted twice in one session).</summary>
        public string DMZHashOfString(string text)
        {
            using (var md5 = System.Security.Cryptography.MD5.Create())
                return string.Concat(md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(text ?? string.Empty)).Select(b => b.ToString("x2", CultureInfo.InvariantCulture)));
        }
    }
}
