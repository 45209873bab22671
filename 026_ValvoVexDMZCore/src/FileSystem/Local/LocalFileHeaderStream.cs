using System;
using System.IO;
using System.Runtime.Serialization;
using ValvoVex.DMZ.Application.Contracts.FileSystem;

namespace ValvoVex.DMZ.Core.FileSystem.Local
{
    /// <summary>
    /// A header stream over a local file: the header is kept at the start of the file and the data
    /// follows it. Writing the header again (e.g. when an encrypted stream finishes) overwrites it
    /// in place. A stream can be saved and resumed by its path and position.
    /// </summary>
    public class LocalFileHeaderStream : FileHeaderStream
    {
        private FileStream _stream;
        private readonly string _path;
        private readonly bool _writing;
        private bool _truncate;

        private LocalFileHeaderStream(string path, bool writing)
        {
            _path = path;
            _writing = writing;
            _stream = writing
                ? new FileStream(path, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.Read)
                : new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read);
            // A new content replaces the old one from its first write; a resumed one (SetObjectData)
            // keeps what lies before its position.
            _truncate = writing;
        }

        private void TruncateOnce()
        {
            if (_truncate)
                _stream.SetLength(_stream.Position);
            _truncate = false;
        }

        public static LocalFileHeaderStream OpenRead(string path)
        {
            return new LocalFileHeaderStream(path, false);
        }

        public static LocalFileHeaderStream OpenWrite(string path)
        {
            return new LocalFileHeaderStream(path, true);
        }

        public override void WriteHeader(byte[] header)
        {
            TruncateOnce();
            long position = _stream.Position;
            _stream.Seek(0, SeekOrigin.Begin);
            _stream.Write(header, 0, header.Length);
            _stream.Seek(Math.Max(position, header.Length), SeekOrigin.Begin);
        }

        public override void AddObjectData(SerializationInfo info)
        {
            _stream.Flush();
            info.AddValue("localFilePath", _path);
            info.AddValue("localFilePosition", _stream.Position);
        }

        public override void SetObjectData(SerializationInfo info)
        {
            _stream.Seek(info.GetInt64("localFilePosition"), SeekOrigin.Begin);
            TruncateOnce();
        }

        public override bool CanRead => _stream.CanRead && !_writing;

        public override bool CanSeek => _stream.CanSeek;

        public override bool CanWrite => _writing;

        public override long Length => _stream.Length;

        public override long Position
        {
            get { return _stream.Position; }
            set { _stream.Position = value; }
        }

        public override void Flush()
        {
            _stream.Flush();
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            return _stream.Read(buffer, offset, count);
        }

        public override long Seek(long offset, SeekOrigin origin)
        {
            return _stream.Seek(offset, origin);
        }

        public override void SetLength(long value)
        {
            _stream.SetLength(value);
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            TruncateOnce();
            _stream.Write(buffer, offset, count);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
                _stream?.Dispose();
            _stream = null;
            base.Dispose(disposing);
        }
    }
}
