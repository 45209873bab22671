// Stands in for the product's own COM security library "SNICOMSECLib" (coclass SNICOMSecAPI),
// which is Windows-only and not in the tree. Only the members that the tree calls are here.
// Windows-only operations (Schannel cipher suites, certificate store import, NTFS/registry ACLs)
// have nothing to do under Mono: they report that plainly through their return codes and GetError.
// The SSH key decoding of the original works with its own hidden key handling: it fails plainly.
using System;
using System.IO;

namespace SNICOMSECLib
{
    /// <summary>The COM interface of the security object.</summary>
    public interface ISNICOMSecAPI
    {
        int BCryptSetSSLCipherSuites(string cipherSuites);
        int SendCertFileToStore(int storeType, byte[] certData, int certDataLength, string fileExtension);
        string GetError();
        string DecodeSSHKey(string keyData, string passphrase, int outputFormat);
        string GetFingerPrintFromKey(string publicKey);
        string GetComputerName();
        string GetRightsToFileForUser(string path, string userName);
        int GrantDirectoryAccess(string path, string userName, int accessMask);
        int GrantRegistryAccess(string rootKey, string keyName, string userName, int accessMask);
    }

    /// <summary>The coclass interface, as a type library import names it.</summary>
    public interface SNICOMSecAPI : ISNICOMSecAPI
    {
    }

    /// <summary>The creatable class.</summary>
    public class SNICOMSecAPIClass : SNICOMSecAPI
    {
        /// <summary>ERROR_NOT_SUPPORTED, as Win32 reports it.</summary>
        private const int ErrorNotSupported = 50;

        private string _lastError = string.Empty;

        private int NotSupported(string what)
        {
            _lastError = what + " is not supported on this platform";
            return ErrorNotSupported;
        }

        public int BCryptSetSSLCipherSuites(string cipherSuites)
        {
            return NotSupported("Setting the system TLS cipher suite order");
        }

        public int SendCertFileToStore(int storeType, byte[] certData, int certDataLength, string fileExtension)
        {
            return NotSupported("Importing " + fileExtension + " data into the Windows certificate store");
        }

        public string GetError()
        {
            return _lastError;
        }

        public string DecodeSSHKey(string keyData, string passphrase, int outputFormat)
        {
            NotSupported("Decoding a stored SSH server key");
            throw new NotSupportedException(_lastError);
        }

        public string GetFingerPrintFromKey(string publicKey)
        {
            NotSupported("Fingerprinting an SSH server key");
            throw new NotSupportedException(_lastError);
        }

        public string GetComputerName()
        {
            _lastError = string.Empty;
            return Environment.MachineName;
        }

        /// <summary>
        /// Returns the rights mask as a decimal string, or "!" and an error code when the rights
        /// cannot be read (Windows access masks do not exist here).
        /// </summary>
        public string GetRightsToFileForUser(string path, string userName)
        {
            if (!Directory.Exists(path) && !File.Exists(path))
                return "!2"; // ERROR_FILE_NOT_FOUND
            return "!" + NotSupported("Reading Windows access rights");
        }

        public int GrantDirectoryAccess(string path, string userName, int accessMask)
        {
            if (!Directory.Exists(path))
                return 3; // ERROR_PATH_NOT_FOUND
            return NotSupported("Granting Windows directory access");
        }

        public int GrantRegistryAccess(string rootKey, string keyName, string userName, int accessMask)
        {
            return NotSupported("Granting Windows registry access");
        }
    }
}
