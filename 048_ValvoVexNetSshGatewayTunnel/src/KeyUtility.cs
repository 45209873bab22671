using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Renci.SshNet;

namespace ValvoVex.Net.Ssh
{
	/// <summary>
	/// The gateway's SSH client key. It is kept in the settings as the text of a private key file
	/// (PEM / OpenSSH format).
	/// </summary>
	public static class KeyUtility
	{
		private const int KEY_SIZE_BITS = 2048;

		/// <summary>Creates a new RSA private key, as PEM text (PKCS#1).</summary>
		public static string CreatePrivateKey()
		{
			using (var rsa = new RSACryptoServiceProvider(KEY_SIZE_BITS))
			{
				RSAParameters p = rsa.ExportParameters(true);
				byte[] der = DerSequence(new[] { new byte[] { 0 }, p.Modulus, p.Exponent, p.D, p.P, p.Q, p.DP, p.DQ, p.InverseQ });
				string base64 = Convert.ToBase64String(der, Base64FormattingOptions.InsertLineBreaks).Replace("\r\n", "\n");
				return "-----BEGIN RSA PRIVATE KEY-----\n" + base64 + "\n-----END RSA PRIVATE KEY-----\n";
			}
		}

		/// <summary>The bytes of the private key file.</summary>
		public static byte[] GetPrivateKeyBytes(string privateKey)
		{
			return Encoding.ASCII.GetBytes(privateKey);
		}

		/// <summary>
		/// The public key in the one-line form of an authorized_keys file: type, Base64 key blob
		/// and the comment, if any.
		/// </summary>
		public static string GetPublicKeyFromPrivateKey(string privateKey, string comment)
		{
			byte[] blob = GetPublicKeyBlob(privateKey);
			string publicKey = GetKeyType(blob) + " " + Convert.ToBase64String(blob);
			return string.IsNullOrEmpty(comment) ? publicKey : publicKey + " " + comment;
		}

		/// <summary>
		/// The MD5 fingerprint of the public key: lower-case hex pairs joined by ':', the form in
		/// which host keys are given.
		/// </summary>
		public static string GetFingerprintFromPrivateKey(string privateKey)
		{
			using (var md5 = MD5.Create())
			{
				byte[] hash = md5.ComputeHash(GetPublicKeyBlob(privateKey));
				return string.Join(":", hash.Select(b => b.ToString("x2")));
			}
		}

		private static byte[] GetPublicKeyBlob(string privateKey)
		{
			using (var keyFile = new PrivateKeyFile(new MemoryStream(GetPrivateKeyBytes(privateKey))))
			{
				return keyFile.HostKeyAlgorithms.First().Data;
			}
		}

		/// <summary>The key type named at the start of the blob (a length-prefixed string).</summary>
		private static string GetKeyType(byte[] blob)
		{
			int length = (blob[0] << 24) | (blob[1] << 16) | (blob[2] << 8) | blob[3];
			return Encoding.ASCII.GetString(blob, 4, length);
		}
	

		/// <summary>A DER SEQUENCE of unsigned big-endian INTEGERs.</summary>
		private static byte[] DerSequence(IEnumerable<byte[]> integers)
		{
			var body = new List<byte>();
			foreach (var value in integers)
			{
				int start = 0;
				while (start < value.Length - 1 && value[start] == 0)
				{
					start++;
				}

				var content = new List<byte>();
				if ((value[start] & 0x80) != 0)
				{
					content.Add(0);
				}

				content.AddRange(value.Skip(start));
				body.Add(0x02);
				body.AddRange(DerLength(content.Count));
				body.AddRange(content);
			}

			var sequence = new List<byte> { 0x30 };
			sequence.AddRange(DerLength(body.Count));
			sequence.AddRange(body);
			return sequence.ToArray();
		}

		private static byte[] DerLength(int length)
		{
			if (length < 0x80)
			{
				return new[] { (byte)length };
			}

			var bytes = new List<byte>();
			for (int rest = length; rest > 0; rest >>= 8)
			{
				bytes.Insert(0, (byte)(rest & 0xff));
			}

			bytes.Insert(0, (byte)(0x80 | bytes.Count));
			return bytes.ToArray();
		}
	}
}
