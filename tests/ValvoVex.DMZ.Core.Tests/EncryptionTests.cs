using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using ValvoVex.DMZ.Core.Cryptography;
using ValvoVex.DMZ.Core.Cryptography.Providers.Null;
using ValvoVex.DMZ.Core.Cryptography.Providers.ValvoVex;
using ValvoVex.DMZ.Core.FileSystem.Local;
using ValvoVex.DMZ.Cryptography.Contracts;
using Xunit;

namespace ValvoVex.DMZ.Core.Tests
{
    public class EncryptionTests
    {
        // The crypto engine stand-in starts unlicensed; the test moves it past the check itself.
        [DllImport(CryptoEngineName.Library, CallingConvention = CallingConvention.Cdecl)]
        private static extern int StandInSetLicensed(int licensed);

        private const string Key = "$000102030405060708090A0B0C0D0E0F101112131415161718191A1B1C1D1E1F";

        private static readonly byte[] Data = Encoding.UTF8.GetBytes(string.Concat(Enumerable.Repeat("Grüße aus der Datei. ", 2000)));

        public EncryptionTests()
        {
            Assert.Equal(0, StandInSetLicensed(1));
            CryptographyCommon.SetLicenseKey("test-placeholder");
        }

        [Fact]
        public void StringRoundTripsAndWrongKeyIsRefused()
        {
            string cipher = Encryption.EncryptStringUTF8("Grüße, secret text", Key);

            Assert.NotEqual("Grüße, secret text", cipher);
            Assert.Equal("Grüße, secret text", Encryption.DecryptStringUTF8(cipher, Key));
            Assert.ThrowsAny<Exception>(() => Encryption.DecryptStringUTF8(cipher, "$FF" + Key.Substring(3)));
        }

        [Fact]
        public void FileStreamRoundTripsAndTamperingIsDetected()
        {
            var key = new BaseKey { IdBytes = new byte[] { 1, 2, 3, 4 }, KeyBytes = Enumerable.Range(0, 32).Select(i => (byte)(i * 7)).ToArray() };
            var factory = new ValvoVexFileEncryptionStreamFactory();
            string path = Path.GetTempFileName();
            try
            {
                using (var file = LocalFileHeaderStream.OpenWrite(path))
                using (var encrypting = factory.GetEncryptionStream(file, key))
                    encrypting.Write(Data, 0, Data.Length);

                Assert.False(File.ReadAllBytes(path).Skip(200).Take(64).SequenceEqual(Data.Take(64)));
                Assert.Equal(Data, Decrypt(factory, path, key));

                // Flip one byte of the ciphertext: the decrypted message no longer validates.
                var bytes = File.ReadAllBytes(path);
                bytes[bytes.Length - 40] ^= 0x55;
                File.WriteAllBytes(path, bytes);
                Assert.Throws<CryptographicException>(() => Decrypt(factory, path, key));
            }
            finally
            {
                File.Delete(path);
            }
        }

        [Fact]
        public void NullProviderStreamRoundTrips()
        {
            var factory = new NullFileEncryptionStreamFactory();
            var key = new BaseKey { IdBytes = new byte[4], KeyBytes = new byte[32] };
            string path = Path.GetTempFileName();
            try
            {
                using (var file = LocalFileHeaderStream.OpenWrite(path))
                using (var encrypting = factory.GetEncryptionStream(file, key))
                    encrypting.Write(Data, 0, Data.Length);

                Assert.Equal(Data, Decrypt(factory, path, key));
            }
            finally
            {
                File.Delete(path);
            }
        }

