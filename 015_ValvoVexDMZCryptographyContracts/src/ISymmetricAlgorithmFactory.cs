/*
 * Supplies the serializable symmetric algorithm that EncryptedStream builds its encryptor and
 * decryptor from.
 */
using ValvoVex.Crypto.Contracts;

namespace ValvoVex.DMZ.Cryptography.Contracts
{
    public interface ISymmetricAlgorithmFactory
    {
        SerializableSymmetricAlgorithm GetSymmetricAlgorithm();
    }
}
