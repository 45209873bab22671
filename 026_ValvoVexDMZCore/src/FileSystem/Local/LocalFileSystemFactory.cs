/*
 * Reads DmzFilesSettings once from the configuration provider at construction and passes that same
 * settings object and logger to each LocalFileSystem that Create builds.
 */
using System.Security.Cryptography;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

namespace ValvoVex.DMZ.Core.FileSystem.Local
{
  public class LocalFileSystemFactory : IFileSystemFactory
  {
    private readonly ILogger _logger;
    private readonly DmzFilesSettings _fileConfig;

    public LocalFileSystemFactory(ILogger logger, IConfigurationProvider configProvider)
    {
      _logger = logger;
      _fileConfig = configProvider.GetConfiguration<DmzFilesSettings>();
    }

    public IFileSystem Create()
    {
      return new LocalFileSystem(_logger, _fileConfig);
    }
  }
}
