/*
 * In-memory FileHeaderStream: every Stream member forwards to a private MemoryStream. That stream
 * is either empty and growable, or wraps a caller's buffer of header plus ciphertext for
 * decryption. WriteHeader overwrites the first bytes in place. The serialization hooks add
 * nothing, so this stream's contents are not part of a serialized EncryptedStream.
 */
using System.IO;
using System.Runtime.Serialization;

namespace ValvoVex.Automation.DatabaseConnectionProvider
{
    internal class MemoryHeaderStream : FileHeaderStream
    {
        private readonly MemoryStream _baseStream;
        private bool _disposed;

        /// <summary>
        /// Constructor, writable memory stream.
        /// </summary>
        public MemoryHeaderStream()
        {
            _baseStream = new MemoryStream();
        }

        /// <summary>
        /// The MemoryStream wraps the given array without copying it and cannot grow past that
        /// array's length.
        /// </summary>
        public MemoryHeaderStream(byte[] buffer)
        {
            _baseStream = new MemoryStream(buffer);
        }

        public override bool CanRead
        {
            get { return _baseStream.CanRead; }
        }

        public override bool CanSeek
        {
            get { return _baseStream.CanSeek; }
        }

        public override bool CanWrite
        {
            get { return _baseStream.CanWrite; }
        }

        public override long Length
        {
            get { return _baseStream.Length; }
        }

        public override long Position
        {
            get { return _baseStream.Position; }
            set { _baseStream.Position = value; }
        }

        public override void Flush()
        {
            _baseStream.Flush();
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            return _baseStream.Read(buffer, offset, count);
        }

        public override long Seek(long offset, SeekOrigin origin)
        {
            return _baseStream.Seek(offset, origin);
        }

        public override void SetLength(long value)
        {
            _baseStream.SetLength(value);
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            _baseStream.Write(buffer, offset, count);
        }

        public override void WriteHeader(byte[] header)
        {
            // seek to begining, write header, seek back to existing position.

            long pos = Position;

            // The header overwrites whatever bytes sit at offset 0 rather than being inserted, so
            // existing data is not shifted.
            Seek(0, SeekOrigin.Begin);
            Write(header, 0, header.Length);

            // When the saved position was 0 no seek back happens, so the position is left just
            // after the header.
            if (pos > 0)
                Seek(pos, SeekOrigin.Begin);
        }

        public byte[] ToArray()
        {
            return _baseStream.ToArray();
        }

        protected override void Dispose(bool disposing)
        {
            // Repeated Dispose calls are ignored; the inner MemoryStream is only disposed on the
            // disposing path.
            if (_disposed)
                return;

            if (disposing)
            {
                _baseStream.Dispose();
            }

            _disposed = true;
            base.Dispose(disposing);
        }

        public override void AddObjectData(SerializationInfo info)
        {
            // nothing to serialize
        }

        public override void SetObjectData(SerializationInfo info)
        {
            // nothing to deserialize
        }
    }
}
