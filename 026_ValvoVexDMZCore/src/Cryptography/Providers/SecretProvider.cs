/*
 * Supplies the constant secrets the ValvoVex provider relies on. GetValvoVexCryptoKey returns one
 * fixed string, and every ValvoVex hash, keyed hash and AES wrapper is built with it. GetSecret
 * maps a type name to a byte array. The numbered and pw entries are Base64-decoded from constants
 * on each call, so every caller receives a new array that it may clear, as GetEncryptionKey does.
 */
using System;
using System.Linq;
using System.Text;

namespace ValvoVex.DMZ.Core.Cryptography.Providers
{
	internal static class SecretProvider
	{
		private const String CRYPTO_KEY_PLACEHOLDER = "CRYPTO-KEY-PLACEHOLDER";

		private const String SECRET_1_PLACEHOLDER = "UEjGR1VSN6jAJFHg";
		private const String SECRET_2_PLACEHOLDER = "UEwQH0AVL1hEHJNa";
		private const String SECRET_3_PLACEHOLDER = "UEmBO0ZZG1rKBRGe";
		private const String SECRET_4_PLACEHOLDER = "UEiXI7WGZ8cSETA2";
		private const String SECRET_5_PLACEHOLDER = "UEvHT3UXY3eDLMT9";
		private const String SECRET_6_PLACEHOLDER = "UEaSU0LXF9yEJXX7";
		private const String SECRET_7_PLACEHOLDER = "UEcCI5XHE5oYEOP8";
		private const String SECRET_8_PLACEHOLDER = "UEbCM7OBQ5uPTTA7";
		private const String SECRET_PWPRE_PLACEHOLDER = "UEvCL4HGW1cFKKK4";
		private const String SECRET_PWPOST_PLACEHOLDER = "UEkBN3XRP4oKHOIK";

		internal static string GetValvoVexCryptoKey()
		{
			return CRYPTO_KEY_PLACEHOLDER;
		}

		internal static byte[] GetSecret(string type)
		{
			switch (type)
			{
				case "1":
					return Convert.FromBase64String(SECRET_1_PLACEHOLDER);
				case "2":
					return Convert.FromBase64String(SECRET_2_PLACEHOLDER);
				case "3":
					return Convert.FromBase64String(SECRET_3_PLACEHOLDER);
				case "4":
					return Convert.FromBase64String(SECRET_4_PLACEHOLDER);
				case "5":
					return Convert.FromBase64String(SECRET_5_PLACEHOLDER);
				case "6":
					return Convert.FromBase64String(SECRET_6_PLACEHOLDER);
				case "7":
					return Convert.FromBase64String(SECRET_7_PLACEHOLDER);
				case "8":
					return Convert.FromBase64String(SECRET_8_PLACEHOLDER);
				case "pwpre":
					return Convert.FromBase64String(SECRET_PWPRE_PLACEHOLDER);
				case "pwpost":
					return Convert.FromBase64String(SECRET_PWPOST_PLACEHOLDER);
				// The magic value is four characters encoded as ASCII, giving four bytes to fill
				// the header's four-byte magic field.
				case "magic":
					return Encoding.ASCII.GetBytes(
						String.Join(String.Empty, new[] { 'X', 'P', 'E', 'D' }));
				default:
					// Every name outside the listed cases ends here, null included; the message
					// then just ends with an empty type.
					throw new ApplicationException("Unknown secret type " + type);
			}
		}
	}
}
