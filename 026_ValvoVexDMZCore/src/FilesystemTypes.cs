namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Kinds of storage the file system can be kept on
    /// </summary>
    public enum FilesystemTypes
    {
        /// <summary>
        /// Local Windows file system
        /// </summary>
        Windows,

        /// <summary>
        /// Azure block blob storage
        /// </summary>
        AzureBlockBlob,

        /// <summary>
        /// The name other callers use for Azure block blob storage
        /// </summary>
        AzureBlob = AzureBlockBlob,

        /// <summary>
        /// No storage type recorded
        /// </summary>
        Unknown = -1,

        // Other names that callers use for the same storage types.
        Local = Windows,
        LocalOrNSF = Windows,
        LocalDirectories = Windows,
        AzureStorageData = AzureBlockBlob,
        AzureBlobStorage = AzureBlockBlob,
        AzureBlobs = AzureBlockBlob
    }
}
