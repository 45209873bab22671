/*
 * Implements an AES symmetric algorithm whose encryptors and decryptors are
 * AesValvoVexCryptoTransform objects, built from the license key given at construction and from
 * the key, IV, cipher mode and padding this object holds. The key and IV come from the Key setter,
 * from GenerateKey and GenerateIV, or from the overloads that take rgbKey and rgbIV. The
 * parameterless Create methods then check the key size and translate the .NET mode, padding and
 * key size into ValvoVexCryptoInterop constants. Dispose clears the key and IV bytes before
 * releasing the random generator.
 */
using System;
using System.Security.Cryptography;
using ValvoVex.Crypto.Contracts;

namespace ValvoVex.Crypto;

public class AesValvoVexCrypto : SerializableSymmetricAlgorithm
{
  private readonly RandomNumberGenerator _rng;
  private readonly string _licenseKey;

  public AesValvoVexCrypto(string licenseKey)
  {
    _licenseKey = licenseKey;
    _rng = new RNGCryptoServiceProvider();
    // Legal key sizes run from 128 to 256 in steps of 64, so only 128, 192 and 256 bits pass
    // ValidKeySize.
    LegalKeySizesValue = new KeySizes[] { new KeySizes(128, 256, 64) };
    LegalBlockSizesValue = new KeySizes[] { new KeySizes(128, 128, 0) };
    BlockSizeValue = 128;
    ModeValue = CipherMode.CBC;
    PaddingValue = PaddingMode.Zeros;
  }

  public override CipherMode Mode
  {
    get => ModeValue;
    set
    {
      if (value is CipherMode.CBC or CipherMode.ECB)
        ModeValue = value;
      else
        throw new NotSupportedException("Only CBC and ECB cipher modes are supported.");
    }
  }

  public override PaddingMode Padding
  {
    get => PaddingValue;
    set
    {
      if (value is PaddingMode.None or PaddingMode.Zeros)
        PaddingValue = value;
      else
        throw new NotSupportedException("Only None and Zeros padding modes are supported.");
    }
  }

  public override byte[] Key
  {
    get => KeyValue;
    set
    {
      // The key is cloned, so later changes to the caller's array do not affect this instance. The
      // bit size is derived from the length, so a 24-byte key is checked as 192 bits.
      KeyValue = (byte[])value.Clone();
      KeySizeValue = KeyValue.Length * 8;
      ValidateKeySize();
    }
  }

  private void ValidateKeySize()
  {
    if (!ValidKeySize(KeySizeValue))
      throw new NotSupportedException($"{KeySizeValue}-bit keys are not supported");
  }

  public override ISerializableCryptoTransform CreateSerializableDecryptor(byte[] rgbKey, byte[] rgbIV)
  {
    // The given key and IV replace the instance's own, so later parameterless Create calls reuse
    // them. A null IV is stored as null. The size is only checked inside the parameterless call
    // that follows.
    KeyValue = (byte[])rgbKey.Clone();
    KeySizeValue = rgbKey.Length * 8;
    IVValue = (byte[])rgbIV?.Clone();
    return CreateSerializableDecryptor();
  }

  public override ICryptoTransform CreateDecryptor(byte[] rgbKey, byte[] rgbIV)
  {
    return CreateSerializableDecryptor(rgbKey, rgbIV);
  }

  public override ISerializableCryptoTransform CreateSerializableDecryptor()
  {
    ValidateKeySize();
    return new AesValvoVexCryptoTransform(
        _licenseKey, KeyValue, IVValue, GetTransformAlgorithm(), GetCipherMode(), GetPaddingMode(), true);
  }

  public override ICryptoTransform CreateDecryptor()
  {
    return CreateSerializableDecryptor();
  }

  public override ISerializableCryptoTransform CreateSerializableEncryptor(byte[] rgbKey, byte[] rgbIV)
  {
    KeyValue = (byte[])rgbKey.Clone();
    KeySizeValue = rgbKey.Length * 8;
    IVValue = (byte[])rgbIV?.Clone();
    return CreateSerializableEncryptor();
  }

