using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace ValvoVex.Automation.DatabaseConnectionProvider
{
    /// <summary>
    ///     Defines functions for decrypting encrypted database connection strings managed by ValvoVex
    ///     DMZ's Database Connection Manager. Encrypted strings are encrypted using the ValvoVex
    ///     Central Admin upon commiting, and decrypted by the ValvoVex DMZ service as it reads the
    ///     configuration from ValvoVex Central Manager. When accessing databases managed by ValvoVex
    ///     DMZ's manager, use these functions to decrypt the database connection string.
    /// </summary>
    public static class Encryption
    {
        /// <summary>
        ///     Decrypts a connection string using the given key and returns the decrypted
        ///     text in the specified encoding.
        /// </summary>
        /// <param name="cipherText">The encrypted cipher text.</param>
        /// <param name="key">The key used to decrypt the cipher text.</param>
        /// <param name="textEncoding">The encoding used to convert the decrypted cipher text bytes to text.</param>
        /// <returns>The decrypted and encoded cipher text as a string.</returns>
        /// <exception cref="System.ArgumentException">Thrown if the key or cipher text cannot be parsed from the given input.</exception>
        /// <exception cref="System.Security.Cryptography.CryptographicException">Thrown if the cipher text cannot be decrypted into the given encoded text.</exception>
        public static string DecryptString(string cipherText, string key, Encoding textEncoding)
        {
            var stringBytes = DecryptBytes(cipherText, key);
            return textEncoding.GetString(stringBytes);
        }

        /// <summary>
        ///     Decrypts a connection string using the given key and returns the decrypted
        ///     text using UTF8 encoding.
        /// </summary>
        /// <param name="cipherText">The encrypted cipher text.</param>
        /// <param name="key">The key used to decrypt the cipher text.</param>
        /// <returns>The decrypted and encoded cipher text as a string.</returns>
        /// <exception cref="System.ArgumentException">Thrown if the key or cipher text cannot be parsed from the given input.</exception>
        /// <exception cref="System.Security.Cryptography.CryptographicException">Thrown if the cipher text cannot be decrypted into the given encoded text.</exception>
        public static string DecryptStringUTF8(string cipherText, string key)
        {
            return DecryptString(cipherText, key, Encoding.UTF8);
        }

        /// <summary>
        /// Decrypts a connection string using the given key and returns the decrypted bytes.
        /// </summary>
        /// <param name="cipherText">The encrypted cipher text.</param>
        /// <param name="key">The key used to decrypt the cipher text.</param>
        /// <returns>The raw decrypted cipher text bytes.</returns>
        /// <exception cref="System.ArgumentException">Thrown if the key or cipher text cannot be parsed from the given input.</exception>
        /// <exception cref="System.Security.Cryptography.CryptographicException">Thrown if the cipher text cannot be decrypted.</exception>
        public static byte[] DecryptBytes(string cipherText, string key)
        {
            byte[] keyBytes;
            try
            {
                keyBytes = KeyStringToBytes(key);
            }
            catch (Exception ex)
            {
                throw new ArgumentException("Invalid decryption key: " + ex.Message);
            }

            return DecryptBytes(cipherText, keyBytes);
        }

        /// <summary>
        /// Decrypts a connection string using the given key and returns the decrypted bytes.
        /// </summary>
        /// <param name="cipherText">The encrypted cipher text.</param>
        /// <param name="key">The key used to decrypt the cipher text.</param>
        /// <returns>The raw decrypted cipher text bytes.</returns>
        /// <exception cref="System.ArgumentException">Thrown if the key or cipher text cannot be parsed from the given input.</exception>
        /// <exception cref="System.Security.Cryptography.CryptographicException">Thrown if the cipher text cannot be decrypted.</exception>
        private static byte[] DecryptBytes(string cipherText, byte[] key)
        {
            byte[] cipherBytes;

            try
            {
                cipherBytes = Convert.FromBase64String(cipherText);
            }
            catch (Exception)
            {
                throw new ArgumentException("Invalid cipher text");
            }

            try
            {
                using (var memHeaderStream = new MemoryHeaderStream(cipherBytes))
                {
                    using (var outputStream = new MemoryStream())
                    {
                        var msgHeader = new ValvoVexEncryptedStringHeader(key, memHeaderStream);

                        using (var cipherStream = new EncryptedStream(memHeaderStream, msgHeader))
                        {
                            cipherStream.CopyTo(outputStream);

                            // Validate message.
                            cipherStream.Finish();

                            return outputStream.ToArray();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw new CryptographicException("Error decrypting data: " + ex.Message, ex);
            }
        }

        /// <summary>
        /// Transform the given key string into a byte array suitable for a 256-bit key.
        /// </summary>
        /// <param name="key">
        /// The key as provided by the ValvoVex DMZ SFT.INI hash decoder - either a base64 encoded string or a hex string prefixed by the '$' character.
        /// </param>
        /// <returns>
        /// The given key as a byte array, ready for use as a cryptographic key.
        /// </returns>
        /// <exception cref="ArgumentException">
        /// Thrown if the key string appears to be valid base64 but is not parseable as such (invalid length or unexpected characters).
        /// </exception>
        /// <exception cref="ArgumentException">
        /// Thrown if the key appears to be hex but cannot be parsed as a string of hex.
        /// </exception>
        /// <exception cref="ArgumentNullException">
        /// Thrown if the key is null.
        /// </exception>
        private static byte[] KeyStringToBytes(string key)
        {
            var fixedKey = new byte[32];
            byte[] keyBytes;

            if (key.StartsWith("$"))
            {
                keyBytes = ByteArrayUtility.Convert.FromHex(key.Substring(1));
            }
            else
            {
                var ab64 = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/".ToCharArray();
                int i;
                char[] chars;

                switch (key.Length % 4)
                {
                    case 1:
                        key = key.Substring(0, key.Length - 1);
                        break;
                    case 2:
                        chars = key.ToCharArray();
                        i = Array.IndexOf(ab64, chars[chars.GetUpperBound(0)]);
                        chars[chars.GetUpperBound(0)] = ab64[i + 1];
                        key = String.Concat(new string(chars), "BB");
                        break;
                    case 3:
                        chars = key.ToCharArray();
                        i = Array.IndexOf(ab64, chars[chars.GetUpperBound(0)]);
                        chars[chars.GetUpperBound(0)] = ab64[i + 1];
                        key = String.Concat(new string(chars), "B");
                        break;
                }

                keyBytes = Convert.FromBase64String(key);
            }

            Array.Copy(keyBytes, fixedKey, keyBytes.Length > 32 ? 32 : keyBytes.Length);
            return fixedKey;
        }
    }
}
