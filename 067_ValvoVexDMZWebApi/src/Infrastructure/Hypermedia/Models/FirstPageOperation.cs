/*
 * Link operation to page 1, offered whenever the current page is not the first.
 */
using ValvoVex.DMZ.WebApi.Models;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models
{
    public class FirstPageOperation : PageOperationBase
    {
        protected override bool CanNavigate(PagingInfoModel pagedModel)
        {
            return pagedModel.Page != FIRST_PAGE;
        }

        protected override int GetTargetPageNum(PagingInfoModel pagedModel)
        {
            return FIRST_PAGE;
        }
    }
}
