/*
 * Exposes one versioned GET endpoint that binds query-string values into a
 * DownloadValidateRequest, passes it to the injected validate handler, and turns the handler's
 * result into an HTTP response. The result converter receives the controller, the handler's result
 * and an AutoMapper mapping to DownloadValidateModel, so the converter decides how the mapped
 * model is returned. The endpoint is hidden from the API explorer, so it does not appear in
 * generated Swagger documentation.
 */
using ValvoVex.DMZ.Application.Contracts.Downloads;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger;
using ValvoVex.DMZ.WebApi.Models;
using ValvoVex.DMZ.WebApi.Models.Downloads;
using Microsoft.Web.Http;
using Swagger.Net.Annotations;
using System.Net;
using System.Web.Http;
using System.Web.Http.Description;

namespace ValvoVex.DMZ.WebApi.Controllers
{
    /// <summary>
    /// With the route prefix and the action's "check" route, version 1.0 resolves to
    /// api/v1.0/downloads/check.
    /// </summary>
    [ApiVersion("1.0")]
    [RoutePrefix("api/v{version:apiVersion}/downloads")]
    [TransferErrorResponse(HttpStatusCode.InternalServerError)]
    public class DownloadsController : ApiController
    {
        private readonly IRequestHandler<DownloadValidateRequest, DownloadValidateResult> _downloadValidateHandler;
        private readonly IRequestResultConverter _resultConverter;

        public DownloadsController(IRequestResultConverter resultConverter,
            IRequestHandler<DownloadValidateRequest, DownloadValidateResult> downloadValidateHandler)
        {
            _resultConverter = resultConverter;
            _downloadValidateHandler = downloadValidateHandler;
        }

        /// <summary>
        /// Returns detailed transfer information of a download(s).
        /// </summary>
        /// <returns name="DownloadValidateModel">The HTTP response message.</returns>
        [ApiExplorerSettings(IgnoreApi = true)]
        [Route("check", Name = "CheckDownloadHash")]
        [ResponseType(typeof(DownloadValidateModel))]
        public IHttpActionResult Get([FromUri] DownloadValidateRequest request)
        {
            var result = _downloadValidateHandler.Handle(request);

            // The mapping delegate uses AutoMapper's static Mapper, so a DownloadValidateResult to
            // DownloadValidateModel map must be configured before this action runs.
            return _resultConverter.Convert<DownloadValidateResult, DownloadValidateModel>(this, result, AutoMapper.Mapper.Map<DownloadValidateResult, DownloadValidateModel>);
        }
    }
}
