/*
 * Provides a pass-through cryptographic transform that copies bytes unchanged. Its one-byte block
 * size means any input length is accepted. It holds no state, so serialization writes and restores
 * nothing, and one instance can be reused across calls.
 */
using System;
using System.Linq;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using ValvoVex.Crypto.Contracts;

namespace ValvoVex.DMZ.Core.Cryptography.Providers.Null
{
	[Serializable]
	internal sealed class NullCryptoTransform : ISerializableCryptoTransform
	{
		#region CONSTANTS

		/// <summary>
		/// With one byte per block, every input count is a whole number of blocks and no padding is
		/// ever added.
		/// </summary>
		internal const Int32 BLOCK_SIZE_BYTES = 1;
		internal const Int32 BLOCK_SIZE_BITS = 8 * BLOCK_SIZE_BYTES;

		#endregion

		#region ISerializableCryptoTransform Members

		public Int32 InputBlockSize
		{
			get
			{
				return BLOCK_SIZE_BYTES;
			}
		}

		public Int32 OutputBlockSize
		{
			get
			{
				return BLOCK_SIZE_BYTES;
			}
		}

		public Boolean CanTransformMultipleBlocks
		{
			get
			{
				return true;
			}
		}

		public Boolean CanReuseTransform
		{
			get
			{
				return true;
			}
		}

		#endregion

		#region IDisposable Members

		public void Dispose()
		{
			// Nothing to do.
		}

		#endregion

		#region CONSTRUCTORS

		public NullCryptoTransform()
		{
		}

		private NullCryptoTransform(SerializationInfo info, StreamingContext context)
		{
		}

		#endregion

		#region ISerializable Members

		public void GetObjectData(
			SerializationInfo info,
			StreamingContext context)
		{
		}

		#endregion

		#region PUBLIC METHODS

		public Int32 TransformBlock(
			Byte[] inputBuffer,
			Int32 inputOffset,
			Int32 inputCount,
			Byte[] outputBuffer,
			Int32 outputOffset)
		{
			// Copies inputCount bytes verbatim, so outputBuffer needs that much room from
			// outputOffset; the returned count equals the bytes written.
			Array.Copy(
				sourceArray: inputBuffer,
				sourceIndex: inputOffset,
				destinationArray: outputBuffer,
				destinationIndex: outputOffset,
				length: inputCount);

			return inputCount;
		}

		public Byte[] TransformFinalBlock(
			Byte[] inputBuffer,
			Int32 inputOffset,
			Int32 inputCount)
		{
			// Returns a fresh copy of the requested range: for example, offset 2 and count 3 on a
			// 10-byte buffer yields bytes 2 to 4, and a zero count yields an empty array.
			return new ArraySegment<Byte>(array: inputBuffer, offset: inputOffset, count: inputCount)
				.ToArray();
		}

		#endregion
	}
}
