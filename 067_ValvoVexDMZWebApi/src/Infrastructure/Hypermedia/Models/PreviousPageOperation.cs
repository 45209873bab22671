/*
 * Link operation to the preceding page, offered only after page 1; e.g. page 3 links to 2.
 */
using ValvoVex.DMZ.WebApi.Models;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models
{
    public class PreviousPageOperation : PageOperationBase
    {
        protected override bool CanNavigate(PagingInfoModel pagedModel)
        {
            return pagedModel.Page > 1;
        }

        protected override int GetTargetPageNum(PagingInfoModel pagedModel)
        {
            return pagedModel.Page - 1;
        }
    }
}
