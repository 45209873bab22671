namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    /// <summary>
    /// Whether a listed content item is a folder or a file.
    /// </summary>
    public enum ContentItemTypeEnum
    {
        Folder,
        File,

        // Names other parts use for the same values.
        Doc = File
    }
}
