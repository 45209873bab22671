namespace ValvoVex.DMZ.WebApi.Controllers
{
    using ValvoVex.DMZ.WebApi.Infrastructure;
    using ValvoVex.DMZ.WebApi.Models.Errors;
    using System.Net;
    using System.Net.Http;
    using System.Web.Http;

    /// <summary>
    /// Error controller
    /// </summary>
    public class ErrorController : ApiController
    {
        private RequestResultConverter converter = new RequestResultConverter();

        /// <summary>
        /// Handle 404 error
        /// </summary>
        /// <returns>Modified HTTP response containing the result of the request</returns>
        [HttpGet]
        [HttpPost]
        [HttpPut]
        [HttpDelete]
        [HttpPatch]
        [HttpHead]
        [HttpOptions]
        public HttpResponseMessage Handle404()
        {
            // Using the shared error model lets clients read an unknown address like any other
            // service error.
            var error = ErrorModel.CreateNotFoundError("Invalid url");

            // This is reached for every listed verb, HEAD and OPTIONS included.
            return Request.CreateResponse(HttpStatusCode.NotFound, error);
        }
    }
}
