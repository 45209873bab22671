using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Helpers of the machine interface.</summary>
    public partial class SILUtility
    {
        /// <summary>An empty element.</summary>
        public static string MakeTag(string name)
        {
            return MakeTag(name, string.Empty);
        }

        /// <summary>An element whose text is kept as character data.</summary>
        public static string MakeCDataTag(string name, string value)
        {
            return "<" + name + "><![CDATA[" + (value ?? string.Empty).Replace("]]>", "]]]]><![CDATA[>") + "]]></" + name + ">";
        }

        /// <summary>Text (as read from a file, one character a byte) in Base64.</summary>
        public static string MakeBase64String(string contents)
        {
            return Convert.ToBase64String(Encoding.GetEncoding("ISO-8859-1").GetBytes(contents ?? string.Empty));
        }

        /// <summary>True when the value equals one of the items (compared as text, so "2" matches 2).</summary>
        public static bool InList(object value, IEnumerable items)
        {
            string v = Convert.ToString(value, CultureInfo.InvariantCulture);
            foreach (object item in items)
                if (string.Equals(v, Convert.ToString(item, CultureInfo.InvariantCulture), StringComparison.Ordinal))
                    return true;
            return false;
        }

        /// <summary>
        /// Splits "folder ID[,path hash]" (the form a folder reference takes when the folder is
        /// reached through a path) into the folder ID and the path hash.
        /// </summary>
        public static void SplitFolderIDAndPathHash(string value, ref string folderId, ref string pathHash)
        {
            string v = value ?? string.Empty;
            int comma = v.IndexOf(',');
            folderId = comma < 0 ? v : v.Substring(0, comma);
            pathHash = comma < 0 ? string.Empty : v.Substring(comma + 1);
        }

        /// <summary>True for the pages that ask for the caller's client certificate (the *cc.aspx pages).</summary>
        public bool CurrentPageChecksClientCert(string page)
        {
            string p = (page ?? string.Empty).ToLowerInvariant();
            return p == "machinecc.aspx" || p == "humancc.aspx";
        }

        /// <summary>The trimmed, non-empty parts of a delimited string.</summary>
        public ArrayList DelimitedString2ArrayList(string value, string delimiter)
        {
            var list = new ArrayList();
            foreach (string part in (value ?? string.Empty).Split(new[] { delimiter }, StringSplitOptions.None))
                if (part.Trim().Length > 0)
                    list.Add(part.Trim());
            return list;
        }

        /// <summary>Whether the text is a whole number from min to max inclusive.</summary>
        public bool isValidValueInRange(string value, long min, long max) =>
            long.TryParse(value, NumberStyles.None, CultureInfo.InvariantCulture, out long n) && n >= min && n <= max;

        /// <summary>
        /// A recipient entry "role:type:name" as { role, type, name }; "type:name" is a TO entry and
        /// a bare name a TO user.
        /// </summary>
        public string[] SplitUserlistEntry(string entry)
        {
            string[] parts = (entry ?? string.Empty).Split(new[] { ':' }, 3);
            if (parts.Length == 3)
                return parts;
            if (parts.Length == 2)
                return new[] { "to", parts[0], parts[1] };
            return new[] { "to", "user", parts[0] };
        }

        /// <summary>The encoding of a file's text: UTF-8 when bit 3 of its MiscBitField is set, else ANSI.</summary>
        public Encoding MiscBitFieldToCharset(object miscBitField) =>
            BitIsSet(Convert.ToInt64(miscBitField, CultureInfo.InvariantCulture), 3) ? ValvoVex.DMZ.Core.Constants.Utf8Encoding : ValvoVex.DMZ.Core.Constants.AnsiEncoding;

        /// <summary>Each entry as an element named by its key.</summary>
        public string HashTable2XML(SILDictionary<string, string> values)
        {
            var sb = new StringBuilder();
            foreach (KeyValuePair<string, string> kv in values)
                MakeTag(sb, kv.Key, kv.Value);
            return sb.ToString();
        }

        /// <summary>Whether the licence allows the feature, with the licence's serial.</summary>
        public virtual bool FeatureIsValid(int feature, ref string serial)
        {
            int daysLeft = 0, limit = 0;
            return FeatureIsValid(feature, ref serial, ref daysLeft, ref limit);
        }
    }

    /// <summary>List tests on text (transaction names and the like).</summary>
    public static class SILStringExtensions
    {
        public static bool InList(this string value, params string[] items)
        {
            return items.Contains(value);
        }
    }

    /// <summary>Interface codes of a session (activesessions, session value MyInterfaceCode).</summary>
    public static class SILInterfaceCodes
    {
        public const int WebAccess = 10;
        public const int SFTPLegacy = 11;
        public const int SFTPHIPAA = 12;
    }

    /// <summary>Licence features checked by the site.</summary>
    public static class SILFeature
    {
        public const int SFTP = 3;
    }

    /// <summary>Values of the organization's MessageUI setting.</summary>
    public enum SILDBValue_MessageUI
    {
        Off_Disabled = 0,
        On = 1
    }
}
