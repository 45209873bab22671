/*
 * Performs AES encryption and decryption through native calls on the os class, keeping a provider
 * handle, a key handle and an unmanaged key-object buffer as instance state. ImportKey must run
 * first. It records the mode and padding, sets up the IV, picks a mode string, sets the block
 * size, and builds and imports a key blob into m_hKey. Encrypt and Decrypt then pass whole blocks,
 * with the stored IV, to the native calls. On the final call they add or strip padding through
 * PadData and UnPadData. Dispose releases the key handle, then the key buffer, then the provider
 * handle.
 */
using System;
using System.Runtime.InteropServices;
using System.Security.Cryptography;

namespace App.Cryptography {
    
    /// <summary>
    /// Instances hold native handles and unmanaged memory, so each instance has to be disposed when
    /// it is no longer needed.
    /// </summary>
    internal sealed class AesCngTransform
    {
        /// <summary>
        /// ImportKey compares the CFB feedback status against this value. On a match, only a
        /// 16-byte feedback size is treated as an error.
        /// </summary>
        private const int StatusNotSupported = -1073741637;
        /// <summary>
        /// A cipher mode value outside the named CipherMode members; ImportKey gives it the same
        /// mode string as ECB.
        /// </summary>
        private const CipherMode ExtendedCipherMode = (CipherMode)6;

        /// <summary>
        /// Must be called before Encrypt or Decrypt, which rely on m_hKey, m_blockSize and m_rgbIV
        /// set here. A nonzero status from opening the provider, setting CFB feedback or importing
        /// the key raises ChannelException.
        /// </summary>
        public void ImportKey(byte[] rgbKey, byte[] rgbIV, bool fEncrypt, CipherMode rgbMode, PaddingMode padding, int nFeedback)
        {
            this.m_rgbMode = rgbMode;
            this.m_padding = padding;

            if (rgbMode != CipherMode.ECB)
            {
                // Every mode except ECB keeps a fixed 16-byte IV buffer; rgbIV must not be null
                // here because its Length is read.
                this.m_rgbIV = new byte[16];
                this.m_cbIV = 16;
                CollectionHelper.N(rgbIV, 0, this.m_rgbIV, 0, rgbIV.Length);
            }
            else
            {
                // ECB has no IV, so a zero length and a null buffer are passed to the native
                // calls.
                this.m_cbIV = 0;
                this.m_rgbIV = null;
            }

            int status = os.f(out this.m_hProvider, "AES", null, 0);
            if (status != 0)
                throw new ChannelException("Cannot open AES algorithm provider.");

            byte[] bModeValue;
            // Only CBC, ECB, CFB and ExtendedCipherMode are accepted, and each is given as a
            // UTF-16 encoded mode string.
            if (rgbMode == CipherMode.CBC)
            {
                //Set cipher mode to CBC
                bModeValue = System.Text.Encoding.Unicode.GetBytes(os.c);
            }
            else if (rgbMode == CipherMode.ECB)
            {
                //Set cipher mode to ECB
                bModeValue = System.Text.Encoding.Unicode.GetBytes(os.xo);
            }
            else if (rgbMode == CipherMode.CFB)
            {
                //Set cipher mode to CFB
                bModeValue = System.Text.Encoding.Unicode.GetBytes(os.X);
            }
            else if (rgbMode == ExtendedCipherMode)
            {
                //Set cipher mode to ECB
                bModeValue = System.Text.Encoding.Unicode.GetBytes(os.xo);
            }
            else
            {
                // Any other mode, such as OFB or CTS, stops here before any key blob is built.
                throw new ChannelException("Invalid cipher mode.");
            }

            os.s(this.m_hProvider, os.w, bModeValue);

            if (rgbMode == CipherMode.CFB)
            {
                //CFB feedback
                this.m_blockSize = nFeedback / 8;
                byte[] bytesFeedback = BitConverter.GetBytes(this.m_blockSize);
                status = os.Q(this.m_hProvider, os.j, bytesFeedback, 0);

                // A not-supported status is ignored for sizes other than 16, so ImportKey
                // continues with the requested m_blockSize.
                if (status == StatusNotSupported)
                {
                    if (this.m_blockSize == 16)
                        throw new ChannelException("CFB 128 cipher mode is not supported.");
                }
                else if (status != 0)
                {
                    throw new ChannelException("Failed to set cipher mode. Error code: " + status);
                }
            }
            else
            {
                // All modes other than CFB work on full 16-byte blocks.
                this.m_blockSize = 16;
            }

            // Releases a key and key buffer left by an earlier ImportKey before the new buffer is
            // allocated in their place.
            this.DestroyKeyHandle();

            //Get the size of the key object buffer
            byte[] bufferSize = os.d(this.m_hProvider, os.m);
            // The first four bytes of the returned value hold the key-object buffer size as an
            // Int32.
            int objectBufferSize = BitConverter.ToInt32(bufferSize, 0);

            //Allocate a buffer for the key object
            this.m_pKeyObject = Marshal.AllocHGlobal(objectBufferSize);


            //Build a key blob for the AES algorithm provider 
            //The key blob consists of:
            // 1.) BCryptKeyBlobHeader containing what the data is
            // 2.) Key data
            byte[] blob = new byte[os.xs.Length + sizeof(uint) + sizeof(uint) + rgbKey.Length];

            //copy over the header, version, key length and key
            int dst = 0;
            CollectionHelper.N(os.xs, 0, blob, dst, os.xs.Length);
            dst += os.xs.Length;
            // Only the first byte of this 4-byte field is written. The other three stay zero from
            // array creation, giving the value 1 when read little-endian.
            blob[dst] = 0x01;
            dst += sizeof(int);

            // The key length is in bytes and in machine byte order. For a 32-byte key the blob
            // totals the header length plus 8 plus 32.
            byte[] bytesKey = BitConverter.GetBytes(rgbKey.Length);
            CollectionHelper.N(bytesKey, 0, blob, dst, sizeof(int));
            dst += sizeof(int);
            
            CollectionHelper.N(rgbKey, 0, blob, dst, rgbKey.Length);

            //Import the key blob
            status = (int)os.e(this.m_hProvider, IntPtr.Zero, os.xt, out this.m_hKey, this.m_pKeyObject, objectBufferSize, blob, blob.Length, 0);

            // On failure m_pKeyObject stays allocated until DestroyKeyHandle runs again or the
            // instance is disposed.
            if (status != 0)
            {
                throw new ChannelException("Cannot import key. Error code: " + status);
            }
        }

