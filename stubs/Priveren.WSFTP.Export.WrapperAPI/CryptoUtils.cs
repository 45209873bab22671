// Stands in for the source FTP server's crypto wrapper "Priveren.WSFTP.Export.WrapperAPI" (CryptoUtils,
// CryptoType), a native library that is not in the tree. Only the members that 031 and 069 call are
// here. Each CryptoType names a key built into that server (its database connection string key, its
// password keys); those keys are not in the tree and are not rebuilt: every call fails plainly.
using System;

namespace Priveren.WSFTP.Export.WrapperAPI
{
    /// <summary>The keys of the source server that the callers name.</summary>
    public enum CryptoType
    {
        CRYPTO_DBCONN,
        Crypto_WSFTP6X_Key2,
        Crypto_WSFTP7X_SCK1,
        Crypto_WSFTP7X_SCK3,
        Type_WSFTP65,
        Type_WSFTP70,
    }

    public static class CryptoUtils
    {
        /// <summary>Decrypts with the server's default key.</summary>
        public static string DecryptString(string cipherText)
        {
            throw Unavailable("default");
        }

        public static string DecryptString(string cipherText, CryptoType type)
        {
            throw Unavailable(type.ToString());
        }

        public static string EncryptString(string plainText, CryptoType type)
        {
            throw Unavailable(type.ToString());
        }

        private static Exception Unavailable(string key)
        {
            return new NotSupportedException("The source server's crypto key " + key + " is not available: its crypto wrapper is not part of this build.");
        }
    }
}