  public override ICryptoTransform CreateEncryptor(byte[] rgbKey, byte[] rgbIV)
  {
    return CreateSerializableEncryptor(rgbKey, rgbIV);
  }

  public override ISerializableCryptoTransform CreateSerializableEncryptor()
  {
    ValidateKeySize();
    return new AesValvoVexCryptoTransform(
        _licenseKey, KeyValue, IVValue, GetTransformAlgorithm(),
        GetCipherMode(), GetPaddingMode(), false);
  }

  public override ICryptoTransform CreateEncryptor()
  {
    return CreateSerializableEncryptor();
  }

  private ValvoVexCryptoInterop.MC_ALG GetTransformAlgorithm()
  {
    ValidateKeySize();

    // ValidateKeySize has already limited the size to 128, 192 or 256, so each size maps to its
    // own AES constant. For example, a 32-byte key gives 256 bits and MC_ALG_AES_256.
    return KeySizeValue switch
    {
      128 => ValvoVexCryptoInterop.MC_ALG.MC_ALG_AES_128,
      192 => ValvoVexCryptoInterop.MC_ALG.MC_ALG_AES_192,
      256 => ValvoVexCryptoInterop.MC_ALG.MC_ALG_AES_256,
      _ => ValvoVexCryptoInterop.MC_ALG.MC_ALG_NONE
    };
  }

  private ValvoVexCryptoInterop.MC_CIPHER_MODE GetCipherMode()
  {
    // The Mode setter only accepts CBC or ECB, so the throwing arm is reached only if ModeValue
    // holds another value.
    return ModeValue switch
    {
      CipherMode.CBC => ValvoVexCryptoInterop.MC_CIPHER_MODE.MC_CIPHER_MODE_CBC,
      CipherMode.ECB => ValvoVexCryptoInterop.MC_CIPHER_MODE.MC_CIPHER_MODE_ECB,
      _ => throw new NotSupportedException($"Cipher mode value '{ModeValue}' is not supported")
    };
  }

  private ValvoVexCryptoInterop.MC_PADDING GetPaddingMode()
  {
    return PaddingValue switch
    {
      PaddingMode.None => ValvoVexCryptoInterop.MC_PADDING.MC_PADDING_NONE,
      PaddingMode.Zeros => ValvoVexCryptoInterop.MC_PADDING.MC_PADDING_RFC2040,
      _ => throw new NotSupportedException($"Padding mode value '{PaddingValue}' is not supported")
    };
  }

  public override void GenerateIV()
  {
    // The old IV is zeroed before its array is replaced, so it does not stay in memory.
    if (IVValue != null)
      Array.Clear(IVValue, 0, IVValue.Length);
    // The block size is 128 bits, so this creates a 16-byte IV.
    IVValue = new byte[LegalBlockSizesValue[0].MaxSize / 8];
    _rng.GetBytes(IVValue);
  }

  public override void GenerateKey()
  {
    // Uses the largest legal size, so the generated key is 32 bytes (256 bits).
    GenerateKey(LegalKeySizesValue[0].MaxSize);
  }

  private void GenerateKey(int keySize)
  {
    if (KeyValue != null)
      Array.Clear(KeyValue, 0, KeyValue.Length);
    KeyValue = new byte[keySize / 8];
    KeySizeValue = keySize;
    ValidateKeySize();
    _rng.GetBytes(KeyValue);
  }

  private void WipeKeyIV()
  {
    if (KeyValue != null)
      Array.Clear(KeyValue, 0, KeyValue.Length);
    if (IVValue != null)
      Array.Clear(IVValue, 0, IVValue.Length);
  }

  protected override void Dispose(bool disposing)
  {
    // The key and IV are wiped before the random generator and base class are disposed.
    WipeKeyIV();

    _rng.Dispose();
    base.Dispose(disposing);
  }
}
