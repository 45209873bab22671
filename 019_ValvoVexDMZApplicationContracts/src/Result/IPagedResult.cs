/*
 * Paging metadata for results: a long total item count, plus an int page number and page size.
 */
namespace ValvoVex.DMZ.Application.Contracts.Result
{
    public interface IPagedResult
    {
        long TotalItems { get; set; }

        int ActualPageNumber { get; set; }

        int CalculatedPageSize { get; set; }
    }
}
