using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Data;
using ValvoVex.DMZ.Core.Cryptography;
using ValvoVex.DMZ.Core.Cryptography.Providers.ValvoVex;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
using ValvoVex.DMZ.Cryptography.Contracts;

namespace ValvoVex.DMZ.KeyManagementService.Estimation
{
    /// <summary>
    /// Estimates file re-encryption time from the org's stored byte total and a rate measured by
    /// re-encrypting a sample file.
    /// </summary>
    public class EncryptedFilesEstimator : BaseEstimator
    {
        private readonly ILogger _logger;
        private readonly bool _isUsingFileEncryption;
        private readonly IDataConnection _dataConnection;
        private readonly IFileSystem _fileSystem;
        private readonly ITimerProvider _timerProvider;

        public EncryptedFilesEstimator(
            int orgId,
            ILogger logger,
            IConfigurationProvider configProvider,
            IDataConnectionFactory dataConnectionFactory,
            IFileSystem fileSystem,
            ITimerProvider timerProvider)
            : base(orgId)
        {

            _logger = logger;
            _dataConnection = dataConnectionFactory.GetConnection();
            _fileSystem = fileSystem;
            _timerProvider = timerProvider;

            // Read once at construction; a change to DisableEncryption is not seen by an estimator
            // already built.
            var filesConfig = configProvider.GetConfiguration<DmzFilesSettings>();

            _isUsingFileEncryption = !filesConfig.DisableEncryption;
        }

        protected override EstimateInfo DoEstimation(CancellationToken cancelToken)
        {
            cancelToken.ThrowIfCancellationRequested();

            var estimateInfo = new EstimateInfo();

            // if at-rest encryption is not being used, just skip any estimation calculations
            if (_isUsingFileEncryption)
            {

                // first sum the encrypted file data in the database
                (int totalFiles, long totalFilesize) = GetOrgTotalFilesizeFromDatabase(cancelToken);

                // Counts are recorded even when the total size is zero, so the caller still sees
                // the file count.
                estimateInfo.TotalEncryptedFiles = totalFiles;
                estimateInfo.TotalEncryptedFileBytes = totalFilesize;

                // if there are no files, there is nothing to estimate
                if (totalFilesize > 0)
                {
                    // calculate a conversion rate in bytes per second then simply estimate
                    // using that rate. Do it every time in case the rate calculation changes
                    // or the performance of the underlying storage changes, but still also return
                    // the stored rate as well so it can be cached by the caller
                    double conversionRate = CalculateFileConversionRate(cancelToken);

                    // For example, 1,048,576,000 bytes at 10,485,760 bytes per second gives 100
                    // seconds.
                    double estimatedSeconds = totalFilesize / conversionRate;

                    _logger.Debug($"{nameof(EncryptedFilesEstimator)}.{nameof(DoEstimation)}: calculated total encrypted file conversion estimate of {estimatedSeconds} second(s)");

                    estimateInfo.EstimatedSeconds = Convert.ToInt32(estimatedSeconds);
                    estimateInfo.BytesPerSecondConversionRate = conversionRate;
                }
            }
            else
            {
                _logger.Debug($"{nameof(EncryptedFilesEstimator)}.{nameof(DoEstimation)}: skipping encrypted file conversion estimate as local at-rest encryption is not being used");
            }

            return estimateInfo;
        }

        public override void Dispose()
        {
            _dataConnection.Dispose();
        }

