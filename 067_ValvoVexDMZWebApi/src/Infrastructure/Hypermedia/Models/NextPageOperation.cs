/*
 * Link operation to the following page, offered only while the current page is below TotalPages;
 * e.g. page 2 of 5 links to 3.
 */
using ValvoVex.DMZ.WebApi.Models;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models
{
    public class NextPageOperation : PageOperationBase
    {
        protected override bool CanNavigate(PagingInfoModel pagedModel)
        {
            return pagedModel.Page < GetLastPage(pagedModel);
        }

        protected override int GetTargetPageNum(PagingInfoModel pagedModel)
        {
            return pagedModel.Page + 1;
        }
    }

}
