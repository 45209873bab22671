/*
 * Describes a serializable message header that carries the encryption key and IV, the plaintext
 * length and hash, and a busy flag; it can check a decrypted message against these values or
 * render itself as bytes.
 */
using System.Runtime.Serialization;

namespace ValvoVex.DMZ.Cryptography.Contracts
{
    public interface IEncryptedMessageHeader : ISerializable
    {
        int Length { get; }
        long MessageLength { get; set; }
        byte[] MessageHash { get; set; }
        int MessageHashLength { get; set; }
        bool IsBusy { get; set; }

        byte[] GetEncryptionKey();
        int GetEncryptionKeyLength();
        byte[] GetEncryptionInitVector();
        int GetEncryptionInitVectorLength();

        bool ValidateMessage(long actualMessageLength, byte[] actualMessageHash, out string reason);
        byte[] ToByteArray();
    }
}
