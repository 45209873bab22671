/*
 * Builds the estimators for an organization from dependencies that are injected once and shared by
 * every estimator it creates. The files estimator is produced before the database fields
 * estimator.
 */
using System.Collections.Generic;

using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.KeyManagementService.Estimation
{
    public class EstimatorFactory : IEstimatorFactory
    {
        private readonly ILogger _logger;
        private readonly IConfigurationProvider _configProvider;
        private readonly IDataConnectionFactory _dataConnectionFactory;
        private readonly IFileSystem _fileSystem;
        private readonly ITimerProvider _timerProvider;
        private readonly Common.IEncryptedDatabaseFieldsService _encryptedDatabaseFieldsService;

        public EstimatorFactory(
            ILogger logger,
            IConfigurationProvider configProvider,
            IDataConnectionFactory dataConnectionFactory,
            IFileSystem fileSystem,
            ITimerProvider timerProvider,
            Common.IEncryptedDatabaseFieldsService encryptedDatabaseFieldsService)
        {
            _logger = logger;
            _configProvider = configProvider;
            _dataConnectionFactory = dataConnectionFactory;
            _fileSystem = fileSystem;
            _timerProvider = timerProvider;
            _encryptedDatabaseFieldsService = encryptedDatabaseFieldsService;
        }

        /// <summary>
        /// Lazy iterator: each estimator is constructed only when enumeration reaches it, and each
        /// one opens its own data connection in its constructor. Enumerating twice therefore
        /// creates new estimators and new connections, and the caller has to dispose every one of
        /// them.
        /// </summary>
        public IEnumerable<IEstimator> GetEstimators(int orgId)
        {
            yield return new EncryptedFilesEstimator(orgId, _logger, _configProvider, _dataConnectionFactory, _fileSystem, _timerProvider);

            yield return new EncryptedDatabaseFieldsEstimator(orgId, _logger, _dataConnectionFactory, _encryptedDatabaseFieldsService);
        }
    }
}
