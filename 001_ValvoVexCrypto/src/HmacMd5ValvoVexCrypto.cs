/*
 * Keyed MD5 hash that passes the key, MD5 and a 128-bit digest size to the base. The private
 * constructor handles deserialization.
 */
using System;
using System.Runtime.Serialization;

namespace ValvoVex.Crypto;

[Serializable]
public sealed class HmacMd5ValvoVexCrypto : KeyedHashValvoVexCrypto
{
  public HmacMd5ValvoVexCrypto(string LicenseKey, byte[] HashKey) : base(LicenseKey, HashKey, ValvoVexCryptoInterop.MC_ALG.MC_ALG_MD5, 128) { }

  private HmacMd5ValvoVexCrypto(SerializationInfo information, StreamingContext context)
          : base(information, context)
  { }
}
