/*
 * SHA-1 specialization of the native hash wrapper with a 160-bit (20-byte) hash, constructible
 * fresh or from serialized state.
 */
using System;
using System.Runtime.Serialization;

namespace ValvoVex.Automation.DatabaseConnectionProvider
{
    [Serializable]
    public sealed class Sha1ValvoVexCrypto : HashValvoVexCrypto
    {
        public Sha1ValvoVexCrypto(String licenseKey) : base(licenseKey, ValvoVexCryptoInterop.MC_ALG.MC_ALG_SHA1, 160)
        { }

        public Sha1ValvoVexCrypto(SerializationInfo information, StreamingContext context)
            : base(information, context)
        { }
    }
}
