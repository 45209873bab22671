/*
 * Stores and reads per-organization keys in the registry under Institutions\{orgId}. The current
 * key is held in Key and KeyTimestamp, and older keys in PrevKey1, PrevKey2, ... with matching
 * PrevKeyTimestamp values. GetOrgKeys lazily yields the current key first and then previous keys
 * until the first missing PrevKey number, and the listing, lookup and rotation members all build
 * on it. A key comes from a passphrase, and its ID is the first 4 bytes of the SHA-1 hash of the
 * key bytes.
 */
using System.Collections.Generic;
using System;
using System.Linq;
using Microsoft.Win32;
using ValvoVex.Crypto;
using ValvoVex.DMZ.Application.Contracts.Infrastructure;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Cryptography.Contracts;

namespace ValvoVex.DMZ.Core
{
    public class OrgKeyRegistryProvider : IOrgKeyProvider
    {
        private readonly IRegistryService _registryService;
        private const string RegistryInstitutionsSubkeyName = "Institutions";
        private const string RegistryKeyValueName = "Key";
        private const string RegistryKeyTimestampValueName = "KeyTimestamp";
        private const string RegistryPreviousKeyValuePrefix = "PrevKey";
        private const string RegistryPreviousKeyTimestampValuePrefix = "PrevKeyTimestamp";

        public OrgKeyRegistryProvider(IRegistryService registryService)
        {
            _registryService = registryService;
        }

        /// <summary>
        /// Enumeration is deferred, so an organization without a key throws ArgumentException when
        /// the result is enumerated, not when this method is called.
        /// </summary>
        public IEnumerable<OrgKey> ListOrgKeys(int orgId)
        {
            return GetOrgKeys(orgId);
        }

        public List<OrgKey> ListOrgKeys(
            int orgId,
            OutCollectionInfo collectionInfo,
            int pageNum = -1,
            int perPage = 25,
            string sortBy = "",
            bool isSortAscending = false
        )
        {
            // Sorts newest first and reverses for ascending order. sortBy is only recorded in
            // collectionInfo and does not change the order. Keys whose timestamp could not be
            // parsed carry DateTime.MinValue and sort last when descending.
            var ret = GetOrgKeys(orgId).OrderByDescending(key => key.Timestamp).ToList();

            if (isSortAscending)
                ret.Reverse();

            collectionInfo.AddSortingField(sortBy, isSortAscending);
            collectionInfo.TotalItems = ret.Count();

            // Integer ceiling of the page count: 26 keys at 25 per page give 1 + 1 = 2 pages.
            var totalPages = ret.Count() / perPage + (ret.Count() % perPage > 0 ? 1 : 0); //ceil
            collectionInfo.ActualPageNumber = Math.Min(Math.Max(1, pageNum), totalPages);
            collectionInfo.CalculatedPageSize = perPage;

            if (pageNum == -1)
                return ret;

            // The requested page is clamped into 1..totalPages, so pageNum 5 with 2 pages reads
            // page 2. That gives pageStart 25 and GetRange(25, 1).
            var pageStart = (collectionInfo.ActualPageNumber - 1) * collectionInfo.CalculatedPageSize;
            return ret = ret.Count() <= collectionInfo.CalculatedPageSize
                ? ret
                : ret.GetRange(pageStart,
                    Math.Min(collectionInfo.CalculatedPageSize, ret.Count() - pageStart));
        }

        public OrgKey GetOrgKey(int orgId)
        {
            // The first key yielded is the current one.
            return GetOrgKeys(orgId).First();
        }

        public OrgKey GetOrgKey(int orgId, byte[] keyId)
        {
            var orgKeys = GetOrgKeys(orgId);
            // A null key ID, or one that ToInt32 turns into 0, selects the last key yielded. That
            // is the highest-numbered PrevKey entry, or the current key if there are none.
            if (keyId == null || ByteArrayUtility.Convert.ToInt32(keyId) == 0)
                return orgKeys.Last();

            var matchingKey = orgKeys.FirstOrDefault(k => ByteArrayUtility.Equal(k.IdBytes, keyId));
            if (matchingKey != null)
                return matchingKey;

            throw new ArgumentException("No matching key found for the specified org and key ID");
        }

        /// <summary>
        /// The returned delegate captures orgId and re-reads the registry on every call.
        /// </summary>
        public Func<byte[], BaseKey> GetBaseKeyProvider(int orgId)
        {
            return
                keyId =>
                {
                    return GetOrgKey(orgId, keyId);
                };
        }

