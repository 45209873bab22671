using System;
using System.IO;
using System.Web;

namespace Microsoft.Owin.Host.SystemWeb
{
    /// <summary>
    /// owin.RequestBody: HttpRequest.InputStream, opened on first use, so that a request nobody
    /// reads through OWIN may still be read unbuffered (HttpRequest.GetBufferlessInputStream).
    /// </summary>
    internal class RequestBodyStream : Stream
    {
        private readonly HttpRequest _request;
        private Stream _inner;

        public RequestBodyStream(HttpRequest request)
        {
            _request = request;
        }

        private Stream Inner => _inner ?? (_inner = _request.InputStream);

        public override bool CanRead => true;
        // Unopened, there is nothing to rewind.
        public override bool CanSeek => _inner != null && _inner.CanSeek;
        public override bool CanWrite => false;
        public override long Length => Inner.Length;
        public override long Position { get => Inner.Position; set => Inner.Position = value; }
        public override void Flush() { }
        public override int Read(byte[] buffer, int offset, int count) => Inner.Read(buffer, offset, count);
        public override long Seek(long offset, SeekOrigin origin) => Inner.Seek(offset, origin);
        public override void SetLength(long value) => throw new NotSupportedException();
        public override void Write(byte[] buffer, int offset, int count) => throw new NotSupportedException();
    }
}
