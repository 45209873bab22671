/*
 * Wraps a FileHeaderStream so that plaintext written to it is encrypted block by block, or
 * ciphertext read from it is decrypted block by block, while the plaintext is fed through the hash
 * from GetSha1 and its byte count is kept in LengthPlain. In encryption mode the constructor
 * writes the header marked busy. Write then buffers partial blocks and emits whole ones, and
 * Finish pads the tail and rewrites the header with length, hash and busy cleared. In decryption
 * mode Read pulls chunks from the base stream, decrypts, hashes and hands out buffered plaintext,
 * and Finish checks length and hash against the header. Close runs Finish unless told not to, then
 * closes the base stream. The object can also be serialized mid-stream, with the base stream
 * supplied through StreamingContext.Context.
 */
using System;
using System.IO;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using ValvoVex.Crypto.Contracts;
using ValvoVex.DMZ.Application.Contracts.FileSystem;

namespace ValvoVex.DMZ.Cryptography.Contracts
{
    [Serializable]
    public sealed class EncryptedStream : Stream, ISerializable
    {
        /// <summary>
        /// The aliases share values, so the enum has only two distinct values, Encryption and
        /// Decryption, and every switch on the mode covers both.
        /// </summary>
        public enum CryptoMode
        {
            Encryption,
            Decryption,
            Encrypt = Encryption,
            Decrypt = Decryption,
            Write = Encryption,
            Read = Decryption
        }

        private readonly CryptoMode _mode;
        private readonly FileHeaderStream _baseStream;
        private readonly IEncryptedMessageHeader _header;
        private readonly ISerializableCryptoTransform _cryptoTransform;
        private readonly SerializableHashAlgorithm _hashAlg;
        /// <summary>
        /// In encryption mode this holds an incomplete plaintext block, with _inputBufferCount
        /// valid bytes. In decryption mode it is the read target for each chunk taken from the base
        /// stream.
        /// </summary>
        private readonly byte[] _inputBuffer;
        private int _inputBufferCount;
        /// <summary>
        /// Transformed bytes not yet handed to a caller; _outputBufferCount of them are valid,
        /// always packed at the front.
        /// </summary>
        private readonly byte[] _outputBuffer;
        private int _outputBufferCount;
        private bool _open;
        private bool _readComplete;
        /// <summary>
        /// Guards Finish so that the hash is finalized and the header rewritten or validated at
        /// most once.
        /// </summary>
        private bool _finished;

        public EncryptedStream(FileHeaderStream baseStream, IEncryptedMessageHeader encryptedMessageHeader, ISymmetricAlgorithmFactory symmetricAlgorithmFactory, IHashAlgorithmFactory hashAlgorithmFactory, CryptoMode cryptoMode)
        {
            _mode = cryptoMode;
            _baseStream = baseStream;
            _header = encryptedMessageHeader;
            _hashAlg = hashAlgorithmFactory.GetSha1();
            // HashSize is in bits; for a 160-bit hash this stores 20 bytes.
            _header.MessageHashLength = _hashAlg.HashSize / 8;

            switch (cryptoMode)
            {
                case CryptoMode.Encryption:
                    if (!baseStream.CanWrite) throw new ArgumentException("Must be able to write to stream.");

                    // The header goes out flagged busy before any ciphertext. Only Finish rewrites
                    // it with IsBusy false, so output that is never finished keeps the busy flag.
                    _header.IsBusy = true;
                    _baseStream.WriteHeader(_header.ToByteArray());
                    // The algorithm object is disposed at the end of this block, but the transform
                    // created from it is kept and disposed later in Dispose.
                    using (var rijndael = symmetricAlgorithmFactory.GetSymmetricAlgorithm())
                    {
                        rijndael.Key = _header.GetEncryptionKey();
                        rijndael.IV = _header.GetEncryptionInitVector();

                        _cryptoTransform = rijndael.CreateSerializableEncryptor();
                    }
                    break;

                case CryptoMode.Decryption:
                    if (!baseStream.CanRead) throw new ArgumentException("Must be able to read from stream.");

                    using (var rijndael = symmetricAlgorithmFactory.GetSymmetricAlgorithm())
                    {
                        rijndael.Key = _header.GetEncryptionKey();
                        rijndael.IV = _header.GetEncryptionInitVector();

                        _cryptoTransform = rijndael.CreateSerializableDecryptor();
                    }
                    break;

                default:
                    throw new ArgumentException(string.Format("Unexpected CryptoMode value {0}", cryptoMode), nameof(cryptoMode));
            }

            // Buffers are sized by the transform's block sizes; for example, a 16-byte block gives
            // two 16-byte buffers.
            _inputBuffer = new byte[_cryptoTransform.InputBlockSize];
            _outputBuffer = new byte[_cryptoTransform.OutputBlockSize];
            _open = true;
        }

