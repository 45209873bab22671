/*
 * Read-only view of the paging info and sort fields of a paged collection model, so code can
 * handle any item type the same way.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Sorting;

namespace ValvoVex.DMZ.WebApi.Models.Collection
{
    public interface IPagedModel
    {
        PagingInfoModel Paging { get; }
        IList<SortFieldDto> Sorting { get; }
    }
}
