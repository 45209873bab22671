namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    /// <summary>
    /// Which kind of principal an access entry is granted to; 0 means none.
    /// </summary>
    [Newtonsoft.Json.JsonConverter(typeof(Common.JoinedNamesEnumConverter))]
    public enum FolderAclEntryTypeEnum
    {
        None = 0,
        User = 1,
        Group = 2,
        Email = 3,

        // Names other parts use for the same values.
        Undefined = None
    }
}
