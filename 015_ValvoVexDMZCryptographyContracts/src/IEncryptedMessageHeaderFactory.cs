/*
 * Creates headers either fresh from a BaseKey or by reading one from a stream, resolving its key
 * through a callback.
 */
using System;
using System.IO;

namespace ValvoVex.DMZ.Cryptography.Contracts
{
    public interface IEncryptedMessageHeaderFactory
    {
        IEncryptedMessageHeader Create(BaseKey baseKey);
        IEncryptedMessageHeader ReadFromStream(Stream stream, Func<byte[], BaseKey> baseKeyProvider);
    }
}
