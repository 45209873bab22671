using JetBrains.Annotations;
using Microsoft.Web.Http;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Settings.Appearance.Brand;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger;
using ValvoVex.DMZ.WebApi.Models.Settings.Appearance.Brand;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using System.Web.Http;
using System.Web.Http.Description;
using ValvoVex.DMZ.Core;
using LogosDto = ValvoVex.DMZ.Application.Contracts.Settings.Appearance.Brand.LogosDto;

namespace ValvoVex.DMZ.WebApi.Controllers.Settings
{

    /// <summary>
    /// Logo uploads are read as a multipart stream rather than bound as a model. That is why the
    /// action is async and takes no parameters.
    /// </summary>
    [ApiVersion("1.0")]
    [RoutePrefix("api/v{version:apiVersion}/settings/appearance")]
    [TransferErrorResponse(HttpStatusCode.InternalServerError)]
    [TransferErrorResponse(HttpStatusCode.Forbidden)]
    public class AppearanceSettingsController : ApiController
    {
        #region fields // ================================================================
        private readonly ILogger _logger;
        /// <summary>
        /// The same handler instance is given to the stream provider during reading and is then
        /// asked for the result. It therefore spans a single request.
        /// </summary>
        private readonly IFileUploadRequestHandler<LogosUpdateRequest, LogosUpdateResult> _logosUpdateHandler;
        private readonly IRequestResultConverter _resultConverter;
        #endregion // fields

        /// <summary>
        /// CTOR
        /// </summary>
        public AppearanceSettingsController(
            [NotNull] ILogger logger,
            [NotNull] IFileUploadRequestHandler<LogosUpdateRequest, LogosUpdateResult> logosUpdateHandler,
            [NotNull] IRequestResultConverter resultConvert)
        {
            _logger = logger;
            _logosUpdateHandler = logosUpdateHandler;
            _resultConverter = resultConvert;
        }

        #region actions // ================================================================
        /// <summary>
        /// Update the Logo images used in various locations. 
        /// Can update all logos at once or individually.
        /// At least one file must be included. Below are the file names and the location that it will be used if uploaded.
        /// Unlimited Size: Web Client Top Left Logo Web Client Login Screen 
        /// Width &lt;= 100px, Height &lt;= 40px Web Client Left Navigation
        /// Width 100-200px, Height 75-150px Email Sent by Client, Email Received by Client, notifyhelp html bug attachments
        /// Supported types are 'gif' and 'png'
        /// </summary>
        [HttpPost]
        [Route("brand/logos", Name = "UpdateLogos")]
        [ResponseType(typeof(LogosModel))]
        [TransferErrorResponse((HttpStatusCode)422)]
        public async Task<IHttpActionResult> UpdateLogos()
        {
	        // Contains the data extracted from the request
	        var updateLogosRequest = new LogosUpdateRequest();
            LogosUpdateResult result;
	        // Bodies that are not multipart are not read. They get an "Invalid content type" error
	        // result instead.
	        if (Request.Content.IsMimeMultipartContent())
	        {
		        // The provider receives the empty request object so it can fill it from the
		        // uploaded parts.
		        var streamProvider = new FileUploadMultipartStreamProvider<LogosUpdateRequest, LogosUpdateResult>(updateLogosRequest, _logosUpdateHandler);
		        try
		        {
			        // Every part must be read before GetResult is called, or the result would
			        // reflect an incomplete upload.
			        await Request.Content.ReadAsMultipartAsync(streamProvider);
			        result = _logosUpdateHandler.GetResult();
		        }
		        catch (System.Exception exception)
		        {
			        // Any failure while reading or handling is logged and turned into an
			        // UnknownError result that carries the exception message. The client therefore
			        // gets the converter's error response.
			        _logger.Exception("AppearanceSettingsController.UpdateLogos", exception);
			        result = new LogosUpdateResult();
			        result.SetError(ValvoVex.DMZ.Application.Contracts.Result.Errors.ErrorType.UnknownError, "Error processing request: " + exception.Message);

		        }
                return _resultConverter.Convert(this, result, r => AutoMapper.Mapper.Map<LogosDto, LogosModel>(r.LogosDto));
                
	        }
	        // This point is reached only for non-multipart content, since the multipart branch
	        // always returns.
	        var invalidContentResult = new HasErrorResult();
            invalidContentResult.SetError(ValvoVex.DMZ.Application.Contracts.Result.Errors.ErrorType.UnknownError, "Invalid content type.");
            return _resultConverter.Convert(this, invalidContentResult);

        }
        #endregion // actions

    }
}
