using System;

using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.Auth;
using Microsoft.WindowsAzure.Storage.Blob;

namespace Priveren.CloudUtils
{
    //
    // This class handles various Azure Storage functions
    //
    public class AzureStorage
    {
        // This validates an accessry account
        // IN : account - string - The Azure account name
        // IN : key - string - The Azure account access key
        // IN : containername - string - The container name
        // INOUT : errormsg - string - A string to return any error messages
        // OUT : bool - If the credentials were validated or not
        public bool ValidateAzureBlobCredentials(string account, string key, string containername, ref string errormsg)
        {
            // The result stays false unless the container is confirmed to exist, so every failure
            // path reports false.
            bool success = false;
            errormsg = "";

            // Each value is cleaned before it is built into the connection string, otherwise
            // trailing junk would end up inside the account name or key.
            account = Priveren.InstallShield.HelperFuncs.FixInstallShieldString(account);
            key = Priveren.InstallShield.HelperFuncs.FixInstallShieldString(key);
            containername = Priveren.InstallShield.HelperFuncs.FixInstallShieldString(containername);
            String storageconnection = String.Format("DefaultEndpointsProtocol=https;AccountName={0};AccountKey={1}", account, key);

            // Parse sits outside the try block, so a malformed account or key throws to the caller
            // instead of filling errormsg.
            CloudStorageAccount m_storagetemp = CloudStorageAccount.Parse(storageconnection);

            CloudBlobContainer m_containertemp = m_storagetemp.CreateCloudBlobClient().GetContainerReference(containername);

            try
            {
                // Exists is the first call that reaches the service, so bad credentials surface
                // here as a StorageException.
                if (m_containertemp.Exists())
                {
                    success = true;
                }
                else
                {
                    errormsg = "The specified container does not exist.";
                }
            }
            catch (Microsoft.WindowsAzure.Storage.StorageException ex)
            {
                // Only storage errors are caught; any other exception type still propagates.
                errormsg = "Error validating the connection : " + ex.Message;
            }
            return success;
        }

        // This deletes an Azure Storage container
        // IN : account - string - The Azure account name
        // IN : key - string - The Azure account access key
        // IN : containername - string - The container name
        // INOUT : errormsg - string - A string to return any error messages
        // OUT : bool - If the container was deleted or not
        public bool DeleteAzureBlobContainer(string account, string key, string containername, ref string errormsg)
        {
            // The result stays false unless the delete call reports that it removed the container.
            bool success = false;
            errormsg = "";

            account = Priveren.InstallShield.HelperFuncs.FixInstallShieldString(account);
            key = Priveren.InstallShield.HelperFuncs.FixInstallShieldString(key);
            containername = Priveren.InstallShield.HelperFuncs.FixInstallShieldString(containername);
            String storageconnection = String.Format("DefaultEndpointsProtocol=https;AccountName={0};AccountKey={1}", account, key);

            CloudStorageAccount m_storagetemp = CloudStorageAccount.Parse(storageconnection);

            CloudBlobContainer m_containertemp = m_storagetemp.CreateCloudBlobClient().GetContainerReference(containername);

            try
            {
                // DeleteIfExists returns false when the container is absent, so a missing
                // container is reported as a failure and not an error.
                if (m_containertemp.DeleteIfExists())
                {
                    success = true;
                }
                else
                {
                    errormsg = "The specified container does not exist or failed to delete.";
                }
            }
            catch (Microsoft.WindowsAzure.Storage.StorageException ex)
            {
                // Service failures such as rejected credentials arrive here rather than as a false
                // return.
                errormsg = "Error deleting the container : " + ex.Message;
            }

            return success;
        }

    }
}
