/*
 * Hands out ValvoVex.Crypto hash wrappers for MD5, SHA-1, SHA-256, SHA-384 and SHA-512. Each one
 * is a new instance built with the fixed crypto key from SecretProvider, so no hash object is
 * shared between callers, and each caller disposes what it receives.
 */
using ValvoVex.DMZ.Cryptography.Contracts;
using ValvoVex.Crypto.Contracts;
using ValvoVex.DMZ.Core.Cryptography.Providers;

namespace ValvoVex.DMZ.Core.Cryptography.Providers.ValvoVex
{
	public sealed class ValvoVexCryptoHashAlgorithmFactory : IHashAlgorithmFactory
	{
		#region IHashAlgorithmFactory Members

		public SerializableHashAlgorithm GetMd5()
		{
			return new global::ValvoVex.Crypto.Md5ValvoVexCrypto(
				SecretProvider.GetValvoVexCryptoKey());
		}

		public SerializableHashAlgorithm GetSha1()
		{
			return new global::ValvoVex.Crypto.Sha1ValvoVexCrypto(
				SecretProvider.GetValvoVexCryptoKey());
		}

		public SerializableHashAlgorithm GetSha256()
		{
			return new global::ValvoVex.Crypto.Sha256ValvoVexCrypto(
				SecretProvider.GetValvoVexCryptoKey());
		}

		public SerializableHashAlgorithm GetSha384()
		{
			return new global::ValvoVex.Crypto.Sha384ValvoVexCrypto(
				SecretProvider.GetValvoVexCryptoKey());
		}

		public SerializableHashAlgorithm GetSha512()
		{
			return new global::ValvoVex.Crypto.Sha512ValvoVexCrypto(
				SecretProvider.GetValvoVexCryptoKey());
		}

		#endregion
	}
}
