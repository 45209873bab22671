/*
 * Exposes one POST endpoint that updates log aging settings. The body is bound to a
 * LogsSettingsUpdateRequest, or replaced by a fresh one when absent, and sent to the injected
 * update handler. The converter then turns the handler's result into the HTTP response, mapping
 * its LogsSettings DTO to LogsSettingsModel.
 */
using Microsoft.Web.Http;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Settings.Miscellaneous.Aging;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Models.Settings.Miscellaneous.Aging;
using System;
using System.Net.Http;
using System.Web.Http;
using System.Web.Http.Description;

namespace ValvoVex.DMZ.WebApi.Controllers.Settings
{
    [ApiVersion("1.0")]
    [RoutePrefix("api/v{version:apiVersion}/settings/miscellaneous")]
    public class MiscellaneousSettingsController : ApiController
    {
        private readonly IRequestHandler<
            LogsSettingsUpdateRequest, LogsSettingsUpdateUpdateResult> 
                _logsSettingsUpdateHandler;

        private readonly IRequestResultConverter _resultConverter;

        public MiscellaneousSettingsController(
            IRequestHandler<LogsSettingsUpdateRequest, LogsSettingsUpdateUpdateResult> logsSettingsUpdateHandler, 
            IRequestResultConverter resultConverter)
        {
            _logsSettingsUpdateHandler = logsSettingsUpdateHandler;
            _resultConverter = resultConverter;
        }

        /// <summary>
        /// Updates log aging settings.
        /// If supplied `archive` nor `delete` settings values are ignored.
        /// </summary>
        [HttpPost]
        [Route("aging/logs", Name = "UpdateLogsSettings")]
        [ResponseType(typeof(LogsSettingsModel))]
        public IHttpActionResult UpdateLogsSettings(
            LogsSettingsUpdateRequest request)
        {
            // A POST with no body binds the parameter to null. Substituting a default request
            // means the handler always receives an object, so the nothing-supplied case reaches it
            // as a request whose properties hold their defaults.
            request = request ?? new LogsSettingsUpdateRequest();
            var valvoVexFeedServiceSettingsUpdateUpdateResult = 
                _logsSettingsUpdateHandler.Handle(request);

            return _resultConverter.Convert(
                this, valvoVexFeedServiceSettingsUpdateUpdateResult,
                r => AutoMapper.Mapper.Map<LogsSettingsDto, LogsSettingsModel>(r.LogsSettings));
        }
    }
}