        public CipherMode GetCipherMode()
        {
            return this.m_rgbMode;
        }

        public PaddingMode GetPaddingMode()
        {
            return this.m_padding;
        }

        public int GetBlockSize()
        {
            return this.m_blockSize;
        }

        /// <summary>
        /// Returns the number of bytes written to outputBuffer. Non-final calls accept whole blocks
        /// only. The final call also encrypts one padding block, unless padding is None or
        /// m_blockSize is 1.
        /// </summary>
        public int Encrypt(byte[] inputBuffer, int inputOffset, int inputCount, byte[]outputBuffer, int outputOffset, bool fFinal)
        {
            int status = 0;
            int cbEncrypted = 0;
            int Remain;

            int totalLen = 0;
            int fragmentLength;

            // Example: 37 input bytes with a 16-byte block give Remain 5, so 32 bytes go through
            // the loop and 5 go into the padding block.
            Remain = inputCount % this.m_blockSize;

            if (fFinal)
            {
                if ((Remain > 0) && (this.m_padding == PaddingMode.None))
                    throw new ChannelException("Length is not a multiple of InputBlockSize and Padding is set to None.");

                // The output must hold the input rounded up to the next block: 37 + 16 - 5 = 48.
                // An exact multiple still needs a full extra block, so 32 bytes need 48.
                if ((this.m_padding != PaddingMode.None) && ((outputBuffer.Length - outputOffset) < inputCount + this.m_blockSize - Remain))
                    throw new ChannelException("The output buffer is too small.");
            }
            else
            {
                if (Remain > 0)
                    throw new ChannelException("Length must be a multiple of InputBlockSize.");
            }

            fragmentLength = inputCount - Remain;

            byte[] fragIn = inputBuffer;
            byte[] fragOut = outputBuffer;                

            // Runs only when at least one whole block is present, and is skipped when the input is
            // shorter than a block. Each pass sends all whole-block bytes not yet handled, and the
            // loop ends once totalLen reaches the last fragment length.
            while (fragmentLength > totalLen)
            {
                fragmentLength = inputCount - Remain - totalLen;

                // The native call takes arrays from index 0 with no offset argument, so a nonzero
                // offset is served through a fresh copy. With offset 0 the caller's arrays are
                // passed directly.
                if (inputOffset > 0)
                {
                    //Copy all input bytes to the input fragment buffer
                    fragIn = new byte[fragmentLength];
                    Array.Copy(inputBuffer, inputOffset, fragIn, 0, fragIn.Length);
                }

                if (outputOffset > 0)
                    fragOut = new byte[fragmentLength];

                // Encrypt the data
                status = os.r(this.m_hKey, fragIn, fragmentLength, IntPtr.Zero, this.m_rgbIV, this.m_cbIV, fragOut, fragOut.Length, out cbEncrypted, 0);
                if (status != 0)
                    throw new ChannelException("Encrypt Error: " + status);

                if (outputOffset > 0)
                    // Copy to output buffer after the offset
                    Array.Copy(fragOut, 0, outputBuffer, outputOffset, cbEncrypted);

                // Increment the total bytes (all fragments)
                totalLen += cbEncrypted;

                // Offsets advance by the bytes produced, so a further pass and the padding block
                // begin right after them.
                inputOffset += cbEncrypted;
                outputOffset += cbEncrypted;
            }

            // CFB with 8-bit feedback (m_blockSize 1) never pads, because every length is then a
            // whole number of blocks.
            if (fFinal && this.m_padding != PaddingMode.None && this.m_blockSize != 1)
            {
                // create temp fragment of 16 bytes for the padded final block
                byte[] temp = new byte[16];
                // Copies the Remain trailing bytes, and PadData fills the rest in place: 5 data
                // bytes plus 11 padding bytes. With Remain 0, the whole 16-byte block is padding.
                Array.Copy(inputBuffer, inputOffset, temp, 0, Remain);

                PadData(temp, Remain, 16 - Remain, this.m_padding);

                // send pad data
                status = os.r(this.m_hKey, temp, temp.Length, IntPtr.Zero, this.m_rgbIV, this.m_cbIV, temp, temp.Length, out cbEncrypted, 0);
                if (status != 0)
                    throw new ChannelException("Encrypt Error: " + status);

                // The padding block is written at the already advanced outputOffset, directly
                // after the bulk data.
                Array.Copy(temp, 0, outputBuffer, outputOffset, cbEncrypted);
                totalLen += cbEncrypted;
            }

            return totalLen;
        }

