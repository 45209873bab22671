namespace ValvoVex.DMZ.Application.Contracts
{
    /// <summary>
    /// Storage backends; members are stored by position, so append new ones at the end.
    /// </summary>
    public enum FileSystemConfigTypes
    {
        LocalEncryptedFileSystem,
        AzureBlobs,
        ValvoVexEncryptedAzureBlobs
    }
}
