using System;
using System.IO;
using System.Security.Cryptography;
using System.Collections.Generic;
using System.Text;
using Microsoft.Win32;
using ValvoVex.Crypto;
using ValvoVex.DMZ.Application.Contracts.FileSystem;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Provides a number of methods for data encryption, decryption, and hashing.
    /// </summary>
    namespace Cryptography
    {
    using ValvoVex.DMZ.Cryptography.Contracts;
    using ValvoVex.Crypto.Contracts;
    using ValvoVex.DMZ.Core.Cryptography.Providers.ValvoVex;
    using static ValvoVex.DMZ.Core.Cryptography.CryptographyCommon;

    /// <summary>
    /// State and helpers that Encryption, Hashing and RNG share.
    /// </summary>
    public static partial class CryptographyCommon
    {

        /// <summary>
        /// Provides a mechanism to set the implementation of the IOrgKeyProvider
        /// we'll be using.  You should probably call this function somewhere near
        /// the beginning of your application's startup code that initializes one
        /// of these classes:
        /// <code>Cryptography.SetOrgKeyProvider(new OrgKeyRegistryProvider());</code>
        /// <para>So long as this is done in your app's main thread of execution, it
        /// should run before we start any threads in our ThreadPool, which should
        /// then inherit the OrgKeyProvider that you've set.</para>
        /// </summary>
        /// <param name="provider">The new org key provider to use.</param>
        public static void SetOrgKeyProvider(IOrgKeyProvider provider)
        {
            orgkeyprovider = provider;
        }

        /// <summary>
        /// Provides one-time static initialization for this class.
        /// </summary>
        static CryptographyCommon()
        {
            orgkeyprovider = null;
            ANSIEncoding = Encoding.GetEncoding("ISO-8859-1");
            UTF8Encoding = Encoding.UTF8;
            SetOrgKeyProvider(new OrgKeyRegistryProvider(new RegUtilityServiceWrapper()));
        }

        public static void SetLicenseKey(string Key)
        {
            // Save the key for later use (i.e. initialize the crypto providers)
            micryptokey = Key;
        }

        /* ************** private utility methods ******************** */

        internal static byte[] texttobytes_utf8(string text) { return texttobytes(text, UTF8Encoding); }
        internal static byte[] texttobytes_latin1(string text) { return texttobytes(text, ANSIEncoding); }
        internal static byte[] texttobytes(string text, Encoding enc)
        {
            return enc.GetBytes(text);
        }

        internal static string bytestotext_utf8(byte[] bytes) { return bytestotext(bytes, UTF8Encoding); }
        internal static string bytestotext_latin1(byte[] bytes) { return bytestotext(bytes, ANSIEncoding); }
        internal static string bytestotext(byte[] bytes, Encoding enc)
        {
            return enc.GetString(bytes);
        }

        internal static byte[] getsecret(string type)
        {
            switch (type)
            {
                case "1": return Convert.FromBase64String(CGKI.GKIS(1788880537579058088, 6205466236236343587, 4591501617597665760, 4838001387327239607, 7968143142652923494));
                case "2": return Convert.FromBase64String(CGKI.GKIS(1792983891017565476, 6079850042506073005, 4658142332623883968, 1714306685116984937, 2389308430899290470));
                case "3": return Convert.FromBase64String(CGKI.GKIS(1763057228410946276, 586194365051629494, 8568777614359665008, 2680483081151643754, 9175949868739239654));
                case "4": return Convert.FromBase64String(CGKI.GKIS(1814672095398289005, 812139823861958712, 1876429665681092976, 4989993653133196436, 267828721222788838));
                case "5": return Convert.FromBase64String(CGKI.GKIS(1820624574493330011, 2801421997297573889, 2896036823863624608, 832041264926859189, 6439168617803627622));
                case "6": return Convert.FromBase64String(CGKI.GKIS(1821853301152641845, 819811400420430033, 8001508369981343827, 2545507122780700639, 4713170542864972532));
                case "7": return Convert.FromBase64String(CGKI.GKIS(1860693102190603898, 7432875872608132587, 3689980707058267107, 103228884757069965, 5037148299608209780));
                case "8": return Convert.FromBase64String(CGKI.GKIS(1786935478457611319, 6139097090959363722, 1693023144987041075, 2269349640523404500, 683571078827556852));
                case "pwpre": return Convert.FromBase64String(CGKI.GKIS(1845332329897477212, 4637843192103954791, 1234463786088007299, 8498588879767226209, 3995686897690123380));
                case "pwpost": return Convert.FromBase64String(CGKI.GKIS(1832849602674192119, 3685880422578908704, 6883805924711697603, 6740642329746897286, 692300177375962740));
                case "magic": return new byte[] { (byte)'X', (byte)'P', (byte)'E', (byte)'D' };
                default: return null;
            }
        }
    }

        /// <summary>
        /// This class provides methods for data encryption and decryption.
        /// Call the EncryptString() or DecryptString() methods to do inline encryption and decryption of short strings,
        /// or create an EncryptedStream stream object to encrypt or decrypt multi-megabyte
        /// files.
        /// <para>This class can also be used to encrypt and decrypt large memory bufers,
        /// but performance will be terrible because it has to be byte copied around quite a bit.
        /// There's probably some optimization to be done here.</para>
        /// </summary>
        public static partial class Encryption
        {
            private const int MAX_KEY_BYTES = 256/8;
            private const byte ENC_STRING_HEADER_MAGIC = 0xE0;

            private static string EncryptBytes(
                ref byte[] plaintext,
                ref byte[] key
                )
            {
                byte[] pthash;      // SHA1 hash of plaintext
                byte[] iv;          // IV
                byte[] state;       // to save typing
                //
                //  Compute plaintext SHA1 hash & construct 128-bit IV
                //
                using (Sha1ValvoVexCrypto sha1 = new Sha1ValvoVexCrypto(micryptokey))
                {
                    // SHA1 hash of plaintext
                    pthash = sha1.ComputeHash(plaintext);
                    // random IV
                    iv = new byte[4];
                    RNG.GetBytes(iv);
                    // iv has 32 bits for now; expand to 128
                }
                state = new byte[16];
                Array.Copy(iv, 0, state, 0, iv.Length);
                Array.Copy(iv, 0, state, 4, iv.Length);
                Array.Copy(iv, 0, state, 8, iv.Length);
                Array.Copy(iv, 0, state, 12, iv.Length);
                iv = state;
                //
                //  Encrypt the message
                //
                byte[] chunk;
                using (SymmetricAlgorithm aes = new AesValvoVexCrypto(micryptokey))
                {
                    aes.Key = key;
                    aes.IV = iv;
                    using( ICryptoTransform enc = aes.CreateEncryptor())
                        chunk = enc.TransformFinalBlock(plaintext, 0, plaintext.Length);
                }

                //
                //  Prepend pthash/iv/magic
                //  and convert result to a Base64-encoded string
                //
                byte[] ct = new byte[8 + chunk.Length];
                ct[0] = 0xE0;
                ct[1] = 0x00;
                Array.Copy(pthash, 0, ct, 2, 2);
                Array.Copy(iv, 0, ct, 4, 4);
                Array.Copy(chunk, 0, ct, 8, chunk.Length);
                return Convert.ToBase64String(ct);
            }
            /// <summary>
            /// Takes a string and encrypts it using the supplied encryption key, using the ENC_STRING_HEADER encoding defined above.
            /// This is a very fast form of encryption, best used for short strings (i.e. less than about one or two megabytes).
            /// </summary>
            /// <param name="Plaintext">Text to encrypt.</param>
            /// <param name="Key">Encryption key in hex with a leading dollar sign ($), or raw binary encoded as base 64.</param>
            /// <param name="enc">Encoding to use for converting Plaintext to bytes</param>
            /// <returns>Ciphertext as a Base64-encoded string, with ENC_STRING_HEADER encoding bytes prepended after encryption</returns>
            public static string EncryptString(string Plaintext, string Key, Encoding enc)
            {
                byte[] bkey;
                try
                {
                    bkey = keystringtobytes(Key);
                }
                catch (Exception e)
                {
                    throw new ArgumentException("Invalid encryption key: " + e.Message);
                }
                byte[] pt = texttobytes(Plaintext, enc);
                return EncryptBytes(
                    ref pt,
                    ref bkey
                    );
            }
            /// <summary>
            /// Calls EncryptString() using an ANSIEncoding.
            /// </summary>
            /// <param name="Plaintext">Text to encrypt.</param>
            /// <param name="Key">Encryption key in hex with a leading dollar sign ($), or raw binary encoded as base 64.</param>
            /// <returns>Ciphertext</returns>
            public static string EncryptString(string Plaintext, string Key)
            {
                return EncryptString(Plaintext, Key, ANSIEncoding);
            }
            /// <summary>
            /// Calls EncryptString() using a UTF-8 encoding.
            /// </summary>
            /// <param name="Plaintext">Text to encrypt.</param>
            /// <param name="Key">Encryption key in hex with a leading dollar sign ($), or raw binary encoded as base 64.</param>
            /// <returns>Ciphertext</returns>
            public static string EncryptStringUTF8(string Plaintext, string Key)
            {
                return EncryptString(Plaintext, Key, UTF8Encoding);
            }

            public static string EncryptBytes(byte[] Plaintext, string Key)
            {
                byte[] bkey;
                try
                {
                    bkey = keystringtobytes(Key);
                }
                catch (Exception e)
                {
                    throw new ArgumentException("Invalid encryption key: " + e.Message);
                }
                return EncryptBytes(
                    ref Plaintext,
                    ref bkey
                    );
            }

            /// <summary>
            /// Takes ciphertext previously encrypted by EncryptString() and transforms it back into plaintext with the supplied key,
            /// which must match the key used to encrypt it.
            /// Throws an ArgumentException if decryption failed (the message has been corrupted or the key supplied doesn't match)
            /// <para>See also <see cref="EncryptString(string, string)"/>.</para>
            /// </summary>
            /// <returns>Decrypted plaintext.</returns>
            /// <param name="CipherText">Base64-encoded ciphertext.</param>
            /// <param name="Key">Decryption key bytes.</param>
            private static byte[] DecryptBytes(string CipherText, byte[] Key)
            {
                byte[] ect; // encryption-converted binary ciphertext
                //
                //  Convert the Base64 ciphertext to binary (encryption-converted ciphertext)
                //
                try
                {
                    ect = Convert.FromBase64String(CipherText);
                }
                catch (Exception e)
                {
                    throw new ArgumentException("Invalid cipher text: " + e.Message);
                }
                //
                //  Extract the pthash, IV, and magic bytes
                //
                if (ect[0] != 0xE0 || ect[1] != 0x00)
                {
                    throw new ArgumentException("Invalid cipher text: Invalid data format.");
                }
                byte[] pthash = ByteArrayUtility.Slice(ect, 2, 2);
                byte[] state = ByteArrayUtility.Slice(ect, 4, 4);
                byte[] iv = new byte[16];
                Array.Copy(state, 0, iv, 0, 4);
                Array.Copy(state, 0, iv, 4, 4);
                Array.Copy(state, 0, iv, 8, 4);
                Array.Copy(state, 0, iv, 12, 4);
                byte[] ct = ByteArrayUtility.Slice(ect, 8);
                //
                //  Decrypt the message
                //
                byte[] pt;
                using (SymmetricAlgorithm aes = new AesValvoVexCrypto(micryptokey))
                {
                    aes.Key = Key;
                    aes.IV = iv;
                    using (ICryptoTransform dec = aes.CreateDecryptor())
                    {
                        pt = dec.TransformFinalBlock(ct, 0, ct.Length);
                    }
                }
                //
                //  Verify that the first two bytes of the SHA1 hash of the decryption result
                //  match the stored ones to verify that the decryption was successful.
                //
                using (Sha1ValvoVexCrypto sha1 = new Sha1ValvoVexCrypto(micryptokey))
                {
                    byte[] testhash = sha1.ComputeHash(pt);
                    if (testhash[0] != pthash[0] || testhash[1] != pthash[1])
                    {
                        throw new ArgumentException("Invalid cipher text: Hash of decrypted data does not match expected value.");
                    }
                }
                return pt;
            }
            /// <summary>
            /// Just like DecryptBytes(), but uses the supplied encoding to convert the decrypted bytes into a string.
            /// </summary>
            /// <returns>Decrypted plaintext.</returns>
            /// <param name="CipherText">Base64-encoded ciphertext.</param>
            /// <param name="Key">Decryption key in hex with a leading dollar sign ($), or raw binary encoded as base 64.</param>
            /// <param name="enc">Encoding to use for converting the decrypted byte body into a string again.</param>
            public static string DecryptString(string CipherText, string Key, Encoding enc)
            {
                byte[] bkey;
                try
                {
                    bkey = keystringtobytes(Key);
                }
                catch (Exception e)
                {
                    throw new ArgumentException("Invalid decryption key: " + e.Message);
                }
                byte[] pt = DecryptBytes(CipherText, bkey);
                return bytestotext(pt, enc);
            }
            /// <summary>
            /// Just calls DecryptString() with an ANSI encoding.
            /// </summary>
            /// <returns>Decrypted plaintext.</returns>
            /// <param name="CipherText">Base64-encoded ciphertext.</param>
            /// <param name="Key">Decryption key in hex with a leading dollar sign ($), or raw binary encoded as base 64.</param>
            public static string DecryptString(string CipherText, string Key)
            {
                return DecryptString(CipherText, Key, ANSIEncoding);
            }
            /// <summary>
            /// Just calls DecryptString() with a UTF-8 encoding
            /// </summary>
            /// <returns>Decrypted plaintext.</returns>
            /// <param name="CipherText">Base64-encoded ciphertext.</param>
            /// <param name="Key">Decryption key in hex with a leading dollar sign ($), or raw binary encoded as base 64.</param>
            public static string DecryptStringUTF8(string CipherText, string Key)
            {
                return DecryptString(CipherText, Key, UTF8Encoding);
            }

            /// <summary>
            /// Just like DecryptString, but returns the raw bytes without attempting to convert it into a string.
            /// </summary>
            /// <returns>Decrypted plaintext.</returns>
            /// <param name="CipherText">Base64-encoded ciphertext.</param>
            /// <param name="Key">Decryption key in hex with a leading dollar sign ($), or raw binary encoded as base 64.</param>
            public static byte[] DecryptBytes(string CipherText, string Key)
            {
                byte[] bkey;
                try
                {
                    bkey = keystringtobytes(Key);
                }
                catch (Exception e)
                {
                    throw new ArgumentException("Invalid decryption key: " + e.Message);
                }
                return DecryptBytes(CipherText, bkey);
            }
            /// <summary>
            /// Takes a supplied byte buffer and encrypts it to the supplied file using EncryptedStream.
            /// </summary>
            /// <param name="dataFilePath">File to store the ciphertext to.</param>
            /// <param name="buffer">Data to encrypt</param>
            /// <param name="fileSystem">File system holding the file.</param>
            /// <returns>The message hash (i.e. the SHA1 hash of the plaintext)</returns>
            public static byte[] EncryptToFile( DataFilePath dataFilePath, Byte[] buffer, IFileSystem fileSystem)
            {
                byte[] hash = null;
                try
                {
                    using (EncryptedStream es = OpenFileForEncryption(dataFilePath, fileSystem))
                    {
                        es.Write(buffer, 0, buffer.Length);
                        hash = es.Finish();
                    }
                }
                catch (Exception e)
                {
                    try
                    {
                        fileSystem.DeleteSecure(dataFilePath);
                    }
                    catch
                    {
                    }
                    throw new CryptographicException("Error encrypting file: " + e.Message, e);
                }
                return hash;
            }
            public static EncryptedStream OpenFileForEncryption(DataFilePath dataFilePath, IFileSystem fileSystem)
            {
                try
                {
                    FileHeaderStream stream = fileSystem.OpenWrite(dataFilePath);
                    return s_fileStreamFactory.GetEncryptionStream(stream, orgkeyprovider.GetOrgKey(((OrgFolder)dataFilePath.Folder).OrgId));
                }
                catch (Exception e)
                {
                    try
                    {
                        fileSystem.Delete(dataFilePath);
                    }
                    catch
                    {
                    }
                    throw new CryptographicException("Error opening file for encryption: " + e.Message, e);
                }
            }
            /// <summary>
            /// Reads a file encrypted with EncryptToFile() and returns the decrypted bytes.
            /// </summary>
            /// <param name="dataFilePath">File containing ciphertext encrypted with EncryptToFile().</param>
            /// <param name="fileSystem">File system holding the file.</param>
            /// <returns>Plaintext bytes</returns>
            public static byte[] DecryptFromFile(DataFilePath dataFilePath, IFileSystem fileSystem)
            {
                try
                {
                    using (EncryptedStream es = OpenFileForDecryption(dataFilePath, fileSystem))
                    {
                        byte[] buffer;
                        using (MemoryStream ms = new MemoryStream())
                        {
                            es.CopyTo(ms);
                            es.Finish();
                            buffer = ms.ToArray();
                        }
                        return buffer;
                    }
                }
                catch (Exception e)
                {
                    throw new CryptographicException("Error decrypting file: " + e.Message, e);
                }
            }
            public static EncryptedStream OpenFileForDecryption(DataFilePath filePath, IFileSystem fileSystem)
            {
                try
                {
                    FileHeaderStream stream = fileSystem.OpenRead(filePath);
                    return s_fileStreamFactory.GetDecryptionStream(stream, orgkeyprovider.GetBaseKeyProvider(((OrgFolder)filePath.Folder).OrgId));
                }
                catch (Exception e)
                {
                    throw new CryptographicException("Error opening file for decryption: " + e.Message, e);
                }
            }

            /// <summary>
            /// This is a utility method that's used to encode a key string (which might be either encoded as
            /// a Base64-encoded binary string or a string of hex digits) to a byte array of exactly MAX_KEY_BYTES
            /// bytes in length.  Either they key will be truncated or the key bytes will be padded with zero bytes
            /// in the least significant bits (i.e. the bytes with higher indexes in the byte array) of the key
            /// as necessary.
            /// </summary>
            /// <param name="key"></param>
            /// <returns></returns>
            private static byte[] keystringtobytes(string key)
            {
                byte[] keybytes = new byte[MAX_KEY_BYTES];
                byte[] bytes;

                if (key.StartsWith("$"))
                {
                    bytes = ByteArrayUtility.Convert.FromHex(key.Substring(1));
                }
                else
                {
                    /*
                         * If we were just passing a plain old base64'd string
                         * into Convert.FromBase64String, that would be fine
                         * because it's robust.  But in our quest to support
                         * java, we've got to make sure it's structured with
                         * _padding_.  Unfortunately, .Net just truncates 
                         * badly-padded strings and returns garbage.
                         * 
                         * If we wanted, we could add '=' padding symbols and
                         * continue to call base64 which is really robust, but 
                         * that would require us to pad it correctly, lengthen the
                         * string, pad it even further, etc.  So, I've kept a
                         * reasonably robust (but not perfect) method of fixing
                         * the encoding last three bytes, as defined/demonstrated
                         * compatibly in the Java method keystringtobytes():
                         */

                    const string base64 =
                        "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/";
                    char[] chars = base64.ToCharArray();
                    switch (key.Length % 4)
                    {
                        // width of 4 is valid, 1 is always an invalid key
                        case 1:
                            key = key.Substring(0, key.Length - 1);
                            break;
                        // if the last 4 is something like "Qw=" or whatever, we really want "QwE="
                        // find the index of next base64 after the last value, and turn from there
                        case 2:
                            char[] modchars = key.ToCharArray();
                            int pos = Array.IndexOf<char>(chars, modchars[modchars.GetUpperBound(0)]);
                            modchars[modchars.GetUpperBound(0)] = chars[(pos + 1)];
                            key = new string(modchars) + "BB";
                            break;
                        case 3:
                            char[] modchars2 = key.ToCharArray();
                            int pos2 = Array.IndexOf<char>(chars, modchars2[modchars2.GetUpperBound(0)]);
                            modchars2[modchars2.GetUpperBound(0)] = chars[(pos2 + 1)];
                            key = new string(modchars2) + "B";
                            break;
                    }
                    bytes = Convert.FromBase64String(key);
                }
                // Go ahead and copy right on top of the key area, using 0-filled bytes
                // and either truncating or padding as appropriate

                Array.Copy(
                       bytes,
                       keybytes,
                       bytes.Length > MAX_KEY_BYTES ?
                           MAX_KEY_BYTES : bytes.Length);
                return keybytes;
            }



#if ENCRYPTEDSTREAM_V1 // the first EncryptedStream; 015's EncryptedStream is the one built
            /// <summary>
            /// This class provides a cryptostream that you can use to wrap encryption and decryption
            /// streams.  It provides access to the appropriate encryption and decryption methods, and
            /// transparently handles (well, almost) any necessary encryption or decryption needed to
            /// transform the supplied stream into ciphertext or back into plaintext.
            /// </summary>
            /// <remarks>
            /// Note that we try to keep everything block-aligned to the extent that we're able because
            /// a lot of things tend to get faster that way.  As a result, large block writes are faster
            /// than small block writes.  If you call .Read(buffer, offset, count) with a wild count
            /// such as count = 0, 1, 2, etc., Stream.Read() will just return you that many bytes.  If
            /// you're worried about performance, call it with count = 16384 (or maybe 4096) and it will
            /// be much faster as a result of not having to decrypt under-full blocks and otherwise
            /// align everything.
            /// </remarks>
            public sealed class EncryptedStream : Stream
            {
                private bool m_open;
                private FileHeaderStream m_stream;

                public enum CryptoMode
                {
                    Encryption,
                    Decryption
                }



                public CryptoMode Mode { get; private set; }
                private EncryptedFileHeader m_header;
                private long m_msgsize;


                private Sha1ValvoVexCrypto m_sha1;

                private ICryptoTransform m_transform;
                private CryptoStream m_cryptostream;

                internal EncryptedStream(int orgID, FileHeaderStream baseStream, CryptoMode mode)
                {
                    m_stream = baseStream;
                    Mode = mode;

                    switch (mode)
                    {
                        case CryptoMode.Encryption:
                            if (!baseStream.CanWrite)
                            {
                                throw new ArgumentException("Must be able to write to stream.");
                            }
                            m_header = new EncryptedFileHeader();
                            m_stream.WriteHeader(m_header.ToByteArray());

                            using (Aes crypto = new AesValvoVexCrypto(micryptokey))
                            {
                                crypto.Key = ComputeFullHeaderKey(m_header, orgID);
                                crypto.IV = m_header.IV;
                                m_transform = crypto.CreateEncryptor();
                                m_cryptostream = new CryptoStream(m_stream, m_transform, CryptoStreamMode.Write);
                            }
                            break;
                        case CryptoMode.Decryption:
                            if (!baseStream.CanRead)
                            {
                                throw new ArgumentException("Must be able to read from stream.");
                            }
                            m_header = new EncryptedFileHeader(m_stream);

                            using (Aes crypto = new AesValvoVexCrypto(micryptokey))
                            {
                                crypto.Key = ComputeFullHeaderKey(m_header, orgID);
                                crypto.IV = m_header.IV;
                                m_transform = crypto.CreateDecryptor();
                                m_cryptostream = new CryptoStream(m_stream, m_transform, CryptoStreamMode.Read);
                            }
                            break;
                    }
                    m_sha1 = new Sha1ValvoVexCrypto(micryptokey);
                    m_open = true;
                }

                public override bool CanRead
                {
                    get { return (Mode == CryptoMode.Decryption); }
                }

                public override bool CanSeek
                {
                    get { return false; }
                }

                public override bool CanWrite
                {
                    get { return (Mode == CryptoMode.Encryption); }
                }

                public override void Flush()
                {
                    m_cryptostream.Flush();
                }

                public override long Length
                {
                    get { return m_stream.Length; }
                }

                public long LengthPlain
                {
                    get { return m_msgsize; }
                }

                public override long Position
                {
                    get
                    {
                        return m_stream.Position;
                    }
                    set
                    {
                        throw new NotSupportedException();
                    }
                }

                public override int Read(byte[] buffer, int offset, int count)
                {
                    if (CanRead == false)
                    {
                        throw new NotSupportedException("Not allowed to read while in Encryption mode.");
                    }
                    int result = m_cryptostream.Read(buffer, offset, count);

                    m_msgsize += result;
                    m_sha1.TransformBlock(buffer, offset, result, buffer, offset);
                    return result;
                }

                public override long Seek(long offset, SeekOrigin origin)
                {
                    throw new NotSupportedException();
                }

                public override void SetLength(long value)
                {
                    throw new NotSupportedException();
                }

                public override void Write(byte[] buffer, int offset, int count)
                {
                    if (CanWrite == false)
                    {
                        throw new NotSupportedException("Not allowed to write while in Decryption mode.");
                    }
                    m_msgsize += count;
                    m_sha1.TransformBlock(buffer, offset, count, buffer, offset);
                    m_cryptostream.Write(buffer, offset, count);
                }

                public byte[] Finish()
                {
                    if (m_open)
                    {
                        // Finish things up, finalize the encryption/decryption

                        if (Mode == CryptoMode.Encryption)
                        {
                            m_cryptostream.FlushFinalBlock();
                        }

                        m_sha1.TransformFinalBlock(new byte[0], 0, 0);


                        switch (Mode)
                        {
                            case CryptoMode.Encryption:
                                // Update header
                                m_header.MessageLength = m_msgsize;
                                m_header.SHA1Hash = m_sha1.Hash;
                                m_header.Busy = false;
                                m_stream.WriteHeader(m_header.ToByteArray());
                                break;
                            case CryptoMode.Decryption:

                                // Check header
                                if (m_header.MessageLength != m_msgsize)
                                {
                                    throw new CryptographicException("Error decrypting file: message length mismatch");
                                }
                                if (!ByteArrayUtility.Equal(m_header.SHA1Hash, m_sha1.Hash))
                                {
                                    throw new CryptographicException("Error decrypting file: hash mismatch");
                                }
                                break;
                        }
                        m_open = false;
                    }

                    return m_sha1.Hash;
                }

                public byte[] Hash
                {
                    get { return m_sha1.Hash; }
                }

                public override void Close()
                {
                    try
                    {
                        Finish();
                    }
                    finally
                    {
                        base.Close();
                    }
                }

                protected override void Dispose(bool disposing)
                {
                    m_cryptostream.Dispose();
                    m_transform.Dispose();
                    m_stream.Dispose();
                    base.Dispose(disposing);
                }

                private byte[] ComputeFullHeaderKey(EncryptedFileHeader header, int orgId)
                {
                    byte[] orgkey = orgkeyprovider.getOrgKey(orgId.ToString());
                    if(orgkey.Length == 0)
                    {
                        throw new ArgumentException("Invalid organization ID");
                    }

                    byte[] key = new byte[MAX_KEY_BYTES];
                    byte[] secret;

                    using (Md5ValvoVexCrypto m = new Md5ValvoVexCrypto(micryptokey))
                    {
                        secret = getsecret("3");
                        m.TransformBlock(secret, 0, secret.Length, secret, 0);
                        ByteArrayUtility.FillWithZeroes(secret);

                        m.TransformBlock(orgkey, 0, orgkey.Length, orgkey, 0);
                        ByteArrayUtility.FillWithZeroes(orgkey);

                        secret = getsecret("4");
                        m.TransformFinalBlock(secret, 0, secret.Length);
                        ByteArrayUtility.FillWithZeroes(secret);

                        Array.Copy(m.Hash, 0, key, 0, m.HashSize/8);
                        m.Initialize();

                        secret = getsecret("5");
                        m.TransformBlock(secret, 0, secret.Length, secret, 0);
                        ByteArrayUtility.FillWithZeroes(secret);

                        m.TransformBlock(header.PreKey, 0, header.PreKey.Length, header.PreKey, 0);

                        secret = getsecret("6");
                        m.TransformFinalBlock(secret, 0, secret.Length);
                        ByteArrayUtility.FillWithZeroes(secret);

                        Array.Copy(m.Hash, 0, key, 16, m.HashSize/8);
                    }

                    return key;
                }
            }

            /// <summary>
            /// This internal class encapsulates the EncrytedFileHeader structure that's prepended
            /// ahead of our encrypted file streams.  Provides methods for creation (to be used when
            /// writing or encrypting data) or de-serialization (to be used when decrypting or reading).
            /// </summary>
            private sealed class EncryptedFileHeader
            {
                private const int BYTELENGTH_MAGIC = sizeof(Int32);
                private const int BYTELENGTH_HEADERSIZE = sizeof(Int32);
                private const int BYTEOFFSET_BUSY = BYTELENGTH_MAGIC + BYTELENGTH_HEADERSIZE + 0;
                private const byte BYTE_BUSY_YES = (byte)1;
                private const byte BYTE_BUSY_NO = (byte)0;

                public long MessageLength { get; set; }
                private readonly byte _majorVersion = 1;
                private readonly byte MinorVersion = 1;
                private readonly byte AlgorithmID = 1;
                private int HeaderLength { get; } = 128;
                public byte[] IV { get; } = new byte[16];
                public byte[] SHA1Hash { get; set; } = new byte[20];
                public bool Busy { get; set; } = true;

                public byte[] PreKey { get; } = new byte[16];

                public EncryptedFileHeader()
                {
                    RNG.GetBytes(PreKey);
                }

                public EncryptedFileHeader(Stream stream)
                {
                    //     ---- header start
                    //   00: 32 bits MAGIC.  This can be anything, as long as it's always the same for versioning
                    //       purposes
                    //   04: 32 bits HEADERLENGTH.  Length of this header data, in bytes.

                    byte[] magic = new byte[4];
                    stream.Read(magic, 0, magic.Length);
                    byte[] headerlength = new byte[4];
                    stream.Read(headerlength, 0, headerlength.Length);

                    HeaderLength = ByteArrayUtility.Convert.ToInt32(headerlength);
                    byte[] data = new byte[HeaderLength];

                    Array.Copy(magic, 0, data, 0, magic.Length);
                    Array.Copy(headerlength, 0, data, 4, headerlength.Length);
                    stream.Read(data, (int)(magic.Length + headerlength.Length), (int)(HeaderLength - magic.Length - headerlength.Length));
                    //
                    //   08: 01 byte Busy flag, to indicate when a file is being written or not.  We can use this
                    //       to delete partial files that were aborted while writing.
                    //

                    if (!ByteArrayUtility.Equal(magic, getsecret("magic")))
                    {
                        throw new ArgumentException("Invalid header: incorrect magic bytes");
                    }

                    Busy = (data[BYTEOFFSET_BUSY] == BYTE_BUSY_NO) ? false : true;

                    //   09: HEADERVERSION.  Major and minor version bytes for the header so that we can
                    //       version up in the future, if we want.
                    _majorVersion = data[9];
                    if (_majorVersion != 1)
                    {
                        throw new ArgumentException("Invalid header: unsupported format major version");
                    }
                    MinorVersion = data[10];
                    if (MinorVersion != 1 && MinorVersion != 0)
                    {
                        throw new ArgumentException("Invalid header: unsupported format minor version");
                    }
                    //   0B: 8 bits CRYPTOALGORITHM.  1=AES for now.
                    AlgorithmID = data[11];
                    if (AlgorithmID != 1)
                    {
                        throw new ArgumentException("Invalid header: unsupported encryption algorithm");
                    }
                    //
                    //   10: 128 bits SESSIONKEYPREFIX.  This is a randomly generated sequence of bits that is
                    //       used to build the file key.
                    PreKey = ByteArrayUtility.Slice(data, 16, 16);
                    ByteArrayUtility.Slice(data, 48, 16);  // prekey2
                    //
                    //   40: MESSAGELENGTH: 64-bit int that contains the size of the encrypted payload.
                    MessageLength = ByteArrayUtility.Convert.ToInt64(ByteArrayUtility.Slice(data, 64, 8));
                    //
                    //   48: SHA1HASH: 160-bit hash of the decrypted message.  Use this to verify
                    //       that the message has decrypted properly and was delivered completely (small chance of collision, tho).
                    SHA1Hash = ByteArrayUtility.Slice(data, 72, 20);
                    //     ---- header end
                }

                public byte[] ToByteArray()
                {
                    //     ---- header start
                    //
                    //   00: 32 bit "magic" XPED.  Although this can really be any bit of data, having a constant
                    //       value allows this header structure to be versioned up as necessary in the future.
                    byte[] header = new byte[HeaderLength];
                    byte[] magic = getsecret("magic");
                    Array.Copy(magic, 0, header, 0, magic.Length);
                    //
                    //   04: 32 bits HEADERLENGTH.  Length of this header data, in bytes.
                    byte[] hlen = ByteArrayUtility.Convert.FromInt32(HeaderLength);
                    Array.Copy(hlen, 0, header, 4, hlen.Length);
                    //
                    //   08: Busy flag.
                    header[BYTEOFFSET_BUSY] = Busy ? BYTE_BUSY_YES : BYTE_BUSY_NO;
                    //
                    //   09: HEADERVERSION.  Major and minor version bytes for the header so that we can
                    //       version up in the future, if we want.
                    header[9] = _majorVersion;
                    header[10] = MinorVersion;
                    //
                    //   0B: 8 bits CRYPTOALGORITHM.  For now, 1=AES.
                    header[11] = AlgorithmID;
                    //
                    //   10: 128 bits SESSIONKEYPREFIX.  This is a randomly generated sequence of bits that is
                    //       used to build the file key.
                    Array.Copy(PreKey, 0, header, 16, PreKey.Length);
                    //
                    //   40: MESSAGELENGTH: 64-bit int that contains the size of the encrypted payload.
                    hlen = ByteArrayUtility.Convert.FromInt64(MessageLength);
                    Array.Copy(hlen, 0, header, 64, hlen.Length);
                    //
                    //   48: SHA1HASH: 160-bit hash of the decrypted message.  Use this to verify
                    //       that the message has decrypted properly and was delivered completely (small chance of collision, tho).
                    Array.Copy(SHA1Hash, 0, header, 72, SHA1Hash.Length);
                    //     ---- header end
                    return header;
                }
            }
#endif
        }
        /// <summary>
        ///  This class encapsulates the computation of SHA-[0-512]/MD5 hashes or HMAC hashes, returning the results as either
        ///  byte arrays or as a hex string.
        /// </summary>
        public static partial class Hashing
        {
            /// <summary>
            /// Type of hash algorithm to compute.
            /// </summary>
            public enum HashAlgorithms
            {
                /// <summary>
                /// Produces a 128-bit hash.
                /// </summary>
                MD5 = 5,
                /// <summary>
                /// Produces a 160-bit hash.
                /// </summary>
                SHA1 = 4,
                SHA256 = 6,
                SHA384 = 7,
                SHA512 = 8,
                // the names the newer callers use
                Md5 = MD5, Sha1 = SHA1, Sha256 = SHA256, Sha384 = SHA384, Sha512 = SHA512
            }
            /// <summary>
            /// Computes the raw hash of the provided bytes using the Algorithm specified.
            /// </summary>
            /// <returns>Hash</returns>
            /// <param name="PlainText">Data to hash.</param>
            /// <param name="Algorithm">Hashing algorithm to use.</param>
            public static byte[] ComputeHash(byte[] PlainText, HashAlgorithms Algorithm)
            {
                using (HashAlgorithm a = GetHashObject(Algorithm))
                {
                    return a.ComputeHash(PlainText);
                }
            }

            public static SerializableHashAlgorithm GetHashObject(HashAlgorithms algorithm)
            {
                switch (algorithm)
                {
                    case HashAlgorithms.MD5:
                        return new Md5ValvoVexCrypto(micryptokey);
                    case HashAlgorithms.SHA1:
                        return new Sha1ValvoVexCrypto(micryptokey);
                    case HashAlgorithms.SHA256:
                        return new Sha256ValvoVexCrypto(micryptokey);
                    case HashAlgorithms.SHA384:
                        return new Sha384ValvoVexCrypto(micryptokey);
                    case HashAlgorithms.SHA512:
                        return new Sha512ValvoVexCrypto(micryptokey);
                    default:
                        throw new ArgumentException("Unsupported hash algorithm.");
                }
            }
            /// <summary>
            /// Computes the hash of the provided bytes using the Algorithm specified,
            /// returning the result as a hex-encoded string.
            /// </summary>
            /// <returns>Hex-encoded hash</returns>
            /// <param name="PlainText">Data to hash.</param>
            /// <param name="Algorithm">Hashing algorithm to use.</param>
            public static string ComputeHashString(byte[] PlainText, HashAlgorithms Algorithm)
            {
                return ByteArrayUtility.Convert.ToHex(ComputeHash(PlainText, Algorithm));
            }
            /// <summary>
            /// Computes the hash of the provided string using the Algorithm specified,
            /// returning the result as a hex-encoded string.
            /// </summary>
            /// <returns>Hex-encoded hash</returns>
            /// <param name="Text">Data to hash.</param>
            /// <param name="Algorithm">Hashing algorithm to use.</param>
            public static string ComputeHashString(string Text, HashAlgorithms Algorithm)
            {
                return ComputeHashString(texttobytes_utf8(Text), Algorithm);
            }
            /// <summary>
            /// Just calls ComputeHashString() with a MD5 hash algorithm.
            /// </summary>
            /// <returns>Hex-encoded hash</returns>
            /// <param name="PlainText">Data to hash.</param>
            public static string ComputeMD5HashString(byte[] PlainText)
            {
                return ComputeHashString(PlainText, HashAlgorithms.MD5);
            }
            /// <summary>
            /// Just calls ComputeHashString() with a MD5 hash algorithm.
            /// </summary>
            /// <returns>Hex-encoded hash</returns>
            /// <param name="Text">Data to hash.</param>
            public static string ComputeMD5HashString(string Text)
            {
                return ComputeHashString(Text, HashAlgorithms.MD5);
            }
            /// <summary>
            /// Just calls ComputeHashString() with a SHA1 hash algorithm.
            /// </summary>
            /// <returns>Hex-encoded hash</returns>
            /// <param name="PlainText">Data to hash.</param>
            public static string ComputeSHA1HashString(byte[] PlainText)
            {
                return ComputeHashString(PlainText, HashAlgorithms.SHA1);
            }
            /// <summary>
            /// Just calls ComputeHashString() with a SHA1 hash algorithm.
            /// </summary>
            /// <returns>Hex-encoded hash</returns>
            /// <param name="Text">Data to hash.</param>
            public static string ComputeSHA1HashString(string Text)
            {
                return ComputeHashString(Text, HashAlgorithms.SHA1);
            }
            public static string ComputeSHA256HashString(byte[] PlainText)
            {
                return ComputeHashString(PlainText, HashAlgorithms.SHA256);
            }
            public static string ComputeSHA256HashString(string Text)
            {
                return ComputeHashString(Text, HashAlgorithms.SHA256);
            }
            public static string ComputeSHA384HashString(byte[] PlainText)
            {
                return ComputeHashString(PlainText, HashAlgorithms.SHA384);
            }
            public static string ComputeSHA384HashString(string Text)
            {
                return ComputeHashString(Text, HashAlgorithms.SHA384);
            }
            public static string ComputeSHA512HashString(byte[] PlainText)
            {
                return ComputeHashString(PlainText, HashAlgorithms.SHA512);
            }
            public static string ComputeSHA512HashString(string Text)
            {
                return ComputeHashString(Text, HashAlgorithms.SHA512);
            }

            /// <summary>
            /// Type of keyed hash algorithm to compute.
            /// </summary>
            public enum KeyedHashAlgorithms
            {
                /// <summary>
                /// Produces a 128-bit hash.
                /// </summary>
                MD5 = 5,
                /// <summary>
                /// Produces a 160-bit hash.
                /// </summary>
                SHA1 = 4,
                SHA256 = 6,
                SHA384 = 7,
                SHA512 = 8
            }
            /// <summary>
            /// Computes the raw HMAC of the provided bytes with a secret key using the Algorithm specified.
            /// </summary>
            /// <returns>Keyed hash.</returns>
            /// <param name="PlainText">Data to hash.</param>
            /// <param name="Key">Secret key for the HMAC.</param>
            /// <param name="Algorithm">Hashing algorithm to use.</param>
            public static byte[] ComputeKeyedHash(byte[] PlainText, byte[] Key, KeyedHashAlgorithms Algorithm)
            {
                using (KeyedHashAlgorithm a = GetKeyedHashObject(Algorithm, Key))
                {
                    return a.ComputeHash(PlainText);
                }
            }

            private static KeyedHashAlgorithm GetKeyedHashObject(KeyedHashAlgorithms algorithm, byte[] key)
            {
                switch (algorithm)
                {
                    case KeyedHashAlgorithms.MD5:
                        return new HmacMd5ValvoVexCrypto(micryptokey, key);
                    case KeyedHashAlgorithms.SHA1:
                        return new HmacSha1ValvoVexCrypto(micryptokey, key);
                    case KeyedHashAlgorithms.SHA256:
                        return new HmacSha256ValvoVexCrypto(micryptokey, key);
                    case KeyedHashAlgorithms.SHA384:
                        return new HmacSha384ValvoVexCrypto(micryptokey, key);
                    case KeyedHashAlgorithms.SHA512:
                        return new HmacSha512ValvoVexCrypto(micryptokey, key);
                    default:
                        throw new ArgumentException("Unsupported keyed hash algorithm.");
                }
            }
            /// <summary>
            /// Computes the HMAC of the provided bytes using the
            /// algorithm and key specified, returning the result as a hex-encoded string.
            /// </summary>
            /// <returns>Hex-encoded hash.</returns>
            /// <param name="PlainText">Data to hash.</param>
            /// <param name="Key">Key in hex.</param>
            /// <param name="Algorithm">Hashing algorithm to use.</param>
            public static string ComputeKeyedHashString(byte[] PlainText, string Key, KeyedHashAlgorithms Algorithm)
            {
                byte[] bkey;
                try
                {
                    bkey = ByteArrayUtility.Convert.FromHex(Key);
                }
                catch (Exception e)
                {
                    throw new ArgumentException("Invalid key: " + e.Message);
                }
                return ByteArrayUtility.Convert.ToHex(ComputeKeyedHash(PlainText, bkey, Algorithm));
            }
            /// <summary>
            /// Computes the HMAC of the provided string using the
            /// algorithm and key specified, returning the result as a hex-encoded string.
            /// </summary>
            /// <returns>Hex-encoded hash</returns>
            /// <param name="Text">Data to hash.</param>
            /// <param name="Key">Key in hex.</param>
            /// <param name="Algorithm">Hashing algorithm to use.</param>
            public static string ComputeKeyedHashString(string Text, string Key, KeyedHashAlgorithms Algorithm)
            {
                return ComputeKeyedHashString(texttobytes_utf8(Text), Key, Algorithm);
            }
            /// <summary>
            /// Computes the HMAC-MD5 of the provided bytes,
            /// returning the result as a hex-encoded string.
            /// </summary>
            /// <returns>Hex-encoded hash</returns>
            /// <param name="PlainText">Data to hash.</param>
            /// <param name="Key">Key in hex.</param>
            public static string ComputeHmacMD5HashString(byte[] PlainText, string Key)
            {
                return ComputeKeyedHashString(PlainText, Key, KeyedHashAlgorithms.MD5);
            }
            /// <summary>
            /// Computes the HMAC-MD5 of the provided string,
            /// returning the result as a hex-encoded string.
            /// </summary>
            /// <returns>Hex-encoded hash</returns>
            /// <param name="Text">Data to hash.</param>
            /// <param name="Key">Key in hex.</param>
            public static string ComputeHmacMD5HashString(string Text, string Key)
            {
                return ComputeKeyedHashString(Text, Key, KeyedHashAlgorithms.MD5);
            }
            /// <summary>
            /// Computes the HMAC-SHA1 of the provided bytes,
            /// returning the result as a hex-encoded string.
            /// </summary>
            /// <returns>Hex-encoded hash</returns>
            /// <param name="PlainText">Data to hash.</param>
            /// <param name="Key">Key in hex.</param>
            public static string ComputeHmacSHA1HashString(byte[] PlainText, string Key)
            {
                return ComputeKeyedHashString(PlainText, Key, KeyedHashAlgorithms.SHA1);
            }
            /// <summary>
            /// Computes the HMAC-SHA1 of the provided string,
            /// returning the result as a hex-encoded string.
            /// </summary>
            /// <returns>Hex-encoded hash</returns>
            /// <param name="Text">Data to hash.</param>
            /// <param name="Key">Key in hex.</param>
            public static string ComputeHmacSHA1HashString(string Text, string Key)
            {
                return ComputeKeyedHashString(Text, Key, KeyedHashAlgorithms.SHA1);
            }
            public static string ComputeHmacSHA256HashString(byte[] PlainText, string Key)
            {
                return ComputeKeyedHashString(PlainText, Key, KeyedHashAlgorithms.SHA256);
            }
            public static string ComputeHmacSHA256HashString(string Text, string Key)
            {
                return ComputeKeyedHashString(Text, Key, KeyedHashAlgorithms.SHA256);
            }
            public static string ComputeHmacSHA384HashString(byte[] PlainText, string Key)
            {
                return ComputeKeyedHashString(PlainText, Key, KeyedHashAlgorithms.SHA384);
            }
            public static string ComputeHmacSHA384HashString(string Text, string Key)
            {
                return ComputeKeyedHashString(Text, Key, KeyedHashAlgorithms.SHA384);
            }
            public static string ComputeHmacSHA512HashString(byte[] PlainText, string Key)
            {
                return ComputeKeyedHashString(PlainText, Key, KeyedHashAlgorithms.SHA512);
            }
            public static string ComputeHmacSHA512HashString(string Text, string Key)
            {
                return ComputeKeyedHashString(Text, Key, KeyedHashAlgorithms.SHA512);
            }

            /// <summary>
            /// Computes a dupe-resistant, salted password hash for storage and future lookup purposes.
            /// The password hash can be recreated and checked with the CheckPasswordHash() method.
            /// <para>Note that this function merely does password hashing; if you want to store passwords
            /// for reversible authentication (i.e. storage in FTP or other protocols over which Challenge/Response
            /// authentication is used), you should use a reversible encryption algorithm.</para>
            /// </summary>
            /// <returns>The password hash, in a format this class understands (and is pretty much only used
            /// internally by this class only, so don't bother trying to learn it; just call CheckPasswordHash()).</returns>
            /// <param name="Password">Password.</param>
            /// <param name="InstID">Institution ID.  This is used to retrieve the org key for the org.
            /// The result cannot be used once an org is deleted but then re-added, because the
            /// new organization will have a different key and the password check will fail.</param>
            public static string ComputePasswordHash(string Password, int InstID)
            {
                byte[] pwhash = new byte[60]; // 4 bytes header, 8 byte salt, 48 byte hash = 60 bytes
                pwhash[0] = 60;
                pwhash[1] = 3;
                pwhash[2] = 0; // null padding
                pwhash[3] = 0;
                //
                // Fetch institution key
                //
                byte[] inskey = orgkeyprovider.GetOrgKey(InstID).KeyBytes;
                if (inskey.Length == 0)
                {
                    throw new ArgumentException("Invalid organization ID.");
                }
                //
                // Raw salt bits
                //
                byte[] rawsalt = new byte[8];
                RNG.GetBytes(rawsalt);
                Array.Copy(rawsalt, 0, pwhash, 4, rawsalt.Length);
                //
                // Convert the password to a passhash
                //
                byte[] passhash = makepasswordhash_v3(rawsalt, inskey, Password);
                //
                // Create a pw entry
                //
                Array.Copy(passhash, 0, pwhash, 12, passhash.Length); // rest of the bytes are zero
                //
                // Return the hash string
                //
                return bytearraytopwhashstring(pwhash);
            }
            /// <summary>
            /// Result from check password hash.  Derived from a time when outdated password hashing algorithms were superceded by new ones.
            /// </summary>
            public enum PasswordHashTestResult
            {
                /// <summary>
                /// Password invalid.
                /// </summary>
                BAD = 0,
                /// <summary>
                /// Password valid.
                /// </summary>
                GOOD = 1,
                /// <summary>
                /// Password valid but created by a deprecated password hashing algorithm.
                /// </summary>
                GOOD_BUT_OLD = 2
            }
            /// <summary>
            /// Verifies that the supplied password in plaintext corresponds to the password hash computed with ComputePasswordHash().
            /// You can use this method to transform a user-supplied password and use string matching to see if the pasword hash
            /// stored in the database matches the user-provided password.
            /// </summary>
            /// <returns>GOOD or GOOD_BUT_OLD if the passwords match, BAD otherwise</returns>
            /// <param name="Password">Password to check (in plaintext).</param>
            /// <param name="HashString">Password hash to check against, as returned by ComputePasswordHash().</param>
            /// <param name="InstID">Institution ID.  Used to look up inst key.  Results are incorrect if
            /// HashString was generated with ComputePasswordHash() using a different InstID because the organizational key will
            /// differ.  Note that when you delete and then re-add an organization, you'll wind up with a different org key and any
            /// users who had passwords hashed with ComputePasswordHash() will wind up getting a BAD response from CheckPasswordHash().
            /// </param>
            public static PasswordHashTestResult CheckPasswordHash(string Password, string HashString, int InstID)
            {
                PasswordHashTestResult r = PasswordHashTestResult.GOOD; // assume it is going to be found
                //
                // Convert the hash string passed in to a byte array
                //
                byte[] pwhash = pwhashstringtobytearray(HashString);
                //
                // Verify passhash length; this is the old way of specifying
                // that an account is disabled - by setting the pwhash to a zero-length
                // or virtually zero-length string.  Just check to see if the first length
                // matches the actual length
                //
                if (pwhash[0] != pwhash.Length)
                {
                    throw new ArgumentException("Invalid password hash: hash length mismatch.");
                }
                //
                // Grab the institution key. The <institution key> behaves a lot like a
                // salt/pepper, that is that it adds more population to the user's password.
                // If we find that the password check is GOOD, but that the password hash was
                // created with an older method, we return GOOD_BUT_OLD.
                //
                byte[] inskey = new byte[0];
                if(pwhash[1] > 0)
                {
                    inskey = orgkeyprovider.GetOrgKey(InstID).KeyBytes;
                    if(inskey.Length == 0)
                    {
                        throw new ArgumentException("Invalid organization ID.");
                    }
                }

                byte[] hash;
                byte[] newhash;

                switch ((int)pwhash[1])
                {
                    case 3:
                        // SHA384 with inskey and UTF-8 password
                        // salt is generated per hash.  Can also be taken from an existing hash, but not in this case.
                        byte[] rawsalt = ByteArrayUtility.Slice(pwhash, 4, 8);
                        hash = ByteArrayUtility.Slice(pwhash, 12);
                        newhash = makepasswordhash_v3(rawsalt, inskey, Password); // for the comparison later
                        break;
                    case 2:
                        // SHA384
                        r = PasswordHashTestResult.GOOD_BUT_OLD;
                        rawsalt = ByteArrayUtility.Slice(pwhash, 4, 8);
                        hash = ByteArrayUtility.Slice(pwhash, 12);
                        newhash = makepasswordhash_v2(rawsalt, inskey, Password); // for the comparison later
                        break;
                    default:
                        // older algorithms - use MD5-based
                        r = PasswordHashTestResult.GOOD_BUT_OLD;
                        byte[] rawsalt2 = ByteArrayUtility.Slice(pwhash, 4, 4);
                        hash = ByteArrayUtility.Slice(pwhash, 8);
                        newhash = makepasswordhash_v0_v1(rawsalt2, inskey, Password); // for the comparison later
                        break;
                }

                if (!ByteArrayUtility.Equal(hash, newhash))
                {
                    r = PasswordHashTestResult.BAD;
                }
                return r;
            }

            /// <summary>
            /// Generates an institution key based on a passphrase.  This turns the phrase into a
            /// couple of 128-bit commandments which are hashed and then a 128-bit hash is returned that
            /// can be converted to a hex string of the form "1D42 18F8 F4D4 A42E 2415 F2EB BD70 0CEB".
            /// Use this to generate a good hash that you can paste into the organization keys dialog.
            /// You should keep good backups of passphrases ...
            /// </summary>
            /// <returns>The institution key.</returns>
            /// <param name="Passphrase">ASCII passphrase; if you provide non-ASCII you will likely
            /// get different results because no character set encoding is done aside from assumptions
            /// about using ISO-8859-1 (i.e. UTF-16, raw 16-bit encoding is not supported).</param>
            public static string ComputeInstitutionKey(string Passphrase)
            {
                using (Md5ValvoVexCrypto m = new Md5ValvoVexCrypto(micryptokey))
                {
                    // first commandment
                    byte[] firstcommandment = getsecret("1");
                    m.TransformBlock(firstcommandment, 0, firstcommandment.Length, firstcommandment, 0);
                    ByteArrayUtility.FillWithZeroes(firstcommandment);
                    // actual commandment
                    byte[] enteredvalue = texttobytes_latin1(Passphrase);
                    m.TransformBlock(enteredvalue, 0, enteredvalue.Length, enteredvalue, 0);
                    ByteArrayUtility.FillWithZeroes(enteredvalue);
                    // second commandment
                    byte[] secondcommandment = getsecret("2");
                    m.TransformFinalBlock(secondcommandment, 0, secondcommandment.Length);
                    ByteArrayUtility.FillWithZeroes(secondcommandment);

                    return ByteArrayUtility.Convert.ToHex(m.Hash, " ").ToUpper();
                }
            }
            /* ******************** Private methods and constant definitions ******************** */

            private static byte[] makepasswordhash(
                byte[] salt,
                byte[] instkey,
                byte[] password,
                HashAlgorithm alg // Md5, Sha1, etc.
                )
            {
                byte[] pre = getsecret("pwpre");
                alg.TransformBlock(pre, 0, pre.Length, pre, 0);
                ByteArrayUtility.FillWithZeroes(pre);
                alg.TransformBlock(salt, 0, salt.Length, salt, 0);

                if(instkey.Length != 0)
                {
                    alg.TransformBlock(instkey, 0, instkey.Length, instkey, 0);
                }

                alg.TransformBlock(password, 0, password.Length, password, 0);

                byte[] post = getsecret("pwpost");
                alg.TransformFinalBlock(post, 0, post.Length);
                ByteArrayUtility.FillWithZeroes(post);
                return alg.Hash;
            }

            private static byte[] makepasswordhash_v0_v1(
                byte[] salt,
                byte[] instkey,
                string password
                )
            {
                using (Md5ValvoVexCrypto hi = new Md5ValvoVexCrypto(micryptokey))
                {
                    return makepasswordhash(salt, instkey, texttobytes_latin1(password), hi);
                }
            }

            private static byte[] makepasswordhash_v2(
                byte[] salt,
                byte[] instkey,
                string password
                )
            {
                using (Sha384ValvoVexCrypto hi = new Sha384ValvoVexCrypto(micryptokey))
                {
                    return makepasswordhash(salt, instkey, texttobytes_latin1(password), hi);
                }
            }

            private static byte[] makepasswordhash_v3(
                byte[] salt,
                byte[] instkey,
                string password
                )
            {
                using (Sha384ValvoVexCrypto hi = new Sha384ValvoVexCrypto(micryptokey))
                {
                    return makepasswordhash(salt, instkey, texttobytes_utf8(password), hi);
                }
            }

            private static string bytearraytopwhashstring(byte[] array)
            {
                /* convert the data to base 64 */
                string s = Convert.ToBase64String(array);
                /* fix stuff */
                return s.Replace("+", "-");
            }

            private static byte[] pwhashstringtobytearray(string pwhashstring)
            {
                /* unfix stuff */
                string s = pwhashstring.Replace("-", "+");
                /* decode the stuff */
                return Convert.FromBase64String(s);
            }
        }

        public static partial class RNG
        {
            static readonly RandomNumberGenerator m_rng;

            static RNG()
            {
                m_rng = new RNGCryptoServiceProvider();
            }

            /// <summary>
            /// Computes a cryptographically secure random number between 0 and the Limit in the range [0, Limit).
            /// For example, if you provide Limit = 10, you will get back a random number between 0 and 9 (inclusive).
            /// </summary>
            /// <returns>Cryptographically secure random number in the span of [0, Limit).</returns>
            public static long GenerateRandomInt(long Limit)
            {
                byte[] data = new byte[sizeof(long)];
                // Fetch random bytes
                m_rng.GetBytes(data);
                // Mask the sign bit off
                return (ByteArrayUtility.Convert.ToInt64(data) & Int64.MaxValue) % Limit;
            }

            /// <summary>
            /// Computes a list of random bytes. This is just a very handy thin wrapper around the
            /// RNGCryptoServiceProvider class provided in the .Net framework.
            /// </summary>
            /// <param name="ba">Byte array to fill (the count determines the # of bytes that are returned).</param>
            public static void GetBytes(byte[] ba)
            {
                m_rng.GetBytes(ba);
            }

            /// <summary>
            /// Returns a new list holding the items in random order.
            /// </summary>
            /// <returns>The shuffled list.</returns>
            /// <param name="items">Items.</param>
            /// <typeparam name="T">The 1st type parameter.</typeparam>
            public static List<T> RandomSort<T>(List<T> items)
            {
                T[] highancient = items.ToArray();

                for (int pos = highancient.Length - 1; pos > 0; pos--)
                {
                    int fellah = (int)GenerateRandomInt(pos + 1);
                    if (fellah != pos)
                    {
                        T olivetree = highancient[fellah];
                        highancient[fellah] = highancient[pos];
                        highancient[pos] = olivetree;
                    }
                }

                return new List<T>(highancient);
            }
        }

    public static partial class CryptographyCommon
    {
        internal static IOrgKeyProvider orgkeyprovider = null;

        internal static string micryptokey;

        public static readonly Encoding ANSIEncoding;
        public static readonly Encoding UTF8Encoding;
    }
    }
}
