/*
 * Direction of a transfer: either an upload or a download.
 */
namespace ValvoVex.XferStatusServer.StatusApi
{
    public enum TransferDirectionEnum
    {
        Upload,
        Download,
    }
}
