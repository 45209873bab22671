/*
 * Builds IFileSystem instances that all share one Azure blob container described by
 * AzureBlobSettings, which are read once at construction. The first Create call connects and makes
 * sure the container exists. Later calls reuse that cached container for each new AzureFileSystem.
 */
using Microsoft.Azure.Storage;
using Microsoft.Azure.Storage.Blob;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;


namespace ValvoVex.DMZ.Core.FileSystem.Azure
{
    /// <summary>
    /// Factory class for new Azure Blob-based filesystems.
    /// </summary>
    public class AzureFileSystemFactory : IFileSystemFactory
    {
        private CloudBlobContainer _blobContainer;

        private readonly ILogger _logger;
        private readonly AzureBlobSettings _azureSettings;

        public AzureFileSystemFactory(ILogger logger, IConfigurationProvider configurationProvider)
        {
            _logger = logger;
            _azureSettings = configurationProvider.GetConfiguration<AzureBlobSettings>();
        }

        public IFileSystem Create()
        {
            InitAzureConnectionIfNeeded();
            
            return new AzureFileSystem(_logger, _azureSettings, _blobContainer);
        }

        private void InitAzureConnectionIfNeeded()
        {
            // The container is cached only after setup succeeds, so a failure in Parse or
            // CreateIfNotExists leaves it null and the next Create tries again.
            if (_blobContainer != null)
            {
                return;
            }

            var connectionString = GetConnectionString(_azureSettings);
            var containerName = _azureSettings.Container;
                
            var storageAccount = CloudStorageAccount.Parse(connectionString);
            var blobClient = storageAccount.CreateCloudBlobClient();
            var blobContainer = blobClient.GetContainerReference(containerName);
            // Creates the container when it is absent, so file systems handed out later can assume
            // it exists.
            blobContainer.CreateIfNotExists();
            _blobContainer = blobContainer;
        }

        private static string GetConnectionString(AzureBlobSettings settings)
        {
            // A non-empty custom connection string replaces Account and Key entirely. Otherwise an
            // HTTPS connection string for the public core.windows.net endpoint is built from those
            // two settings.
            if (!string.IsNullOrEmpty(settings.CustomConnectionString))
            {
                return settings.CustomConnectionString;
            }
            return $"DefaultEndpointsProtocol=https;AccountName={settings.Account};AccountKey={settings.Key};EndpointSuffix=core.windows.net";
        }
    }
}