        /// <summary>
        /// Deserialization constructor. The base stream is not in the payload; it must be passed as
        /// context.Context. The base stream restores its own state from the same info after the
        /// fields here are read, and only then is its read or write capability checked against the
        /// mode.
        /// </summary>
        private EncryptedStream(SerializationInfo info, StreamingContext context)
        {
            _baseStream = context.Context as FileHeaderStream;
            if(_baseStream == null) throw new SerializationException("File header stream not present in deserialization context.");

            _mode = (CryptoMode)info.GetInt32("cryptoMode");
            _header = (IEncryptedMessageHeader)info.GetValue("header",typeof(IEncryptedMessageHeader));
            _cryptoTransform = (ISerializableCryptoTransform)info.GetValue("cryptoTransform",typeof(ISerializableCryptoTransform));
            _hashAlg = (SerializableHashAlgorithm)info.GetValue("hashAlgorithm",typeof(SerializableHashAlgorithm));
            LengthPlain = info.GetInt64("lengthPlain");
            _inputBuffer = (byte[])info.GetValue("inputBuffer",typeof(byte[]));
            _inputBufferCount = info.GetInt32("inputBufferCount");
            _outputBuffer = (byte[])info.GetValue("outputBuffer",typeof(byte[]));
            _outputBufferCount = info.GetInt32("outputBufferCount");
            _readComplete = info.GetBoolean("readComplete");
            _finished = info.GetBoolean("finished");

            _baseStream.SetObjectData(info);

            switch (_mode)
            {
                case CryptoMode.Encryption:
                    if(!_baseStream.CanWrite) throw new SerializationException("Must be able to write to stream.");
                    break;
                case CryptoMode.Decryption:
                    if(!_baseStream.CanRead) throw new SerializationException("Must be able to read from stream.");
                    break;
                default:
                    throw new ArgumentException(string.Format("Unexpected CryptoMode value {0}",_mode),nameof(_mode));
            }

            _open = true;
        }

        /// <summary>
        /// Key names must match those read by the deserialization constructor. _open is not saved,
        /// because the restored stream always starts open.
        /// </summary>
        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("cryptoMode", (int)_mode);
            info.AddValue("header", _header,typeof(IEncryptedMessageHeader));
            info.AddValue("cryptoTransform", _cryptoTransform,typeof(ISerializableCryptoTransform));
            info.AddValue("hashAlgorithm", _hashAlg,typeof(SerializableHashAlgorithm));
            info.AddValue("lengthPlain", LengthPlain);
            info.AddValue("inputBuffer", _inputBuffer,typeof(byte[]));
            info.AddValue("inputBufferCount", _inputBufferCount);
            info.AddValue("outputBuffer", _outputBuffer,typeof(byte[]));
            info.AddValue("outputBufferCount", _outputBufferCount);
            info.AddValue("readComplete", _readComplete);
            info.AddValue("finished", _finished);

            _baseStream.AddObjectData(info);
        }

        /// <summary>
        /// Read and Write both test these mode-derived flags and throw NotSupportedException on the
        /// wrong mode.
        /// </summary>
        public override bool CanRead => _mode == CryptoMode.Decryption;

        public override bool CanSeek => false;

        public override bool CanWrite => _mode == CryptoMode.Encryption;

        /// <summary>
        /// Pending partial blocks are not pushed here; they reach the base stream only through
        /// Finish.
        /// </summary>
        public override void Flush()
        {
            // do nothing.
        }

        /// <summary>
        /// This is the base stream's length, not the plaintext size; LengthPlain counts plaintext.
        /// </summary>
        public override long Length => _baseStream.Length;

        /// <summary>
        /// Increased by each Write's count in encryption mode and by each decrypted output in
        /// decryption mode, then compared with or stored in the header by Finish.
        /// </summary>
        public long LengthPlain { get; private set; }

        /// <summary>
        /// Reports the position on the base (ciphertext) side; moving it is not supported.
        /// </summary>
        public override long Position
        {
            get
            {
                return _baseStream.Position;
            }
            set
            {
                throw new NotSupportedException();
            }
        }

