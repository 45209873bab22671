namespace ValvoVex.DMZ.Application.Contracts.Folders.Settings
{
    /// <summary>
    /// Hours, Days and Minutes set a batch interval unit; 0x10 means send at once.
    /// </summary>
    [Newtonsoft.Json.JsonConverter(typeof(Common.JoinedNamesEnumConverter))]
    public enum FolderNotificationType
    {
        None = 0,
        Hours = 1,
        Days = 2,
        Minutes = 3,
        Immediately = 0x10,

        // Names other parts use for the same values.
        Off = None
    }
}
