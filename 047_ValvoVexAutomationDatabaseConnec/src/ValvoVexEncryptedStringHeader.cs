/*
 * Parses and builds the 8-byte header in front of an encrypted string. It holds a magic byte, a
 * fixed second byte, the first two bytes of the plaintext hash, and four bytes from which the
 * 16-byte IV is built. The constructor consumes the header from the stream, leaving the stream at
 * the ciphertext for EncryptedStream. After decryption, ValidateMessage checks the computed hash
 * against the two stored bytes, and ToByteArray writes the same layout back.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;

namespace ValvoVex.Automation.DatabaseConnectionProvider
{
    [Serializable]
    internal sealed class ValvoVexEncryptedStringHeader : IEncryptedMessageHeader, ISerializable
    {
        private const int HEADER_LENGTH = 8;
        private const int BYTEOFFSET_MAGIC = 0;
        private const int BYTEOFFSET_SECONDBYTE = 1;
        private const int BYTEOFFSET_MESSAGEHASH = 2;
        private const int BYTEOFFSET_IV = 4;

        private const int BYTELENGTH_MESSAGEHASH = 2;
        private const int BYTELENGTH_PARTIALIV = 4;
        private const int BYTELENGTH_IV = 16;

        // ENC_STRING_HEADER_MAGIC uniquely identifies the header we are decoding.
        private const byte ENC_STRING_HEADER_MAGIC = 0xE0;
        private const byte ENC_STRING_HEADER_SECONDBYTE = 0x00;

        public int Length => HEADER_LENGTH;
        public long MessageLength { get; set; }
        public byte[] MessageHash { get; set; }
        public int MessageHashLength { get; set; }
        public bool IsBusy { get; set; }

        private readonly byte[] _key;
        private readonly byte[] _iv;

        /// <summary>
        /// Constructor, reads a serialized header from the given stream.
        /// </summary>
        public ValvoVexEncryptedStringHeader(byte[] key, Stream stream)
        {
            _key = key;

            var buf = new byte[HEADER_LENGTH];
            // Fewer than 8 bytes read, or the wrong first two bytes, throws ArgumentException
            // before any decryption is attempted.
            if (stream.Read(buf, 0, HEADER_LENGTH) < HEADER_LENGTH)
                throw new ArgumentException("Invalid header: unable to read complete header");

            if (buf[BYTEOFFSET_MAGIC] != ENC_STRING_HEADER_MAGIC || buf[BYTEOFFSET_SECONDBYTE] != ENC_STRING_HEADER_SECONDBYTE)
                throw new ArgumentException("Invalid header: incorrect magic bytes");

            // Only two hash bytes are stored, so MessageHash here is a 2-byte prefix rather than a
            // full hash.
            MessageHash = new ArraySegment<byte>(buf, BYTEOFFSET_MESSAGEHASH, BYTELENGTH_MESSAGEHASH).ToArray();
            _iv = new ArraySegment<byte>(buf, BYTEOFFSET_IV, BYTELENGTH_PARTIALIV).ToArray();
        }

        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("messageLength", MessageLength);
            info.AddValue("messageHash", MessageHash, typeof(byte[]));
            info.AddValue("messageHashLength", MessageHashLength);
            info.AddValue("isBusy", IsBusy);
            info.AddValue("key", _key, typeof(byte[]));
            info.AddValue("iv", _iv, typeof(byte[]));
        }

        public byte[] GetEncryptionInitVector()
        {
            // Example: stored bytes 01 02 03 04 are copied to offsets 0, 4, 8 and 12, giving that
            // sequence repeated four times across all 16 bytes.
            var iv = new byte[BYTELENGTH_IV];

            Array.Copy(_iv, 0, iv, 0, _iv.Length);
            Array.Copy(_iv, 0, iv, 4, _iv.Length);
            Array.Copy(_iv, 0, iv, 8, _iv.Length);
            Array.Copy(_iv, 0, iv, 12, _iv.Length);

            return iv;
        }

        public int GetEncryptionInitVectorLength()
        {
            return BYTELENGTH_IV;
        }

        public byte[] GetEncryptionKey()
        {
            // Returns the array passed to the constructor itself, not a copy.
            return _key;
        }

        public int GetEncryptionKeyLength()
        {
            return _key.Length;
        }

        public bool ValidateMessage(long actualMessageLength, byte[] actualMessageHash, out String reason)
        {
            // Only the first two bytes of actualMessageHash are compared with the stored prefix,
            // so it needs at least two bytes.
            reason = String.Empty;
            // Can't compare MessageLength - we don't store it (only stored for binary encrypted files).

            if (actualMessageHash[0] != MessageHash[0] || actualMessageHash[1] != MessageHash[1])
            {
                reason = "Hash mismatch";
                return false;
            }

            return true;
        }

        /// <summary>
        /// Serialize header into byte array for writing to stream. Header data is not encrypted,
        /// modeled after SFT's CHashlet::SetBuffer.
        /// </summary>
        public byte[] ToByteArray()
        {
            // MessageHash needs at least two bytes and _iv four, or Array.Copy throws.
            var result = new byte[Length];

            result[0] = ENC_STRING_HEADER_MAGIC;
            result[1] = ENC_STRING_HEADER_SECONDBYTE;

            // only write the first two bytes of a 20-byte hash!
            Array.Copy(MessageHash, 0, result, 2, 2);
            Array.Copy(_iv, 0, result, 4, 4);

            return result;
        }
    }
}