        /// <summary>
        /// First drains plaintext left over from the previous call, then keeps reading and
        /// decrypting chunks until count is satisfied or input ends. It returns fewer than count
        /// bytes only once input is exhausted, and 0 once _readComplete is set and the leftover
        /// buffer is empty.
        /// </summary>
        public override int Read(byte[] buffer, int offset, int count)
        {
            if(CanRead == false) throw new NotSupportedException("Not allowed to read while in Encryption mode.");

            var totalByteCount = 0;

            if (_outputBufferCount > 0)
            {
                var wroteCount = WriteOutputBufferToBuffer(buffer,offset,count);
                totalByteCount += wroteCount;
                offset += wroteCount;
                count -= wroteCount;
            }

            while (!_readComplete && count > 0)
            {
                var inputByteCount = _baseStream.Read(_inputBuffer, 0, _inputBuffer.Length);

                if (inputByteCount == 0)
                {
                    // If we don't have any more input data then we should have a block of read but unencrypted data,
                    // which we can obtain by just writing a zero length block to the cipher engine.
                    // Once we successfully decrypt this block, the engine will flag whether it was the last block or not.

                    var dataBytes = _cryptoTransform.TransformFinalBlock(_inputBuffer, 0, 0);
                    // This relies on the final block's output fitting in _outputBuffer. That
                    // buffer was emptied by the previous drain, because the loop only runs while
                    // count > 0.
                    Array.Copy(dataBytes, _outputBuffer, dataBytes.Length);
                    _outputBufferCount = dataBytes.Length;
                    Array.Clear(dataBytes, 0, dataBytes.Length);

                    LengthPlain += _outputBufferCount;

                    // Plaintext is hashed as it is produced, before it is handed out, so each
                    // decrypted byte enters the hash exactly once. The output array and offset
                    // equal the input, so the bytes are left in place.
                    _hashAlg.TransformBlock(_outputBuffer, 0, _outputBufferCount, _outputBuffer, 0);
                    var wroteCount = WriteOutputBufferToBuffer(buffer, offset, count);
                    totalByteCount += wroteCount;

                    // After this, later calls only drain what remains in _outputBuffer.
                    _readComplete = true;
                    break;
                }

                // A chunk may produce zero output bytes; the loop then just reads the next chunk.
                _outputBufferCount = _cryptoTransform.TransformBlock(_inputBuffer, 0, inputByteCount, _outputBuffer, 0);
                LengthPlain += _outputBufferCount;
                _hashAlg.TransformBlock(_outputBuffer, 0, _outputBufferCount, _outputBuffer, 0);

                var wroteCount2 = WriteOutputBufferToBuffer(buffer, offset, count);
                totalByteCount += wroteCount2;
                offset += wroteCount2;
                count -= wroteCount2;
            }
            return totalByteCount;
        }

        /// <summary>
        /// Copies up to count bytes from the front of _outputBuffer and keeps the rest at the
        /// front. For example, with 16 buffered and count 10, it copies 10, shifts the other 6
        /// down, leaves _outputBufferCount at 6 and returns 10.
        /// </summary>
        private int WriteOutputBufferToBuffer(byte[] buffer, int offset, int count)
        {
            var writeCount = Math.Min(count,_outputBufferCount);
            Array.Copy(_outputBuffer, 0, buffer, offset,writeCount);

            if (writeCount < _outputBufferCount)
            {
                ShiftLeft(_outputBuffer, writeCount);
                _outputBufferCount -= writeCount;
            }
            else
            {
                Array.Clear(_outputBuffer,0,_outputBuffer.Length);
                _outputBufferCount = 0;
            }

            return writeCount;
        }