        /// <summary>
        /// Input must be whole blocks on every call. On the final call, with padding set and
        /// m_blockSize above 1, the padding is stripped from the decrypted bytes in outputBuffer.
        /// </summary>
        public int Decrypt(byte[] inputBuffer, int inputOffset, int inputCount, byte[] outputBuffer, int outputOffset, bool fFinal)
        {
            int status = 0;
            int cbData = 0;

            // A final call requires room for at least one block after outputOffset.
            if (fFinal && outputBuffer.Length - outputOffset < this.m_blockSize)
                throw new ChannelException("The output buffer is too small.");                

            if (inputCount % this.m_blockSize > 0)
                throw new ChannelException("Length must be a multiple of InputBlockSize.");

            int totalLen = 0;
            int fragmentLength = inputCount;

            byte[] fragIn = inputBuffer;
            byte[] fragOut = outputBuffer;    

            while (fragmentLength > totalLen)
            {
                fragmentLength = inputCount - totalLen;

                if (inputOffset > 0)
                {
                    //Copy all to the fragment buffer
                    fragIn = new byte[fragmentLength];
                    Array.Copy(inputBuffer, inputOffset, fragIn, 0, fragIn.Length);
                }

                if (outputOffset > 0)
                    fragOut = new byte[fragmentLength];
                

                // Decrypt the data
                status = os.V(this.m_hKey, fragIn, fragmentLength, IntPtr.Zero, this.m_rgbIV, this.m_cbIV, fragOut, fragOut.Length, out cbData, 0);
                if (status != 0)
                    throw new ChannelException("Decrypt Error: " + status);
                

                // Unlike Encrypt, outputOffset is not advanced here; the write position is
                // totalLen + outputOffset.
                if (outputOffset > 0)
                    Array.Copy(fragOut, 0, outputBuffer, totalLen + outputOffset, cbData);

                // Increment the total bytes (all fragments)
                totalLen += cbData;

                inputOffset += cbData;
            }

            if (fFinal && (this.m_padding != PaddingMode.None && this.m_blockSize != 1))
            {
                // Unpads the totalLen bytes at outputOffset and writes the shorter result back to
                // the same place. For example, 48 bytes ending in PKCS7 0x0B leave 37, which
                // becomes the return value.
                byte[] temp = UnPadData(outputBuffer, outputOffset, totalLen, this.m_padding);
                Array.Copy(temp, 0, outputBuffer, outputOffset, temp.Length);
                totalLen = temp.Length;
            }

            return totalLen;
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// fDisposing is not read, so both paths release the same native resources. Each field is
        /// zeroed, so a repeated call finds nothing left to free.
        /// </summary>
        private void Dispose(bool fDisposing)
        {
            //Free key object buffer and key handle
            this.DestroyKeyHandle();
            
            if (this.m_hProvider != IntPtr.Zero)
            {
                os.I(this.m_hProvider, 0);
                this.m_hProvider = IntPtr.Zero; 
            }
        }

        private void DestroyKeyHandle()
        {
            // The key handle uses the key object buffer, so it is destroyed before the buffer is freed.
            if (this.m_hKey != IntPtr.Zero)
            {
                os.W(this.m_hKey);
                this.m_hKey = IntPtr.Zero;
            }

            // Zeroing the pointer after freeing lets ImportKey and Dispose call this repeatedly
            // without freeing the buffer twice.
            if (this.m_pKeyObject != IntPtr.Zero)
            {
                Marshal.FreeHGlobal(this.m_pKeyObject);
                this.m_pKeyObject = IntPtr.Zero;
            }
        }

        /// <summary>
        /// Fills paddingCount bytes from startIndex in place. For 11 bytes, PKCS7 writes 0x0B
        /// eleven times, ANSIX923 writes ten zeros then 0x0B, and Zeros writes eleven zeros.
        /// PaddingMode.None matches no case and leaves the buffer unchanged.
        /// </summary>
        private static void PadData(byte[] inputBuffer, int startIndex, int paddingCount, PaddingMode paddingMode)
        {
            switch (paddingMode)
            {
                case PaddingMode.ISO10126:
                    if (paddingCount > 0)
                    {
                        // The bytes before the final count byte are passed to CryptoFactory.f;
                        // only the count byte is set directly here.
                        CryptoFactory.f(inputBuffer, startIndex, paddingCount - 1);
                        inputBuffer[startIndex + paddingCount - 1] = (byte)(paddingCount & 0xFF);
                    }
                    return;
                case PaddingMode.ANSIX923:
                    if (paddingCount > 0)
                    {
                        for (int i = 0; i < paddingCount - 1; i++)
                            inputBuffer[startIndex + i] = 0;

                        inputBuffer[startIndex + paddingCount - 1] = (byte)(paddingCount & 0xFF);
                    }
                    return;
                case PaddingMode.Zeros:
                    if (paddingCount > 0)
                    {
                        for (int i = 0; i < paddingCount; i++)
                            inputBuffer[startIndex + i] = 0;
                    }
                    return;
                case PaddingMode.PKCS7:
                    if (paddingCount > 0)
                    {
                        for (int i = 0; i < paddingCount; i++)
                            inputBuffer[startIndex + i] = (byte)(paddingCount & 0xFF);
                    }
                    return;
            }
        }

        /// <summary>
        /// Returns a new array holding the first paddedDataSize minus paddingCount bytes from
        /// startIndex. ISO10126, ANSIX923 and PKCS7 all read the count from the last byte.
        /// </summary>
        private static byte[] UnPadData(byte[] inputBuffer, int startIndex, int paddedDataSize, PaddingMode paddingMode)
        {
            int paddingCount = 0;

            // With paddedDataSize 0, paddingCount stays 0 and an empty array is returned.
            if (paddedDataSize > 0)
            {
                switch (paddingMode)
                {
                    case PaddingMode.ISO10126:
                        paddingCount = inputBuffer[startIndex + paddedDataSize - 1];
                        break;
                    case PaddingMode.ANSIX923:
                        paddingCount = inputBuffer[startIndex + paddedDataSize - 1];
                        break;
                    case PaddingMode.Zeros:
                        // Counts trailing zero bytes from the end, so 41 42 00 00 gives 2. The
                        // bound stops the scan at paddedDataSize when every byte is zero.
                        while (paddedDataSize > paddingCount && inputBuffer[startIndex + paddedDataSize - paddingCount - 1] == 0)
                            paddingCount++;
                        break;
                    case PaddingMode.PKCS7:
                        paddingCount = inputBuffer[startIndex + paddedDataSize - 1];
                        break;
                }

                //The padding cannot be longer than the data
                if (paddingCount > paddedDataSize)
                    throw new ChannelException("Invalid padding. This may be an indication that the key is incorrect.");
            }

            //Calculate length
            byte[] unpadBytes = new byte[paddedDataSize - paddingCount];

            //copy over
            Array.Copy(inputBuffer, startIndex, unpadBytes, 0, unpadBytes.Length);

            return unpadBytes;
        }

        private CipherMode m_rgbMode;
        private PaddingMode m_padding;
        /// <summary>
        /// The IV byte count sent with every native call: 16, or 0 in ECB.
        /// </summary>
        private int m_cbIV;
        /// <summary>
        /// Bytes per block. It is 16 except in CFB, where it comes from the feedback size, and
        /// Encrypt and Decrypt take lengths modulo it.
        /// </summary>
        private int m_blockSize = 16;
        /// <summary>
        /// Native handles and the key buffer are zero when not held. DestroyKeyHandle and Dispose
        /// check for zero before releasing them.
        /// </summary>
        private IntPtr m_hProvider = IntPtr.Zero;
        private IntPtr m_hKey = IntPtr.Zero;
        private IntPtr m_pKeyObject = IntPtr.Zero;

        /// <summary>
        /// Null in ECB mode; otherwise a 16-byte buffer passed with every Encrypt and Decrypt call.
        /// </summary>
        private byte[] m_rgbIV;
    }
}
