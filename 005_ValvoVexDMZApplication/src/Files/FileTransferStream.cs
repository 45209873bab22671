/*
 * Wraps an EncryptedStream over a stored data file and passes each stream call through to it.
 * After each read or write it raises a progress event, and when disposed it raises an end event.
 * It also times the transfer from construction to disposal and exposes that duration along with
 * the inner stream's hash. Static factories choose decryption for reading or encryption for
 * writing, and the class can be serialized through ISerializable using four named values.
 */
using System;
using System.IO;
using System.Runtime.Serialization;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Application.Files.EventArgs;
using ValvoVex.DMZ.Core.Cryptography;
using ValvoVex.DMZ.Cryptography.Contracts;

namespace ValvoVex.DMZ.Application.Files
{
    [Serializable]
    internal class FileTransferStream : Stream, ISerializable
    {
        protected readonly EncryptedStream _encryptedStream;
        private readonly DateTime _startTime;
        private DateTime _endTime;
        private bool _isDisposed;

        public event EventHandler<UpdateActiveTransferEventArgs> UpdateFileTransfer;

        public event EventHandler EndFileTransfer;

        protected virtual void OnUpdateFileTransfer(UpdateActiveTransferEventArgs e)
        {
            UpdateFileTransfer?.Invoke(this, e);
        }

        protected virtual void OnEndFileTransfer()
        {
            EndFileTransfer?.Invoke(this, null);
        }

        public static FileTransferStream OpenForDecryption(DataFilePath filePath, 
            IFileSystemFactory fileSystemFactory)
        {
            return new FileTransferStream(filePath, EncryptedStream.CryptoMode.Read, fileSystemFactory);
        }

        public static FileTransferStream OpenForEncryption(DataFilePath filePath, 
            IFileSystemFactory fileSystemFactory)
        {
            return new FileTransferStream(filePath, EncryptedStream.CryptoMode.Write, fileSystemFactory);
        }

        /// <summary>
        /// Any mode other than Write opens the file for decryption. Each instance gets a new file
        /// system from the factory and starts its clock here.
        /// </summary>
        internal FileTransferStream(DataFilePath filePath, 
            EncryptedStream.CryptoMode cryptoMode,
            IFileSystemFactory fileSystemFactory)
        {
            _startTime = DateTime.Now;
            if (cryptoMode == EncryptedStream.CryptoMode.Write)
            {
                _encryptedStream = Encryption.OpenFileForEncryption(filePath, fileSystemFactory.Create());
            }
            else
            {
                _encryptedStream = Encryption.OpenFileForDecryption(filePath, fileSystemFactory.Create());
            }
        }

        // instantiated by serializer
        protected FileTransferStream(SerializationInfo info, StreamingContext context)
        {
            // The keys must match those written in GetObjectData. Event subscriptions are not
            // stored, so a deserialized stream has no handlers.
            _encryptedStream = (EncryptedStream)info.GetValue("encryptedStream", typeof(EncryptedStream));
            _startTime = info.GetDateTime("startTime");
            _endTime = info.GetDateTime("endTime");
            _isDisposed = info.GetBoolean("isDisposed");
        }

        public virtual void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("encryptedStream", _encryptedStream, typeof(EncryptedStream));
            info.AddValue("startTime", _startTime);
            info.AddValue("endTime", _endTime);
            info.AddValue("isDisposed", _isDisposed);
        }

        public override void Flush()
        {
            _encryptedStream.Flush();
        }

        public override long Seek(long offset, SeekOrigin origin)
        {
            return _encryptedStream.Seek(offset, origin);
        }

        public override void SetLength(long value)
        {
            _encryptedStream.SetLength(value);
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            // The event carries the bytes actually read, which may be fewer than count, or 0 at
            // the end of the data.
            var bytesRead =  _encryptedStream.Read(buffer, offset, count);
            OnUpdateFileTransfer(new UpdateActiveTransferEventArgs(bytesRead));
            return bytesRead;
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            _encryptedStream.Write(buffer, offset, count);
            // Write reports the requested count, since the inner Write returns no count.
            OnUpdateFileTransfer(new UpdateActiveTransferEventArgs(count));
        }

        protected override void Dispose(bool disposing)
        {
            // The guard makes EndFileTransfer fire, and the inner stream close, at most once
            // however often Dispose is called.
            if (_isDisposed)
            {
                return;
            }

            // The end time is set on both the dispose and finalizer paths. The event and the inner
            // dispose run only when disposing is true.
            _endTime = DateTime.Now;

            if (disposing)
            {
                OnEndFileTransfer();

                _encryptedStream.Dispose();
            }
            _isDisposed = true;
            base.Dispose(disposing);
        }

        public override bool CanRead => _encryptedStream.CanRead;

        public override bool CanSeek => _encryptedStream.CanSeek;

        public override bool CanWrite => _encryptedStream.CanWrite;

        public override long Length => _encryptedStream.Length;

        public long LengthPlain => _encryptedStream.LengthPlain;

        public override long Position
        {
            get { return _encryptedStream.Position; }
            set { _encryptedStream.Position = value; }
        }

        public double Duration
        {
            get
            {
                // Before disposal, _endTime still holds its default, so the difference is negative
                // and 0 is returned. A stream disposed 5.5 s after construction gives 5.5.
                TimeSpan aux = _endTime - _startTime;
                return aux.TotalSeconds > 0 ? aux.TotalSeconds : 0;
            }
        }

        public byte[] Hash => _encryptedStream.Hash;
    }
}
