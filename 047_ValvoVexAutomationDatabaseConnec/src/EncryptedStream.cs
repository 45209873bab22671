using System;
using System.IO;
using System.Security.Cryptography;
using System.Runtime.Serialization;

namespace ValvoVex.Automation.DatabaseConnectionProvider
{
    [Serializable]
    public sealed class EncryptedStream : Stream, ISerializable
    {
        private readonly CryptoMode _mode;
        private readonly FileHeaderStream _baseStream;
        private readonly IEncryptedMessageHeader _header;

        private readonly ISerializableCryptoTransform _cryptoTransform;
        private readonly SerializableHashAlgorithm _hashAlg;

        private readonly byte[] _inputBuffer;
        private int _inputBufferCount;

        private readonly byte[] _outputBuffer;
        private int _outputBufferCount;

        private bool _open;
        private bool _readComplete = false;
        private bool _finished = false;

        public enum CryptoMode
        {
            Encryption = 0,
            Decryption = 1
        }

        /// <summary>
        /// Constructor to open the encrypter stream in read mode. This constructor will
        /// read from the base stream and calculate the keys and IV needed to read the
        /// data from it.
        /// </summary>
        /// <param name="baseStream">The existing stream to read from.</param>
        /// <param name="header">How to populate the keys and IV from the encrypted message header.</param>
        public EncryptedStream(FileHeaderStream baseStream, IEncryptedMessageHeader header)
        {
            _mode = CryptoMode.Decryption;
            _baseStream = baseStream;
            _header = header;

            _hashAlg = new Sha1ValvoVexCrypto(SecretProvider.GetValvoVexCryptoKey());
            _header.MessageHashLength = _hashAlg.HashSize / 8;

            if (!baseStream.CanRead) throw new ArgumentException("Must be able to read from stream.");

            using (var aes = new AesValvoVexCrypto(SecretProvider.GetValvoVexCryptoKey()))
            {
                aes.Key = _header.GetEncryptionKey();
                aes.IV = _header.GetEncryptionInitVector();

                _cryptoTransform = aes.CreateSerializableDecryptor();
            }

            _inputBuffer = new byte[_cryptoTransform.InputBlockSize];
            _outputBuffer = new byte[_cryptoTransform.OutputBlockSize];

            _open = true;
        }

        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("cryptoMode", (int)_mode);
            info.AddValue("header", _header, typeof(IEncryptedMessageHeader));
            info.AddValue("cryptoTransform", _cryptoTransform, typeof(ISerializableCryptoTransform));
            info.AddValue("hashAlgorithm", _hashAlg, typeof(SerializableHashAlgorithm));

            info.AddValue("lengthPlain", LengthPlain);

            info.AddValue("inputBuffer", _inputBuffer, typeof(byte[]));
            info.AddValue("inputBufferCount", _inputBufferCount);

            info.AddValue("outputBuffer", _outputBuffer, typeof(byte[]));
            info.AddValue("outputBufferCount", _outputBufferCount);

            info.AddValue("readComplete", _readComplete);
            info.AddValue("finished", _finished);

            _baseStream.AddObjectData(info);
        }

        public override bool CanRead
        {
            get { return _mode == CryptoMode.Decryption; }
        }

        public override bool CanSeek
        {
            get { return false; }
        }

        public override bool CanWrite
        {
            get { return _mode == CryptoMode.Encryption; }
        }

        /// <summary>
        /// This method does nothing; compatible with Stream interface.
        /// </summary>
        public override void Flush()
        {
            // do nothing.
        }

        /// <summary>
        /// Length of the encrypted data contained in the base stream. This includes the
        /// encrypted data header and encrypted data itself.
        /// </summary>
        public override long Length
        {
            get { return _baseStream.Length; }
        }

        /// <summary>
        /// Length of the unencrypted data so far read from or written to the encrypted data stream.
        /// This length only includes the actual data and does not include any header data.
        /// </summary>
        public long LengthPlain { get; private set; }

        /// <summary>
        /// Gets or sets the position within the underlying stream.
        /// </summary>
        public override long Position
        {
            get { return _baseStream.Position; }
            set { throw new NotSupportedException(); }
        }

