/*
 * Models the fixed-layout header that comes before an encrypted message and derives the message's
 * symmetric key from it. A header is either created fresh for a base key, with the newest
 * supported version and a random pre-key, or parsed from a stream, where the magic, versions and
 * algorithm are checked and the key provider is given the stored key id. ToByteArray writes the
 * same layout the stream constructor reads, so an offset change must be made on both sides.
 * ValidateMessage compares the length and hash recorded here with those measured on the message.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Security.Cryptography;

using ValvoVex.Crypto;
using ValvoVex.DMZ.Cryptography.Contracts;

namespace ValvoVex.DMZ.Core.Cryptography.Providers.ValvoVex
{
	[Serializable]
	internal sealed class ValvoVexEncryptedFileHeader : IEncryptedMessageHeader
	{
		#region CONSTANTS

		private const Int32 HEADER_LENGTH = 128;

		/// <summary>
		/// Byte layout: magic 0–3, header size 4–7, busy 8, major 9, minor 10, algorithm 11, key id
		/// 12–15, pre-key 16–31, message length 64–71, hash 72–91; ToByteArray leaves every other
		/// byte zero.
		/// </summary>
		private const Int32 BYTEOFFSET_MAGIC = 0;
		private const Int32 BYTEOFFSET_HEADERSIZE = 4;
		private const Int32 BYTEOFFSET_BUSY = 8;
		private const Int32 BYTEOFFSET_MAJORVERSION = 9;
		private const Int32 BYTEOFFSET_MINORVERSION = 10;
		private const Int32 BYTEOFFSET_ALGORITHM = 11;
		private const Int32 BYTEOFFSET_BASEKEYID = 12;
		private const Int32 BYTEOFFSET_PREKEY = 16;
		private const Int32 BYTEOFFSET_MESSAGELENGTH = 64;
		private const Int32 BYTEOFFSET_MESSAGEHASH = 72;

		private const Int32 BYTELENGTH_MAGIC = 4;
		private const Int32 BYTELENGTH_HEADERSIZE = 4;
		private const Int32 BYTELENGTH_BASEKEYID = 4;
		private const Int32 BYTELENGTH_PREKEY = 16;
		/// <summary>
		/// The key is two 16-byte MD5 digests placed one after the other, so this must stay twice
		/// the MD5 output size.
		/// </summary>
		private const Int32 BYTELENGTH_KEY = 32;
		private const Int32 BYTELENGTH_IV = 16;
		private const Int32 BYTELENGTH_MESSAGEHASH = 20;

		private const Byte BYTE_BUSY_YES = 1;
		private const Byte BYTE_BUSY_NO = 0;

		private const Byte _minorVersionWithKeyId = 3;

		#endregion

		#region ENUMS

		public enum EncryptionAlgorithm : Byte
		{
			None = 0,
			Rijndael = 1
		}

		#endregion

		#region FIELDS

		private readonly Byte _majorVersion;
		private readonly Byte _minorVersion;

		private readonly BaseKey _orgKey;

		private Byte[] _messageHash;
		private readonly Byte[] _preKey;

		/// <summary>
		/// The last entry of each list is the version new headers are written with, so a new
		/// version goes at the end; reading accepts any listed value.
		/// </summary>
		private readonly List<Byte> _supportedMajorVersions = new List<Byte> { 1 };
		private readonly List<Byte> _supportedMinorVersions = new List<Byte> { 0, 1, 2, 3 };

		#endregion

		#region PROPERTIES

		public Int32 Length { get; } = HEADER_LENGTH;

		/// <summary>
		/// Written as 1 or 0 at offset 8; on reading, only an exact 1 counts as busy.
		/// </summary>
		public Boolean IsBusy { get; set; } = true;

		public EncryptionAlgorithm Algorithm { get; set; } = EncryptionAlgorithm.Rijndael;

		public Int64 MessageLength { get; set; }

		public Byte[] MessageHash
		{
			get { return _messageHash; }
			set
			{
				if (value.Length != BYTELENGTH_MESSAGEHASH)
				{
					throw new ArgumentException(String.Format("Invalid message hash; must be {0} bytes.",
						BYTELENGTH_MESSAGEHASH));
				}

				_messageHash = value;
			}
		}

		public Int32 MessageHashLength { get; set; }

		#endregion

		#region CONSTRUCTORS

		/// <summary>
		/// Versions come from the last list entries (1.3), the hash starts as 20 zero bytes, and
		/// the pre-key is filled from the cryptographic random generator, so two headers for one
		/// base key derive different keys unless their pre-keys collide.
		/// </summary>
		public ValvoVexEncryptedFileHeader(BaseKey orgKey)
		{
			_orgKey = orgKey;
			_majorVersion = _supportedMajorVersions.Last();
			_minorVersion = _supportedMinorVersions.Last();
			this.MessageHash = new Byte[BYTELENGTH_MESSAGEHASH];
			_preKey = new Byte[BYTELENGTH_PREKEY];

			var random = new RNGCryptoServiceProvider();
			random.GetBytes(_preKey);
		}

		/// <summary>
		/// Reads eight bytes, takes the header length from bytes 4–7 and reads the rest before any
		/// check; the magic, major, minor and algorithm are then validated in that order, each
		/// failure throwing ArgumentException. With a stored length of 128, the last read asks for
		/// 120 bytes at offset 8.
		/// </summary>
		public ValvoVexEncryptedFileHeader(
			Stream stream, 
			Func<byte[], BaseKey> orgKeyProvider)
		{
			//Read the magic bytes from the first 4 bytes.
			var encodedHeaderSize = new Byte[4];
			stream.Read(encodedHeaderSize, 0, encodedHeaderSize.Length);

			//Read the length of the header from the 4 bytes that follow.
			var headerFormatBytes = new Byte[4];
			stream.Read(headerFormatBytes, 0, headerFormatBytes.Length);

			this.Length = BitConverter.ToInt32(headerFormatBytes, 0);

			var headerBuffer = new Byte[Length];

			Array.Copy(
				sourceArray: encodedHeaderSize,
				sourceIndex: 0,
				destinationArray: headerBuffer,
				destinationIndex: 0,
				length: encodedHeaderSize.Length);
			Array.Copy(
				sourceArray: headerFormatBytes,
				sourceIndex: 0,
				destinationArray: headerBuffer,
				destinationIndex: BYTELENGTH_HEADERSIZE,
				length: headerFormatBytes.Length);

			stream.Read(
				buffer: headerBuffer,
				offset: encodedHeaderSize.Length + headerFormatBytes.Length,
				count: (this.Length - encodedHeaderSize.Length - headerFormatBytes.Length));

			if (!(encodedHeaderSize.SequenceEqual(SecretProvider.GetSecret("magic"))))
			{
				throw new ArgumentException("Invalid header: incorrect magic bytes");
			}

			this.IsBusy = (headerBuffer[BYTEOFFSET_BUSY] == BYTE_BUSY_YES);

			var majVersion = headerBuffer[BYTEOFFSET_MAJORVERSION];
			if (_supportedMajorVersions.Contains(majVersion))
			{
				_majorVersion = majVersion;
			}
			else
			{
				throw new ArgumentException(
					String.Format("Invalid header: unsupported format major version {0}", majVersion));
			}

			var minVersion = headerBuffer[BYTEOFFSET_MINORVERSION];
			if (_supportedMinorVersions.Contains(minVersion))
			{
				_minorVersion = minVersion;
			}
			else
			{
				throw new ArgumentException(
					String.Format("Invalid header: unsupported format minor version {0}", minVersion));
			}

			var algorithm = headerBuffer[BYTEOFFSET_ALGORITHM];
			if (Enum.IsDefined(typeof(EncryptionAlgorithm), algorithm))
			{
				this.Algorithm = (EncryptionAlgorithm)algorithm;
			}
			else
			{
				throw new ArgumentException(
					String.Format("Invalid header: unsupported encryption algorithm {0}", algorithm));
			}

			byte[] orgKeyIdBytes = null;
			// Minor versions 0–2 have no key id field, so the provider is called with null for
			// them.
			if (minVersion >= _minorVersionWithKeyId)
			{
				orgKeyIdBytes = new ArraySegment<byte>(headerBuffer, BYTEOFFSET_BASEKEYID, BYTELENGTH_BASEKEYID).ToArray();
			}			
			_orgKey = orgKeyProvider(orgKeyIdBytes);

			_preKey = new ArraySegment<byte>(headerBuffer, BYTEOFFSET_PREKEY, BYTELENGTH_PREKEY).ToArray();

			this.MessageLength = BitConverter.ToInt64(headerBuffer, BYTEOFFSET_MESSAGELENGTH);
			this.MessageHash = new ArraySegment<byte>(headerBuffer, BYTEOFFSET_MESSAGEHASH,
					BYTELENGTH_MESSAGEHASH)
				.ToArray();
		}

		/// <summary>
		/// Must mirror GetObjectData name for name; the hash goes straight into the field, so the
		/// setter's length check is skipped here.
		/// </summary>
		private ValvoVexEncryptedFileHeader(SerializationInfo info, StreamingContext context)
		{
			this.Length = info.GetInt32("length");
			this.MessageLength = info.GetInt64("messageLength");
			this.MessageHashLength = info.GetInt32("messageHashLength");
			this.IsBusy = info.GetBoolean("isBusy");
			this.Algorithm = (EncryptionAlgorithm)info.GetInt32("algorithm");
			_majorVersion = info.GetByte("majorVersion");
			_minorVersion = info.GetByte("minorVersion");
			_orgKey = (OrgKey)info.GetValue("orgKey", typeof(OrgKey));
			_messageHash = (Byte[])info.GetValue("messageHash", typeof(Byte[]));
			_preKey = (Byte[])info.GetValue("preKey", typeof(Byte[]));
		}

		#endregion

		#region ISerializable Members

		public void GetObjectData(
			SerializationInfo info,
			StreamingContext context)
		{
			info.AddValue("length", this.Length);
			info.AddValue("messageLength", this.MessageLength);
			info.AddValue("messageHashLength", this.MessageHashLength);
			info.AddValue("isBusy", this.IsBusy);
			info.AddValue("algorithm", (Int32)this.Algorithm);
			info.AddValue("majorVersion", _majorVersion);
			info.AddValue("minorVersion", _minorVersion);
			info.AddValue("orgKey", _orgKey, typeof(OrgKey));
			info.AddValue("messageHash", _messageHash, typeof(Byte[]));
			info.AddValue("preKey", _preKey, typeof(Byte[]));
		}

		#endregion

		#region PUBLIC METHODS

		/// <summary>
		/// Builds the key in two MD5 passes. The first hashes secret 3, the base key bytes and
		/// secret 4, and its 16-byte digest fills bytes 0–15. After Initialize, the second hashes
		/// secret 5, the pre-key and secret 6 and fills bytes 16–31. The result depends only on the
		/// base key and the pre-key, so a header parsed from a stream reproduces the writer's key,
		/// and changing any input or its order changes the key.
		/// </summary>
		public Byte[] GetEncryptionKey()
		{
			// Implementation detail: the encryption key is the
			// concatenation of two MD5 hashes: one over the org key,
			// one over the random pre-key, each wrapped in magic bytes.
			var algorithmKeyBytes = new Byte[BYTELENGTH_KEY];

			// Each MD5 hash fills half of the key
			using (var md5 = new Md5ValvoVexCrypto(SecretProvider.GetValvoVexCryptoKey()))
			{
				// Hash a magic byte sequence
				var secret = SecretProvider.GetSecret("3");
				md5.TransformBlock(
					inputBuffer: secret,
					inputOffset: 0,
					inputCount: secret.Length,
					outputBuffer: secret,
					outputOffset: 0);
				// Clears the decoded copy once it has been hashed; SecretProvider decodes a new
				// array on each call, so later calls are unaffected.
				Array.Clear(
					array: secret,
					index: 0,
					length: secret.Length);

				// Hash the encryption key
				md5.TransformBlock(
					inputBuffer: _orgKey.KeyBytes,
					inputOffset: 0,
					inputCount: _orgKey.KeyBytes.Length,
					outputBuffer: _orgKey.KeyBytes,
					outputOffset: 0);

				// Hash another magic byte sequence
				secret = SecretProvider.GetSecret("4");
				md5.TransformFinalBlock(
					inputBuffer: secret,
					inputOffset: 0,
					inputCount: secret.Length);
				Array.Clear(
					array: secret,
					index: 0,
					length: secret.Length);
				// Store the result
				Array.Copy(
					sourceArray: md5.Hash,
					sourceIndex: 0,
					destinationArray: algorithmKeyBytes,
					destinationIndex: 0,
					length: md5.HashSize / 8);

				// Reinitialize the MD5 for reuse
				md5.Initialize();

				// Hash another magic byte sequence
				secret = SecretProvider.GetSecret("5");
				md5.TransformBlock(
					inputBuffer: secret,
					inputOffset: 0,
					inputCount: secret.Length,
					outputBuffer: secret,
					outputOffset: 0);
				Array.Clear(
					array: secret,
					index: 0,
					length: secret.Length);
				// Hash the random salt
				md5.TransformBlock(
					inputBuffer: _preKey,
					inputOffset: 0,
					inputCount: _preKey.Length,
					outputBuffer: _preKey,
					outputOffset: 0);
				// Hash another magic byte sequence
				secret = SecretProvider.GetSecret("6");
				md5.TransformFinalBlock(
					inputBuffer: secret,
					inputOffset: 0,
					inputCount: secret.Length);
				Array.Clear(
					array: secret,
					index: 0,
					length: secret.Length);
				// Store the result
				Array.Copy(
					sourceArray: md5.Hash,
					sourceIndex: 0,
					destinationArray: algorithmKeyBytes,
					destinationIndex: (BYTELENGTH_KEY / 2),
					length: md5.HashSize / 8);
			}

			return algorithmKeyBytes;
		}

		public Int32 GetEncryptionKeyLength()
		{
			return BYTELENGTH_KEY;
		}

		/// <summary>
		/// Returns a new array of BYTELENGTH_IV bytes on every call; nothing from the header is
		/// written into it.
		/// </summary>
		public Byte[] GetEncryptionInitVector()
		{
			return new Byte[BYTELENGTH_IV];
		}

		public Int32 GetEncryptionInitVectorLength()
		{
			return BYTELENGTH_IV;
		}

		/// <summary>
		/// Checks the length first and then the hash, and reports the first mismatch; equal lengths
		/// with one differing hash byte give false and "Hash mismatch".
		/// </summary>
		public Boolean ValidateMessage(Int64 actualMessageLength, Byte[] actualMessageHash, out String reason)
		{
			reason = String.Empty;

			if (actualMessageLength != this.MessageLength)
			{
				reason = "Message length mismatch";
				return false;
			}

			if (!actualMessageHash.SequenceEqual(this.MessageHash))
			{
				reason = "Hash mismatch";
				return false;
			}

			return true;
		}

		public Byte[] ToByteArray()
		{
			var headerBuffer = new Byte[this.Length];

			// Pack magic bytes
			var MagicSecret = SecretProvider.GetSecret("magic");
			Array.Copy(
				sourceArray: MagicSecret,
				sourceIndex: 0,
				destinationArray: headerBuffer,
				destinationIndex: BYTEOFFSET_MAGIC,
				length: MagicSecret.Length);

			// Pack header length
			var headerByteArray = BitConverter.GetBytes(this.Length);
			Array.Copy(
				sourceArray: headerByteArray,
				sourceIndex: 0,
				destinationArray: headerBuffer,
				destinationIndex: BYTEOFFSET_HEADERSIZE,
				length: headerByteArray.Length);

			// Pack file busy flag
			headerBuffer[BYTEOFFSET_BUSY] = (IsBusy ? BYTE_BUSY_YES : BYTE_BUSY_NO);
			headerBuffer[BYTEOFFSET_MAJORVERSION] = _majorVersion;
			headerBuffer[BYTEOFFSET_MINORVERSION] = _minorVersion;
			headerBuffer[BYTEOFFSET_ALGORITHM] = (Byte)this.Algorithm;
			// Always copies four id bytes from the base key, even when the minor version is below
			// 3 and a reader would skip them.
			Array.Copy(
				sourceArray: _orgKey.IdBytes,
				sourceIndex: 0,
				destinationArray: headerBuffer,
				destinationIndex: BYTEOFFSET_BASEKEYID,
				length: BYTELENGTH_BASEKEYID);
			Array.Copy(
				sourceArray: _preKey,
				sourceIndex: 0,
				destinationArray: headerBuffer,
				destinationIndex: BYTEOFFSET_PREKEY,
				length: _preKey.Length);

			// Pack message length
			headerByteArray = BitConverter.GetBytes(this.MessageLength);
			Array.Copy(
				sourceArray: headerByteArray,
				sourceIndex: 0,
				destinationArray: headerBuffer,
				destinationIndex: BYTEOFFSET_MESSAGELENGTH,
				length: headerByteArray.Length);

			// Pack message hash
			Array.Copy(
				sourceArray: MessageHash,
				sourceIndex: 0,
				destinationArray: headerBuffer,
				destinationIndex: BYTEOFFSET_MESSAGEHASH,
				length: MessageHash.Length);

			return headerBuffer;
		}

		#endregion
	}
}
