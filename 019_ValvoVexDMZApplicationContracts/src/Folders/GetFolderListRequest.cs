/*
 * Asks for a page of folders, sorted by path in ascending order unless told otherwise, and
 * filtered by name, path and the SharedTo list. Paging values go through the SetPaging extension
 * when the object is built.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class GetFolderListRequest : IPagingRequest, IRequest, ISortingRequest
    {
        private const string DEFAULT_SORT_FIELD = "path";
        private const string DEFAULT_SORT_DIRECTION = "asc";

        public GetFolderListRequest()
        {
            this.SetPaging();
        }

        /// <summary>
        /// A call with no arguments binds to the parameterless constructor, because C# prefers a
        /// candidate that needs no omitted optional parameters. This constructor runs that one
        /// first, then passes its own values, so (3) sends 3 and 25 to SetPaging.
        /// </summary>
        public GetFolderListRequest(int page = 1, int perPage = 25) : this()
        {
            this.SetPaging(page, perPage);
        }

        public string SortField { get; set; } = "path";
        public string SortDirection { get; set; } = "asc";
        /// <summary>
        /// Starts as an empty array, not null.
        /// </summary>
        public string[] SharedTo { get; set; } = new string[0];
        public string Name { get; set; }
        public string Path { get; set; }
        public int Page { get; set; }
        public int PerPage { get; set; }
    }

    public class GetFolderListRequestHeavyRefactoring : GetFolderListRequest
    {
    }
}
