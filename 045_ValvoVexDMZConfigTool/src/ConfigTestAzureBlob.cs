/*
 * Checks Azure blob storage credentials by building an https connection string from the account
 * name and key, then listing the account's containers and tracing their count. RunTest returns
 * true only when parsing, client creation and the listing all complete without throwing. Any
 * exception is caught, and its message is appended to EndMessage instead.
 */
using Microsoft.Azure.Storage;
using Microsoft.Azure.Storage.Blob;
using System;
using System.Diagnostics;
using System.Linq;

namespace ValvoVex.DMZ.ConfigTool
{
    class ConfigTestAzureBlob : IConfigTest
    {
        public ConfigTestAzureBlob(string storageAccount, string key, string container, string beginMessage)
        {
            _storageAccount = storageAccount;
            _key = key;
            _container = container;
            BeginMessage = beginMessage;
        }
        public string BeginMessage { get; }
        public string EndMessage { get; private set; }
        public bool RunTest()
        {
            bool rc = false;
            try
            {
                // The account name and key are inserted verbatim, and the fixed endpoint suffix
                // targets the public Azure cloud.
                string con = string.Format("DefaultEndpointsProtocol=https;AccountName={0};AccountKey={1};EndpointSuffix=core.windows.net", _storageAccount, _key);
                CloudStorageAccount storageAccount = CloudStorageAccount.Parse(con);
                CloudBlobClient client = storageAccount.CreateCloudBlobClient();
                System.Collections.Generic.IEnumerable<CloudBlobContainer> containers = client.ListContainers();
                // Count enumerates the whole sequence, so the listing is read inside the try
                // block.
                int count = containers.Count();
                Trace.WriteLine(string.Format("Azure blob test found {0} containers", count));
                rc = true;
                EndMessage = "Azure blob access tested successfully!";
            }
            catch (Exception e)
            {
                EndMessage = "Azure blob test failed!  " + e.Message;
            }
            return rc;
        }

        private string _storageAccount;
        private string _key;
        private string _container;
    }
}
