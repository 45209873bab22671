/*
 * One page of identity provider summaries with paging and sorting metadata. The provider list
 * starts empty, SortedFields starts null, and CalculatedPageSize is 0 until filled.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Sorting;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.SingleSignon
{
    public class IdentityProvidersListResult : HasErrorResult, IPagedResult, ISortedResult
    {
        public long TotalItems { get; set; }
        public int ActualPageNumber { get; set; }
        public int CalculatedPageSize { get; set; }
        public IList<SortFieldDto> SortedFields { get; set; }
        public List<IdPInformationDto> IdentityProviders { get; set; } = new List<IdPInformationDto>();
    }
}
