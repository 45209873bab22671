/*
 * Base class for unkeyed hashes computed through an unmanaged context; subclasses supply the
 * algorithm and the digest size in bits. The constructor sets the license key, allocates the
 * context and initializes it. HashCore feeds data in and HashFinal reads the digest out.
 * Serialization saves the raw context bytes. For SHA-2 it also records where an address stored
 * inside the context points, relative to the context base, so deserialization can rewrite that
 * address for the new allocation.
 */
using System;
using System.Runtime.Serialization;
using System.Security;
using System.Security.Cryptography;
using System.Security.Permissions;
using ValvoVex.Crypto.Contracts;

namespace ValvoVex.Crypto;

/// <summary>
/// A generic\unkeyed hash algorithm. This abstract class is not intended for
/// interactive use; use one of the sub-classed hash algorithm objects instead.
/// </summary>
[Serializable]
public abstract class HashValvoVexCrypto : SerializableHashAlgorithm
{
  /// <summary>
  /// Byte position in the context where SHA-2 contexts keep an 8-byte address that points into the
  /// same context.
  /// </summary>
  private const int INTERIOR_CONTEXT_ADDRESS_OFFSET = 16;
  private readonly string _licenseKey;
  private readonly IntPtr _context;
  private ValvoVexCryptoInterop.MC_ERROR _err;
  private readonly ValvoVexCryptoInterop.MC_ALG _hashalg;

  internal HashValvoVexCrypto(string licenseKey, ValvoVexCryptoInterop.MC_ALG algorithm, int hashSize)
  {
    _licenseKey = licenseKey;
    ValvoVexCryptoUtil.SetLicenseKey(licenseKey);
    _context = ValvoVexCryptoUtil.AllocateContext();
    _hashalg = algorithm;
    HashSizeValue = hashSize;
    Initialize();
  }

  /// <summary>
  /// Deserialization constructor
  /// </summary>
  /// <param name="information"></param>
  /// <param name="context"></param>
  internal HashValvoVexCrypto(SerializationInfo information, StreamingContext context)
  {
    _licenseKey = information.GetString("licenseKey");
    ValvoVexCryptoUtil.SetLicenseKey(_licenseKey);
    _context = ValvoVexCryptoUtil.AllocateContext();
    _hashalg = (ValvoVexCryptoInterop.MC_ALG)information.GetInt32("hashAlg");
    HashSizeValue = information.GetInt32("hashSize");

    var ctx = (byte[])information.GetValue("context", typeof(byte[]));
    if (IsSha2Algorithm)
    {
      // Rebuilds the interior address for the new allocation. With a saved offset of 0x40 and a
      // new base of 0x2000, the value 0x2040 is written at byte 16 before the snapshot is copied
      // in.
      var offset = information.GetInt64("sha2ContextOffset");
      var address = BitConverter.GetBytes(_context.ToInt64() + offset);
      Array.Copy(address, 0, ctx, INTERIOR_CONTEXT_ADDRESS_OFFSET, address.Length);
    }

    ValvoVexCryptoUtil.PopulateContextData(_context, ctx);
  }

  protected override void HashCore(byte[] array, int ibStart, int cbSize)
  {
    // Input with zero length skips the update call.
    if (cbSize > 0)
    {
      // With a zero offset the array is passed as is, and the call reads cbSize bytes from its
      // start. Any other offset copies the slice first.
      if (ibStart == 0)
        _err = ValvoVexCryptoInterop.MCHashUpdate(_context, array, cbSize);
      else
      {
        var arrayCopy = new byte[cbSize];
        Array.Copy(array, ibStart, arrayCopy, 0, cbSize);
        _err = ValvoVexCryptoInterop.MCHashUpdate(_context, arrayCopy, cbSize);
      }
    }
    if (_err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NO_ERROR)
      ValvoVexCryptoUtil.ThrowException(_context, $"Error updating ValvoVex Crypto hash: {_err}");
  }

  protected override byte[] HashFinal()
  {
    // The buffer is sized from the digest size, so 256 bits gives 32 bytes. The result is trimmed
    // to the length the call reports.
    var hashLen = HashSizeValue / 8;
    var hash = new byte[hashLen];
    var outlen = 0;
    _err = ValvoVexCryptoInterop.MCHashFinal(_context, hash, ref outlen);
    if (_err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NO_ERROR)
      ValvoVexCryptoUtil.ThrowException(_context, $"Error finalizing ValvoVex Crypto hash: {_err}");
    var result = new byte[outlen];
    Array.Copy(hash, result, outlen);
    return result;
  }

  public sealed override void Initialize()
  {
    // Resets the context for this algorithm. The constructor calls this so the object is ready for
    // HashCore.
    _err = ValvoVexCryptoInterop.MCHashInit(_context, _hashalg);
    if (_err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NO_ERROR)
      ValvoVexCryptoUtil.ThrowException(_context, $"Error initializing ValvoVex Crypto hash: {_err}");
  }

  [SecurityPermission(SecurityAction.Demand, SerializationFormatter = true)]
  public override void GetObjectData(SerializationInfo info, StreamingContext context)
  {
    info.AddValue("licenseKey", _licenseKey);
    info.AddValue("hashAlg", (int)_hashalg);
    info.AddValue("hashSize", HashSizeValue);
    var ctx = ValvoVexCryptoUtil.ExtractContextData(_context);
    info.AddValue("context", ctx, typeof(byte[]));
    if (IsSha2Algorithm)
    {
      var ctxBase = _context.ToInt64();
      var ctxAddress = BitConverter.ToInt64(ctx, INTERIOR_CONTEXT_ADDRESS_OFFSET);
      // Saves the interior address as a distance from the base. An address of 0x1040 in a context
      // at 0x1000 is stored as 0x40.
      info.AddValue("sha2ContextOffset", ctxAddress - ctxBase);
    }
  }

  private bool IsSha2Algorithm => _hashalg
          is ValvoVexCryptoInterop.MC_ALG.MC_ALG_SHA256
          or ValvoVexCryptoInterop.MC_ALG.MC_ALG_SHA384
          or ValvoVexCryptoInterop.MC_ALG.MC_ALG_SHA512;

  #region IDisposable Support
  private bool disposedValue = false;

  protected override void Dispose(bool disposing)
  {
    // Frees the context on the first call only, then disposes the base class.
    if (!disposedValue)
    {
      ValvoVexCryptoUtil.FreeContext(_context);
      disposedValue = true;
    }
    base.Dispose(disposing);
  }
  #endregion
}
