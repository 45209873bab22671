/*
 * One page of groups with the total count, actual page number, computed page size and the sort
 * fields applied. Groups starts as an empty list, while SortedFields has no initializer and stays
 * null unless set.
 */
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Sorting;
using ValvoVex.DMZ.Application.Contracts.Users;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.Groups
{
    public class GetGroupsListResult : HasErrorResult, IPagedResult, ISortedResult
    {
        public IEnumerable<GroupDto> Groups { get; set; } = new List<GroupDto> { };

        public long TotalItems { get; set; }
        public int ActualPageNumber { get; set; }
        public int CalculatedPageSize { get; set; }
        public IList<SortFieldDto> SortedFields { get; set; }
    }
}
