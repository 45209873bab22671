/*
 * Symmetric algorithm whose encryptor and decryptor are both NullCryptoTransform, so any key and
 * IV are accepted and ignored. The legal key and block size ranges span every value from 0 upward
 * in steps of 1, and the block size comes from a byte count given to the constructor. Key and IV
 * generation throw NotSupportedException, so callers must supply their own values.
 */
using System;
using System.Security.Cryptography;

using ValvoVex.DMZ.Cryptography.Contracts;
using ValvoVex.Crypto.Contracts;

namespace ValvoVex.DMZ.Core.Cryptography.Providers.Null
{
	internal sealed class NullSymmetricAlgorithm : SerializableSymmetricAlgorithm
	{
		#region CONSTRUCTORS

		public NullSymmetricAlgorithm(Int32 blockSizeBytes)
		{
			// These are actually ignored by a null algorithm
			this.LegalKeySizesValue = new[]
				{
					new KeySizes(
						minSize: 0,
						maxSize: Int32.MaxValue,
						skipSize: 1)
				};

			this.LegalBlockSizesValue = new[]
				{
					new KeySizes(
						minSize: 0,
						maxSize: Int32.MaxValue,
						skipSize: 1)
				};

			// Converts bytes to the bits BlockSizeValue expects; with the one byte passed by
			// NullFileEncryptionStreamFactory this gives 8.
			this.BlockSizeValue = blockSizeBytes * 8;
		}

		#endregion

		#region SymmetricAlgorithm Members

		public override System.Security.Cryptography.ICryptoTransform CreateDecryptor(byte[] rgbKey, byte[] rgbIV)
		{
			return this.CreateSerializableDecryptor(rgbKey, rgbIV);
		}

		public override ISerializableCryptoTransform CreateSerializableDecryptor(Byte[] rgbKey, Byte[] rgbInitVector)
		{
			return new NullCryptoTransform();
		}

		public override System.Security.Cryptography.ICryptoTransform CreateEncryptor(byte[] rgbKey, byte[] rgbIV)
		{
			return this.CreateSerializableEncryptor(rgbKey, rgbIV);
		}

		public override ISerializableCryptoTransform CreateSerializableEncryptor(Byte[] rgbKey, Byte[] rgbInitVector)
		{
			return new NullCryptoTransform();
		}

		public override void GenerateIV()
		{
			throw new NotSupportedException("A null algorithm does not generate an IV.");
		}

		public override void GenerateKey()
		{
			throw new NotSupportedException("A null algorithm does not generate a key.");
		}

		#endregion
	}
}
