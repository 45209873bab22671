namespace ValvoVex.DMZ.Application.Contracts.TransferStatus
{
    public enum TransferStatusEnum
    {
        /// <summary>
        /// Failed is zero, so a default value reads as failed.
        /// </summary>
        Failed = 0,
        Stalled = 1,
        Active = 2,
        Completed = 3
    }

    public enum TransferModuleEnum
    {
        /// <summary>
        /// Other is zero and is the default for unlisted modules.
        /// </summary>
        Other = 0,
        FTP = 1,
        SSH = 2,
        ISAPI = 3,
        REST = 4
    }
}
