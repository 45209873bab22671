/*
 * Builds a short seed from process and clock values and declares native bindings to a
 * cryptographic library. GetSeedBytes writes the current process object's hash code and then the
 * current tick count into a memory stream, each in little-endian order, and returns the 12
 * collected bytes. The interop class maps the native library's cipher, hash, keyed-hash,
 * random-generator, state and self-test entry points to C# signatures. Native operations work on a
 * caller-supplied context pointer, each following an Init, then Update or Encrypt or Decrypt, then
 * Final sequence.
 */
using System;
using System.IO;
using System.Diagnostics;
using System.Runtime.InteropServices;

namespace ValvoVex.Crypto
{
	/// <summary>
	/// The seed layout is fixed: 4 bytes from the process hash code followed by 8 bytes from
	/// DateTime.Now.Ticks.
	/// </summary>
	public static class RngSeedFactory
	{

		/// <summary>
		/// Returns bytes that should not be repeated. 
		/// Because it relies on a timestamp, extremely quick calls 
		/// to this function will create duplicate results; 
		/// </summary>
		public static byte[] GetSeedBytes()
		{
			// The stream grows as bytes are added, so the helpers need no preset size.
			MemoryStream buffer = new MemoryStream();

			// GetHashCode is called on the Process object, so this int comes from that object
			// rather than directly from the process id.
			addbytes(Process.GetCurrentProcess().GetHashCode(), buffer); 
			addbytes(DateTime.Now.Ticks, buffer);
			
            // The array is copied out before Dispose because the stream's contents are no longer
            // meant to be used once it is disposed.
            byte[] res = buffer.ToArray();
            buffer.Dispose();
            
            return res;
		}

		/// <summary>
		/// Writes the int least significant byte first. For example, 0x12345678 is written as 78 56
		/// 34 12.
		/// </summary>
		private static void addbytes(int input, MemoryStream buffer)
		{
			byte[] temp = new byte[]{(byte)(input & 0xff), (byte)((input>>8) & 0xff),  (byte)((input>>16) & 0xff), (byte)((input>>24) & 0xff)};
			// A null buffer makes this call write nothing and raise no error.
			if (buffer != null) buffer.Write(temp, 0, temp.Length);
		}

		/// <summary>
		/// Splits the long into two ints, low half first, so the 8 bytes come out little-endian
		/// overall.
		/// </summary>
		private static void addbytes(long input, MemoryStream buffer)
		{
			// The cast to int keeps only the low 32 bits of the long.
			addbytes((int)input, buffer);
			addbytes((int)(input>>32), buffer);
		}
	}

	/// <summary>
	/// Every import uses the Cdecl calling convention and loads the same native DLL.
	/// </summary>
	internal static class ValvoVexCryptoInterop
	{
		/// <summary>
		/// Zero means success, and MC_ERROR_NO_ERROR is an alias for it. Failures are returned as
		/// codes rather than thrown, so callers must check every result.
		/// </summary>
		public enum MC_ERROR
		{
			MC_ERROR_NONE                    = 0,
			MC_ERROR_NO_ERROR                = MC_ERROR_NONE,
			MC_ERROR_DISABLED				 = 31400,
			MC_ERROR_UNLICENSED              = 31402,
			MC_ERROR_BAD_CONTEXT             = 31403,
			MC_ERROR_BAD_ALGID               = 31404,
			MC_ERROR_BAD_MODE                = 31405,
			MC_ERROR_BAD_COUNT               = 31407,
			MC_ERROR_BAD_DATA                = 31408,
			MC_ERROR_MISC                   = 31420
		};

		/// <summary>
		/// The same algorithm id is passed to the cipher, hash and keyed-hash Init calls, so each
		/// call expects ids from its own family.
		/// </summary>
		public enum MC_ALG
		{
			MC_ALG_NONE						= 0,
			MC_ALG_AES_128					= 1,
			MC_ALG_AES_192					= 2,
			MC_ALG_AES_256					= 3,
			MC_ALG_SHA1						= 4,
			MC_ALG_MD5						= 5,
			MC_ALG_SHA256					= 6,
			MC_ALG_SHA384					= 7,
			MC_ALG_SHA512					= 8
		};

		public enum MC_CIPHER_MODE
		{
			MC_CIPHER_MODE_ECB              = 0,
			MC_CIPHER_MODE_CBC              = 1,
		};

		public enum MC_STATE
		{
			MC_STATE_DISABLED=0,
			MC_STATE_SELF_TEST = 1,
			MC_STATE_OPERATE = 2,
			MC_STATE_ERROR = 3,
			MC_STATE_UNLICENSED = 4
		};