        public OrgKey SetOrgKey(int orgId, string passphrase)
        {
            var newKey = GenerateKeyFromPassphrase(passphrase);

            // Detect collision:
            if (KeyIdExistsInCollection(newKey.IdString))
                throw new ApplicationException("Passphrase results in key ID that is already in use");

            // ToList reads all existing keys before any write. The lazy sequence would otherwise
            // read values that are being overwritten below, and allowNone lets a first key be set
            // for a new organization.
            var previousKeys = GetOrgKeys(orgId, allowNone: true).ToList();

            var orgSubkey = $"{RegistryInstitutionsSubkeyName}\\{orgId}";
            newKey.Timestamp = DateTime.Now;
            _registryService.SetValvovexRegistrySubkeyValue(orgSubkey, RegistryKeyValueName, newKey.KeyString, RegistryValueKind.String);
            _registryService.SetValvovexRegistrySubkeyValue(orgSubkey, RegistryKeyTimestampValueName, newKey.Timestamp.ToString("s"), RegistryValueKind.String);

            var prevKeyCounter = 1;
            // Shifts the history down by one. With Key=A and PrevKey1=B, setting C leaves Key=C,
            // PrevKey1=A and PrevKey2=B.
            foreach (var prevKey in previousKeys)
            {
                _registryService.SetValvovexRegistrySubkeyValue(orgSubkey, RegistryPreviousKeyValuePrefix + prevKeyCounter, prevKey.KeyString, RegistryValueKind.String);
                if (prevKey.Timestamp != DateTime.MinValue)
                    _registryService.SetValvovexRegistrySubkeyValue(orgSubkey, RegistryPreviousKeyTimestampValuePrefix + prevKeyCounter, prevKey.Timestamp.ToString("s"), RegistryValueKind.String);
                prevKeyCounter++;
            }

            return newKey;
        }

        public bool PassphraseResultsInValidKey(string passphrase)
        {
            var orgKey = GenerateKeyFromPassphrase(passphrase);
            return !KeyIdExistsInCollection(orgKey.IdString);
        }

        public void DeleteOrgKeys(int orgId)
        {
            // Removes the whole organization subkey, which holds the current key and all previous
            // keys.
            _registryService.DeleteValvovexRegistrySubkey($"{RegistryInstitutionsSubkeyName}\\{orgId}");
        }

        private IEnumerable<OrgKey> GetOrgKeys(int orgId, bool allowNone = false)
        {
            // Find registry keys and build

            var orgSubkey = $"{RegistryInstitutionsSubkeyName}\\{orgId}";

            var currentKeyHex = _registryService.GetValvovexRegistrySubkeyValue<string>(orgSubkey, RegistryKeyValueName);
            // With no current key, the sequence is empty when allowNone is set, and otherwise
            // throws ArgumentException.
            if (currentKeyHex == null)
            {
                if (allowNone)
                    yield break;

                throw new ArgumentException("Invalid organization");
            }

            var timestamp = _registryService.GetValvovexRegistrySubkeyValue<string>(orgSubkey, RegistryKeyTimestampValueName);
            yield return ParseKey(currentKeyHex, timestamp);

            int prevKeyCounter = 1;
            while (true)
            {
                var prevKeyHex = _registryService.GetValvovexRegistrySubkeyValue<string>(orgSubkey, RegistryPreviousKeyValuePrefix + prevKeyCounter);
                var prevTimestamp = _registryService.GetValvovexRegistrySubkeyValue<string>(orgSubkey, RegistryPreviousKeyTimestampValuePrefix + prevKeyCounter);
                if (prevKeyHex == null)
                    break;
                yield return ParseKey(prevKeyHex, prevTimestamp);
                prevKeyCounter++;
            }
        }

        private static OrgKey ParseKey(string keyHex, string timestamp)
        {
            var keyBytes = ByteArrayUtility.Convert.FromHex(keyHex);
            var (keyIdHex, keyIdBytes) = GetKeyId(keyBytes);

            // A missing or unparseable timestamp becomes DateTime.MinValue, which SetOrgKey treats
            // as having no timestamp to write.
            if (!DateTime.TryParse(timestamp, out var timeStampParsed))
                timeStampParsed = DateTime.MinValue;

            return new OrgKey
            {
                KeyString = keyHex,
                KeyBytes = keyBytes,
                IdString = keyIdHex,
                IdBytes = keyIdBytes,
                Timestamp = timeStampParsed
            };
        }

        private static OrgKey GenerateKeyFromPassphrase(string passphrase)
        {
            var keyHex = Core.Cryptography.ApplicationHashing.ComputeInstitutionKey(passphrase);
            var keyBytes = ByteArrayUtility.Convert.FromHex(keyHex);
            var (keyIdHex, keyIdBytes) = GetKeyId(keyBytes);
            // No Timestamp is set here, and SetOrgKey assigns it just before storing the key.
            return new OrgKey
            {
                IdString = keyIdHex,
                IdBytes = keyIdBytes,
                KeyString = keyHex,
                KeyBytes = keyBytes
            };
        }

        private static (string hex, byte[] bytes) GetKeyId(byte[] key)
        {
            var bytes = ByteArrayUtility.Slice(Core.Cryptography.Hashing.ComputeHash(key, Core.Cryptography.Hashing.HashAlgorithms.Sha1), 0, 4);
            return (ByteArrayUtility.Convert.ToHex(bytes), bytes);
        }

        private IEnumerable<OrgKey> GetAllOrgKeys()
        {
            var orgs = _registryService.ListValvovexRegistrySubkeys(RegistryInstitutionsSubkeyName);
            foreach (var org in orgs)
            {
                // Subkeys whose names are not integers are skipped. allowNone is false, so an
                // organization subkey without a Key value makes the enumeration throw.
                if (int.TryParse(org, out var orgId))
                {
                    foreach (var orgKey in GetOrgKeys(orgId, allowNone: false))
                    {
                        yield return orgKey;
                    }
                }
            }
        }

        private bool KeyIdExistsInCollection(string id)
        {
            // IDs are compared as hex strings, ignoring case.
            return GetAllOrgKeys().Any(k => k.IdString.Equals(id, StringComparison.OrdinalIgnoreCase));
        }
    }
}
