using System;
using System.IO;
using ValvoVex.Crypto.Contracts;

namespace ValvoVex.DMZ.Core.Cryptography
{
    /// <summary>
    /// A write-only stream that passes every byte on to an inner stream and hashes it on the way,
    /// so the hash covers exactly what was written. Finish() ends the hash and returns its bytes.
    /// The inner stream is not closed with this one.
    /// </summary>
    public sealed class HashOutputStream : Stream
    {
        private readonly Stream _inner;
        private readonly SerializableHashAlgorithm _hash;
        private byte[] _result;
        private long _length;

        public HashOutputStream(Stream inner, Hashing.HashAlgorithms algorithm)
        {
            _inner = inner ?? throw new ArgumentNullException(nameof(inner));
            _hash = Hashing.GetHashObject(algorithm);
        }

        public override bool CanRead => false;

        public override bool CanSeek => false;

        public override bool CanWrite => _result == null;

        public override long Length => _length;

        public override long Position
        {
            get => _length;
            set => throw new NotSupportedException();
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            if (_result != null)
            {
                throw new InvalidOperationException("The hash is already finished.");
            }

            _inner.Write(buffer, offset, count);
            _hash.TransformBlock(buffer, offset, count, null, 0);
            _length += count;
        }

        /// <summary>
        /// Ends the hash over all bytes written so far and returns it; later calls return the same bytes.
        /// </summary>
        public byte[] Finish()
        {
            if (_result == null)
            {
                _hash.TransformFinalBlock(new byte[0], 0, 0);
                _result = _hash.Hash;
            }

            return _result;
        }

        public override void Flush() => _inner.Flush();

        public override int Read(byte[] buffer, int offset, int count) => throw new NotSupportedException();

        public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();

        public override void SetLength(long value) => throw new NotSupportedException();

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                _hash.Dispose();
            }

            base.Dispose(disposing);
        }
    }
}
