/*
 * Produces and verifies versioned, per-organization password hashes, and derives an institution
 * key string from a passphrase. ComputePasswordHash always writes the version 5 layout: a 63-byte
 * record holding length, version, the organization key id, a fresh 8-byte salt and a 48-byte
 * digest, encoded as Base64 with '+' swapped for '-'. CheckPasswordHash decodes a stored string,
 * picks the layout and digest routine by its version byte, and recomputes the digest for
 * comparison. Both paths share the static org-key provider set by SetProviders, and every digest
 * routine funnels into MakePasswordHash, which wraps its input between two provider-held secrets.
 */
using System;
using System.Linq;
using System.Security.Cryptography;
using ValvoVex.Crypto;
using ValvoVex.Crypto.Contracts;
using ValvoVex.DMZ.Cryptography.Contracts;
using ValvoVex.DMZ.Core.Cryptography.Providers;

namespace ValvoVex.DMZ.Core.Cryptography
{
    public static class ApplicationHashing
    {
        private static IOrgKeyProvider _orgKeyProvider;
        /// <summary>
        /// Byte layout of a version 5 record: 0 length, 1 version, 2 reserved, 3 to 6 key id, 7 to
        /// 14 salt, 15 to 62 digest; 15 + 48 = 63, so these offsets must stay consistent with the
        /// total length.
        /// </summary>
        private const int PASSWORD_CURRENT_LENGTH = 63;
        private const int PASSWORD_CURRENT_VERSION = 5;
        private const int PASSWORD_CURRENT_KEYIDOFFSET = 3;
        private const int PASSWORD_CURRENT_KEYIDLENGTH = 4;
        private const int PASSWORD_CURRENT_SALTOFFSET = 7;
        private const int PASSWORD_CURRENT_SALTLENGTH = 8;
        private const int PASSWORD_CURRENT_HASHOFFSET = 15;
        /// <summary>
        /// 48 bytes is the SHA-384 output size, so the version 4 digest fits the same slot and
        /// PBKDF2 is asked for the same length.
        /// </summary>
        private const int PASSWORD_CURRENT_HASHLENGTH = 48;
        private const int PASSWORD_CURRENT_ITERATIONS = 210000;

        static ApplicationHashing()
        {
            // Starts with the registry-backed key provider; SetProviders can replace it
            // afterwards.
            SetProviders(new OrgKeyRegistryProvider(new RegUtilityServiceWrapper()));
        }

        /// <summary>
        /// The field is static, so the new provider applies to every later hash and check in the
        /// process.
        /// </summary>
        public static void SetProviders(IOrgKeyProvider orgKeyProvider)
        {
            _orgKeyProvider = orgKeyProvider;
        }

        /// <summary>
        /// Good means a version 5 record matched, GoodButOld means a record of version 0 to 4
        /// matched, and Bad means the recomputed digest differed.
        /// </summary>
        public enum PasswordHashTestResult
        {
            Bad,
            Good,
            GoodButOld
        }

        /// <summary>
        /// Looks up the organization's key by orgId alone and embeds that key's id in the record;
        /// CheckPasswordHash later fetches the key by this stored id instead.
        /// </summary>
        public static string ComputePasswordHash(string password, int orgId)
        {
            byte[] passwordHash = new byte[PASSWORD_CURRENT_LENGTH];

            // length byte
            passwordHash[0] = PASSWORD_CURRENT_LENGTH;

            // version byte
            passwordHash[1] = PASSWORD_CURRENT_VERSION;

            // reserved byte
            passwordHash[2] = 0;

            // copy keyId into hash
            OrgKey orgKey = _orgKeyProvider.GetOrgKey(orgId);
            // Copies exactly four bytes of the key id, so an IdBytes shorter than four throws.
            Array.Copy(orgKey.IdBytes, 0, passwordHash, PASSWORD_CURRENT_KEYIDOFFSET, PASSWORD_CURRENT_KEYIDLENGTH);

            // copy salt into hash
            byte[] saltBytes = new byte[PASSWORD_CURRENT_SALTLENGTH];
            // A fresh salt per call means hashing the same password twice normally yields
            // different strings, so results are compared through CheckPasswordHash, not by string
            // equality.
            RNG.GetBytes(saltBytes);
            Array.Copy(saltBytes, 0, passwordHash, PASSWORD_CURRENT_SALTOFFSET, saltBytes.Length);

            // compute 
            byte[] passwordHashBytes = MakeV5PasswordHash(saltBytes, orgKey.KeyBytes, password);
            Array.Copy(passwordHashBytes, 0, passwordHash, PASSWORD_CURRENT_HASHOFFSET, passwordHashBytes.Length);
            // 63 bytes is a multiple of 3, so the encoded string is 84 characters with no padding.
            return ByteArrayToPasswordHashString(passwordHash);
        }

