using System.Runtime.Serialization;
using System.Security.Cryptography;

namespace ValvoVex.Crypto.Contracts
{
	/// <summary>
	/// A crypto transform whose state can be serialized, so that an operation can be resumed later.
	/// </summary>
	public interface ISerializableCryptoTransform : ICryptoTransform, ISerializable
	{
	}
}
