// Stands in for the product's own COM string-encryption library "SNIENCRYPTIONLib" (coclass
// SNIEncryptionAPI), which is Windows-only and not in the tree. Only the members that the tree
// calls are here. Its cipher format and key handling are the component's own and are not rebuilt:
// every encrypt or decrypt call fails plainly, with the reason in LastErrorString.
using System;

namespace SNIENCRYPTIONLib
{
    /// <summary>The COM interface of the encryption object.</summary>
    public interface ISNIEncryptionAPI
    {
        void SetLicenseKey(string licenseKey);
        string EncryptString(string plainText, string key);
        string DecryptString(string cipherText, string key);
        string LastErrorString { get; }
    }

    /// <summary>The coclass interface, as a type library import names it.</summary>
    public interface SNIEncryptionAPI : ISNIEncryptionAPI
    {
    }

    /// <summary>The creatable class.</summary>
    public class SNIEncryptionAPIClass : SNIEncryptionAPI
    {
        private const string Unavailable = "The SNIEncryption component is not available on this platform";

        public string LastErrorString { get; private set; } = string.Empty;

        public void SetLicenseKey(string licenseKey)
        {
        }

        public string EncryptString(string plainText, string key)
        {
            LastErrorString = Unavailable;
            throw new NotSupportedException(Unavailable);
        }

        public string DecryptString(string cipherText, string key)
        {
            LastErrorString = Unavailable;
            throw new NotSupportedException(Unavailable);
        }
    }
}
