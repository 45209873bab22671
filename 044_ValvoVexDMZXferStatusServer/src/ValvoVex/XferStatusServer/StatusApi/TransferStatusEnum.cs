/*
 * Enumerations describing transfer direction, protocol module, lifecycle state and sort order.
 */
namespace ValvoVex.XferStatusServer.StatusApi
{
    public enum TransferDirectionEnum
    {
        Upload,
        Download
    }

    public enum TransferModuleTypeEnum
    {
        FTP,
        SSH,
        ISAPI,
        REST
    }

    /// <summary>
    /// Failed is 0, so a default-initialized status reads as Failed.
    /// </summary>
    public enum TransferStatusEnum
    {
        Failed,
        Stalled,
        Active,
        Completed
    }

    public enum SortDirectionEnum
    {
        Ascending,
        Descending
    }
}
