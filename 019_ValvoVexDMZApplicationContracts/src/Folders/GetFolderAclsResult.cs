/*
 * Returns one page of folder ACL entries together with the total item count, the page number and
 * size used, and the applied sort fields.
 */
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Sorting;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class GetFolderAclsResult : IHasErrorResult, IResult, IPagedResult, ISortedResult
    {
        /// <summary>
        /// Starts as an empty list, so it is never null unless reassigned.
        /// </summary>
        public List<FolderAclEntry> FolderAcls { get; set; } = new List<FolderAclEntry>();

        public bool IsSuccessful => Error == null;
        public Error Error { get; set; }

        public long TotalItems { get; set; }
        public int ActualPageNumber { get; set; }
        public int CalculatedPageSize { get; set; }
        public IList<SortFieldDto> SortedFields { get; set; }
    }
}
