/*
 * Serves one GET endpoint under the versioned settings/adhoctransfer prefix that returns the ad
 * hoc transfer aging expiration settings. The request is bound from the URI and passed to an
 * injected request handler. The handler's result then goes to the shared result converter,
 * together with a lambda that maps the result's DTO to the response model through AutoMapper's
 * static mapper. Both collaborators arrive through the constructor and are held in read-only
 * fields.
 */
using AutoMapper;
using JetBrains.Annotations;
using Microsoft.Web.Http;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Settings.AdHocTransfer;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger;
using ValvoVex.DMZ.WebApi.Models.Settings.AdHocTransfer.AgingExpiration;
using System.Net;
using System.Web.Http;
using System.Web.Http.Description;

namespace ValvoVex.DMZ.WebApi.Controllers.Settings
{
    [ApiVersion("1.0")]
    [RoutePrefix("api/v{version:apiVersion}/settings/adhoctransfer")]
    [TransferErrorResponse(HttpStatusCode.InternalServerError)]
    [TransferErrorResponse(HttpStatusCode.Forbidden)]
    public class AdHocTransferSettingsController : ApiController
    {
        #region fields // ================================================================

        /// <summary>
        /// Keyed by request and result type, so the container supplies the one handler that answers
        /// aging expiration queries.
        /// </summary>
        private readonly IRequestHandler<AdHocTransferAgingExpirationRequest, AdHocTransferAgingExpirationResult> _getAdHocAgingExpirationHandler;

        private readonly IRequestResultConverter _resultConverter;

        #endregion // fields


        /// <summary>
        /// CTOR
        /// </summary>
        public AdHocTransferSettingsController(
            [NotNull] IRequestHandler<AdHocTransferAgingExpirationRequest, AdHocTransferAgingExpirationResult> getAdHocAgingExpirationHandler,
            [NotNull] IRequestResultConverter resultConverter)
        {
            _getAdHocAgingExpirationHandler = getAdHocAgingExpirationHandler;
            _resultConverter = resultConverter;
        }

        #region actions // ================================================================
        /// <summary>
        /// Gets ad hoc transfer aging expiration settings.
        /// </summary>
        [HttpGet]
        [Route("maintenance/agingexpiration", Name = "AdHocTransferAgingExpiration")]
        [ResponseType(typeof(AdHocTransferAgingExpirationModel))]
        public IHttpActionResult AdHocTransferAgingExpiration([FromUri] AdHocTransferAgingExpirationRequest request)
        {
            var result = _getAdHocAgingExpirationHandler.Handle(request);
            // The controller instance is passed so the converter can build the action result. The
            // lambda only describes how a successful result becomes
            // AdHocTransferAgingExpirationModel; when it runs is up to the converter.
            return _resultConverter.Convert(this, result,
                r => Mapper.Map<AdHocTransferAgingExpirationDto, AdHocTransferAgingExpirationModel>(r.AdHocTransferAgingExpirationDto));
        }
        #endregion // actions

    }
}
