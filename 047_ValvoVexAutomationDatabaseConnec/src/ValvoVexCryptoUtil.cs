/*
 * Shared helpers for the native crypto library: license setup, and a 2048-byte unmanaged context
 * that can be copied to and from a byte array. Error handling wipes the context before throwing.
 */
using System;
using System.Runtime.InteropServices;

namespace ValvoVex.Automation.DatabaseConnectionProvider
{
    internal static class ValvoVexCryptoUtil
    {
        private const int CONTEXT_LENGTH = 2048;

        public static void SetLicenseKey(string LicenseKey)
        {
            // The license is only set while the library reports an unlicensed state, so later
            // instances skip the call.
            if (ValvoVexCryptoInterop.MCGetState() == ValvoVexCryptoInterop.MC_STATE.MC_STATE_UNLICENSED)
            {
                var err = ValvoVexCryptoInterop.MCSetLicenseKey(LicenseKey);
                if (err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NONE)
                    throw new ApplicationException("Error setting ValvoVexCrypto license key: " + err);
            }
        }

        public static IntPtr AllocateContext()
        {
            return Marshal.AllocCoTaskMem(CONTEXT_LENGTH);
        }

        public static byte[] ExtractContextData(IntPtr context)
        {
            var contextData = new byte[CONTEXT_LENGTH];

            for (var i = 0; i < CONTEXT_LENGTH; ++i)
            {
                contextData[i] = Marshal.ReadByte(context, i);
            }

            return contextData;
        }

        /// <summary>
        /// data must hold at least CONTEXT_LENGTH bytes, otherwise indexing throws partway through
        /// the copy.
        /// </summary>
        public static void PopulateContextData(IntPtr context, byte[] data)
        {
            for (var i = 0; i < CONTEXT_LENGTH; ++i)
            {
                Marshal.WriteByte(context, i, data[i]);
            }
        }

        public static void FreeContext(IntPtr context)
        {
            // The library wipes the context before its memory is released.
            ZeroizeContext(context);
            Marshal.FreeCoTaskMem(context);
        }

        public static void ZeroizeContext(IntPtr context)
        {
            ValvoVexCryptoInterop.MCZeroizeContext(context);
        }

        public static void ThrowException(IntPtr context, String msg)
        {
            ZeroizeContext(context);
            throw new ApplicationException(msg);
        }
    }
}
