using System.Linq;
using System.Net.Http;
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Filters;
using ValvoVex.DMZ.WebApi.Models;

namespace ValvoVex.DMZ.WebApi.Infrastructure.ActionFilters
{
    /// <summary>
    /// Attribute to reject a request where the body data is overposted.
    /// </summary>
    public class PatchOverpostingFilterAttribute : ActionFilterAttribute
    {
        /// <summary>
        /// Overrides the OnActionExecuting method to reject the request if any patch model argument contains overposted data.
        /// </summary>
        /// <param name="actionContext"></param>
        public override void OnActionExecuting(HttpActionContext actionContext)
        {
            // Only arguments deriving from PatchModelBase are checked. A single unrecognized field
            // in any of them rejects the whole request.
            var argsWithOverpostedData = actionContext.ActionArguments.Values.Where(arg => arg != null)
                .Select(arg => arg as PatchModelBase)
                .Where(arg => arg != null && arg.OverPostedData.Count > 0);

            if (argsWithOverpostedData.Any())
            {
                // Unexpected fields get 403 rather than 400, and the action never runs.
                actionContext.Response = actionContext.Request.CreateErrorResponse(System.Net.HttpStatusCode.Forbidden, new HttpError { { "detail", "Request contains unrecognized parameters. Operation is forbidden." } });
            }
        }
    }
}
