using System.IO;
using System.Linq;
using Microsoft.Win32;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Core.FileSystem.Azure;
using Xunit;

namespace ValvoVex.DMZ.Core.Tests
{
    /// <summary>
    /// User files on Azure Blob storage: Azurite from setup.sh (azurite.sh) answers for the test
    /// account's host name. The settings are the server's registry values that the factory reads
    /// through the configuration provider; the account key goes in the connection string setting,
    /// so no stored (encrypted) key is read. Small blocks make the file span several of them.
    /// </summary>
    public class AzureFileSystemTests
    {
        private const string AzureKey = @"SOFTWARE\Standard Networks\siLock\FSAzureBlockBlob";

        [Fact]
        public void AFileWrittenWithItsHeaderReadsBackListsAndDeletes()
        {
            try
            {
                using (var azure = Registry.LocalMachine.CreateSubKey(AzureKey))
                {
                    azure.SetValue("ConnectionString", "DefaultEndpointsProtocol=https;AccountName=vvblobtest;" +
                        "AccountKey=JElKXpMo4LSQoqW7npfDp1SRoIkyOaIJ+KluHw6xk4I=;EndpointSuffix=core.windows.net");
                    azure.SetValue("Container", "vvcore-test");
                    azure.SetValue("MaxBlockBytes", 16);
                }
                var fs = new AzureFileSystemFactory(new CommonLog(), new DefaultConfigurationProvider()).Create();
                var path = new DataFilePath(new DataFolderPath(7), "roundtrip.bin");
                byte[] header = { 1, 2, 3, 4, 5 };
                byte[] data = Enumerable.Range(0, 100).Select(i => (byte)i).ToArray();

                using (var write = fs.OpenWrite(path))
                {
                    write.WriteHeader(header);
                    write.Write(data, 0, data.Length);
                }
                var read = new MemoryStream();
                using (var stream = fs.OpenRead(path))
                    stream.CopyTo(read);

                Assert.Equal(header.Concat(data).ToArray(), read.ToArray());
                var listed = Assert.Single(fs.ListFiles(new OrgFolder(7)));
                Assert.IsType<DataFilePath>(listed);
                Assert.Equal("roundtrip.bin", listed.FileName);
                Assert.True(fs.Delete(path).IsSuccessful);
                Assert.False(fs.Exists(path));
            }
            finally
            {
                Registry.LocalMachine.DeleteSubKeyTree(AzureKey, false);
            }
        }
    }
}