        [Theory]
        [InlineData(false, "#%")]
        [InlineData(true, "#@%")]
        public void DatabaseValuesRoundTripUnderTheOrgKey(bool useMit512, string prefix)
        {
            Encryption.SetProviders(new FixedOrgKeys(), null, null);
            try
            {
                string stored = Encryption.EncryptBytesForDatabase(Data, 3, useMit512);

                Assert.Equal(prefix, Encryption.GetPrefixForEncryptedDatabaseValue(stored));
                Assert.Equal(Data, Encryption.DecryptBytesForDatabase(stored, 3));
                // Values that belong to no organisation need a key this build does not have.
                Assert.Throws<CryptographicException>(() => Encryption.EncryptBytesForDatabase(Data, -1, useMit512));
            }
            finally
            {
                Encryption.SetProviders(new OrgKeyRegistryProvider(new RegUtilityServiceWrapper()), null, null);
            }
        }

        [Fact]
        public void PasswordHashesVerifyAndOnesStoredBeforeKeyStretchingAreOld()
        {
            // A version 4 hash (one salted SHA-384 digest), as stored before key stretching.
            const string storedV4 = "PwQAAwAAACbI4ExPRnXCUg7f1SJPPeqfZqZdRTDaya0sa1TAdhZHXZ9UYVCB2gW3Nspj4ciRAHbKnK/maEhj";
            ApplicationHashing.SetProviders(new FixedOrgKeys());
            try
            {
                string hash = ApplicationHashing.ComputePasswordHash("Grüße, secret", 3);

                Assert.Equal(ApplicationHashing.PasswordHashTestResult.Good, ApplicationHashing.CheckPasswordHash("Grüße, secret", hash, 3));
                Assert.Equal(ApplicationHashing.PasswordHashTestResult.Bad, ApplicationHashing.CheckPasswordHash("Grüße, Secret", hash, 3));
                Assert.Equal(ApplicationHashing.PasswordHashTestResult.GoodButOld, ApplicationHashing.CheckPasswordHash("Grüße, secret", storedV4, 3));
                Assert.Equal(ApplicationHashing.PasswordHashTestResult.Bad, ApplicationHashing.CheckPasswordHash("Grüße, Secret", storedV4, 3));
            }
            finally
            {
                ApplicationHashing.SetProviders(new OrgKeyRegistryProvider(new RegUtilityServiceWrapper()));
            }
        }

        /// <summary>
        /// One fixed key per organisation, for the test.
        /// </summary>
        private sealed class FixedOrgKeys : IOrgKeyProvider
        {
            private static OrgKey KeyOf(int orgId) => new OrgKey { IdBytes = BitConverter.GetBytes(orgId), KeyBytes = Enumerable.Range(orgId, 32).Select(i => (byte)i).ToArray() };
            public OrgKey GetOrgKey(int orgId) => KeyOf(orgId);
            public Func<byte[], BaseKey> GetBaseKeyProvider(int orgId) => id => KeyOf(orgId);
            public OrgKey GetOrgKey(int orgId, byte[] keyId) => KeyOf(orgId);
            public System.Collections.Generic.IEnumerable<OrgKey> ListOrgKeys(int orgId) => throw new NotSupportedException();
            public System.Collections.Generic.List<OrgKey> ListOrgKeys(int orgId, ValvoVex.DMZ.Application.Contracts.Result.OutCollectionInfo collectionInfo, int pageNum = -1, int perPage = 25, string sortBy = "", bool sortAscending = false) => throw new NotSupportedException();
            public OrgKey SetOrgKey(int orgId, string passphrase) => throw new NotSupportedException();
            public bool PassphraseResultsInValidKey(string passphrase) => throw new NotSupportedException();
            public void DeleteOrgKeys(int orgId) => throw new NotSupportedException();
        }

        private static byte[] Decrypt(IEncryptedStreamFactory factory, string path, BaseKey key)
        {
            using (var file = LocalFileHeaderStream.OpenRead(path))
            using (var decrypting = factory.GetDecryptionStream(file, id => key))
            using (var plain = new MemoryStream())
            {
                decrypting.CopyTo(plain);
                decrypting.Finish();
                return plain.ToArray();
            }
        }
    }
}
