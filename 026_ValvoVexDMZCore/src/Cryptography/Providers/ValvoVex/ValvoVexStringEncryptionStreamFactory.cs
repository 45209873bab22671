/*
 * Creates EncryptedStream wrappers for strings, using the string-header factory with one fixed
 * symmetric and hash algorithm factory. Encryption creates a new header from the key. Decryption
 * first reads the header from the base stream, so the EncryptedStream starts on the payload.
 */
using System;
using System.IO;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Cryptography.Contracts;

namespace ValvoVex.DMZ.Core.Cryptography.Providers.ValvoVex
{

    public sealed class ValvoVexStringEncryptionStreamFactory : IEncryptedStreamFactory
    {

        readonly IEncryptedMessageHeaderFactory _encryptedHeaderFactory;
        readonly ISymmetricAlgorithmFactory _symmetricAlgorithmFactory;
        readonly IHashAlgorithmFactory _hashAlgorithmFactory;

        #region Constructor

        public ValvoVexStringEncryptionStreamFactory()
        {
            _encryptedHeaderFactory = new ValvoVexEncryptedStringHeaderFactory();
            _symmetricAlgorithmFactory = new ValvoVexCryptoSymmetricAlgorithmFactory();
            _hashAlgorithmFactory = new ValvoVexCryptoHashAlgorithmFactory();
        }

        #endregion Constructor


        #region IStreamFactory Members

        public EncryptedStream GetEncryptionStream(FileHeaderStream baseStream, BaseKey baseKey)
        {
            var header = _encryptedHeaderFactory.Create(baseKey);
            // Unlike the file factory, the symmetric algorithm factory does not depend on the
            // header, since string headers record no algorithm.
            return new EncryptedStream(baseStream, header, _symmetricAlgorithmFactory, _hashAlgorithmFactory, EncryptedStream.CryptoMode.Encrypt);
        }

        /// <summary>
        /// The context argument is ignored. This overload behaves exactly like the one above.
        /// </summary>
        public EncryptedStream GetEncryptionStream(FileHeaderStream baseStream, BaseKey baseKey, object context)
        {
            return GetEncryptionStream(baseStream, baseKey);
        }

        public EncryptedStream GetDecryptionStream(FileHeaderStream baseStream, Func<byte[], BaseKey> baseKeyProvider)
        {
            // This advances baseStream past the header bytes. A bad magic byte or a short header
            // throws before any stream is built.
            var header = _encryptedHeaderFactory.ReadFromStream(baseStream, baseKeyProvider);
            return new EncryptedStream(baseStream, header, _symmetricAlgorithmFactory, _hashAlgorithmFactory, EncryptedStream.CryptoMode.Decrypt);
        }

        /// <summary>
        /// The context argument is ignored, as in the encryption overload.
        /// </summary>
        public EncryptedStream GetDecryptionStream(FileHeaderStream baseStream, Func<byte[], BaseKey> baseKeyProvider, object context)
        {
            return GetDecryptionStream(baseStream, baseKeyProvider);
        }

        #endregion
    }
}
