/*
 * Adapts a native hash library to HashAlgorithm. Each instance sets the library license if needed,
 * allocates a fixed-size unmanaged context and initializes it for the chosen algorithm. HashCore
 * and HashFinal then drive it through interop calls. An instance can be serialized mid-hash by
 * copying the raw context bytes out and back into a new allocation; for SHA-2 algorithms an
 * address stored inside the context is rebased onto the new allocation. A library error zeroizes
 * the context and throws ApplicationException.
 */
using System;
using System.Security.Cryptography;
using System.Security.Permissions;
using System.Runtime.Serialization;

namespace ValvoVex.Automation.DatabaseConnectionProvider
{
    [Serializable]
    public abstract class HashValvoVexCrypto : SerializableHashAlgorithm
    {
        /// <summary>
        /// Byte offset inside the context where SHA-2 algorithms keep an address that points into
        /// the context itself.
        /// </summary>
        private const int INTERIOR_CONTEXT_ADDRESS_OFFSET = 16;
        private readonly string _licenseKey;
        private readonly IntPtr _context;
        private ValvoVexCryptoInterop.MC_ERROR _err;
        private readonly ValvoVexCryptoInterop.MC_ALG _hashalg;

        /// <summary>
        /// hashSize is in bits and becomes HashSizeValue, which HashFinal divides by 8 to size its
        /// output buffer.
        /// </summary>
        internal HashValvoVexCrypto(string licenseKey, ValvoVexCryptoInterop.MC_ALG algorithm, int hashSize)
        {
            _licenseKey = licenseKey;
            ValvoVexCryptoUtil.SetLicenseKey(licenseKey);
            _context = ValvoVexCryptoUtil.AllocateContext();

            _hashalg = algorithm;
            HashSizeValue = hashSize;

            Initialize();
        }

        internal HashValvoVexCrypto(SerializationInfo information, StreamingContext context)
        {
            _licenseKey = information.GetString("licenseKey");
            ValvoVexCryptoUtil.SetLicenseKey(_licenseKey);
            _context = ValvoVexCryptoUtil.AllocateContext();

            _hashalg = (ValvoVexCryptoInterop.MC_ALG)information.GetInt32("hashAlg");
            HashSizeValue = information.GetInt32("hashSize");

            var contextData = (byte[])information.GetValue("context", typeof(byte[]));
            // Example: if the saved context lived at 0x1000 with an interior address of 0x1040,
            // the stored offset is 0x40; with a new context at 0x2000 the eight bytes at offset 16
            // become 0x2040 before the data is written back.
            if (IsSha2Algorithm)
            {
                // The saved context is offset from its original location by a constant number of bytes.
                var sha2ContextOffset = information.GetInt64("sha2ContextOffset");
                var newAddress = BitConverter.GetBytes((Int64)_context + sha2ContextOffset);

                Array.Copy(newAddress, 0, contextData, INTERIOR_CONTEXT_ADDRESS_OFFSET, newAddress.Length);
            }

            ValvoVexCryptoUtil.PopulateContextData(_context, contextData);
        }

        protected override void HashCore(byte[] array, int ibStart, int cbSize)
        {
            if (cbSize > 0)
            {
                // The native update takes no offset, so a nonzero start is handled by copying the
                // slice into a new array first.
                if (ibStart == 0)
                {
                    _err = ValvoVexCryptoInterop.MCHashUpdate(_context, array, cbSize);
                }
                else
                {
                    var buffer = new byte[cbSize];
                    Array.Copy(array, ibStart, buffer, 0, cbSize);
                    _err = ValvoVexCryptoInterop.MCHashUpdate(_context, buffer, cbSize);
                }
            }

            // With cbSize 0 no native call is made, and the error code left by the previous call
            // is checked again.
            if (_err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_OKAY)
                ValvoVexCryptoUtil.ThrowException(_context, "Error updating ValvoVex Crypto hash: " + _err);
        }

        protected override byte[] HashFinal()
        {
            var outputBuffer = new byte[HashSizeValue/8];
            var bytesWritten = 0;
            _err = ValvoVexCryptoInterop.MCHashFinal(_context, outputBuffer, ref bytesWritten);

            if (_err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_OKAY)
                ValvoVexCryptoUtil.ThrowException(_context, "Error finalizing ValvoVex Crypto hash: " + _err);

            // Trim output buffer bytes - do NOT just return output array - the bytes returned
            // would include extra empty bytes which throw off the hash value.
            var result = new byte[bytesWritten];
            // bytesWritten comes from the native call, so the result length is whatever it wrote,
            // not necessarily HashSize / 8.
            Array.Copy(outputBuffer, result, bytesWritten);
            return result;
        }

        public sealed override void Initialize()
        {
            _err = ValvoVexCryptoInterop.MCHashInit(_context, _hashalg);
            if (_err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_OKAY)
                ValvoVexCryptoUtil.ThrowException(_context, "Error initializing ValvoVex Crypto hash: " + _err);
        }

        [SecurityPermission(SecurityAction.Demand, SerializationFormatter = true)]
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("licenseKey", _licenseKey);
            info.AddValue("hashAlg", (Int32)_hashalg);
            info.AddValue("hashSize", HashSizeValue);

            var contextData = ValvoVexCryptoUtil.ExtractContextData(_context);
            info.AddValue("context", contextData, typeof(byte[]));

            if (IsSha2Algorithm)
            {
                var priorContextAddress = (Int64)_context;
                // The absolute address is saved as a distance from the context start, which the
                // deserializing constructor adds to its own allocation.
                var internalContextAddress = BitConverter.ToInt64(contextData, INTERIOR_CONTEXT_ADDRESS_OFFSET);
                info.AddValue("sha2ContextOffset", internalContextAddress - priorContextAddress);
            }
        }

        private bool IsSha2Algorithm
        {
            get { return _hashalg == ValvoVexCryptoInterop.MC_ALG.MC_ALG_SHA256 || _hashalg == ValvoVexCryptoInterop.MC_ALG.MC_ALG_SHA384 || _hashalg == ValvoVexCryptoInterop.MC_ALG.MC_ALG_SHA512; }
        }

        #region IDisposable Support

        private bool disposedValue = false;

        protected override void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                // Guarded by disposedValue so the native context is zeroized and freed only once,
                // whether or not disposing is true.
                ValvoVexCryptoUtil.FreeContext(_context);

                disposedValue = true;
            }

            base.Dispose(disposing);
        }

        #endregion IDisposable Support
    }
}
