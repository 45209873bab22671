using System.Linq;
using System.Text;

namespace Priveren.InstallShield
{
    /// <summary>
    /// Static helpers for cleaning string values that the installer passes into its custom actions.
    /// </summary>
    class HelperFuncs
    {
        /// <summary>
        /// Fix the InstallShield 2 bug where strings are passed with extra junk after them.
        /// NOTE: This is not actually an exact science and may fail in the future if and when
        /// we we fix this issue. The easiest way to hit that bug is to pass the VAR to the
        /// custom action as a parameter instead of querying the table from inside the custom
        /// action
        /// </summary>
        /// <param name="strInstallShieldString">The installshield string to fix</param>
        /// <returns>The string without junk after it (assuming it needed to be fixed)</returns>
        internal static string FixInstallShieldString(string strInstallShieldString)
        {
            if (strInstallShieldString == null)
            {
                return "";
            }

            if (string.IsNullOrEmpty(strInstallShieldString))
            {
                return "";
            }

            // A leading null character means the whole value is junk, so an empty string is
            // returned instead of scanning it.
            if (strInstallShieldString[0] == '\0')
            {
                return "";
            }

            StringBuilder sbRealString = new StringBuilder();

            // Loop through and re-create the string, but only stop when it's finished
            // or until we hit the null byte
            foreach (char chTemp in strInstallShieldString)
            {
                // Break if we're done, we don't want to care about that junk on the end
                // of the string
                if (chTemp == '\0')
                {
                    // Everything after the first null character is dropped, so "abc\0xyz" becomes
                    // "abc".
                    break;
                }
                else
                {
                    // Re-add the text to the string
                    sbRealString.AppendFormat("{0}", chTemp);
                }
            }

            // Input with no null character comes back with the same characters it had.
            return sbRealString.ToString();
        }

    }
}
