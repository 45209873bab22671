using System;
using System.IO;
using System.Net.Sockets;
using System.Text;

namespace ValvoVex.Net.Icap
{
    /// <summary>
    /// Write-only stream that frames everything written as chunked ICAP body data on the network
    /// stream; disposing it sends the terminating zero-size chunk.
    /// </summary>
    internal class IcapWritableBodyStream : Stream
    {
        private static readonly Encoding ChunkEncoding = Encoding.ASCII;
        private readonly NetworkStream _netstream;
        private readonly bool _isPreview;
        private readonly int _previewCount;
        private readonly int _maxBodyChunkDataSize;
        private long _totalInput;
        private static readonly byte[] _newline = ChunkEncoding.GetBytes("\r\n");

        public IcapWritableBodyStream(NetworkStream netstream, bool isPreview, int previewCount, int maxBodyChunkSize)
        {
            _netstream = netstream ?? throw new ApplicationException("Cannot write to network stream before client is connected.");
            _isPreview = isPreview;
            _previewCount = previewCount;

            // Calculate some values we'll need at runtime
            var hex = GetHexString(maxBodyChunkSize);
            // Leaves room for framing so a whole chunk fits maxBodyChunkSize. For 4096, hex "1000"
            // takes 4 bytes and two CRLFs take 4, giving 4088 data bytes.
            _maxBodyChunkDataSize = maxBodyChunkSize - ChunkEncoding.GetByteCount(hex) - 2 * _newline.Length;
        }

        public override void Flush()
        {
            _netstream.Flush();
        }

        public override long Seek(long offset, SeekOrigin origin)
        {
            throw new NotSupportedException();
        }

        public override void SetLength(long value)
        {
            throw new NotSupportedException();
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            throw new NotSupportedException();
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            Write(buffer, offset, count, null);
        }

        // Private helper method to allow for sending the closing chunk with the special "ieof" symbol
        protected void Write(byte[] buffer, int offset, int count, string extension)
        {
            _totalInput += count;
            var remainingBytes = count;
            // do-while means a zero-byte write still sends one zero-size chunk, which Dispose
            // relies on for the terminator.
            do
            {
                // Slice the data up into chunks and process them
                var thisChunkSize = Math.Min(remainingBytes, _maxBodyChunkDataSize);

                // Create the chunk header string and convert it to raw bytes
                var chunkPrefix = GetHexString(thisChunkSize);
                if (!string.IsNullOrEmpty(extension))
                {
                    chunkPrefix += $"; {extension}";
                }
                var chunkPrefixBytes = ChunkEncoding.GetBytes(chunkPrefix);

                // While we could send the data in separate packets which certainly could save on resources, we take the
                // easier road and build a local buffer and dump all of this out in one fell swoop.
                using (var packetBuffer = new MemoryStream())
                {
                    packetBuffer.Write(chunkPrefixBytes, 0, chunkPrefixBytes.Length);
                    packetBuffer.Write(_newline, 0, _newline.Length);
                    packetBuffer.Write(buffer, offset, thisChunkSize);
                    packetBuffer.Write(_newline, 0, _newline.Length);
                    var fullPacket = packetBuffer.ToArray();
                    _netstream.Write(fullPacket, 0, fullPacket.Length);
                }
                offset += thisChunkSize;
                remainingBytes -= thisChunkSize;
            } while (remainingBytes > 0);
        }

        protected override void Dispose(bool disposing)
        {
            // When we dispose of this stream, it's time to send the zero-length chunk to signal that we're done writing
            var extension = _isPreview && _totalInput < _previewCount ? "ieof" : null;
            var buffer = new byte[0];   // zero-length buffer to pass to the Write method
            Write(buffer, 0, 0, extension);
            // The terminating chunk is written before base disposal, while the network stream is
            // still open.
            base.Dispose(disposing);
        }

        private static string GetHexString(int val) => $"{val:x}";

        public override bool CanRead => false;

        public override bool CanSeek => false;

        public override bool CanWrite => true;

        /// <summary>
        /// Counts body bytes written so far, not framing bytes.
        /// </summary>
        public override long Length => _totalInput;

        public override long Position
        {
            get => throw new NotSupportedException();
            set => throw new NotSupportedException();
        }
    }
}
