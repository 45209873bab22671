using System;
using System.Runtime.InteropServices;

namespace ValvoVex.Crypto;

/// <summary>
/// ValvoVexCryptoUtil contains several helper functions for the
/// ValvoVexCrypto classes. These methods should not be used outside
/// the ValvoVexCrypto namespace.
/// </summary>
internal static class ValvoVexCryptoUtil
{
  /// <summary>
  /// Every native context is handled as exactly this many bytes when allocating, copying and
  /// restoring.
  /// </summary>
  private const int CONTEXT_LENGTH = 2048;

  /// <summary>
  /// Check whether ValvoVex Crypto has already been licensed, and license
  /// it with LicenseKey if it not.
  /// </summary>
  /// <param name="LicenseKey"></param>
  public static void SetLicenseKey(string LicenseKey)
  {
    // The library is licensed only once per process; later keys are ignored while it is already
    // licensed.
    if (ValvoVexCryptoInterop.MCGetState() == ValvoVexCryptoInterop.MC_STATE.MC_STATE_UNLICENSED)
    {
      var err = ValvoVexCryptoInterop.MCSetLicenseKey(LicenseKey);
      if (err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NO_ERROR)
        throw new ApplicationException($"Error setting ValvoVexCrypto license key: {err}");
    }
  }

  /// <summary>
  /// Allocates a new ValvoVex Crypto context.
  /// </summary>
  /// <returns></returns>
  public static IntPtr AllocateContext()
  {
    // The block is not cleared on allocation; it is filled either by a native Init call or by
    // PopulateContextData.
    return Marshal.AllocCoTaskMem(CONTEXT_LENGTH);
  }

  /// <summary>
  /// Copy the contents of the memory pointed by a context pointer into
  /// a byte array.
  /// </summary>
  /// <param name="context"></param>
  /// <returns></returns>
  public static byte[] ExtractContextData(IntPtr context)
  {
    var destination = new byte[CONTEXT_LENGTH];
    for (var i = 0; i < CONTEXT_LENGTH; i++)
      destination[i] = Marshal.ReadByte(context, i);
    return destination;
  }

  /// <summary>
  /// Copy the contents of a byte array into a memory area pointed to by
  /// a context pointer. This method should only be used to populate a 
  /// newly allocated context pointer, to avoid overwriting the context
  /// with incorrect data.
  /// </summary>
  /// <param name="context"></param>
  /// <param name="data"></param>
  public static void PopulateContextData(IntPtr context, byte[] data)
  {
    // A data array shorter than the context length throws partway through and leaves the context
    // partly written.
    for (var i = 0; i < CONTEXT_LENGTH; i++)
      Marshal.WriteByte(context, i, data[i]);
  }

  /// <summary>
  /// Free a context pointer, first zeroizing the context memory area.
  /// </summary>
  /// <param name="context"></param>
  public static void FreeContext(IntPtr context)
  {
    // The context is zeroed natively before it is released, so state does not remain in freed
    // memory.
    ZeroizeContext(context);
    Marshal.FreeCoTaskMem(context);
  }

  /// <summary>
  /// Zeroize the memory area pointed to by a context pointer.
  /// </summary>
  /// <param name="context"></param>
  public static void ZeroizeContext(IntPtr context)
  {
    ValvoVexCryptoInterop.MCZeroizeContext(context);
  }

  /// <summary>
  /// Make a safe call to throw an exception using a context pointer.
  /// </summary>
  /// <param name="context"></param>
  /// <param name="msg"></param>
  public static void ThrowException(IntPtr context, string msg)
  {
    // Zeroize context data in the event of an error.
    ZeroizeContext(context);
    // The context is zeroed first, so a failed operation cannot be resumed and must be started
    // again.
    throw new ApplicationException(msg);
  }
}
