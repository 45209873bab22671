/*
 * Keyed SHA-384 hash that passes the key, SHA-384 and a 384-bit size to the base. The private
 * constructor handles deserialization.
 */
using System;
using System.Runtime.Serialization;

namespace ValvoVex.Crypto;

[Serializable]
public sealed class HmacSha384ValvoVexCrypto : KeyedHashValvoVexCrypto
{
  public HmacSha384ValvoVexCrypto(string LicenseKey, byte[] HashKey) : base(LicenseKey, HashKey, ValvoVexCryptoInterop.MC_ALG.MC_ALG_SHA384, 384) { }

  private HmacSha384ValvoVexCrypto(SerializationInfo information, StreamingContext context) : base(information, context)
  { }
}
