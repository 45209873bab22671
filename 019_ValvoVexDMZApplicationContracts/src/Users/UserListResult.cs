/*
 * Result of a user list query: the page of users plus paging totals and sort fields; SortedFields
 * stays null until assigned.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Users;

public class UserListResult : HasErrorResult, IPagedResult, ISortedResult
{
    public IEnumerable<UserDto> Users { get; set; } = new List<UserDto>();
    public long TotalItems { get; set; }
    public int ActualPageNumber { get; set; }
    public int CalculatedPageSize { get; set; }
    public IList<Sorting.SortFieldDto> SortedFields { get; set; }
}
