/*
 * Extends BaseKey with string forms of the id and key, plus a timestamp.
 */
using System;

namespace ValvoVex.DMZ.Cryptography.Contracts
{
    [Serializable]
    public class OrgKey : BaseKey
    {
        public string IdString;
        public string KeyString;
        public DateTime Timestamp;
    }
}
