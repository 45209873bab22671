namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    /// <summary>
    /// Whether a listed content item is a folder or a file.
    /// </summary>
    public enum ContentItemTypeEnum
    {
        Folder,
        File
    }
}
