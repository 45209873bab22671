using Microsoft.WindowsAzure.Storage;
using Xunit;

namespace Priveren.CloudUtils.Tests
{
    /// <summary>
    /// The installer's checks of the Azure Blob settings, against Azurite (setup.sh), which answers
    /// for the test account's host name that the storage client builds from the account name.
    /// Values come as the installer hands them over: with junk after a null character.
    /// </summary>
    public class AzureStorageTests
    {
        private const string Account = "vvblobtest";
        private const string Key = "JElKXpMo4LSQoqW7npfDp1SRoIkyOaIJ+KluHw6xk4I=";

        [Fact]
        public void AnExistingContainerValidatesAndIsDeleted_ThenNeitherFindsIt()
        {
            CloudStorageAccount.Parse($"DefaultEndpointsProtocol=https;AccountName={Account};AccountKey={Key}")
                .CreateCloudBlobClient().GetContainerReference("vv025-test").CreateIfNotExists();
            var storage = new AzureStorage();
            string error = null;

            Assert.True(storage.ValidateAzureBlobCredentials(Account + "\0junk", Key + "\0", "vv025-test\0x", ref error));
            Assert.Equal("", error);
            Assert.True(storage.DeleteAzureBlobContainer(Account, Key, "vv025-test", ref error));

            Assert.False(storage.ValidateAzureBlobCredentials(Account, Key, "vv025-test", ref error));
            Assert.Equal("The specified container does not exist.", error);
            Assert.False(storage.DeleteAzureBlobContainer(Account, Key, "vv025-test", ref error));
            Assert.Equal("The specified container does not exist or failed to delete.", error);
        }

        [Fact]
        public void AWrongKeyIsReportedAsAConnectionError()
        {
            string error = null;
            string wrongKey = "AAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAA=";

            Assert.False(new AzureStorage().ValidateAzureBlobCredentials(Account, wrongKey, "vv025-test", ref error));
            Assert.StartsWith("Error validating the connection : ", error);
        }
    }
}
