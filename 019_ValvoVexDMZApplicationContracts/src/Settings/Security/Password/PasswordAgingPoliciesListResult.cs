/*
 * One page of password aging policies with paging and sorting metadata. The policy list starts
 * empty and SortedFields starts null, so AddSortingField creates it on first use.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Sorting;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.Password
{
    public class PasswordAgingPoliciesListResult : HasErrorResult, IPagedResult, ISortedResult
    {
        public long TotalItems { get; set; }
        public int ActualPageNumber { get; set; }
        public int CalculatedPageSize { get; set; }
        public IList<SortFieldDto> SortedFields { get; set; }
        public List<PasswordAgingPolicyDto> PasswordAgingPolicies { get; set; } = new List<PasswordAgingPolicyDto>();
    }
}
