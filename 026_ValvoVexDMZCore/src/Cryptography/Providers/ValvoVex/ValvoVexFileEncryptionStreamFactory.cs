/*
 * Creates encrypting or decrypting EncryptedStream wrappers for files. The header comes from the
 * file header factory, either newly created for a key or read from the start of the base stream.
 * The cipher factory is then chosen from the algorithm recorded in that header. All streams share
 * one hash-algorithm factory built in the constructor.
 */
using System;
using System.IO;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Cryptography.Contracts;
using ValvoVex.DMZ.Core.Cryptography.Providers.Null;

namespace ValvoVex.DMZ.Core.Cryptography.Providers.ValvoVex
{

    public sealed class ValvoVexFileEncryptionStreamFactory : IEncryptedStreamFactory
    {

        readonly IEncryptedMessageHeaderFactory _encryptedFileHeaderFactory;
        readonly IHashAlgorithmFactory _hashAlgorithmFactory;

        #region Constructor

        public ValvoVexFileEncryptionStreamFactory()
        {
            _encryptedFileHeaderFactory = new ValvoVexEncryptedFileHeaderFactory();
            _hashAlgorithmFactory = new ValvoVexCryptoHashAlgorithmFactory();
        }

        #endregion Constructor


        #region IStreamFactory Members

        public EncryptedStream GetEncryptionStream(FileHeaderStream baseStream, BaseKey baseKey)
        {
            // The header is created here, but writing it is left to EncryptedStream.
            var header = _encryptedFileHeaderFactory.Create(baseKey);
            return GetEncryptedStream(baseStream, header, EncryptedStream.CryptoMode.Encrypt);
        }

        public EncryptedStream GetDecryptionStream(FileHeaderStream baseStream, Func<byte[], BaseKey> baseKeyProvider)
        {
            // This consumes the header bytes from baseStream, so the EncryptedStream built next
            // starts on the payload.
            var header = _encryptedFileHeaderFactory.ReadFromStream(baseStream, baseKeyProvider);
            return (GetEncryptedStream(baseStream, header, EncryptedStream.CryptoMode.Decrypt));
        }

        #endregion


        #region Private methods

        private EncryptedStream GetEncryptedStream(FileHeaderStream baseStream, IEncryptedMessageHeader header, EncryptedStream.CryptoMode mode)
        {
            // Only a ValvoVexEncryptedFileHeader carries the Algorithm field used below. Any other
            // header type raises ApplicationException naming its runtime type.
            var fileHeader = header as ValvoVexEncryptedFileHeader;
            if (null == fileHeader)
                throw new ApplicationException("Unexpected file header type " + header.GetType().Name);

            ISymmetricAlgorithmFactory symmetricAlgorithmFactory;
            // An Algorithm of None selects NullSymmetricAlgorithmFactory, sized with the header's
            // IV length. Any other value selects ValvoVexCryptoSymmetricAlgorithmFactory.
            if (fileHeader.Algorithm == ValvoVexEncryptedFileHeader.EncryptionAlgorithm.None)
            {
                symmetricAlgorithmFactory = new NullSymmetricAlgorithmFactory(header.GetEncryptionInitVectorLength());
            }
            else
            {
                symmetricAlgorithmFactory = new ValvoVexCryptoSymmetricAlgorithmFactory();
            }
            return new EncryptedStream(baseStream, header, symmetricAlgorithmFactory, _hashAlgorithmFactory, mode);
        }

        #endregion
    }
}