        /// <summary>
        /// Reads a sequence of bytes from the current stream and advances the position within 
        /// the stream by the number of bytes read.
        /// </summary>
        /// <param name="buffer">An array of bytes.</param>
        /// <param name="offset">The zero-based byte offset in buffer at which to begin storing
        /// the data read from the current stream.</param>
        /// <param name="count">The maximum number of bytes to be read from the current stream.</param>
        /// <returns>The total number of bytes read into the buffer</returns>
        public override int Read(byte[] buffer, int offset, int count)
        {
            if (!CanRead) throw new NotSupportedException("Not allowed to read while in Encryption mode.");

            int bytesRead = 0;

            if (_outputBufferCount > 0)
            {
                int shifted = WriteOutputBufferToBuffer(buffer, offset, count);
                bytesRead += shifted;
                offset += shifted;
                count -= shifted;
            }

            while (!_readComplete && count > 0)
            {
                int bytesReadFromBase = _baseStream.Read(_inputBuffer, 0, _inputBuffer.Length);
                if (bytesReadFromBase == 0)
                {
                    // Base reached end of stream - transform the final block. Note that
                    // the output buffer at this point should always be empty from the
                    // write above, unless this is the first Read call in which case only
                    // the transform header has been read out so far.

                    byte[] outBytes = _cryptoTransform.TransformFinalBlock(_inputBuffer, 0, 0);

                    Array.Copy(outBytes, _outputBuffer, outBytes.Length);
                    _outputBufferCount = outBytes.Length;

                    Array.Clear(outBytes, 0, outBytes.Length);

                    LengthPlain += _outputBufferCount;

                    _hashAlg.TransformBlock(_outputBuffer, 0, _outputBufferCount, _outputBuffer, 0);

                    int shifted = WriteOutputBufferToBuffer(buffer, offset, count);
                    bytesRead += shifted;

                    _readComplete = true;
                }
                else
                {
                    // Do a full block transform, leaving padding; padding will be removed in the final transform.
                    // Note that base stream will have the header at the front - but it will have already
                    // been read out before the encrypted stream was constructed.

                    _outputBufferCount = _cryptoTransform.TransformBlock(_inputBuffer, 0, bytesReadFromBase, _outputBuffer, 0);

                    LengthPlain += _outputBufferCount;

                    _hashAlg.TransformBlock(_outputBuffer, 0, _outputBufferCount, _outputBuffer, 0);

                    int shifted = WriteOutputBufferToBuffer(buffer, offset, count);
                    bytesRead += shifted;
                    offset += shifted;
                    count -= shifted;
                }
            }

            return bytesRead;
        }

        /// <summary>
        /// Write the decrypted output buffer to the base system buffer. This will drain up
        /// to count bytes from the output buffer.
        /// </summary>
        /// <param name="buffer">The buffer to write to - passed in from the Read function.</param>
        /// <param name="count">The number of bytes which can be written to buffer.</param>
        /// <returns>The number of bytes written into buffer.</returns>
        private int WriteOutputBufferToBuffer(byte[] buffer, int offset, int count)
        {
            int shift = Math.Min(count, _outputBufferCount);
            Array.Copy(_outputBuffer, 0, buffer, offset, shift);

            if (shift < _outputBufferCount)
            {
                // Shift the remainder of the buffer left by shift bytes.
                ShiftLeft(_outputBuffer, shift);
                _outputBufferCount -= shift;
            }
            else
            {
                // Clear the whole output buffer.
                Array.Clear(_outputBuffer, 0, _outputBuffer.Length);
                _outputBufferCount = 0;
            }

            return shift;
        }

        private static void ShiftLeft(byte[] array, int shiftCount)
        {
            if (shiftCount <= 0) return;

            if (shiftCount >= array.Length)
            {
                Array.Clear(array, 0, array.Length);
                return;
            }

            for (var i = 0; i < array.Length; i++)
            {
                var shiftSource = i + shiftCount;
                array[i] = (shiftSource < array.Length) ? array[shiftSource] : (byte)0;
            }
        }

