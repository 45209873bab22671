/*
 * Stream base that adds in-place header writing and hooks for saving and restoring subclass
 * serialization state.
 */
using System.IO;
using System.Runtime.Serialization;

namespace ValvoVex.Automation.DatabaseConnectionProvider
{
    public abstract class FileHeaderStream : Stream
    {
        public abstract void WriteHeader(byte[] header);
        public abstract void AddObjectData(SerializationInfo info);
        public abstract void SetObjectData(SerializationInfo info);
    }
}
