using System;

using SNIENCRYPTIONLib;

namespace ValvoVex.DMZ.Core
{

    /// <summary>
    /// String encryption through the SNIEncryption COM object.
    /// </summary>
    public static class EncryptUtility
    {
        /// <summary>
        /// Each call creates and licenses a new COM instance, so no instance is shared between
        /// callers.
        /// </summary>
        private static SNIEncryptionAPIClass GetEncryptionInstance()
        {
            var enc = new SNIEncryptionAPIClass();
            enc.SetLicenseKey("LICENSE-KEY-PLACEHOLDER");
            return enc;
        }

        /// <summary>
        /// Returns an empty string when every attempt fails. Exceptions from the COM object are
        /// logged, not thrown.
        /// </summary>
        public static string Decrypt(string val, string key)
        {
            SNIEncryptionAPIClass sec = GetEncryptionInstance();
    
            string retval = String.Empty;

            // Sometimes we get a error from decryption when there's no apparent reason.
            // There was a realtime problem when secure pass from one machine to a DC
            // component would periodically fail on decrypt even though all the same code
            // in three other systems did not.  Hence...
            for (var i = 0; i < 20 && retval.Length == 0; i++)
            {
                try
                {
                    if (i > 0)
                    {
                        LogUtility.Log(LogLev.SomeDebug, "EncryptUtility.Decrypt: Attempting decrypt #" + (i + 1));
                    }
                    retval = sec.DecryptString(val, key);
                    // An empty result is treated as a failure. A value that decrypts to empty text
                    // therefore uses all 20 attempts and still returns empty.
                    if (retval.Length > 0)
                    {
                        break;
                    }
                    LogUtility.Log(LogLev.Warning, "EncryptUtility.Decrypt of '" + val + "' with " + key.Length + "-char key failed: " + sec.LastErrorString);
                }
                catch (Exception ex)
                {
                    LogUtility.Log(LogLev.Warning, "EncryptUtility.Decrypt of " + val + " caught exception: " + ex.Message);
                }
            }
            return retval;
        }

        /// <summary>
        /// There is no retry here, and COM exceptions reach the caller.
        /// </summary>
        public static string Encrypt(string val, string key)
        {
            SNIEncryptionAPIClass sec = GetEncryptionInstance();
            return sec.EncryptString(val, key);
        }

    }

}
