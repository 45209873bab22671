using System;
using System.Text;
using System.Text.RegularExpressions;

namespace ValvoVex.DMZ.Core
{
    public static class StringExtensions
    {
        /// <summary>
        /// Replaces every occurrence of find, ignoring case.
        /// </summary>
        public static string CaseInsensitiveReplace(this string text, string find, string replacement)
        {
            if (string.IsNullOrEmpty(text) || string.IsNullOrEmpty(find))
                return text;
            return Regex.Replace(text, Regex.Escape(find), (replacement ?? string.Empty).Replace("$", "$$"), RegexOptions.IgnoreCase);
        }

        /// <summary>
        /// Escapes text for use inside XHTML/XML elements and attributes.
        /// </summary>
        public static string XHTMLClean(this string text)
        {
            if (string.IsNullOrEmpty(text))
                return text;
            return text.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
                .Replace("\"", "&quot;").Replace("'", "&#39;");
        }

        /// <summary>
        /// Reverses the byte order of a hex string ("0A1B2C" becomes "2C1B0A"); spaces are dropped.
        /// </summary>
        public static string ReverseHexString(this string hex)
        {
            if (string.IsNullOrEmpty(hex))
                return hex;
            string digits = hex.Replace(" ", string.Empty);
            if (digits.Length % 2 != 0)
                digits = "0" + digits;
            var result = new StringBuilder(digits.Length);
            for (int i = digits.Length - 2; i >= 0; i -= 2)
                result.Append(digits, i, 2);
            return result.ToString();
        }

        /// <summary>
        /// Puts a space after every group of the given number of characters ("0A1B2C", 2 gives
        /// "0A 1B 2C").
        /// </summary>
        public static string AddSpaces(this string text, int groupLength)
        {
            if (string.IsNullOrEmpty(text) || groupLength <= 0)
                return text;
            var result = new StringBuilder();
            for (int i = 0; i < text.Length; i += groupLength)
            {
                if (i > 0)
                    result.Append(' ');
                result.Append(text, i, Math.Min(groupLength, text.Length - i));
            }
            return result.ToString();
        }
    }
}