        public static PasswordHashTestResult CheckPasswordHash(string password, string hashString, int orgId)
        {
            PasswordHashTestResult ret = PasswordHashTestResult.Good;

            // old
            // V0 - length, version: 0x00, reserved, salt: byte[4], hash
            // V1 - length, version: 0x01, reserved, salt: byte[4], hash
            // V2 - length, version: 0x02, reserved, salt: byte[8], hash
            // V3 - length, version: 0x03, reserved, salt: byte[8], hash
            // V4 - length: 63, version: 0x04, reserved, keyId, salt, hash
            // new
            // V5 - length: 63, version: 0x05, reserved, keyId, salt, hash (PBKDF2 over the V4 hash)


            byte[] hashBytes = PasswordHashStringToByteArray(hashString);

            // The first byte records the total decoded length, so a truncated or extended string
            // is rejected here; being a single byte, it can never match a record longer than 255
            // bytes, and an empty decoded array fails on the index itself.
            if (hashBytes[0] != hashBytes.Length)
            {
                // throw exception if length is invalid
                throw new ArgumentException("Invalid password hash: hash length mismatch.");
            }

            byte[] orgKeyBytes;
            byte[] saltBytes;
            byte[] expectedHashBytes;
            byte[] computedHashBytes;
            // Captures orgId so each case only supplies the key id bytes.
            byte[] GetOrgKeyBytes(byte[] keyId)
            {
                return _orgKeyProvider.GetOrgKey(orgId, keyId).KeyBytes;
            }
            switch (hashBytes[1])
            {
                // Reads key id, salt and digest at the current offsets and repeats the PBKDF2
                // derivation.
                case PASSWORD_CURRENT_VERSION:
                    orgKeyBytes = GetOrgKeyBytes(new ArraySegment<byte>(hashBytes, PASSWORD_CURRENT_KEYIDOFFSET, PASSWORD_CURRENT_KEYIDLENGTH).ToArray());
                    saltBytes = new ArraySegment<byte>(hashBytes, PASSWORD_CURRENT_SALTOFFSET, PASSWORD_CURRENT_SALTLENGTH).ToArray();
                    expectedHashBytes = new ArraySegment<byte>(hashBytes, PASSWORD_CURRENT_HASHOFFSET, PASSWORD_CURRENT_HASHLENGTH).ToArray();
                    computedHashBytes = MakeV5PasswordHash(saltBytes, orgKeyBytes, password);
                    break;

                case 4: // type 4 (the current layout, without key stretching)
                    ret = PasswordHashTestResult.GoodButOld;
                    orgKeyBytes = GetOrgKeyBytes(new ArraySegment<byte>(hashBytes, PASSWORD_CURRENT_KEYIDOFFSET, PASSWORD_CURRENT_KEYIDLENGTH).ToArray());
                    saltBytes = new ArraySegment<byte>(hashBytes, PASSWORD_CURRENT_SALTOFFSET, PASSWORD_CURRENT_SALTLENGTH).ToArray();
                    expectedHashBytes = new ArraySegment<byte>(hashBytes, PASSWORD_CURRENT_HASHOFFSET, PASSWORD_CURRENT_HASHLENGTH).ToArray();
                    computedHashBytes = MakeV3V4PasswordHash(saltBytes, orgKeyBytes, password);
                    break;

                case 3: // type 3 (only the password encoding differs from type 2) 
                    ret = PasswordHashTestResult.GoodButOld;
                    // Versions 1 to 3 have no key id field, so a fixed four-byte id of zeros is
                    // sent to the provider.
                    orgKeyBytes = GetOrgKeyBytes(new byte[4]);
                    // Salt occupies bytes 4 to 11 and the digest runs from byte 12 to the end;
                    // with a 48-byte SHA-384 digest the record is 60 bytes.
                    saltBytes = new ArraySegment<byte>(hashBytes, 4, 8).ToArray();
                    expectedHashBytes = new ArraySegment<byte>(hashBytes, 3 * 4, hashBytes.Length - (3 * 4)).ToArray();
                    computedHashBytes = MakeV3V4PasswordHash(saltBytes, orgKeyBytes, password);
                    break;

                case 2: // type 2
                    ret = PasswordHashTestResult.GoodButOld;
                    orgKeyBytes = GetOrgKeyBytes(new byte[4]);
                    saltBytes = new ArraySegment<byte>(hashBytes, 4, 8).ToArray();
                    expectedHashBytes = new ArraySegment<byte>(hashBytes, 3 * 4, hashBytes.Length - (3 * 4)).ToArray();
                    computedHashBytes = MakeV2PasswordHash(saltBytes, orgKeyBytes, password);
                    break;

                case 1: // type 1
                    ret = PasswordHashTestResult.GoodButOld;
                    orgKeyBytes = GetOrgKeyBytes(new byte[4]);
                    // Salt is bytes 4 to 7 and the digest starts at byte 8; a 16-byte MD5 digest
                    // gives a 24-byte record.
                    saltBytes = new ArraySegment<byte>(hashBytes, 4, 4).ToArray();
                    expectedHashBytes = new ArraySegment<byte>(hashBytes, 2 * 4, hashBytes.Length - (2 * 4)).ToArray();
                    computedHashBytes = MakeV0V1PasswordHash(saltBytes, orgKeyBytes, password);
                    break;

                case 0: // type 0

                    ret = PasswordHashTestResult.GoodButOld;
                    // An empty key makes MakePasswordHash skip the key step entirely.
                    orgKeyBytes = new byte[0];
                    saltBytes = new ArraySegment<byte>(hashBytes, 4, 4).ToArray();
                    expectedHashBytes = new ArraySegment<byte>(hashBytes, 2 * 4, hashBytes.Length - (2 * 4)).ToArray();
                    computedHashBytes = MakeV0V1PasswordHash(saltBytes, orgKeyBytes, password);
                    break;

                default:
                    throw new ApplicationException(string.Format("Unknown password hash version {0}.", hashBytes[1]));
            }

            // SequenceEqual also fails on a length difference, so a digest slot longer or shorter
            // than the recomputed digest yields Bad rather than an exception.
            if (!expectedHashBytes.SequenceEqual(computedHashBytes))
            {
                ret = PasswordHashTestResult.Bad;
            }

            return ret;
        }

