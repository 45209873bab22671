namespace ValvoVex.DMZ.Application.Contracts
{
    /// <summary>
    /// Storage backends; members are stored by position, so append new ones at the end.
    /// </summary>
    public enum FileSystemConfigTypes
    {
        LocalEncryptedFileSystem,
        AzureBlobs,
        ValvoVexEncryptedAzureBlobs,

        // Names the access checker and handlers use; each is the storage set-up that the
        // checker's case of that name refuses.
        LocalOrSharedDisk = LocalEncryptedFileSystem,
        Encrypted = ValvoVexEncryptedAzureBlobs,
        Vfs = AzureBlobs,
        UserSpecific = AzureBlobs,
        ClearText = AzureBlobs
    }
}
