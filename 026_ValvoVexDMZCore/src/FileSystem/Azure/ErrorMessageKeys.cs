namespace ValvoVex.DMZ.Core.FileSystem.Azure
{
    /// <summary>
    /// Error codes of the Azure file system's results.
    /// </summary>
    public enum ErrorMessageKeys
    {
        CopyFileFailed = 2900,
        CouldNotStartCopyFileBetweenFileSystems = 2901
    }
}
