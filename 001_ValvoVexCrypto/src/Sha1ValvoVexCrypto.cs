/*
 * Unkeyed SHA-1 hash with a 160-bit digest. The base class does all the work, including
 * serialization.
 */
using System;
using System.Runtime.Serialization;

namespace ValvoVex.Crypto;

[Serializable]
public sealed class Sha1ValvoVexCrypto : HashValvoVexCrypto
{
  public Sha1ValvoVexCrypto(string licenseKey) : base(licenseKey, ValvoVexCryptoInterop.MC_ALG.MC_ALG_SHA1, 160) { }

  public Sha1ValvoVexCrypto(SerializationInfo information, StreamingContext context) : base(information, context)
  { }
}
