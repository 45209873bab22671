/*
 * Builds the ordered set of rotation actions for one organization from shared services held since
 * construction. The sequence is lazy, so each action, and the database connection it opens in its
 * constructor, is created only as the caller enumerates; encrypted files come first, then
 * encrypted database fields.
 */
namespace ValvoVex.DMZ.KeyManagementService.Rotation
{
    using System.Collections.Generic;
    using Application.Contracts.FileSystem;
    using Application.Contracts.Infrastructure.Data;
    using Common;
    using Core;
    using Crosscutting.Contracts;
    using Cryptography.Contracts;

    public class RotationActionFactory : IRotationActionFactory
    {
        private readonly ILogger _logger;
        private readonly IConfigurationProvider _configProvider;
        private readonly IDataConnectionFactory _dataConnectionFactory;
        private readonly IFileSystem _fileSystem;
        private readonly IEncryptedDatabaseFieldsService _encryptedDatabaseFieldsService;
        private readonly IOrgKeyProvider _orgKeyProvider;

        public RotationActionFactory(ILogger logger, IConfigurationProvider configProvider, IDataConnectionFactory dataConnectionFactory,
            IFileSystem fileSystem, IEncryptedDatabaseFieldsService encryptedDatabaseFieldsService, IOrgKeyProvider orgKeyProvider)
        {
            _logger = logger;
            _configProvider = configProvider;
            _dataConnectionFactory = dataConnectionFactory;
            _fileSystem = fileSystem;
            _encryptedDatabaseFieldsService = encryptedDatabaseFieldsService;
            _orgKeyProvider = orgKeyProvider;
        }

        /// <summary>
        /// Each enumeration yields fresh instances that the caller is left to dispose.
        /// </summary>
        public IEnumerable<IRotationAction> GetRotationActions(int orgId)
        {
            yield return new EncryptedFilesRotator(orgId, _logger, _configProvider, _dataConnectionFactory,
                _fileSystem, _orgKeyProvider);

            yield return new EncryptedDatabaseFieldsRotator(orgId, _logger, _encryptedDatabaseFieldsService,
                _dataConnectionFactory, _orgKeyProvider);
        }
    }

}
