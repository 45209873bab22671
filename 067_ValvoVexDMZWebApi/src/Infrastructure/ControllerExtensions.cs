/*
 * Adds a Deleted() helper to Web API controllers that returns an empty 204 No Content result tied
 * to the calling controller.
 */
using System.Net;
using System.Web.Http;
using System.Web.Http.Results;

namespace ValvoVex.DMZ.WebApi.Infrastructure
{
    public static class ControllerExtensions
    {
        public static IHttpActionResult Deleted(this ApiController controller)
        {
            return new StatusCodeResult(HttpStatusCode.NoContent, controller);
        }
    }
}
