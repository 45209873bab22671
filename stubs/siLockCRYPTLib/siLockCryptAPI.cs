// Stands in for the product's own COM file-encryption library "siLockCRYPTLib" (interface
// siLockCryptAPI), which is Windows-only and not in the tree. Only the members that the tree calls
// through this interface are here; the server's crypto object (ValvoVex.DMZ.ClassLib.SILCrypt)
// implements it.
namespace siLockCRYPTLib
{
    /// <summary>The COM interface of the crypto object.</summary>
    public interface siLockCryptAPI
    {
        /// <summary>Starts encrypting into the data file of an organization; 0 on success.</summary>
        int EncryptToFileStart(string instId, string dataFilePath);

        /// <summary>Encrypts the first count bytes of buffer into the file; 0 on success.</summary>
        int EncryptToFileContinueArray(byte[] buffer, int count);

        /// <summary>Finishes the file; 0 on success.</summary>
        int EncryptToFileFinish();

        /// <summary>The text of the last error.</summary>
        string ErrorString { get; }

        /// <summary>The stored hash of a password for an organization.</summary>
        string CreatePWHashWithInst(string password, string instId);
    }
}