        /// <summary>
        /// MD5 over secret "1", the passphrase in ANSI encoding, then secret "2"; the 16-byte
        /// digest becomes uppercase hex pairs joined by spaces, such as "0A 1B ... FF", 47
        /// characters in all. Each buffer is wiped right after it is fed.
        /// </summary>
        public static string ComputeInstitutionKey(string Passphrase)
        {
            using (ValvoVex.Crypto.Contracts.SerializableHashAlgorithm ss = Hashing.GetHashObject(Hashing.HashAlgorithms.Md5))
            {
                byte[] inputpre = SecretProvider.GetSecret("1");
                ss.TransformBlock(inputpre, 0, inputpre.Length, inputpre, 0);
                Array.Clear(inputpre, 0, inputpre.Length);
                inputpre = Constants.AnsiEncoding.GetBytes(Passphrase);
                ss.TransformBlock(inputpre, 0, inputpre.Length, inputpre, 0);

                Array.Clear(inputpre, 0, inputpre.Length);
                inputpre = SecretProvider.GetSecret("2");
                ss.TransformFinalBlock(inputpre, 0, inputpre.Length);
                Array.Clear(inputpre, 0, inputpre.Length);
                return BitConverter.ToString(ss.Hash).Replace('-', ' ').ToUpper();
            }
        }
        #region helpers
        /// <summary>
        /// Feeds the algorithm in a fixed order: the "pwpre" secret, salt, org key if non-empty,
        /// password bytes, then "pwpost" as the final block. Changing the order or any piece
        /// changes every digest and stops stored records from verifying.
        /// </summary>
        private static byte[] MakePasswordHash(byte[] salt, byte[] orgKey, byte[] password, HashAlgorithm algorithm)
        {
            byte[] input = SecretProvider.GetSecret("pwpre");
            algorithm.TransformBlock(
                input, 0, input.Length, input, 0);
            // Only the secret buffers are wiped; salt, key and password arrays belong to the
            // caller and are left untouched.
            Array.Clear(input, 0, input.Length);

            algorithm.TransformBlock(
                salt, 0, salt.Length, salt, 0);

            if (orgKey.Length != 0)
            {
                algorithm.TransformBlock(
                    orgKey, 0, orgKey.Length, orgKey, 0);
            }

            algorithm.TransformBlock(
                password, 0, password.Length, password, 0);

            input = SecretProvider.GetSecret("pwpost");
            algorithm.TransformFinalBlock(
                input, 0, input.Length);
            Array.Clear(input, 0, input.Length);

            return algorithm.Hash;
        }

