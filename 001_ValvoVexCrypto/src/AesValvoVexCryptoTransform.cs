/*
 * Encrypts or decrypts one AES message through an unmanaged context allocated by
 * ValvoVexCryptoUtil. The constructor sets the license key, allocates the context and initializes
 * it for one direction. TransformBlock streams data through the context, and TransformFinalBlock
 * appends whatever the final interop call flushes. Any interop error zeroes the context and
 * throws. GetObjectData snapshots the context bytes so the deserializing constructor can copy them
 * into a fresh allocation and carry on from that state.
 */
using System;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using System.Security.Permissions;
using ValvoVex.Crypto.Contracts;

namespace ValvoVex.Crypto;

[Serializable]
internal class AesValvoVexCryptoTransform : ISerializableCryptoTransform
{
  internal const int BLOCK_SIZE_BYTES = 16;
  internal const int BLOCK_SIZE_BITS = BLOCK_SIZE_BYTES * 8;

  private readonly string _licenseKey;
  private readonly bool _decryptmode;
  /// <summary>
  /// Unmanaged memory from AllocateContext. Only Dispose or the finalizer frees it.
  /// </summary>
  private readonly IntPtr _context;
  private ValvoVexCryptoInterop.MC_ERROR _err;

  internal AesValvoVexCryptoTransform(string licenseKey, byte[] key, byte[] iv,
      ValvoVexCryptoInterop.MC_ALG algorithm, ValvoVexCryptoInterop.MC_CIPHER_MODE cipherMode, ValvoVexCryptoInterop.MC_PADDING paddingMode, bool isDecryption)
  {
    _licenseKey = licenseKey;
    // The license must be in place before a context is allocated and initialized. SetLicenseKey
    // does nothing if the library is already licensed.
    ValvoVexCryptoUtil.SetLicenseKey(_licenseKey);
    _context = ValvoVexCryptoUtil.AllocateContext();
    _decryptmode = isDecryption;

    if (_decryptmode)
      InitDecrypt(algorithm, cipherMode, paddingMode, key, iv);
    else
      InitEncrypt(algorithm, cipherMode, paddingMode, key, iv);
  }

  /// <summary>
  /// Deserializing constructor.
  /// </summary>
  /// <param name="info"></param>
  /// <param name="context"></param>
  internal AesValvoVexCryptoTransform(SerializationInfo info, StreamingContext context)
  {
    _licenseKey = info.GetString("licenseKey");
    ValvoVexCryptoUtil.SetLicenseKey(_licenseKey);
    _context = ValvoVexCryptoUtil.AllocateContext();
    _decryptmode = info.GetBoolean("decryptMode");
    // Copies the saved 2048-byte snapshot into the new context. The direction comes from the
    // stored flag, and no init call is made.
    ValvoVexCryptoUtil.PopulateContextData(_context, (byte[])info.GetValue("context", typeof(byte[])));
  }

  private void InitEncrypt(ValvoVexCryptoInterop.MC_ALG alg, ValvoVexCryptoInterop.MC_CIPHER_MODE cipherMode, ValvoVexCryptoInterop.MC_PADDING padding, byte[] key, byte[] iv)
  {
    _err = ValvoVexCryptoInterop.MCEncryptInit(_context, alg, cipherMode, padding, key, iv);
    if (_err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NO_ERROR)
      ValvoVexCryptoUtil.ThrowException(_context, $"Error initializing ValvoVex Crypto encryption: {_err}");
  }

  private void InitDecrypt(ValvoVexCryptoInterop.MC_ALG alg, ValvoVexCryptoInterop.MC_CIPHER_MODE cipherMode, ValvoVexCryptoInterop.MC_PADDING padding, byte[] key, byte[] iv)
  {
    _err = ValvoVexCryptoInterop.MCDecryptInit(_context, alg, cipherMode, padding, key, iv);
    if (_err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NO_ERROR)
      ValvoVexCryptoUtil.ThrowException(_context, $"Error initializing ValvoVex Crypto decryption: {_err}");
  }

  [SecurityPermission(SecurityAction.Demand, SerializationFormatter = true)]
  public void GetObjectData(SerializationInfo info, StreamingContext context)
  {
    info.AddValue("licenseKey", _licenseKey);
    info.AddValue("decryptMode", _decryptmode);
    // Stores a copy of the context bytes rather than the pointer, since the deserializing side
    // allocates its own context.
    info.AddValue("context", ValvoVexCryptoUtil.ExtractContextData(_context), typeof(byte[]));
  }

