using System;
using System.Text;
using System.Runtime.InteropServices;

namespace AddToFarm
{
    /// <summary>
    /// Thin wrapper over the Win32 private profile (INI) functions in kernel32.
    /// </summary>
    static class INIUtility
    {
        [System.Runtime.InteropServices.DllImport("kernel32.dll")]
        private static extern bool WritePrivateProfileString(string lpAppName, string lpKeyName, string lpString, string lpFileName);

        [System.Runtime.InteropServices.DllImport("kernel32.dll")]
        private static extern int GetPrivateProfileString(string lpAppName, string lpKeyName, string lpDefault, StringBuilder lpReturnedString, int nSize, string lpFileName);

        public static bool WriteINIFileEntry(string Section, string Key, string Value, string Filepath)
        {
            return WritePrivateProfileString(Section, Key, Value, Filepath);
        }

        /// <summary>
        /// Read a key value out of an INI file section
        /// </summary>
        /// <param name="Section">Section to retrieve</param>
        /// <param name="Key">Key to retrieve</param>
        /// <param name="Filepath">Filepath to read within</param>
        /// <returns>String value if found, empty string if not found</returns>
        public static string ReadINIFileEntry(string Section, string Key, string Filepath)
        {
            // The 1024-character buffer caps a value; GetPrivateProfileString truncates longer
            // values to fit.
            StringBuilder sb = new StringBuilder(1024);
            // A return of zero means the key is missing or its value is empty, so both cases yield
            // an empty string.
            if (GetPrivateProfileString(Section, Key, string.Empty, sb, sb.Capacity, Filepath) > 0)
            {
                return sb.ToString();
            }

            return string.Empty;
        }
    }
}
