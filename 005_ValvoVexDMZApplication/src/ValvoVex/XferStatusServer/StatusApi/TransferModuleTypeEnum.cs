/*
 * FTP is pinned to 0, so SSH, ISAPI and REST are 1-3.
 */
namespace ValvoVex.XferStatusServer.StatusApi
{
    public enum TransferModuleTypeEnum
    {
        FTP = 0,
        SSH,
        ISAPI,
        REST,
    }
}
