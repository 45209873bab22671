/*
 * Random generator backed by an unmanaged context. It is marked obsolete with the error flag, so
 * any reference to it fails to compile. Initialization, seeding, generation and freeing all run
 * under one lock, so concurrent callers never use the context at the same time. GetNonZeroBytes is
 * built on GetBytes.
 */
using System;
using System.Collections.Generic;
using System.Security.Cryptography;

namespace ValvoVex.Crypto;

[Obsolete("ValvoVex Crypto's PRNG algorithm has been deprecated by NIST. Use Microsoft's RNGCryptoServiceProvider instead.", true)]
public class RngValvoVexCrypto : RandomNumberGenerator
{
  private readonly IntPtr m_context;
  private ValvoVexCryptoInterop.MC_ERROR m_err;
  /// <summary>
  /// The single lock shared by every context operation, including disposal.
  /// </summary>
  private readonly object m_contextLock;

  public RngValvoVexCrypto(string LicenseKey)
  {
    m_contextLock = new object();
    lock (m_contextLock)
    {
      ValvoVexCryptoUtil.SetLicenseKey(LicenseKey);
      m_context = ValvoVexCryptoUtil.AllocateContext();
      m_err = ValvoVexCryptoInterop.MCRNGInit(m_context);
      if (m_err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NO_ERROR)
        ValvoVexCryptoUtil.ThrowException(m_context, $"Error initializing ValvoVex Crypto random number generator: {m_err}");
    }
  }

  public void SetSeed(byte[] seedData)
  {
    lock (m_contextLock)
    {
      // Passes the seed bytes and their full length to the update call.
      m_err = ValvoVexCryptoInterop.MCRNGUpdate(m_context, seedData, seedData.Length);
      if (m_err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NO_ERROR)
        ValvoVexCryptoUtil.ThrowException(m_context, $"Error seeding ValvoVex Crypto random number generator: {m_err}");
    }
  }

  public override void GetBytes(byte[] data)
  {
    lock (m_contextLock)
    {
      // Asks for exactly data.Length bytes, filling the whole array.
      m_err = ValvoVexCryptoInterop.MCRNGGenerate(m_context, data.Length, data);
      if (m_err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NO_ERROR)
        ValvoVexCryptoUtil.ThrowException(m_context, $"Error generating ValvoVex Crypto random number: {m_err}");
    }
  }

  public override void GetNonZeroBytes(byte[] data)
  {
    GetBytes(data);
    List<int> indices;
    do
    {
      // Each pass collects the positions that still hold zero. With two zeros in 16 bytes, two
      // fresh bytes are drawn and written there. The loop ends when a pass finds none.
      indices = [];
      for (var i = 0; i < data.Length; i++)
        if (data[i] == 0)
          indices.Add(i);
      if (indices.Count > 0)
      {
        var replacements = new byte[indices.Count];
        GetBytes(replacements);
        for (var i = 0; i < indices.Count; i++)
          data[indices[i]] = replacements[i];
      }
    } while (indices.Count > 0);
  }

  #region IDisposable Support
  private bool disposedValue = false;

  protected override void Dispose(bool disposing)
  {
    if (!disposedValue)
    {
      // Freeing under the same lock waits for any running call to finish.
      lock (m_contextLock)
      {
        ValvoVexCryptoUtil.FreeContext(m_context);
        disposedValue = true;
      }
    }
  }

  /// <summary>
  /// Frees the context if Dispose was never called.
  /// </summary>
  ~RngValvoVexCrypto()
  {
    Dispose(false);
  }
  #endregion
}
