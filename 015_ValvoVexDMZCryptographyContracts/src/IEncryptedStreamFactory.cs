/*
 * Builds EncryptedStream instances over a FileHeaderStream: encryption streams from a known
 * BaseKey, and decryption streams from a callback that returns the BaseKey for given bytes.
 */
using System;
using ValvoVex.DMZ.Application.Contracts.FileSystem;

namespace ValvoVex.DMZ.Cryptography.Contracts
{
    public interface IEncryptedStreamFactory
    {
        EncryptedStream GetEncryptionStream(FileHeaderStream baseStream, BaseKey baseKey);

        EncryptedStream GetDecryptionStream(FileHeaderStream baseStream, Func<byte[], BaseKey> baseKeyProvider);
    }
}
