using System.Text;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Values shared across the core: the registry root of the SIL settings and the two text
    /// encodings that stored values use.
    /// </summary>
    public static class Constants
    {
        /// <summary>
        /// Registry key of the SIL settings, with the trailing separator that subkey names follow.
        /// </summary>
        public const string SIL_REG_ROOT = @"HKEY_LOCAL_MACHINE\SOFTWARE\Standard Networks\siLock\";

        /// <summary>
        /// The single-byte encoding of older stored values (Latin-1).
        /// </summary>
        public static readonly Encoding AnsiEncoding = Encoding.GetEncoding("ISO-8859-1");

        /// <summary>
        /// The encoding of newer stored values.
        /// </summary>
        public static readonly Encoding Utf8Encoding = Encoding.UTF8;
    }
}
