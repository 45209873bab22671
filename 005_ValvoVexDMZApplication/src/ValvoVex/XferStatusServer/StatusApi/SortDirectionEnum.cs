/*
 * Sort order for status results, either ascending or descending.
 */
namespace ValvoVex.XferStatusServer.StatusApi
{
    public enum SortDirectionEnum
    {
        Ascending,
        Descending,
    }
}