  /// <summary>
  /// Reports that the transform cannot be reused, so another message needs a new transform.
  /// </summary>
  public bool CanReuseTransform => false;
  public bool CanTransformMultipleBlocks => true;
  public int InputBlockSize => BLOCK_SIZE_BYTES;
  /// <summary>
  /// TransformBlock sizes its buffer one block larger than its input, so 16 bytes in can produce up
  /// to 32 bytes out.
  /// </summary>
  public int OutputBlockSize => BLOCK_SIZE_BYTES * 2;

  public int TransformBlock(byte[] inputBuffer, int inputOffset, int inputCount, byte[] outputBuffer, int outputOffset)
  {
    // Copies the requested slice into its own array, because the interop call takes an array and a
    // length but no offset.
    var input = new byte[inputCount];
    // Leaves one extra block of room. For 32 input bytes the scratch buffer is 48 bytes, and
    // outlen reports how many bytes were actually produced.
    var output = new byte[inputCount + BLOCK_SIZE_BYTES];
    var outlen = 0;
    Array.Copy(inputBuffer, inputOffset, input, 0, inputCount);
    if (_decryptmode)
    {
      _err = ValvoVexCryptoInterop.MCDecrypt(_context, input, inputCount, output, ref outlen);
      if (_err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NO_ERROR)
        ValvoVexCryptoUtil.ThrowException(_context, $"Error decrypting: {_err}");
    }
    else
    {
      _err = ValvoVexCryptoInterop.MCEncrypt(_context, input, inputCount, output, ref outlen);
      if (_err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NO_ERROR)
        ValvoVexCryptoUtil.ThrowException(_context, $"Error encrypting: {_err}");
    }
    // Only outlen bytes are copied, so the caller's buffer needs that much room after
    // outputOffset.
    Array.Copy(output, 0, outputBuffer, outputOffset, outlen);
    return outlen;
  }

  public byte[] TransformFinalBlock(byte[] inputBuffer, int inputOffset, int inputCount)
  {
    var output = new byte[inputCount + BLOCK_SIZE_BYTES];
    // The remaining input first goes through the normal block path. The final call then flushes
    // whatever the context still holds, up to one block.
    var outlen = TransformBlock(inputBuffer, inputOffset, inputCount, output, 0);
    var final = new byte[BLOCK_SIZE_BYTES];
    var finalLen = 0;

    if (_decryptmode)
    {
      _err = ValvoVexCryptoInterop.MCDecryptFinal(_context, final, ref finalLen);
      if (_err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NO_ERROR)
        ValvoVexCryptoUtil.ThrowException(_context, $"Error finalizing ValvoVex Crypto decryption: {_err}");
    }
    else
    {
      _err = ValvoVexCryptoInterop.MCEncryptFinal(_context, final, ref finalLen);
      if (_err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NO_ERROR)
        ValvoVexCryptoUtil.ThrowException(_context, $"Error finalizing ValvoVex Crypto encryption: {_err}");
    }

    // Joins both parts. For example, 32 bytes from TransformBlock plus a 16-byte final block give
    // a 48-byte result.
    var truncatedOutput = new byte[outlen + finalLen];
    Array.Copy(output, truncatedOutput, outlen);
    Array.Copy(final, 0, truncatedOutput, outlen, finalLen);
    return truncatedOutput;
  }

  #region IDisposable Support
  private bool disposedValue = false;

  protected virtual void Dispose(bool disposing)
  {
    // The flag keeps FreeContext to a single call, even if Dispose runs twice or the finalizer
    // follows.
    if (!disposedValue)
    {
      ValvoVexCryptoUtil.FreeContext(_context);
      disposedValue = true;
    }
  }

  /// <summary>
  /// Frees the unmanaged context if Dispose was never called.
  /// </summary>
  ~AesValvoVexCryptoTransform()
  {
    Dispose(false);
  }

  public void Dispose()
  {
    Dispose(true);
    // The context is already freed, so the finalizer is skipped.
    GC.SuppressFinalize(this);
  }
  #endregion
}
