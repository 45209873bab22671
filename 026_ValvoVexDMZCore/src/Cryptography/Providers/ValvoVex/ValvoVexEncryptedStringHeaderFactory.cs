/*
 * Chooses the string-header format. New headers are always the V2 format with a key id. Reading
 * consumes one byte from the stream and hands the rest to whichever header type claims that magic
 * byte, trying V2 first and then the older format.
 */
using System;
using System.IO;
using ValvoVex.DMZ.Cryptography.Contracts;

namespace ValvoVex.DMZ.Core.Cryptography.Providers.ValvoVex
{
    public sealed class ValvoVexEncryptedStringHeaderFactory : IEncryptedMessageHeaderFactory
    {
       

        #region IEncryptedMessageHeaderFactory Members

        public IEncryptedMessageHeader Create(BaseKey baseKey)
        {
            return new ValvoVexV2EncryptedStringHeader(baseKey);
        }

        public IEncryptedMessageHeader ReadFromStream(Stream stream, Func<byte[], BaseKey> baseKeyProvider)
        {
            // This byte is not pushed back. Each header's stream constructor puts it back in its
            // own buffer.
            var magicByte = stream.ReadByte();

            if (ValvoVexV2EncryptedStringHeader.MagicByteIsThisHeader(magicByte))
                return new ValvoVexV2EncryptedStringHeader(stream, baseKeyProvider);

            if (ValvoVexEncryptedStringHeader.MagicByteIsThisHeader(magicByte))
                return new ValvoVexEncryptedStringHeader(stream, baseKeyProvider);

            // This is reached for an unknown magic byte and also for end of stream, where ReadByte
            // returns -1.
            throw new ArgumentException("Invalid header: incorrect magic bytes");
        }

        #endregion IEncryptedMessageHeaderFactory Members
    }
}
