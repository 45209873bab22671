using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using ValvoVex.DMZ.ClassLib;
using Microsoft.Owin.Security.DataProtection;

namespace ValvoVex.DMZ.WebApi
{
    /// <summary>
    /// Protects the tickets behind access, refresh and mfa access tokens: AES-256-CBC with an
    /// HMAC-SHA256 over the IV and cipher text. Each scope has its own keys, derived from a key
    /// made when the application starts, so a token of one kind is never read as another kind and
    /// tokens end with the process (as the in-memory sessions they name do).
    /// </summary>
    public class ValvoVexDataProtector : IDataProtector
    {
        private const int IvLength = 16;
        private const int MacLength = 32;

        private static readonly byte[] MasterKey = MakeMasterKey();

        private readonly byte[] _encryptionKey;
        private readonly byte[] _validationKey;

        public ValvoVexDataProtector(SILGlobals globals, DataProtectorScope scope)
        {
            _encryptionKey = DeriveKey("encryption:" + scope);
            _validationKey = DeriveKey("validation:" + scope);
        }

        public byte[] Protect(byte[] userData)
        {
            using (var aes = Aes.Create())
            {
                aes.Key = _encryptionKey;
                aes.GenerateIV();
                byte[] cipher;
                using (var encryptor = aes.CreateEncryptor())
                {
                    cipher = encryptor.TransformFinalBlock(userData, 0, userData.Length);
                }
                byte[] data = aes.IV.Concat(cipher).ToArray();
                using (var hmac = new HMACSHA256(_validationKey))
                {
                    return data.Concat(hmac.ComputeHash(data)).ToArray();
                }
            }
        }

        /// <summary>
        /// Null when the data was not protected with this scope's keys or was changed.
        /// </summary>
        public byte[] Unprotect(byte[] protectedData)
        {
            if (protectedData == null || protectedData.Length < IvLength + MacLength + 16)
            {
                return null;
            }
            int dataLength = protectedData.Length - MacLength;
            byte[] expected;
            using (var hmac = new HMACSHA256(_validationKey))
            {
                expected = hmac.ComputeHash(protectedData, 0, dataLength);
            }
            int diff = 0;
            for (int i = 0; i < MacLength; i++)
            {
                diff |= expected[i] ^ protectedData[dataLength + i];
            }
            if (diff != 0)
            {
                return null;
            }
            using (var aes = Aes.Create())
            {
                aes.Key = _encryptionKey;
                aes.IV = protectedData.Take(IvLength).ToArray();
                using (var decryptor = aes.CreateDecryptor())
                {
                    return decryptor.TransformFinalBlock(protectedData, IvLength, dataLength - IvLength);
                }
            }
        }

        private static byte[] MakeMasterKey()
        {
            var key = new byte[32];
            using (var random = RandomNumberGenerator.Create())
            {
                random.GetBytes(key);
            }
            return key;
        }

        private static byte[] DeriveKey(string purpose)
        {
            using (var hmac = new HMACSHA256(MasterKey))
            {
                return hmac.ComputeHash(Encoding.UTF8.GetBytes(purpose));
            }
        }
    }
}
