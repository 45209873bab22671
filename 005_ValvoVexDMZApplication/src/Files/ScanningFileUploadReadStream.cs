/*
 * Wraps file transfer streams so every chunk passing through is fed to content scanners. The read
 * stream scans an existing file as it is read, and ends the read early once every scanner reports
 * its scan complete. The write stream scans, and optionally hashes, each chunk as it is written.
 * Both call BeginScan on every scanner in their constructor and ContinueScan per chunk, but call
 * FinishScan only in GetScanResults, so results must be collected after all data has passed.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using ValvoVex.DMZ.Application.Contracts.Files.Scanning;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using static ValvoVex.DMZ.Cryptography.Contracts.EncryptedStream;

namespace ValvoVex.DMZ.Application.Files
{
    internal class ScanningFileUploadReadStream : FileTransferStream
    {
        private readonly ICollection<IFileScanner> _scanners;

        internal ScanningFileUploadReadStream(string filename, DataFilePath filePath, ICollection<IFileScanner> scanners, IFileSystemFactory fileSystemFactory)
            : base(filePath, CryptoMode.Read, fileSystemFactory)
        {
            _scanners = scanners;

            // Let the scanners know a file is being scanned in case they need to info to do antivirus scanning
            foreach (var scanner in _scanners)
            {
                scanner.BeginScan(filename);
            }
        }

        public ICollection<FileScanResult> GetScanResults()
        {
            return _scanners?.Select(s => s.FinishScan()).ToList();
        }

        public async Task ScanAsync()
        {
            if (_scanners?.Count > 0)
            {
                // Reading through this stream's own Read drives the scanners, and the text itself
                // is discarded. Reading ends at end of file, or as soon as Read returns 0 because
                // all scanners have finished.
                await new StreamReader(this).ReadToEndAsync();
            }
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            var read = base.Read(buffer, offset, count);

            // Starts true so that, with no scanners or only completed ones, the read reports end
            // of stream.
            bool shouldStopStreaming = true;
            if (_scanners != null)
            {
                // With two scanners, one finished and one not, the chunk goes only to the
                // unfinished one and the real byte count is returned; once both are finished, 0 is
                // returned even if file data remains.
                foreach (var fileScanner in _scanners)
                {
                    if (fileScanner.IsScanComplete)
                    {
                        continue;
                    }

                    shouldStopStreaming = false;
                    // Only the bytes actually read, starting at offset, are passed on, which can
                    // be fewer than count.
                    fileScanner.ContinueScan(buffer, offset, read);
                }
            }

            // Lie to the transfer stream. If no one cares to see the file anymore, end streaming
            return shouldStopStreaming ? 0 : read;
        }

        protected override void Dispose(bool disposing)
        {
            _encryptedStream.Close(false);
            base.Dispose(disposing);
        }
    }

    internal class ScanningFileUploadWriteStream : FileTransferStream
    {
        private readonly ICollection<IFileScanner> _scanners;
        private readonly System.Security.Cryptography.HashAlgorithm _hasher;

        internal ScanningFileUploadWriteStream(string filename, DataFilePath filePath, IFileScannerCollectionFactory scannerFactory,
            System.Security.Cryptography.HashAlgorithm integrityHashAlgorithm, IFileSystemFactory fileSystemFactory)
            : base(filePath, CryptoMode.Write, fileSystemFactory)
        {
            _scanners = scannerFactory.GetFileScanners();
            _hasher = integrityHashAlgorithm;

            // Let the scanners know a file is being scanned in case they need to info to do antivirus scanning
            foreach (var scanner in _scanners)
            {
                scanner.BeginScan(filename);
            }
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            // Data is written to the file first, then the same bytes go to the hasher and every
            // scanner, so each sees exactly what was written.
            base.Write(buffer, offset, count);

            // The output buffer and offset equal the input, so the caller's data is left as it
            // was.
            _hasher?.TransformBlock(buffer, offset, count, buffer, offset);

            if (_scanners != null)
            {
                foreach (var scanner in _scanners)
                {
                    scanner.ContinueScan(buffer, offset, count);
                }
            }
        }

        public ICollection<FileScanResult> GetScanResults()
        {
            return _scanners?.Select(s => s.FinishScan()).ToList();
        }

        public byte[] GetIntegrityHash()
        {
            // Hash is only readable after TransformFinalBlock, so finishing with an empty block is
            // required and this must be called after the last Write. Returns null when no hash
            // algorithm was given.
            _hasher?.TransformFinalBlock(new byte[] {}, 0, 0);
            return _hasher?.Hash;
        }
    }
}
