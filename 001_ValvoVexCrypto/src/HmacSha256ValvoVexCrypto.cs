/*
 * Keyed SHA-256 hash that passes the key, SHA-256 and a 256-bit size to the base. The private
 * constructor handles deserialization.
 */
using System;
using System.Runtime.Serialization;

namespace ValvoVex.Crypto;

[Serializable]
public sealed class HmacSha256ValvoVexCrypto : KeyedHashValvoVexCrypto
{
  public HmacSha256ValvoVexCrypto(string LicenseKey, byte[] HashKey) : base(LicenseKey, HashKey, ValvoVexCryptoInterop.MC_ALG.MC_ALG_SHA256, 256) { }

  private HmacSha256ValvoVexCrypto(SerializationInfo information, StreamingContext context) : base(information, context)
  { }
}
