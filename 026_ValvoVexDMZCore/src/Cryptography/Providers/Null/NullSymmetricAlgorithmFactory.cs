/*
 * Each call returns a new NullSymmetricAlgorithm with the block size in bytes given to the
 * constructor; NullFileEncryptionStreamFactory passes NullCryptoTransform.BLOCK_SIZE_BYTES, which
 * is 1.
 */
using System;

using ValvoVex.DMZ.Cryptography.Contracts;
using ValvoVex.Crypto.Contracts;

namespace ValvoVex.DMZ.Core.Cryptography.Providers.Null
{
	public sealed class NullSymmetricAlgorithmFactory : ISymmetricAlgorithmFactory
	{
		#region FIELDS

		private readonly Int32 _blockSize;

		#endregion

		#region CONSTRUCTORS

		public NullSymmetricAlgorithmFactory(Int32 blockSize)
		{
			_blockSize = blockSize;
		}

		#endregion

		#region ISymmetricAlgorithmFactory Members

		public SerializableSymmetricAlgorithm GetSymmetricAlgorithm()
		{
			return new NullSymmetricAlgorithm(_blockSize);
		}

		#endregion
	}
}
