/*
 * Paged and sorted request for the per-user new-flag entries of the file given by Id. Sorting
 * defaults to username ascending.
 */
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Files
{
    public class FileIsNewForUserPagedRequest : FileRequest, IPagingRequest, ISortingRequest
    {
        private const string DEFAULT_SORT_FIELD = "username";
        private const string DEFAULT_SORT_DIRECTION = "asc";

        public string SortField { get; set; } = DEFAULT_SORT_FIELD;

        public string SortDirection { get; set; } = DEFAULT_SORT_DIRECTION;

        public FileIsNewForUserPagedRequest() :
            base()
        {
            // Parameterless form: page 1 with 25 items.
            this.SetPaging(1, 25);
        }

        public FileIsNewForUserPagedRequest(
            string id,
            int page = 1,
            int perPage = 25)
            : base(id)
        {
            // Page and size can be passed in; the default arguments match the parameterless
            // constructor.
            this.SetPaging(page, perPage);
        }

        public int Page { get; set; }

        public int PerPage { get; set; }
    }
}
