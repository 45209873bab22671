/*
 * Serves read-only log data under version 1.0 of the API: a paged list at the route prefix and a
 * single entry by Id. Each action passes a request to its injected handler. It then gives the
 * handler's result to the shared converter, together with an AutoMapper projection that turns the
 * log DTOs into response models.
 */
using Microsoft.Web.Http;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Logs;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger;
using ValvoVex.DMZ.WebApi.Models.Collection;
using ValvoVex.DMZ.WebApi.Models.Logs;
using System;
using System.Net;
using System.Web.Http;
using System.Web.Http.Description;

namespace ValvoVex.DMZ.WebApi.Controllers
{
    [ApiVersion("1.0")]
    [RoutePrefix("api/v{version:apiVersion}/logs")]
    [TransferErrorResponse(HttpStatusCode.InternalServerError)]
    [TransferErrorResponse(HttpStatusCode.Forbidden)]
    public class LogsController : ApiController
    {
        private readonly IRequestHandler<GetLogsListRequest, GetLogsListResult> _logListHandler;
        private readonly IRequestHandler<LogRequest, LogDetailsResult> _logDetailsQuery;
        private readonly IRequestResultConverter _resultConverter;

        public LogsController(IRequestHandler<GetLogsListRequest, GetLogsListResult> logListHandler,
                              IRequestHandler<LogRequest, LogDetailsResult> logDetailsQuery,
                              IRequestResultConverter resultConverter)
        {
            this._logListHandler = logListHandler;
            this._logDetailsQuery = logDetailsQuery;
            this._resultConverter = resultConverter;
        }

        [ResponseType(typeof(PagedModel<SimpleLogModel>))]
        [Route("", Name = "Logs")]
        public IHttpActionResult Get([FromUri] GetLogsListRequest request)
        {
            // A null bound request is replaced with a default one, so the list handler is never
            // passed null.
            request = request ?? new GetLogsListRequest();
            var result = this._logListHandler.Handle(request);

            // The selector picks the Logs collection out of the result, and the converter is given
            // the LogDto-to-SimpleLogModel map to apply to its items; the paged response shape is
            // produced by the converter, not by the handler.
            return this._resultConverter.ConvertPaged<GetLogsListResult, LogDto, SimpleLogModel>(this, result, r => r.Logs, AutoMapper.Mapper.Map<LogDto, SimpleLogModel>);
        }

        /// <summary>
        /// Through [FromUri], the {Id} route value binds by name onto LogRequest. This template and
        /// the empty one keep the two Get overloads on separate routes.
        /// </summary>
        [ResponseType(typeof(LogDetailsModel))]
        [Route("{Id}", Name = "LogDetails")]
        public IHttpActionResult Get([FromUri] LogRequest request)
        {
            var result = this._logDetailsQuery.Handle(request);
            return this._resultConverter.Convert<LogDetailsResult, LogDetailsModel>(this, result, r => AutoMapper.Mapper.Map<Application.Contracts.Logs.LogDto, LogDetailsModel>(r.Log));
        }
    }
}
