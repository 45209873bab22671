/*
 * Keyed SHA-512 hash that passes the key, SHA-512 and a 512-bit size to the base. The private
 * constructor handles deserialization.
 */
using System;
using System.Runtime.Serialization;

namespace ValvoVex.Crypto;

[Serializable]
public sealed class HmacSha512ValvoVexCrypto : KeyedHashValvoVexCrypto
{
  public HmacSha512ValvoVexCrypto(string LicenseKey, byte[] HashKey) : base(LicenseKey, HashKey, ValvoVexCryptoInterop.MC_ALG.MC_ALG_SHA512, 512) { }

  private HmacSha512ValvoVexCrypto(SerializationInfo information, StreamingContext context) : base(information, context)
  { }
}
