/*
 * Unkeyed MD5 hash with a 128-bit digest. The base class does all the work, including
 * serialization.
 */
using System;
using System.Runtime.Serialization;

namespace ValvoVex.Crypto;

[Serializable]
public sealed class Md5ValvoVexCrypto : HashValvoVexCrypto
{
  public Md5ValvoVexCrypto(string licenseKey) : base(licenseKey, ValvoVexCryptoInterop.MC_ALG.MC_ALG_MD5, 128) { }

  public Md5ValvoVexCrypto(SerializationInfo information, StreamingContext context) : base(information, context)
  { }
}
