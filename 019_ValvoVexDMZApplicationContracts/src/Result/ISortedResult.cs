/*
 * Result contract carrying the list of fields the result was sorted by.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Sorting;

namespace ValvoVex.DMZ.Application.Contracts.Result
{
    public interface ISortedResult
    {
        IList<SortFieldDto> SortedFields { get; set; }
    }
}
