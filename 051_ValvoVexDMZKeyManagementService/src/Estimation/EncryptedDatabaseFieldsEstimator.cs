/*
 * Estimates how long re-encrypting an organization's encrypted database fields will take. It
 * counts the populated encrypted columns through the shared fields service and divides that count
 * by a fixed rate. It owns a data connection that is opened when the estimator is constructed and
 * released in Dispose, and its DoEstimation runs on a background task started by the base class.
 */
using System;
using System.Threading;

using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.KeyManagementService.Estimation
{
    public class EncryptedDatabaseFieldsEstimator : BaseEstimator
    {
        private readonly ILogger _logger;
        private readonly IDataConnection _dataConnection;
        private readonly Common.IEncryptedDatabaseFieldsService _encryptedDatabaseFieldsService;

        public EncryptedDatabaseFieldsEstimator(
            int orgId,
            ILogger logger,
            IDataConnectionFactory dataConnectionFactory,
            Common.IEncryptedDatabaseFieldsService encryptedDatabaseFieldsService)
            : base(orgId)
        {
            _logger = logger;
            // The connection is opened as soon as the estimator is built, not when an estimate
            // starts. It stays open until Dispose is called, whether or not an estimate was made.
            _dataConnection = dataConnectionFactory.GetConnection();
            _encryptedDatabaseFieldsService = encryptedDatabaseFieldsService;
        }

        protected override EstimateInfo DoEstimation(CancellationToken cancelToken)
        {
            cancelToken.ThrowIfCancellationRequested();

            int fieldCount = GetEncryptedDatabaseFieldCount(cancelToken);
            double conversionRate = CalculateDatabaseFieldConversionRate(cancelToken);

            // With the fixed rate of 10, 245 fields give 24.5 seconds, which Convert.ToInt32
            // rounds to the even value 24. Zero fields give 0.
            double estimatedSeconds = fieldCount / conversionRate;

            _logger.Debug($"{nameof(EncryptedDatabaseFieldsEstimator)}.{nameof(DoEstimation)}: calculated total encrypted database field conversion estimate of {estimatedSeconds} second(s)");

            return new EstimateInfo
            {
                TotalEncryptedDatabaseFields = fieldCount,
                EstimatedSeconds = Convert.ToInt32(estimatedSeconds),
                FieldsPerSecondConversionRate = conversionRate
            };
        }

        public override void Dispose()
        {
            _dataConnection.Dispose();
        }

        private int GetEncryptedDatabaseFieldCount(CancellationToken cancelToken)
        {
            return _encryptedDatabaseFieldsService.CountEncryptedDatabaseFields(OrgId,
                _dataConnection, cancelToken);
        }

        /// <summary>
        /// Returns a fixed database field conversion rate.
        /// </summary>
        /// <param name="cancelToken"></param>
        /// <returns>The number of fields that can be encrypted per second (field decryption is
        /// assumed to run at the same rate)</returns>
        private double CalculateDatabaseFieldConversionRate(CancellationToken cancelToken)
        {
            cancelToken.ThrowIfCancellationRequested();

            // A constant, not a measured value; it is used both for the estimate and for the
            // returned FieldsPerSecondConversionRate.
            return 10;
        }
    }
}