        /// <summary>
        /// MD5 over ANSI-encoded password bytes, used for versions 0 and 1.
        /// </summary>
        private static byte[] MakeV0V1PasswordHash(byte[] salt, byte[] orgKey, string password)
        {
            using (ValvoVex.Crypto.Contracts.SerializableHashAlgorithm ss = Hashing.GetHashObject(Hashing.HashAlgorithms.Md5))
            {
                return MakePasswordHash(salt, orgKey,
                    Constants.AnsiEncoding.GetBytes(password), ss);
            }
        }

        /// <summary>
        /// Identical to MakeV3V4PasswordHash except for the ANSI password encoding, so passwords
        /// with characters outside that code page produce different bytes and digests.
        /// </summary>
        private static byte[] MakeV2PasswordHash(byte[] salt, byte[] orgKey, string password)
        {
            using (ValvoVex.Crypto.Contracts.SerializableHashAlgorithm ss = Hashing.GetHashObject(Hashing.HashAlgorithms.Sha384))
            {
                return MakePasswordHash(salt, orgKey,
                    Constants.AnsiEncoding.GetBytes(password), ss);
            }
        }

        /// <summary>
        /// SHA-384 over UTF-8 password bytes, used for versions 3 and 4 and as the inner step of
        /// version 5.
        /// </summary>
        private static byte[] MakeV3V4PasswordHash(byte[] salt, byte[] orgKey, string password)
        {
            using (ValvoVex.Crypto.Contracts.SerializableHashAlgorithm ss = Hashing.GetHashObject(Hashing.HashAlgorithms.Sha384))
            {
                return MakePasswordHash(salt, orgKey, Constants.Utf8Encoding.GetBytes(password), ss);
            }
        }

        private static byte[] MakeV5PasswordHash(byte[] salt, byte[] orgKey, string password)
        {
            // Uses the 48-byte version 4 digest as the PBKDF2 password, reuses the same 8-byte
            // salt and runs 210000 SHA-384 iterations, so verifying a version 5 record costs as
            // much as creating one.
            using (var pbkdf2 = new Rfc2898DeriveBytes(MakeV3V4PasswordHash(salt, orgKey, password), salt, PASSWORD_CURRENT_ITERATIONS, HashAlgorithmName.SHA384))
            {
                return pbkdf2.GetBytes(PASSWORD_CURRENT_HASHLENGTH);
            }
        }

        private static string ByteArrayToPasswordHashString(byte[] array)
        {
            // Only '+' is replaced; '/' and '=' are kept as they are.
            return Convert.ToBase64String(array).Replace("+", "-");
        }

        private static byte[] PasswordHashStringToByteArray(string passwordHashString)
        {
            // Reverses the '-' swap before decoding; a string that is not valid Base64 makes the
            // decoder throw FormatException.
            return Convert.FromBase64String(passwordHashString.Replace("-", "+"));
        }
        #endregion
    }
}
