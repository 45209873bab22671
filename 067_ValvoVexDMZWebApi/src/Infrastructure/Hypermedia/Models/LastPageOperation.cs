/*
 * Link operation to the last page, TotalPages, offered unless the current page already equals it.
 */
using ValvoVex.DMZ.WebApi.Models;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models
{
    public class LastPageOperation : PageOperationBase
    {
        protected override bool CanNavigate(PagingInfoModel pagedModel)
        {
            return pagedModel.Page != GetLastPage(pagedModel);
        }

        protected override int GetTargetPageNum(PagingInfoModel pagedModel)
        {
            return GetLastPage(pagedModel);
        }
    }
}