        /// <summary>
        /// A failed query and an org with no files both return (0, 0), which skips the rate
        /// measurement.
        /// </summary>
        private (int TotalFiles, long TotalBytes) GetOrgTotalFilesizeFromDatabase(CancellationToken cancelToken)
        {
            cancelToken.ThrowIfCancellationRequested();

            _logger.Debug($"{nameof(EncryptedFilesEstimator)}.{nameof(GetOrgTotalFilesizeFromDatabase)}: summing total filesize from database for org {OrgId}");

            // The org id goes in as a bound parameter rather than being concatenated into the SQL.
            string sql = "SELECT COUNT(*) AS TotalFileCount, SUM(FileSize) AS TotalFilesize FROM files"
                + " WHERE InstID=" + _dataConnection.FormatParameterName("InstID");

            var dynParams = new Dictionary<string, object>{
                {"InstID", OrgId}
            };

            try
            {
                using (var rs = _dataConnection.GetRecordset(sql, dynParams, false, out string err))
                {
                    if (rs != null && !rs.EOF)
                    {
                        // SUM over no rows yields NULL; the failed parse leaves the total at zero.
                        if (!long.TryParse(rs.GetNonNull("TotalFilesize"), out long totalBytes))
                        {
                            totalBytes = 0;
                        }

                        if (!int.TryParse(rs.GetNonNull("TotalFileCount"), out int totalFiles))
                        {
                            totalFiles = 0;
                        }

                        _logger.Debug($"{nameof(EncryptedFilesEstimator)}.{nameof(GetOrgTotalFilesizeFromDatabase)}: counted {totalFiles} total files and {totalBytes} total bytes for org {OrgId}");

                        // return number of files and total filesize
                        return (totalFiles, totalBytes);
                    }
                    else
                    {
                        _logger.Error($"{nameof(EncryptedFilesEstimator)}.{nameof(GetOrgTotalFilesizeFromDatabase)}: encountered an issue quering for total bytes for org {OrgId}: {err}");

                        // return zero sum to indicate error or no results
                        return (0, 0);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error($"{nameof(EncryptedFilesEstimator)}.{nameof(GetOrgTotalFilesizeFromDatabase)}: Error querying for total filesize");
                _logger.Exception($"{nameof(EncryptedFilesEstimator)}.{nameof(GetOrgTotalFilesizeFromDatabase)}", ex);

                // return zero sum to indicate error
                return (0, 0);
            }
        }

        /// <summary>
        /// Calculates the file conversion rate by encrypting a file, then reading it and performing a decrypt-encrypt
        /// loop while timing it as accurately as possible.
        /// </summary>
        /// <param name="cancelToken"></param>
        /// <returns>The number of bytes that can be encrypted per second (file decryption is
        /// assumed to run at the same rate)</returns>
        private double CalculateFileConversionRate(CancellationToken cancelToken)
        {
            cancelToken.ThrowIfCancellationRequested();

            // Test keys are random and never stored, so the sample files can only be read within
            // this method.
            var fileStreamFactory = new ValvoVexFileEncryptionStreamFactory();

            var key1 = GenerateRandomKey(1);
            var key2 = GenerateRandomKey(2);

            var folderPath = new FolderPath(new List<string> { OrgId.ToString() });
            var file1 = new FilePath(folderPath, "KEY_ROTATION_ESTIMATE_TEST1");
            var file2 = new FilePath(folderPath, "KEY_ROTATION_ESTIMATE_TEST2");

            // 16384 byte (16 KB) data block
            byte[] dataBlock = GetDataBlock();
            // write the data block 6400 times to get approximately 100 MB file size
            int totalDataSize = dataBlock.Length * 6400;

            // write test base file ONE
            using (var t1 = _fileSystem.OpenWrite(file1))
            using (var t1Enc = fileStreamFactory.GetEncryptionStream(t1, key1))
                for (int i = 0; i < 6400; i++)
                {
                    t1Enc.Write(dataBlock, 0, dataBlock.Length);

                    // Leaving the loop early still disposes the streams before the file is deleted
                    // below.
                    if (cancelToken.IsCancellationRequested)
                    {
                        break;
                    }
                }

            // since this check can take a long time, also check the cancel token
            // outside of the loop above and delete the test file if cancelled
            if (cancelToken.IsCancellationRequested)
            {
                _fileSystem.DeleteSecure(file1);

                // rethrow here
                cancelToken.ThrowIfCancellationRequested();
            }

            // Timing starts after the first file is fully written, so only the decrypt and
            // re-encrypt pass is measured.
            var timer = _timerProvider.CreateStopwatch();

            timer.Start();

            // read base file ONE and decrypt and write file TWO bit by bit
            using (var t1 = _fileSystem.OpenRead(file1))
            using (var t1Dec = fileStreamFactory.GetDecryptionStream(t1, id => key1))
            using (var t2 = _fileSystem.OpenWrite(file2))
            using (var t2Enc = fileStreamFactory.GetEncryptionStream(t2, key2))
            {
                t1Dec.CopyTo(t2Enc);
            }

            // Deleting the first file is inside the timed span, so secure deletion cost is part of
            // the rate.
            _fileSystem.DeleteSecure(file1);

            timer.Stop();

            _fileSystem.DeleteSecure(file2);

            // if we cancelled, we already cleaned up but do not measure this estimate
            cancelToken.ThrowIfCancellationRequested();

            // Both test files are already deleted before this point, whether cancelled or not.
            double deltaSeconds = timer.GetElapsed().TotalSeconds;

            _logger.Debug($"{nameof(EncryptedFilesEstimator)}.{nameof(CalculateFileConversionRate)}: read and re-encrypted {totalDataSize} bytes in {deltaSeconds} second(s)");

            // calculate a base rate for this system in bytes per second
            double processingRate = totalDataSize / deltaSeconds;

            _logger.Debug($"{nameof(EncryptedFilesEstimator)}.{nameof(CalculateFileConversionRate)}: calculated {processingRate} bytes per second conversion rate");

            return processingRate;
        }

        private static OrgKey GenerateRandomKey(byte id)
        {
            var key = new OrgKey()
            {
                IdBytes = new byte[] { 0, 0, 0, id },
                KeyBytes = new byte[32]
            };

            RNG.GetBytes(key.KeyBytes);

            return key;
        }

        /// <summary>
        /// Returns a 16384-byte block used as sample plaintext.
        /// </summary>
        private static byte[] GetDataBlock()
        {
            byte[] data = new byte[4 * 4096];
            for (int block = 0; block < 64; block++)
            {

                for (int i = 0; i < 256; i++)
                {
                    data[block + i] = (byte)i;
                }
            }

            return data;
        }
    }
}
