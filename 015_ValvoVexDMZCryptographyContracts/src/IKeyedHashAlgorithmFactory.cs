/*
 * Hands out serializable keyed hash algorithms, one method per HMAC variant, each built from the
 * key bytes the caller supplies.
 */
using ValvoVex.Crypto.Contracts;

namespace ValvoVex.DMZ.Cryptography.Contracts
{
    public interface IKeyedHashAlgorithmFactory
    {
        SerializableKeyedHashAlgorithm GetHmacMd5(byte[] hashKey);
        SerializableKeyedHashAlgorithm GetHmacSha1(byte[] hashKey);
        SerializableKeyedHashAlgorithm GetHmacSha256(byte[] hashKey);
        SerializableKeyedHashAlgorithm GetHmacSha384(byte[] hashKey);
        SerializableKeyedHashAlgorithm GetHmacSha512(byte[] hashKey);
    }
}
