namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    /// <summary>
    /// How a folder takes permissions from its parent: not at all, copied once, or always.
    /// </summary>
    [Newtonsoft.Json.JsonConverter(typeof(Common.JoinedNamesEnumConverter))]
    public enum FolderInheritPermissionsEnum
    {
        None = 0,
        CopyOnly = 1,//ipCopyOnly
        Always = 2,

        // Names other parts use for the same values.
        InPlace = Always
    }
}
