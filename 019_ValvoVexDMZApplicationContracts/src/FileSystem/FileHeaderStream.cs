/*
 * Abstract Stream whose subclasses must implement writing a header byte array and adding or
 * setting data on a SerializationInfo.
 */
using System.IO;
using System.Runtime.Serialization;

namespace ValvoVex.DMZ.Application.Contracts.FileSystem
{
    public abstract class FileHeaderStream : Stream
    {
        public abstract void WriteHeader(byte[] header);

        public abstract void AddObjectData(SerializationInfo info);

        public abstract void SetObjectData(SerializationInfo info);
    }
}
