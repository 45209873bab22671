/*
 * One page of a folder's ACL entries, with the total count, the page number and size actually
 * used, and the applied sort fields.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Sorting;

namespace ValvoVex.DMZ.Application.Contracts.Folders.Acls
{
    public class GetFolderAclListResult : HasErrorResult, IPagedResult, ISortedResult
    {
        /// <summary>
        /// Starts as an empty list, not null.
        /// </summary>
        public List<FolderAclEntry> FolderAcls { get; set; } = new List<FolderAclEntry>();

        public long TotalItems { get; set; }

        public int ActualPageNumber { get; set; }

        public int CalculatedPageSize { get; set; }

        public IList<SortFieldDto> SortedFields { get; set; }
    }
}
