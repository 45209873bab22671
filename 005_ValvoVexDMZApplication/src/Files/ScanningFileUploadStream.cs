/*
 * Writes an upload through the base stream in write mode while feeding each written chunk to every
 * file scanner and, when one is supplied, to an integrity hash. Scanners are started in the
 * constructor with the filename, receive every chunk in Write, and report through GetScanResults.
 * GetIntegrityHash finalizes the hash, so it belongs after the last write.
 */
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Application.Contracts.Files.Scanning;
using static ValvoVex.DMZ.Cryptography.Contracts.EncryptedStream;

namespace ValvoVex.DMZ.Application.Files
{
    internal class ScanningFileUploadStream : FileTransferStream
    {
        private readonly ICollection<IFileScanner> _scanners;
        private readonly HashAlgorithm _hasher;

        internal ScanningFileUploadStream(string filename, DataFilePath filePath,
            IFileScannerCollectionFactory scannerFactory, HashAlgorithm integrityHashAlgorithm,
            IFileSystemFactory fileSystemFactory)
            : base(filePath, CryptoMode.Write, fileSystemFactory)
        {
            // Scanners are fetched once and reused for the stream's whole lifetime.
            _scanners = scannerFactory.GetFileScanners();
            _hasher = integrityHashAlgorithm;

            // Each scan must begin before Write feeds it data.
            foreach (var scanner in _scanners)
            {
                scanner.BeginScan(filename);
            }
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            base.Write(buffer, offset, count);

            // Hashing the same bytes just written keeps the hash matching the uploaded data; a null
            // hasher skips integrity hashing.
            _hasher?.TransformBlock(buffer, offset, count, buffer, offset);

            foreach (var scanner in _scanners)
            {
                scanner.ContinueScan(buffer, offset, count);
            }
        }

        public ICollection<FileScanResult> GetScanResults()
        {
            // ToList runs FinishScan on every scanner right away instead of deferring it.
            return _scanners.Select(s => s.FinishScan()).ToList();
        }

        public byte[] GetIntegrityHash()
        {
            // An empty final block closes the hash without adding bytes; with no hasher the result
            // is null.
            _hasher?.TransformFinalBlock(new byte[0], 0, 0);
            return _hasher?.Hash;
        }
    }
}
