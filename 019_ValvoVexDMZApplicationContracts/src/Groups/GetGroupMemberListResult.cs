/*
 * One page of member users with the total count, actual page number and computed page size, but no
 * sort fields, unlike the group list. Users starts as an empty list.
 */
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.Groups
{
    public class GetGroupMemberListResult : HasErrorResult, IPagedResult
    {
        public IEnumerable<UserDto> Users { get; set; } = new List<UserDto> { };

        public long TotalItems { get; set; }
        public int ActualPageNumber { get; set; }
        public int CalculatedPageSize { get; set; }
    }
}
