/*
 * Unkeyed SHA-256 hash with a 256-bit digest. The base relocates its interior context address
 * during deserialization.
 */
using System;
using System.Runtime.Serialization;

namespace ValvoVex.Crypto;

[Serializable]
public sealed class Sha256ValvoVexCrypto : HashValvoVexCrypto
{
  public Sha256ValvoVexCrypto(string licenseKey) : base(licenseKey, ValvoVexCryptoInterop.MC_ALG.MC_ALG_SHA256, 256) { }

  public Sha256ValvoVexCrypto(SerializationInfo information, StreamingContext context) : base(information, context)
  {
  }
}
