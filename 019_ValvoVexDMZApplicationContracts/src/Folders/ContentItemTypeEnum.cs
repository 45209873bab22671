namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    /// <summary>
    /// Whether a listed content item is a folder or a file.
    /// </summary>
    [Newtonsoft.Json.JsonConverter(typeof(Common.JoinedNamesEnumConverter))]
    public enum ContentItemTypeEnum
    {
        Folder,
        File,

        // Names other parts use for the same values.
        Doc = File
    }
}
