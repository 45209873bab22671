/*
 * Hands out ValvoVex.Crypto HMAC wrappers for MD5, SHA-1, SHA-256, SHA-384 and SHA-512. Each call
 * builds a new instance from two inputs: the fixed crypto key from SecretProvider, which is the
 * same for all, and the caller's hashKey, which is passed through untouched. The HMAC key is
 * therefore chosen per call while the crypto key never varies. No instance is shared between
 * calls.
 */
using ValvoVex.DMZ.Cryptography.Contracts;
using ValvoVex.Crypto.Contracts;
using ValvoVex.DMZ.Core.Cryptography.Providers;

namespace ValvoVex.DMZ.Core.Cryptography.Providers.ValvoVex
{
	public sealed class ValvoVexCryptoKeyedHashAlgorithmFactory : IKeyedHashAlgorithmFactory
	{
		#region IKeyedHashAlgorithmFactory Members

		public SerializableKeyedHashAlgorithm GetHmacMd5(byte[] hashKey)
		{
			return new global::ValvoVex.Crypto.HmacMd5ValvoVexCrypto(
				SecretProvider.GetValvoVexCryptoKey(), hashKey);
		}

		public SerializableKeyedHashAlgorithm GetHmacSha1(byte[] hashKey)
		{
			return new global::ValvoVex.Crypto.HmacSha1ValvoVexCrypto(
				SecretProvider.GetValvoVexCryptoKey(), hashKey);
		}

		public SerializableKeyedHashAlgorithm GetHmacSha256(byte[] hashKey)
		{
			return new global::ValvoVex.Crypto.HmacSha256ValvoVexCrypto(
				SecretProvider.GetValvoVexCryptoKey(), hashKey);
		}

		public SerializableKeyedHashAlgorithm GetHmacSha384(byte[] hashKey)
		{
			return new global::ValvoVex.Crypto.HmacSha384ValvoVexCrypto(
				SecretProvider.GetValvoVexCryptoKey(), hashKey);
		}

		public SerializableKeyedHashAlgorithm GetHmacSha512(byte[] hashKey)
		{
			return new global::ValvoVex.Crypto.HmacSha512ValvoVexCrypto(
				SecretProvider.GetValvoVexCryptoKey(), hashKey);
		}

		#endregion
	}
}
