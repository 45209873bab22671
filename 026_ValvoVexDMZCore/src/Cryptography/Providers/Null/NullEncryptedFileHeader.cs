/*
 * Header used when encryption is off. Length is 0 and ToByteArray returns an empty array, so
 * nothing of it is written ahead of the message, and the key, IV and validation members return
 * fixed values. MessageLength, MessageHash, MessageHashLength and IsBusy are plain settable
 * properties that survive .NET serialization through GetObjectData and the private deserializing
 * constructor.
 */
using System;
using System.Runtime.Serialization;
using System.Security.Cryptography;

using ValvoVex.DMZ.Cryptography.Contracts;

namespace ValvoVex.DMZ.Core.Cryptography.Providers.Null
{
	[Serializable]
	internal sealed class NullEncryptedFileHeader : IEncryptedMessageHeader
	{
		#region PROPERTIES

		public Int32 Length
		{
			get
			{
				return 0;
			}
		}

		public Int64 MessageLength { get; set; }

		public Byte[] MessageHash { get; set; }

		public Int32 MessageHashLength { get; set; }

		public Boolean IsBusy { get; set; }

		#endregion

		#region CONSTRUCTORS

		public NullEncryptedFileHeader()
		{
		}

		/// <summary>
		/// Reads the same four names GetObjectData writes, so renaming a key in one place and not
		/// the other breaks deserialization.
		/// </summary>
		private NullEncryptedFileHeader(SerializationInfo info, StreamingContext context)
		{
			this.MessageLength = info.GetInt64("messageLength");
			this.MessageHash = (Byte[])info.GetValue("messageHash", typeof(Byte[]));
			this.MessageHashLength = info.GetInt32("messageHashLength");
			this.IsBusy = info.GetBoolean("isBusy");
		}

		#endregion

		#region IEncryptedFileHeader Members

		public Byte[] GetEncryptionInitVector()
		{
			return new Byte[NullCryptoTransform.BLOCK_SIZE_BYTES];
		}

		public Int32 GetEncryptionInitVectorLength()
		{
			return NullCryptoTransform.BLOCK_SIZE_BYTES;
		}

		public Byte[] GetEncryptionKey()
		{
			return new Byte[0];
		}

		public Int32 GetEncryptionKeyLength()
		{
			return 0;
		}

		/// <summary>
		/// Succeeds with an empty reason whatever length and hash are passed, since no stored
		/// values are compared.
		/// </summary>
		public Boolean ValidateMessage(Int64 actualMessageLength, Byte[] actualMessageHash, out String reason)
		{
			reason = String.Empty;
			return true;
		}

		#endregion

		#region ISerializable Members

		public Byte[] ToByteArray()
		{
			return new Byte[0];
		}

		public void GetObjectData(
			SerializationInfo info,
			StreamingContext context)
		{
			info.AddValue("messageLength", this.MessageLength);
			info.AddValue("messageHash", this.MessageHash, typeof(Byte[]));
			info.AddValue("messageHashLength", this.MessageHashLength);
			info.AddValue("isBusy", this.IsBusy);
		}

		#endregion
	}
}
