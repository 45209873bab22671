/*
 * A MemoryStream that keeps at most a fixed number of bytes and sets LimitExceeded once a write
 * would pass that limit; every write after that is dropped.
 */
namespace ValvoVex.DMZ.Application.Folders
{
    using System.IO;

    public class LimitedMemoryStream : MemoryStream
    {
        private readonly long _byteLimit;
        private long _bytesWritten;

        public bool LimitExceeded { get; private set; }

        public LimitedMemoryStream(long byteLimit)
        {
            this._byteLimit = byteLimit;
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            if (LimitExceeded)
            {
                return;
            }

            // A write that would cross the limit stores only the bytes that still fit and then
            // disables the stream. With a limit of 256 and 250 bytes already written, a 10-byte
            // write keeps 6 bytes.
            if (_bytesWritten + count > _byteLimit)
            {
                LimitExceeded = true;
                var bytesToWrite = _byteLimit - _bytesWritten;
                base.Write(buffer, offset, (int)bytesToWrite);
                return;
            }

            base.Write(buffer, offset, count);
            _bytesWritten += count;
        }
    }
}
