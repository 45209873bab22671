/*
 * Unkeyed SHA-512 hash with a 512-bit digest. The base relocates its interior context address
 * during deserialization.
 */
using System;
using System.Runtime.Serialization;

namespace ValvoVex.Crypto;

[Serializable]
public sealed class Sha512ValvoVexCrypto : HashValvoVexCrypto
{
  public Sha512ValvoVexCrypto(string licenseKey) : base(licenseKey, ValvoVexCryptoInterop.MC_ALG.MC_ALG_SHA512, 512) { }

  public Sha512ValvoVexCrypto(SerializationInfo information, StreamingContext context) : base(information, context)
  {
  }
}
