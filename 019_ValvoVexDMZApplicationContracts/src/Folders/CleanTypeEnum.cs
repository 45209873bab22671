/*
 * Folder clean-up modes with explicit values; 1 is not defined.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public enum CleanTypeEnum
    {
        //cvNever
        Never = 0,

        //cvAfterCleanTime
        AfterCleanTime = 2
    }
}
