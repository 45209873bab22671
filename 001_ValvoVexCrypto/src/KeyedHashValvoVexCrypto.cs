/*
 * Base class for keyed hashes computed through an unmanaged context; subclasses pick the
 * underlying algorithm and the digest size. The constructor clones the key. Initialize passes that
 * key with the algorithm to the context, so every reset restarts with the same key. HashCore
 * streams data in and HashFinal reads the tag out. Serialization keeps the license key, key bytes,
 * algorithm, size and a raw context snapshot. For SHA-2 it also stores the offset of an interior
 * address so deserialization can move it into the new context.
 */
using System;
using System.Runtime.Serialization;
using System.Security;
using System.Security.Cryptography;
using System.Security.Permissions;
using ValvoVex.Crypto.Contracts;

namespace ValvoVex.Crypto;

/// <summary>
/// A generic keyed hash algorithm. This abstract class is not intended for
/// interactive use; use one of the sub-classed keyed hash algorithm objects instead.
/// A keyed hash algorithm is basically a hash algorithm, updated with secret key material,
/// which produces a hash that can be tied very strongly to a particular secret key.
/// </summary>
[Serializable]
public abstract class KeyedHashValvoVexCrypto : SerializableKeyedHashAlgorithm
{
  /// <summary>
  /// Byte position of the 8-byte interior address held by SHA-2 contexts. It is used only during
  /// serialization and deserialization.
  /// </summary>
  private const int INTERIOR_CONTEXT_ADDRESS_OFFSET = 16;
  private readonly string _licenseKey;
  private readonly IntPtr _context;
  private ValvoVexCryptoInterop.MC_ERROR _err;
  private readonly ValvoVexCryptoInterop.MC_ALG _hashalg;

  internal KeyedHashValvoVexCrypto(string LicenseKey, byte[] HashKey, ValvoVexCryptoInterop.MC_ALG algorithm, int hashSize)
  {
    _licenseKey = LicenseKey;
    ValvoVexCryptoUtil.SetLicenseKey(LicenseKey);
    _context = ValvoVexCryptoUtil.AllocateContext();
    // The clone means later changes to the caller's array do not alter the key used here.
    KeyValue = (byte[])HashKey.Clone();
    _hashalg = algorithm;
    HashSizeValue = hashSize;
    Initialize();
  }

  /// <summary>
  /// Deserialization constructor
  /// </summary>
  /// <param name="information"></param>
  /// <param name="context"></param>
  internal KeyedHashValvoVexCrypto(SerializationInfo information, StreamingContext context)
  {
    _licenseKey = information.GetString("licenseKey");
    ValvoVexCryptoUtil.SetLicenseKey(_licenseKey);
    _context = ValvoVexCryptoUtil.AllocateContext();
    // The key is restored along with the context, so later Initialize calls restart with it.
    KeyValue = (byte[])information.GetValue("keyValue", typeof(byte[]));
    _hashalg = (ValvoVexCryptoInterop.MC_ALG)information.GetInt32("hashAlg");
    HashSizeValue = information.GetInt32("hashSize");

    var ctx = (byte[])information.GetValue("context", typeof(byte[]));
    if (IsSha2Algorithm)
    {
      // The saved offset plus the new base gives the address to write. A base of 0x3000 and an
      // offset of 0x40 put 0x3040 at byte 16.
      var offset = information.GetInt64("sha2ContextOffset");
      var address = BitConverter.GetBytes(_context.ToInt64() + offset);
      Array.Copy(address, 0, ctx, INTERIOR_CONTEXT_ADDRESS_OFFSET, address.Length);
    }

    ValvoVexCryptoUtil.PopulateContextData(_context, ctx);
  }

  protected override void HashCore(byte[] array, int ibStart, int cbSize)
  {
    if (cbSize > 0)
    {
      // A zero offset passes the caller's array directly. Any other offset copies cbSize bytes
      // into a new array, because the update call has no offset argument.
      if (ibStart == 0)
        _err = ValvoVexCryptoInterop.MCKeyedHashUpdate(_context, array, cbSize);
      else
      {
        var arrayCopy = new byte[cbSize];
        Array.Copy(array, ibStart, arrayCopy, 0, cbSize);
        _err = ValvoVexCryptoInterop.MCKeyedHashUpdate(_context, arrayCopy, cbSize);
      }
      // The error check sits inside the branch, so an empty update never reaches it.
      if (_err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NO_ERROR)
        ValvoVexCryptoUtil.ThrowException(_context, $"Error updating ValvoVex Crypto keyed hash: {_err}");
    }
  }

  protected override byte[] HashFinal()
  {
    // For SHA-384, 384 / 8 gives a 48-byte buffer. The returned array holds only outlen bytes.
    var hashLen = HashSizeValue / 8;
    var hash = new byte[hashLen];
    var outlen = 0;
    _err = ValvoVexCryptoInterop.MCKeyedHashFinal(_context, hash, ref outlen);
    if (_err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NO_ERROR)
      ValvoVexCryptoUtil.ThrowException(_context, $"Error finalizing ValvoVex Crypto keyed hash: {_err}");
    var result = new byte[outlen];
    Array.Copy(hash, result, outlen);
    return result;
  }

  public sealed override void Initialize()
  {
    // Restarts the keyed context with the stored key and its full length.
    _err = ValvoVexCryptoInterop.MCKeyedHashInit(_context, _hashalg, KeyValue, KeyValue.Length);
    if (_err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NO_ERROR)
      ValvoVexCryptoUtil.ThrowException(_context, $"Error initializing ValvoVex Crypto keyed hash: {_err}");
  }

  [SecurityPermission(SecurityAction.Demand, SerializationFormatter = true)]
  public override void GetObjectData(SerializationInfo info, StreamingContext context)
  {
    info.AddValue("licenseKey", _licenseKey);
    // The key itself is written into the serialized data next to the context snapshot.
    info.AddValue("keyValue", KeyValue, typeof(byte[]));
    info.AddValue("hashAlg", (int)_hashalg);
    info.AddValue("hashSize", HashSizeValue);
    var ctx = ValvoVexCryptoUtil.ExtractContextData(_context);
    info.AddValue("context", ctx, typeof(byte[]));
    if (IsSha2Algorithm)
    {
      var ctxBase = _context.ToInt64();
      // Reads the interior address at byte 16 of the snapshot and keeps only its distance from the
      // base. For example, 0x1040 minus 0x1000 gives 0x40.
      var ctxAddress = BitConverter.ToInt64(ctx, INTERIOR_CONTEXT_ADDRESS_OFFSET);
      info.AddValue("sha2ContextOffset", ctxAddress - ctxBase);
    }
  }

  private bool IsSha2Algorithm
          => _hashalg is ValvoVexCryptoInterop.MC_ALG.MC_ALG_SHA256 or ValvoVexCryptoInterop.MC_ALG.MC_ALG_SHA384 or ValvoVexCryptoInterop.MC_ALG.MC_ALG_SHA512;

  #region IDisposable Support
  private bool disposedValue = false;

  protected override void Dispose(bool disposing)
  {
    // Frees the context on the first call only.
    if (!disposedValue)
    {
      ValvoVexCryptoUtil.FreeContext(_context);
      disposedValue = true;
    }
    base.Dispose(disposing);
  }
  #endregion
}
