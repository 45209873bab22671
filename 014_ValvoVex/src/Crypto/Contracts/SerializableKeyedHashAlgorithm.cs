using System.Security.Cryptography;
using System.Runtime.Serialization;

namespace ValvoVex.Crypto.Contracts
{
	/// <summary>
	/// Base class for serializable keyed hash algorithms.
	/// </summary>
	public abstract class SerializableKeyedHashAlgorithm : KeyedHashAlgorithm, ISerializable
	{
		/// <summary>
		/// Populates a <see cref="SerializationInfo" /> with the data
		/// needed to serialize the current instance.
		/// </summary>
		/// <param name="info">The <see cref="SerializationInfo"/> to populate
		/// with data.</param>
		/// <param name="context">The destination (see <see cref="StreamingContext"/>) for this serialization.</param>
		public abstract void GetObjectData(SerializationInfo info, StreamingContext context);
	}
}