		public enum MC_PADDING
		{
			MC_PADDING_NONE           = 0,
			MC_PADDING_RFC2040        = 1
		};

		[DllImport("moveitcrypto.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern MC_ERROR MCSetLicenseKey(string szLicenseKey);
		[DllImport("moveitcrypto.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern MC_ERROR MCEncryptInit(IntPtr context, MC_ALG AlgID, MC_CIPHER_MODE cipherMode, MC_PADDING padding, [In] Byte[] key, [In] Byte[] IV);
		[DllImport("moveitcrypto.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern MC_ERROR MCEncrypt(IntPtr context, [In] Byte[] inbuf, int nBytesIn, [Out] Byte[] outbuf, ref int pnBytesOut);
		[DllImport("moveitcrypto.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern MC_ERROR MCEncryptFinal(IntPtr context, [Out] Byte[] outbuf, ref int pnBytesOut);
		[DllImport ("moveitcrypto.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern MC_ERROR MCDecryptInit(IntPtr context, MC_ALG AlgID, MC_CIPHER_MODE cipherMode, MC_PADDING padding, [In] Byte[] key, [In] Byte[] IV);
		[DllImport ("moveitcrypto.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern MC_ERROR MCDecrypt(IntPtr context, [In] Byte[] inbuf, int nBytesIn, [Out] Byte[] outbuf, ref int pnBytesOut);
		[DllImport ("moveitcrypto.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern MC_ERROR MCDecryptFinal(IntPtr context, [Out] Byte[] outbuf, ref int pnBytesOut);
		[DllImport ("moveitcrypto.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern MC_ERROR MCHashInit(IntPtr context, MC_ALG AlgID);
		[DllImport ("moveitcrypto.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern MC_ERROR MCHashUpdate(IntPtr context, [In] Byte[] inbuf, int nBytesIn);
		[DllImport ("moveitcrypto.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern MC_ERROR MCHashFinal(IntPtr context, [Out] Byte[] outbuf, ref int pnBytesOut);
		[DllImport ("moveitcrypto.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern MC_ERROR MCKeyedHashInit (IntPtr context, MC_ALG AlgID, [In] Byte[] key, int nKeyBytes);
		[DllImport ("moveitcrypto.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern MC_ERROR MCKeyedHashUpdate(IntPtr context, [In] Byte[] inbuf, int nBytesIn);
		[DllImport ("moveitcrypto.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern MC_ERROR MCKeyedHashFinal(IntPtr context, [Out] Byte[] outbuf, ref int pnBytesOut);
		/// <summary>
		/// Because Obsolete is marked as an error, any call to these random-generator imports fails
		/// to compile.
		/// </summary>
		[DllImport ("moveitcrypto.dll", CallingConvention = CallingConvention.Cdecl), Obsolete("ValvoVex Crypto's PRNG algorithm has been deprecated by NIST. Use Microsoft's RNGCryptoServiceProvider instead.", true)]
		public static extern MC_ERROR MCRNGInit(IntPtr context);
		[DllImport ("moveitcrypto.dll", CallingConvention = CallingConvention.Cdecl), Obsolete("ValvoVex Crypto's PRNG algorithm has been deprecated by NIST. Use Microsoft's RNGCryptoServiceProvider instead.", true)]
		public static extern MC_ERROR MCRNGUpdate(IntPtr context, [In] Byte[] seedBytes, int nBytesIn);
		[DllImport ("moveitcrypto.dll", CallingConvention = CallingConvention.Cdecl), Obsolete("ValvoVex Crypto's PRNG algorithm has been deprecated by NIST. Use Microsoft's RNGCryptoServiceProvider instead.", true)]
		public static extern MC_ERROR MCRNGGenerate(IntPtr context, int nBytesDesired, [Out] Byte[] bufout);
		[DllImport ("moveitcrypto.dll", CallingConvention = CallingConvention.Cdecl), Obsolete("ValvoVex Crypto's PRNG algorithm has been deprecated by NIST. Use Microsoft's RNGCryptoServiceProvider instead.", true)]
		public static extern MC_ERROR MCRNGFinal(IntPtr context);
		[DllImport ("moveitcrypto.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern MC_STATE MCGetState();
		/// <summary>
		/// Clears the native data held in a context, for example after a Final call.
		/// </summary>
		[DllImport ("moveitcrypto.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern MC_ERROR MCZeroizeContext(IntPtr context);
		/// <summary>
		/// Returns a raw native pointer, and this class does not convert it.
		/// </summary>
		[DllImport ("moveitcrypto.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern IntPtr MCGetVersion();
		[DllImport ("moveitcrypto.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern MC_ERROR MCSelfTest();
	}
}
