/*
 * Builds, parses and serializes the 12-byte V2 string header, with this layout: the magic byte
 * 0xE1, a fixed second byte, two hash bytes, a four-byte base-key id, and four random IV bytes.
 * The id lets a reader find the key. The stream constructor passes the stored id to the key
 * provider, and ToByteArray writes the key's IdBytes back. The cipher gets a 16-byte IV made by
 * repeating the four random bytes. The factory tests the magic byte and consumes it before calling
 * the stream constructor. ValidateMessage compares only the two stored hash bytes.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using ValvoVex.DMZ.Cryptography.Contracts;

namespace ValvoVex.DMZ.Core.Cryptography.Providers.ValvoVex
{
    [Serializable]
    internal sealed class ValvoVexV2EncryptedStringHeader : IEncryptedMessageHeader, ISerializable
    {

        #region Constants

        /// <summary>
        /// 1 magic + 1 second byte + 2 hash + 4 key id + 4 partial IV = 12.
        /// </summary>
        private const int HEADER_LENGTH = 12;

        const int BYTEOFFSET_MAGIC = 0;
        const int BYTEOFFSET_SECONDBYTE = 1;
        const int BYTEOFFSET_MESSAGEHASH = 2;
        const int BYTEOFFSET_BASEKEYID = 4;
        const int BYTEOFFSET_IV = 8;

        const int BYTELENGTH_MESSAGEHASH = 2;
        const int BYTELENGTH_BASEKEYID = 4;
        const int BYTELENGTH_PARTIALIV = 4;

        const int BYTELENGTH_IV = 16;

        const byte ENC_STRING_HEADER_MAGIC = 0xE1;
        const byte ENC_STRING_HEADER_SECONDBYTE = 0x00;

        #endregion Constants


        #region Properties

        public int Length { get { return HEADER_LENGTH; } }
        public long MessageLength { get; set; }
        public byte[] MessageHash { get; set; }
        public int MessageHashLength { get; set; }
        public bool IsBusy { get; set; }

        #endregion Properties


        #region Fields

        readonly BaseKey _key;
        readonly byte[] _iv;

        #endregion Fields


        #region Public methods

        /// <summary>
        /// The -1 that ReadByte returns at end of stream never matches, so an empty stream falls
        /// through to the next check in the factory.
        /// </summary>
        internal static bool MagicByteIsThisHeader(int magicByte)
        {
            return magicByte == ENC_STRING_HEADER_MAGIC;
        }


        /// <summary>
        /// Encryption-side constructor. The hash stays two zero bytes until set. The four IV bytes
        /// are drawn from a cryptographic random generator for each instance.
        /// </summary>
        public ValvoVexV2EncryptedStringHeader(BaseKey key)
        {
            _key = key;
            MessageHash = new byte[BYTELENGTH_MESSAGEHASH];
            _iv = new byte[BYTELENGTH_PARTIALIV];
            using (var rng = new RNGCryptoServiceProvider())
                rng.GetBytes(_iv);
        }

        /// <summary>
        /// Decryption-side constructor. The stream must be positioned just after the magic byte.
        /// </summary>
        public ValvoVexV2EncryptedStringHeader(Stream stream, Func<byte[], BaseKey> baseKeyProvider)
        {
            //the first byte of magic has already been consumed, so allocate a full buffer and put it back in place
            var buf = new byte[HEADER_LENGTH];
            buf[0] = ENC_STRING_HEADER_MAGIC;

            //now test for read length minus magic in it
            int read = stream.Read(buf, BYTEOFFSET_SECONDBYTE, HEADER_LENGTH - 1);
            // Anything under 11 bytes raises ArgumentException, including a partial read from a
            // stream that has more data.
            if (read < HEADER_LENGTH - 1)
                throw new ArgumentException("Invalid header: unable to read complete header");

            MessageHash = new ArraySegment<byte>(buf, BYTEOFFSET_MESSAGEHASH, BYTELENGTH_MESSAGEHASH).ToArray();

            // Bytes 4 to 7 of the header are copied out and passed to the provider, which picks
            // the key. Whatever it returns, null included, is stored as is.
            var baseKeyId = new ArraySegment<byte>(buf, BYTEOFFSET_BASEKEYID, BYTELENGTH_BASEKEYID).ToArray();
            _key = baseKeyProvider(baseKeyId);

            _iv = new ArraySegment<byte>(buf, BYTEOFFSET_IV, BYTELENGTH_PARTIALIV).ToArray();
        }

        /// <summary>
        /// Deserialization constructor. The names must match those written by GetObjectData.
        /// </summary>
        private ValvoVexV2EncryptedStringHeader(SerializationInfo info, StreamingContext context)
        {
            MessageLength = info.GetInt32("messageLength");
            MessageHash = (byte[])info.GetValue("messageHash", typeof(byte[]));
            MessageHashLength = info.GetInt32("messageHashLength");
            IsBusy = info.GetBoolean("isBusy");
            _key = (BaseKey)info.GetValue("key", typeof(BaseKey));
            _iv = (byte[])info.GetValue("iv", typeof(byte[]));
        }

        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("messageLength", MessageLength);
            info.AddValue("messageHash", MessageHash, typeof(byte[]));
            info.AddValue("messageHashLength", MessageHashLength);
            info.AddValue("isBusy", IsBusy);
            info.AddValue("key", _key, typeof(BaseKey));
            info.AddValue("iv", _iv, typeof(byte[]));
        }

        /// <summary>
        /// Return Initial Vector used for encryption
        /// </summary>
        /// <returns></returns>
        public byte[] GetEncryptionInitVector()
        {
            // The 4 stored bytes fill offsets 0, 4, 8 and 12. For example, AA BB CC DD becomes
            // that sequence repeated four times, 16 bytes in all.
            var iv = new byte[BYTELENGTH_IV];
            Array.Copy(_iv, 0, iv, 0, _iv.Length);
            Array.Copy(_iv, 0, iv, 4, _iv.Length);
            Array.Copy(_iv, 0, iv, 8, _iv.Length);
            Array.Copy(_iv, 0, iv, 12, _iv.Length);

            return iv;
        }
        /// <summary>
        /// Return Length of Initial Vector used for encryption
        /// </summary>
        /// <returns></returns>
        public int GetEncryptionInitVectorLength()
        {
            return BYTELENGTH_IV;
        }
        /// <summary>
        /// Return the encryption key
        /// </summary>
        /// <returns></returns>
        public byte[] GetEncryptionKey()
        {
            return _key.KeyBytes;
        }
        /// <summary>
        /// Return the length of the encryption key in bytes
        /// </summary>
        /// <returns></returns>
        public int GetEncryptionKeyLength()
        {
            return _key.KeyBytes.Length;
        }

        /// <summary>
        /// Only the first two bytes of actualMessageHash are compared with the stored two. A
        /// shorter array throws IndexOutOfRangeException, and actualMessageLength does not affect
        /// the result.
        /// </summary>
        public bool ValidateMessage(long actualMessageLength, byte[] actualMessageHash, out string reason)
        {
            reason = string.Empty;

            
            //Check that the message hash matches
            if ((actualMessageHash[0] != MessageHash[0]) ||
               (actualMessageHash[1] != MessageHash[1]))
            {
                reason = "Hash mismatch";
                return false;
            }

            return true;
        }

        /// <summary>
        /// Inverse of the stream constructor. _key.IdBytes must hold at least 4 bytes, and only its
        /// first 4 are written. MessageHash needs at least 2 bytes.
        /// </summary>
        public byte[] ToByteArray()
        {
            var result = new byte[Length];
            result[BYTEOFFSET_MAGIC] = ENC_STRING_HEADER_MAGIC;
            result[BYTEOFFSET_SECONDBYTE] = ENC_STRING_HEADER_SECONDBYTE;
            Array.Copy(MessageHash, 0, result, BYTEOFFSET_MESSAGEHASH, BYTELENGTH_MESSAGEHASH);
            Array.Copy(_key.IdBytes, 0, result, BYTEOFFSET_BASEKEYID, BYTELENGTH_BASEKEYID);
            Array.Copy(_iv, 0, result, BYTEOFFSET_IV, BYTELENGTH_PARTIALIV);
            return result;
        }


        #endregion Public methods
    }
}