        /// <summary>
        /// Moves bytes toward index 0 by shiftCount and zero-fills the tail; [a,b,c,d] shifted by 1
        /// becomes [b,c,d,0].
        /// </summary>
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
                var shiftFrom = i + shiftCount;
                array[i] = shiftFrom >= array.Length ? (byte)0 : array[shiftFrom];
            }
        }

        public override long Seek(long offset, SeekOrigin origin)
        {
            throw new NotSupportedException();
        }

        public override void SetLength(long value)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Plaintext is counted and hashed up front. Then any partial block is topped up, whole
        /// blocks are encrypted straight from the caller's buffer, and any short tail is saved for
        /// the next Write or for Finish.
        /// </summary>
        public override void Write(byte[] buffer, int offset, int count)
        {
            if(CanWrite == false) throw new NotSupportedException("Not allowed to write while in Decryption mode.");

            LengthPlain += count;
            _hashAlg.TransformBlock(buffer, offset, count, buffer, offset);

            if (_inputBufferCount > 0)
            {
                // With a 16-byte block and 10 bytes buffered, a count of 4 gives 14 < 16 and is
                // just stored. A count of 6 fills the block, which is encrypted and written.
                if (count + _inputBufferCount < _inputBuffer.Length)
                {
                    // don't have enough to write out, so just fill input buffer
                    Array.Copy(buffer, offset, _inputBuffer, _inputBufferCount, count);
                    _inputBufferCount += count;
                    count = 0;
                }
                else
                {
                    // prime input with enough bytes to fill it
                    var needCount = _inputBuffer.Length - _inputBufferCount;
                    Array.Copy(buffer, offset, _inputBuffer, _inputBufferCount, needCount);

                    // create a transformation based on a whole block and write the block out to the next stream
                    var outLen = _cryptoTransform.TransformBlock(_inputBuffer, 0, _inputBuffer.Length, _outputBuffer, 0);
                    _baseStream.Write(_outputBuffer, 0, outLen);

                    // setup for the next part to transform
                    offset += needCount;
                    count -= needCount;
                    Array.Clear(_inputBuffer, 0, _inputBuffer.Length);
                    _inputBufferCount = 0;
                }
            }

            while (count > 0)
            {
                if (count >= _cryptoTransform.InputBlockSize)
                {
                    var outputLen = _cryptoTransform.TransformBlock(buffer, offset, _cryptoTransform.InputBlockSize, _outputBuffer, 0);
                    _baseStream.Write(_outputBuffer, 0, outputLen);
                    // setup for the next part to transform
                    offset += _cryptoTransform.InputBlockSize;
                    count -= _cryptoTransform.InputBlockSize;
                }
                else
                {
                    // save the bytes for later
                    Array.Copy(buffer, offset, _inputBuffer, 0, count);
                    // _inputBufferCount is always zero here, because the top-up path either
                    // consumed all of count or reset the buffer.
                    _inputBufferCount += count;
                    count = 0;
                }
            }
        }

        /// <summary>
        /// Finalizes the hash with an empty final block, then acts by mode. Encryption flushes the
        /// padded last block and rewrites the header. Decryption validates the length and hash
        /// gathered by Read so far against the header and throws CryptographicException on
        /// mismatch. Later calls skip straight to returning the hash.
        /// </summary>
        public byte[] Finish()
        {
            if (!_finished)
            {
                // tell the hash algorithm we're done so it can finalize its thang
                _hashAlg.TransformFinalBlock(new byte[0], 0, 0);

                switch (_mode)
                {
                    case CryptoMode.Encryption:
                        // write any remaining data out
                        var outBuf = _cryptoTransform.TransformFinalBlock(_inputBuffer, 0, _inputBufferCount);
                        _baseStream.Write(outBuf, 0, outBuf.Length);
                        Array.Clear(outBuf, 0, outBuf.Length);

                        // update the header with the information
                        _header.MessageLength = LengthPlain;
                        _header.MessageHash = _hashAlg.Hash;
                        _header.IsBusy = false;
                        _baseStream.WriteHeader(_header.ToByteArray());
                        break;

                    case CryptoMode.Decryption:
                        // validate the header
                        string reason;
                        if (!_header.ValidateMessage(LengthPlain, _hashAlg.Hash, out reason))
                        {
                            throw new CryptographicException("Failed to validate decrypted message: " + reason);
                        }
                        break;

                    default:
                        throw new ApplicationException(string.Format("Unknown crypto mode value {0}", _mode));
                }

                // Buffers are wiped only after a successful finish. If validation throws,
                // _finished stays false.
                Array.Clear(_inputBuffer, 0, _inputBuffer.Length);
                Array.Clear(_outputBuffer,0,_outputBuffer.Length);
                _finished = true;
            }

            // Returned on every call, including repeated ones after the first finish.
            return _hashAlg.Hash;
        }

        /// <summary>
        /// Meaningful once Finish has finalized the hash.
        /// </summary>
        public byte[] Hash => _hashAlg.Hash;

        public override void Close()
        {
            Close(true);
        }

        /// <summary>
        /// _open makes repeated closes no-ops. The finally block closes the base stream even when
        /// Finish throws, for example on a failed validation, and the exception still propagates.
        /// Close(false) skips Finish, so an encrypted header keeps IsBusy set.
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

                // close out base stream
                _baseStream.Close();

                // and this
                base.Close();
            }
        }

        /// <summary>
        /// Reached through base.Close in Close(bool), since Stream.Close calls Dispose(true). It
        /// disposes the transform and the base stream whatever the value of disposing.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            _cryptoTransform.Dispose();

            _baseStream.Dispose();
            
            base.Dispose(disposing);
        }
    }
}
