/*
 * Keyed SHA-1 hash that passes the key, SHA-1 and a 160-bit digest size to the base. The private
 * constructor handles deserialization.
 */
using System;
using System.Runtime.Serialization;

namespace ValvoVex.Crypto;

[Serializable]
public sealed class HmacSha1ValvoVexCrypto : KeyedHashValvoVexCrypto
{
  public HmacSha1ValvoVexCrypto(string LicenseKey, byte[] HashKey) : base(LicenseKey, HashKey, ValvoVexCryptoInterop.MC_ALG.MC_ALG_SHA1, 160) { }

  private HmacSha1ValvoVexCrypto(SerializationInfo information, StreamingContext context) : base(information, context)
  { }
}
