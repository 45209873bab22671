/*
 * Hands out serializable hash algorithm instances, one method per digest; EncryptedStream asks for
 * the SHA-1 one.
 */
using ValvoVex.Crypto.Contracts;

namespace ValvoVex.DMZ.Cryptography.Contracts
{
    public interface IHashAlgorithmFactory
    {
        SerializableHashAlgorithm GetMd5();
        SerializableHashAlgorithm GetSha1();
        SerializableHashAlgorithm GetSha256();
        SerializableHashAlgorithm GetSha384();
        SerializableHashAlgorithm GetSha512();
    }
}
