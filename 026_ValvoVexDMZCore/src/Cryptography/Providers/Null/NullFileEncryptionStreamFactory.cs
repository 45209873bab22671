/*
 * Creates encryption and decryption streams that share one set of factories: a null header
 * factory, a null symmetric algorithm factory sized to the one-byte transform, and the ValvoVex
 * hash algorithm factory. Encryption builds a header from the supplied key. Decryption obtains the
 * header from the base stream and a key provider. Both hand the header and the factories to
 * EncryptedStream with the matching mode.
 */
using System;
using System.Diagnostics.CodeAnalysis;

using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Cryptography.Contracts;
using ValvoVex.DMZ.Core.Cryptography.Providers.ValvoVex;

namespace ValvoVex.DMZ.Core.Cryptography.Providers.Null
{
	public sealed class NullFileEncryptionStreamFactory : IEncryptedStreamFactory
	{
		#region FIELDS

		private readonly IEncryptedMessageHeaderFactory _encryptedFileHeaderFactory;
		private readonly ISymmetricAlgorithmFactory _symmetricAlgorithmFactory;
		private readonly IHashAlgorithmFactory _hashAlgorithmFactory;

		#endregion

		#region CONSTRUCTORS

		public NullFileEncryptionStreamFactory()
		{
			_encryptedFileHeaderFactory = new NullEncryptedFileHeaderFactory();
			// Passing the transform's block-size constant keeps the algorithm factory and the
			// transform agreeing on one-byte blocks.
			_symmetricAlgorithmFactory = new NullSymmetricAlgorithmFactory(NullCryptoTransform.BLOCK_SIZE_BYTES);
			_hashAlgorithmFactory = new ValvoVexCryptoHashAlgorithmFactory();
		}

		#endregion

		#region IEncryptedStreamFactory Members

		/// <summary>
		/// The stream is returned undisposed, so the caller owns it and must dispose it.
		/// </summary>
		[SuppressMessage("Microsoft.Reliability", "CA2000:DisposeObjectsBeforeLosingScope")]
		public EncryptedStream GetEncryptionStream(FileHeaderStream baseStream, BaseKey baseKey)
		{
			var header = _encryptedFileHeaderFactory.Create(baseKey);
			return new EncryptedStream(
				baseStream: baseStream,
				encryptedMessageHeader: header,
				symmetricAlgorithmFactory: _symmetricAlgorithmFactory,
				hashAlgorithmFactory: _hashAlgorithmFactory,
				cryptoMode: EncryptedStream.CryptoMode.Encrypt);
		}

		[SuppressMessage("Microsoft.Reliability", "CA2000:DisposeObjectsBeforeLosingScope")]
		public EncryptedStream GetDecryptionStream(FileHeaderStream baseStream, Func<byte[], BaseKey> baseKeyProvider)
		{
			var header = _encryptedFileHeaderFactory.ReadFromStream(baseStream, baseKeyProvider);
			return new EncryptedStream(
				baseStream: baseStream,
				encryptedMessageHeader: header,
				symmetricAlgorithmFactory: _symmetricAlgorithmFactory,
				hashAlgorithmFactory: _hashAlgorithmFactory,
				cryptoMode: EncryptedStream.CryptoMode.Decrypt);
		}

		#endregion
	}
}
