/*
 * Paged and sorted list of folder ACL entries, with error state taken from HasErrorResult.
 */
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Sorting;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class GetFolderAclListResult : HasErrorResult, IPagedResult, ISortedResult
    {
        public long TotalItems { get; set; }
        public int ActualPageNumber { get; set; }
        public int CalculatedPageSize { get; set; }
        public IList<SortFieldDto> SortedFields { get; set; }

        /// <summary>
        /// Starts as an empty list, so entries can be added without a null check. SortedFields has
        /// no initializer and stays null until set.
        /// </summary>
        public List<FolderAclEntry> FolderAcls { get; set; } = new List<FolderAclEntry>();
    }
}