        /// <summary>
        /// Always throws a NotSupportedException
        /// </summary>
        public override long Seek(long offset, SeekOrigin origin)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Always throws a NotSupportedException
        /// </summary>
        public override void SetLength(long value)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Writes a sequence of bytes to the current stream and advances the current position within
        /// this stream by the number of bytes written.
        /// </summary>
        /// <param name="buffer">An array of bytes.</param>
        /// <param name="offset">The zero-based byte offset in buffer at which to begin copying bytes to the
        /// current stream.</param>
        /// <param name="count">The number of bytes to be written to the current stream</param>
        public override void Write(byte[] buffer, int offset, int count)
        {
            if (!CanWrite) throw new NotSupportedException("Not allowed to write while in Decryption mode.");

            LengthPlain += count;
            _hashAlg.TransformBlock(buffer, offset, count, buffer, offset);

            if (_inputBufferCount > 0)
            {
                if (count + _inputBufferCount < _inputBuffer.Length)
                {
                    Array.Copy(buffer, offset, _inputBuffer, _inputBufferCount, count);
                    _inputBufferCount += count;
                    count = 0;
                }
                else
                {
                    // full input buffer causes an encryption transform

                    int shift = _inputBuffer.Length - _inputBufferCount;
                    Array.Copy(buffer, offset, _inputBuffer, _inputBufferCount, shift);
                    int written = _cryptoTransform.TransformBlock(_inputBuffer, 0, _inputBuffer.Length, _outputBuffer, 0);

                    _baseStream.Write(_outputBuffer, 0, written);

                    offset += shift;
                    count -= shift;

                    Array.Clear(_inputBuffer, 0, _inputBuffer.Length);
                    _inputBufferCount = 0;
                }
            }

            while (count > 0)
            {
                if (count >= _cryptoTransform.InputBlockSize)
                {
                    // can transform another block - transform a full block 
                    int shift = _cryptoTransform.TransformBlock(buffer, offset, _cryptoTransform.InputBlockSize, _outputBuffer, 0);

                    _baseStream.Write(_outputBuffer, 0, shift);

                    offset += _cryptoTransform.InputBlockSize;
                    count -= _cryptoTransform.InputBlockSize;
                }
                else
                {
                    // stick trailing bytes in the input buffer for later transform in Finish()

                    Array.Copy(buffer, offset, _inputBuffer, 0, count);
                    _inputBufferCount += count;

                    count = 0;
                }
            }
        }

        /// <summary>
        /// Flushes the internal stream buffers, transforms the final data and hash, adds the
        /// data hash to the header, writes out the header to the output stream, and closes
        /// the output stream. The stream cannot be reading, writing or finished after being closed.
        /// 
        /// This function does not close the inner stream.
        /// </summary>
        public byte[] Finish()
        {
            if (!_finished)
            {
                _hashAlg.TransformFinalBlock(new byte[0], 0, 0);

                switch (_mode)
                {
                    case CryptoMode.Encryption:
                        // Compute final input block and write out to stream.
                        byte[] bytes = _cryptoTransform.TransformFinalBlock(_inputBuffer, 0, _inputBufferCount);
                        _baseStream.Write(bytes, 0, bytes.Length);
                        Array.Clear(bytes, 0, bytes.Length);

                        // Add data length and hash to the encrypted data header and serialize it to the 
                        // front of the data stream.
                        _header.MessageLength = LengthPlain;
                        _header.MessageHash = _hashAlg.Hash;
                        _header.IsBusy = false;
                        _baseStream.WriteHeader(_header.ToByteArray());
                        break;
                    case CryptoMode.Decryption:
                        string reason;
                        if (!_header.ValidateMessage(LengthPlain, _hashAlg.Hash, out reason))
                        {
                            throw new CryptographicException("Failed to validate decrypted message: " + reason);
                        }
                        break;
                    default:
                        throw new ApplicationException(String.Format("Unknown crypto mode value {0}", _mode));
                }

                // Clear memory used by the input and output buffers.
                Array.Clear(_inputBuffer, 0, _inputBuffer.Length);
                Array.Clear(_outputBuffer, 0, _outputBuffer.Length);

                _finished = true;
            }

            return _hashAlg.Hash;
        }

        public byte[] Hash
        {
            get { return _hashAlg.Hash; }
        }

        /// <summary>
        /// Closes this stream. If finish is true, data in the input buffer
        /// and necessary hashes will still be transformed. If finish is false, data in the input buffer
        /// may not be written to the base stream (if in encryption mode).
        /// </summary>
        public void Close(bool finish)
        {
            if (!_open) return;

            try
            {
                if (finish) Finish();
            }
            finally
            {
                _open = false;
                _baseStream.Close();
                base.Close();
            }
        }

        protected override void Dispose(bool disposing)
        {
            _cryptoTransform.Dispose();
            _baseStream.Dispose();
            base.Dispose(disposing);
        }
    }
}
