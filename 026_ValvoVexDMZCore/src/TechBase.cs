using System;
using System.Collections;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Xsl;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Base of the database connection class, and a home for the small text, file and date helpers
    /// that the tasks and reports share.
    /// </summary>
    public class TechBase
    {
        /// <summary>
        /// Prefix of a database value encrypted as single-byte (Latin-1) text.
        /// </summary>
        protected const string SIL_DB_CRYPT_FIELD_PREFIX = "@%";

        /// <summary>
        /// Prefix of a database value encrypted as UTF-8 text.
        /// </summary>
        protected const string SIL_DB_CRYPT_FIELD_PREFIX_UTF = "@!%";

        /// <summary>
        /// Name that messages of this provider start with.
        /// </summary>
        public string ProviderName { get; set; } = string.Empty;

        /// <summary>
        /// The version of the product.
        /// </summary>
        public static string TransferVersion
        {
            get { return AssemblyConstants.PRODUCT_VERSION; }
        }

        /// <summary>
        /// The key that decrypts prefixed database values. That key is one of the product's hidden
        /// keys and is not part of this tree: none is supplied, so such values fail to decrypt.
        /// </summary>
        protected string GetDBEncryptionKey()
        {
            return string.Empty;
        }

        public static string MachineName()
        {
            return Environment.MachineName;
        }

        /// <summary>
        /// True when the value reads as a number.
        /// </summary>
        public static bool IsNumeric(object value)
        {
            if (value == null || value is DBNull)
                return false;
            return double.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture).Trim(),
                NumberStyles.Any, CultureInfo.InvariantCulture, out _);
        }

        /// <summary>
        /// Appends the item to the list with the delimiter between, or returns the item alone when
        /// the list is empty.
        /// </summary>
        public static string DelimitAppend(string list, string item, string delimiter)
        {
            if (string.IsNullOrEmpty(list))
                return item;
            return list + delimiter + item;
        }

        /// <summary>
        /// Replaces every occurrence of find, ignoring case.
        /// </summary>
        public static string CIReplace(string text, string find, string replacement)
        {
            return text.CaseInsensitiveReplace(find, replacement);
        }

        public static int CountOccurancesOf(string text, string find)
        {
            if (string.IsNullOrEmpty(text) || string.IsNullOrEmpty(find))
                return 0;
            int count = 0;
            for (int pos = text.IndexOf(find, StringComparison.Ordinal); pos >= 0; pos = text.IndexOf(find, pos + find.Length, StringComparison.Ordinal))
                count++;
            return count;
        }

        /// <summary>
        /// Describes a password for a log without giving it away.
        /// </summary>
        public static string SafelyDescribePassword(string password)
        {
            if (password == null)
                return "(none)";
            if (password.Length == 0)
                return "(blank)";
            return "(" + password.Length + " characters)";
        }

        /// <summary>
        /// Escapes text for use inside XHTML/XML elements and attributes.
        /// </summary>
        public static string XHTMLClean(string text)
        {
            return text.XHTMLClean();
        }

        /// <summary>
        /// Reverses XHTMLClean.
        /// </summary>
        public static string XHTMLUnclean(string text)
        {
            if (string.IsNullOrEmpty(text))
                return text;
            return text.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", "\"")
                .Replace("&#39;", "'").Replace("&apos;", "'").Replace("&amp;", "&");
        }

        /// <summary>
        /// Fills the date macros [yyyy], [yy], [mm], [dd], [hh], [tt] (minutes) and [ss] of the text
        /// from the current time.
        /// </summary>
        public static string ParseDateTimeMacro(string text)
        {
            return ParseDateTimeMacro(text, DateTime.Now);
        }

        /// <summary>
        /// Fills the date macros [yyyy], [yy], [mm], [dd], [hh], [tt] (minutes) and [ss] of the text
        /// from the given time.
        /// </summary>
        public static string ParseDateTimeMacro(string text, DateTime when)
        {
            if (string.IsNullOrEmpty(text))
                return text;
            string result = text;
            result = result.CaseInsensitiveReplace("[yyyy]", when.ToString("yyyy", CultureInfo.InvariantCulture));
            result = result.CaseInsensitiveReplace("[yy]", when.ToString("yy", CultureInfo.InvariantCulture));
            result = result.CaseInsensitiveReplace("[mm]", when.ToString("MM", CultureInfo.InvariantCulture));
            result = result.CaseInsensitiveReplace("[dd]", when.ToString("dd", CultureInfo.InvariantCulture));
            result = result.CaseInsensitiveReplace("[hh]", when.ToString("HH", CultureInfo.InvariantCulture));
            result = result.CaseInsensitiveReplace("[tt]", when.ToString("mm", CultureInfo.InvariantCulture));
            result = result.CaseInsensitiveReplace("[ss]", when.ToString("ss", CultureInfo.InvariantCulture));
            return result;
        }

        /// <summary>
        /// Replaces every quoted literal ('...' or "...") of the query with a placeholder word and
        /// keeps the literal in the table under that word, so that the rest of the query can be
        /// checked on its own. Returns an empty string when a literal is not closed.
        /// </summary>
        public static string SafeQuoteString_Make(string query, ref Hashtable table, ref int index)
        {
            if (table == null)
                table = new Hashtable();
            var result = new StringBuilder();
            int pos = 0;
            while (pos < query.Length)
            {
                char c = query[pos];
                if (c != '\'' && c != '"')
                {
                    result.Append(c);
                    pos++;
                    continue;
                }
                char quote = c;
                int end = pos + 1;
                bool closed = false;
                while (end < query.Length)
                {
                    if (query[end] == '\\' && end + 1 < query.Length)
                    {
                        end += 2;
                        continue;
                    }
                    if (query[end] == quote)
                    {
                        if (end + 1 < query.Length && query[end + 1] == quote)
                        {
                            end += 2;
                            continue;
                        }
                        closed = true;
                        break;
                    }
                    end++;
                }
                if (!closed)
                    return string.Empty;
                index++;
                string token = "safequote" + index.ToString(CultureInfo.InvariantCulture);
                table[token] = query.Substring(pos, end - pos + 1);
                result.Append(token);
                pos = end + 1;
            }
            return result.ToString();
        }

        public static string ReadEntireFile(string path)
        {
            return File.ReadAllText(path);
        }

        public static void WriteStringToFile(string path, string text)
        {
            File.WriteAllText(path, text);
        }

        public static void AppendStringToFile(string path, string text)
        {
            // Text that already ends a line (040's repair files) gets no empty line after it.
            File.AppendAllText(path, text != null && text.EndsWith("\n") ? text : text + Environment.NewLine);
        }

        /// <summary>
        /// Transforms the XML with an XSL file of the templates folder (the language's own folder
        /// first), passing the language and organisation as parameters. Compiled stylesheets are
        /// kept in the cache. On failure returns an empty string and sets the error.
        /// </summary>
        public static string XslTransformWithFile(XmlReader input, string xslFile, string language, string orgId, Hashtable xslCache, ref string error)
        {
            try
            {
                string path = Path.Combine(SystemSettings.XSLPathRoot, language ?? string.Empty, xslFile);
                if (!File.Exists(path))
                    path = Path.Combine(SystemSettings.XSLPathRoot, xslFile);
                var transform = xslCache?[path] as XslCompiledTransform;
                if (transform == null)
                {
                    transform = new XslCompiledTransform();
                    transform.Load(path);
                    if (xslCache != null)
                        xslCache[path] = transform;
                }
                var arguments = new XsltArgumentList();
                arguments.AddParam("Language", string.Empty, language ?? string.Empty);
                arguments.AddParam("OrgID", string.Empty, orgId ?? string.Empty);
                using (var output = new StringWriter(CultureInfo.InvariantCulture))
                {
                    transform.Transform(input, arguments, output);
                    return output.ToString();
                }
            }
            catch (Exception ex)
            {
                error = ex.Message;
                return string.Empty;
            }
        }
    }
}
