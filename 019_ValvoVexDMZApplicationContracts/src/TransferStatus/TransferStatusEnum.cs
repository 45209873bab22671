namespace ValvoVex.DMZ.Application.Contracts.TransferStatus
{
    [Newtonsoft.Json.JsonConverter(typeof(Common.JoinedNamesEnumConverter))]
    public enum TransferStatusEnum
    {
        /// <summary>
        /// Failed is zero, so a default value reads as failed.
        /// </summary>
        Failed = 0,
        Stalled = 1,
        Active = 2,
        Completed = 3,

        // Used by other parts, with no counterpart above.
        Undefined = -1,

        // Names other parts use for the same values.
        Complete = Completed
    }

    [Newtonsoft.Json.JsonConverter(typeof(Common.JoinedNamesEnumConverter))]
    public enum TransferModuleEnum
    {
        /// <summary>
        /// Other is zero and is the default for unlisted modules.
        /// </summary>
        Other = 0,
        FTP = 1,
        SSH = 2,
        ISAPI = 3,
        REST = 4,

        // Names other parts use for the same values.
        Ftp = FTP,
        Ssh = SSH,
        Http = ISAPI,
        WebApp = ISAPI,
        WebClient = ISAPI,
        FileLibrary = ISAPI,
        DownloadFile = ISAPI,
        Draft = ISAPI,
        Rest = REST
    }
}
