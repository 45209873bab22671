using System;
using System.Security.Cryptography;


namespace ValvoVex.Crypto.Contracts
{
	/// <summary>
	/// Abstract base class for serializable symmetric algorithms.
	/// </summary>
	public abstract class SerializableSymmetricAlgorithm : SymmetricAlgorithm
	{
		/// <summary>
		/// Serializable version of <see cref="SymmetricAlgorithm.CreateDecryptor(byte[], byte[])" />.
		/// </summary>
		/// <see cref="SymmetricAlgorithm.CreateDecryptor(byte[], byte[])"/>
		/// <param name="rgbKey"></param>
		/// <param name="rgbInitVector"></param>
		/// <returns></returns>
		public abstract ISerializableCryptoTransform
			CreateSerializableDecryptor(byte[] rgbKey, byte[] rgbInitVector);

		/// <summary>
		/// Serializable counterpart to <see cref="SymmetricAlgorithm.CreateEncryptor(byte[], byte[])" />.
		/// </summary>
		/// <see cref="SymmetricAlgorithm.CreateEncryptor(byte[], byte[])"/>
		/// <param name="rgbKey"></param>
		/// <param name="rgbInitVector"></param>
		/// <returns></returns>
		public abstract ISerializableCryptoTransform
			CreateSerializableEncryptor(byte[] rgbKey, byte[] rgbInitVector);

		/// <summary>
		/// Serializable counterpart to <see cref="SymmetricAlgorithm.CreateDecryptor()" />.
		/// </summary>
		/// <see cref="SymmetricAlgorithm.CreateDecryptor()"/>
		/// <returns></returns>
		public virtual ISerializableCryptoTransform CreateSerializableDecryptor()
		{
			// Reads the Key and IV properties, so the transform gets the algorithm's current key
			// and vector. If none was set, the base SymmetricAlgorithm getters generate random
			// ones on first read.
			return CreateSerializableDecryptor(this.Key, this.IV);
		}

		/// <summary>
		/// Serializable counterpart to <see cref="SymmetricAlgorithm.CreateEncryptor()" />.
		/// </summary>
		/// <see cref="SymmetricAlgorithm.CreateEncryptor()"/>
		/// <returns></returns>
		public virtual ISerializableCryptoTransform CreateSerializableEncryptor()
		{
			// Must pass the same Key and IV as the decryptor overload so a transform pair made
			// from one instance can round-trip data. Changing Key or IV afterwards does not affect
			// transforms already created.
			return CreateSerializableEncryptor(this.Key, this.IV);
		}
	}
}
