/*
 * HashAlgorithm base that also requires ISerializable, so subclasses can save hash state
 * mid-computation.
 */
using System.Security.Cryptography;
using System.Runtime.Serialization;

namespace ValvoVex.Automation.DatabaseConnectionProvider
{
    public abstract class SerializableHashAlgorithm : HashAlgorithm, ISerializable
    {
        public abstract void GetObjectData(SerializationInfo info, StreamingContext context);
    }
}
