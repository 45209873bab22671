/*
 * Lowercase names make ToString yield asc or desc; asc is 0, the default.
 */
namespace ValvoVex.DMZ.Application.Contracts.Sorting
{
    public enum SortDirectionEnum
    {
        asc,
        desc
    }
}
