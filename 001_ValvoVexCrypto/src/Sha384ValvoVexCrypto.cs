/*
 * Unkeyed SHA-384 hash with a 384-bit digest. The base relocates its interior context address
 * during deserialization.
 */
using System;
using System.Runtime.Serialization;

namespace ValvoVex.Crypto;

[Serializable]
public sealed class Sha384ValvoVexCrypto : HashValvoVexCrypto
{
  public Sha384ValvoVexCrypto(string licenseKey) : base(licenseKey, ValvoVexCryptoInterop.MC_ALG.MC_ALG_SHA384, 384) { }

  public Sha384ValvoVexCrypto(SerializationInfo information, StreamingContext context) : base(information, context)
  {
  }
}
