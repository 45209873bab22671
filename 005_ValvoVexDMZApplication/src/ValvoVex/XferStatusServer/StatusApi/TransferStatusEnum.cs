/*
 * Transfer states, with implicit values from Failed as 0 to Completed as 3.
 */
namespace ValvoVex.XferStatusServer.StatusApi
{
    public enum TransferStatusEnum
    {
        Failed,
        Stalled,
        Active,
        Completed,
    }
}
