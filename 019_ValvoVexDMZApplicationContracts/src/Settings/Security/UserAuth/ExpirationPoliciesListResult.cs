/*
 * Result of an expiration-policy list query: the page of policies plus paging, sorting and error
 * data from its base and interfaces.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Sorting;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.UserAuth
{
    public class ExpirationPoliciesListResult : HasErrorResult, IPagedResult, ISortedResult
    {
        public List<ExpirationPolicyDto> ExpirationPolicies { get; set; } = new List<ExpirationPolicyDto>();
        public long TotalItems { get; set; }
        public int ActualPageNumber { get; set; }
        public int CalculatedPageSize { get; set; }
        /// <summary>
        /// No initializer, so this is null until set.
        /// </summary>
        public IList<SortFieldDto> SortedFields { get; set; }
    }
}
