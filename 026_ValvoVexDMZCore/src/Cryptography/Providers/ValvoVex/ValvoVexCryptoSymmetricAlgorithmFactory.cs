/*
 * Each call returns a new AES wrapper from ValvoVex.Crypto, built with the fixed crypto key from
 * SecretProvider, so no algorithm instance is shared between callers.
 */
using ValvoVex.Crypto.Contracts;
using ValvoVex.DMZ.Cryptography.Contracts;
using ValvoVex.DMZ.Core.Cryptography.Providers;

namespace ValvoVex.DMZ.Core.Cryptography.Providers.ValvoVex
{
	public sealed class ValvoVexCryptoSymmetricAlgorithmFactory : ISymmetricAlgorithmFactory
	{
		#region ISymmetricAlgorithmFactory Members

		public SerializableSymmetricAlgorithm GetSymmetricAlgorithm()
		{
			return new global::ValvoVex.Crypto.AesValvoVexCrypto(
				SecretProvider.GetValvoVexCryptoKey());
		}

		#endregion
	}
}
