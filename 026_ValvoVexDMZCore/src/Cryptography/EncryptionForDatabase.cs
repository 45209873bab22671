using System;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Cryptography.Contracts;
using ValvoVex.DMZ.Core.Cryptography.Providers.ValvoVex;

namespace ValvoVex.DMZ.Core.Cryptography
{
    /// <summary>
    /// Encrypted database values. A value starts with a prefix that tells its form:
    /// "#%" (organisation key, string format 1), "#@%" (organisation key, string format 2 with the
    /// key id), "@%" and "@%!" (the same two formats under the key of values that belong to no
    /// organisation), followed by the base-64 ciphertext.
    /// </summary>
    public static partial class Encryption
    {
        private const string PREFIX_ORG = "#%";
        private const string PREFIX_ORG_V2 = "#@%";
        private const string PREFIX_NOORG = "@%";
        private const string PREFIX_NOORG_V2 = "@%!";

        /// <summary>
        /// Longest first, so that a prefix is not taken for a shorter one it starts with.
        /// </summary>
        private static readonly string[] DatabasePrefixes = { PREFIX_ORG_V2, PREFIX_NOORG_V2, PREFIX_ORG, PREFIX_NOORG };

        private static IEncryptedStreamFactory s_fileStreamFactory = new ValvoVexFileEncryptionStreamFactory();
        private static IEncryptedStreamFactory s_stringStreamFactory = new ValvoVexStringEncryptionStreamFactory();

        /// <summary>
        /// Sets the org key provider and the file and string stream factories; a null argument
        /// keeps the one in use.
        /// </summary>
        public static void SetProviders(IOrgKeyProvider orgKeyProvider, IEncryptedStreamFactory fileStreamFactory, IEncryptedStreamFactory stringStreamFactory)
        {
            if (orgKeyProvider != null)
                CryptographyCommon.SetOrgKeyProvider(orgKeyProvider);
            if (fileStreamFactory != null)
                s_fileStreamFactory = fileStreamFactory;
            if (stringStreamFactory != null)
                s_stringStreamFactory = stringStreamFactory;
        }

        /// <summary>
        /// The prefix the value starts with, or null when it is not an encrypted value.
        /// </summary>
        public static string GetPrefixForEncryptedDatabaseValue(string value)
        {
            if (string.IsNullOrEmpty(value))
                return null;
            return DatabasePrefixes.FirstOrDefault(value.StartsWith);
        }

        /// <summary>
        /// Encrypts the bytes under the organisation's current key (orgId of 0 or more) or the key
        /// of values that belong to no organisation (orgId -1), in string format 2 when asked.
        /// </summary>
        public static string EncryptBytesForDatabase(byte[] plaintext, int orgId, bool useMit512)
        {
            BaseKey key = GetDatabaseKey(orgId);
            bool byOrg = orgId >= 0;
            if (!useMit512)
                return (byOrg ? PREFIX_ORG : PREFIX_NOORG) + EncryptBytes(plaintext, KeyToString(key));

            using (var output = new MemoryHeaderStream())
            {
                using (EncryptedStream encrypting = s_stringStreamFactory.GetEncryptionStream(output, key))
                {
                    encrypting.Write(plaintext, 0, plaintext.Length);
                    encrypting.Close(true);
                }
                return (byOrg ? PREFIX_ORG_V2 : PREFIX_NOORG_V2) + Convert.ToBase64String(output.ToArray());
            }
        }

        /// <summary>
        /// Decrypts a value made by EncryptBytesForDatabase; orgId is the organisation whose keys
        /// hold it (-1 for values that belong to no organisation).
        /// </summary>
        public static byte[] DecryptBytesForDatabase(string value, int orgId)
        {
            string prefix = GetPrefixForEncryptedDatabaseValue(value);
            if (prefix == null)
                throw new ArgumentException("Not an encrypted database value.");
            string body = value.Substring(prefix.Length);
            if (prefix == PREFIX_ORG || prefix == PREFIX_NOORG)
                return DecryptBytes(body, KeyToString(GetDatabaseKey(orgId)));

            Func<byte[], BaseKey> keys = orgId >= 0
                ? CryptographyCommon.orgkeyprovider.GetBaseKeyProvider(orgId)
                : (id => GetDatabaseKey(orgId));
            using (var input = new MemoryHeaderStream(Convert.FromBase64String(body)))
            using (EncryptedStream decrypting = s_stringStreamFactory.GetDecryptionStream(input, keys))
            using (var plain = new MemoryStream())
            {
                decrypting.CopyTo(plain);
                decrypting.Finish();
                return plain.ToArray();
            }
        }

        private static BaseKey GetDatabaseKey(int orgId)
        {
            if (orgId >= 0)
                return CryptographyCommon.orgkeyprovider.GetOrgKey(orgId);
            // The key of values that belong to no organisation is one of the product's hidden keys
            // and is not part of this tree.
            throw new CryptographicException("The key of database values that belong to no organisation is not available.");
        }

        private static string KeyToString(BaseKey key)
        {
            return "$" + ByteArrayUtility.Convert.ToHex(key.KeyBytes);
        }

        /// <summary>
        /// A header stream in memory: the header is kept at the start and rewritten in place.
        /// </summary>
        private sealed class MemoryHeaderStream : FileHeaderStream
        {
            private readonly MemoryStream _stream;
            private readonly bool _writable;

            public MemoryHeaderStream()
            {
                _stream = new MemoryStream();
                _writable = true;
            }

            public MemoryHeaderStream(byte[] content)
            {
                _stream = new MemoryStream(content, false);
            }

            public byte[] ToArray() => _stream.ToArray();

            public override void WriteHeader(byte[] header)
            {
                long position = _stream.Position;
                _stream.Position = 0;
                _stream.Write(header, 0, header.Length);
                _stream.Position = Math.Max(position, header.Length);
            }

            public override void AddObjectData(SerializationInfo info)
            {
                throw new NotSupportedException();
            }

            public override void SetObjectData(SerializationInfo info)
            {
                throw new NotSupportedException();
            }

            public override bool CanRead => !_writable;
            public override bool CanSeek => true;
            public override bool CanWrite => _writable;
            public override long Length => _stream.Length;

            public override long Position
            {
                get { return _stream.Position; }
                set { _stream.Position = value; }
            }

            public override void Flush() { }
            public override int Read(byte[] buffer, int offset, int count) => _stream.Read(buffer, offset, count);
            public override long Seek(long offset, SeekOrigin origin) => _stream.Seek(offset, origin);
            public override void SetLength(long value) => _stream.SetLength(value);
            public override void Write(byte[] buffer, int offset, int count) => _stream.Write(buffer, offset, count);
        }
    }
}
