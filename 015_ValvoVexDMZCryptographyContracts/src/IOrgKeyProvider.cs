/*
 * Manages keys per organisation id. It lists them, optionally paged and sorted; fetches one by org
 * id alone or together with a key id; creates one from a passphrase; deletes them; and supplies
 * the bytes-to-BaseKey callback that the decryption factories take.
 */
using System;
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Cryptography.Contracts
{
    public interface IOrgKeyProvider
    {
        IEnumerable<OrgKey> ListOrgKeys(int orgId);
        List<OrgKey> ListOrgKeys(int orgId, OutCollectionInfo collectionInfo, int pageNum = -1, int perPage = 25, string sortBy = "", bool sortAscending = false);

        OrgKey GetOrgKey(int orgId);
        OrgKey GetOrgKey(int orgId, byte[] keyId);

        Func<byte[], BaseKey> GetBaseKeyProvider(int orgId);

        OrgKey SetOrgKey(int orgId, string passphrase);
        bool PassphraseResultsInValidKey(string passphrase);

        void DeleteOrgKeys(int orgId);
    }
}
