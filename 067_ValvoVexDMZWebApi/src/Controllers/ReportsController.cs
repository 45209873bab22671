/*
 * Serves the report endpoints under a versioned route. They list reports, page through a report's
 * run results, download those results as a file attachment, and import a report from an uploaded
 * multipart body. Each action passes a request object to an injected handler and gives the
 * handler's result to the shared result converter, which builds the HTTP response and maps DTOs to
 * API models through AutoMapper. For import, the body is read through a multipart provider that
 * holds the upload handler, and the outcome is then read back from that same handler.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using System.Web.Http;
using System.Web.Http.Description;
using AutoMapper;
using Microsoft.Web.Http;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Reports;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger;
using ValvoVex.DMZ.WebApi.Models.Collection;
using ValvoVex.DMZ.WebApi.Models.Reports;
using Swagger.Net.Annotations;

namespace ValvoVex.DMZ.WebApi.Controllers
{
    /// <summary>
    /// Reports mapped to api/reports
    /// </summary>
    [ApiVersion("1.0")]
    [RoutePrefix("api/v{version:apiVersion}/reports")]
    [TransferErrorResponse(HttpStatusCode.InternalServerError)]
    [TransferErrorResponse(HttpStatusCode.Forbidden)]
    public class ReportsController : ApiController
    {
        /// <summary>
        /// Used only by ImportReport to get the request content, which is then checked for and read
        /// as multipart.
        /// </summary>
        private readonly IBufferlessContentProvider _bufferlessContentProvider;

        /// <summary>
        /// The provider in ImportReport is given this handler, and after the read the result is
        /// taken from the handler through GetResult rather than from the provider, so the handler
        /// holds state across one import.
        /// </summary>
        private readonly IFileUploadRequestHandler<EmptyRequest, ReportAddResult> _reportUploadHandler;

        private readonly IFileDownloadRequestHandler<ReportDownloadRequest, DownloadFileResult> _reportDownloadHandler;

        private readonly IRequestHandler<ReportListRequest, ReportListResult> _reportListHandler;

        private readonly IRequestHandler<ReportRunRequest, ReportRunResult> _reportRunHandler;

        private readonly IRequestResultConverter _resultConverter;

        public ReportsController(
            IRequestHandler<ReportListRequest, ReportListResult> reportListHandler,
            IRequestHandler<ReportRunRequest, ReportRunResult> reportRunHandler,
            IFileUploadRequestHandler<EmptyRequest, ReportAddResult> reportUploadHandler,
            IFileDownloadRequestHandler<ReportDownloadRequest, DownloadFileResult> reportDownloadHandler,
            IBufferlessContentProvider bufferlessContentProvider,
            IRequestResultConverter resultConverter)
        {
            _bufferlessContentProvider = bufferlessContentProvider;
            _reportUploadHandler = reportUploadHandler;
            _reportListHandler = reportListHandler;
            _resultConverter = resultConverter;
            _reportDownloadHandler = reportDownloadHandler;
            _reportRunHandler = reportRunHandler;
        }

        /// <summary>
        /// Gets a collection of all reports.
        /// </summary>
        /// <param name="request">Report List Request.</param>
        /// <returns>Available reports.</returns>
        [Route("", Name = "Reports")]
        [ResponseType(typeof(PagedModel<SimpleReportModel>))]
        public IHttpActionResult Get([FromUri] ReportListRequest request)
        {
            // If binding leaves the request null, a default instance is used so the handler always
            // receives a non-null request.
            request = request ?? new ReportListRequest();
            var result = _reportListHandler.Handle(request);
            // The selector picks the Reports collection, and the mapper converts one ReportDto at
            // a time to SimpleReportModel; the converter builds the paged response from these.
            return _resultConverter.ConvertPaged(this, result, r => r.Reports, Mapper.Map<ReportDto, SimpleReportModel>);
        }

        /// <summary>
        /// Gets report run results.
        /// </summary>
        /// <param name="request">Report Run Request.</param>
        /// <returns>Report run results.</returns>
        [Route("{Id}/results", Name = "ReportRunResults")]
        [ResponseType(typeof(PagedModel<IEnumerable<ReportRunColumnResultModel>>))]
        [System.Web.Http.Description.ApiExplorerSettings(IgnoreApi=true)]
        public IHttpActionResult GetResults([FromUri] ReportRunRequest request)
        {
            // This is the same null guard as in Get, so a bare call still reaches the run handler
            // with a default request.
            request = request ?? new ReportRunRequest();
            var result = _reportRunHandler.Handle(request);

            // Each paged item is itself a collection of column results, so the mapper converts a
            // whole IEnumerable per item rather than a single DTO.
            return _resultConverter.ConvertPaged(
                this,
                result,
                r => r.ReportsRunResults,
                Mapper.Map<IEnumerable<ReportRunColumnResultDto>, IEnumerable<ReportRunColumnResultModel>>);
        }

        /// <summary>
        /// Exports all rows from the results for this report.
        /// </summary>
        /// <param name="request">Report Download Request.</param>
        /// <returns>Report run results.</returns>
        [HttpGet]
        [Route("{Id}/results/download", Name = "ReportRunDownloadResults")]
        public IHttpActionResult DownloadResults([FromUri] ReportDownloadRequest request)
        {
            request = request ?? new ReportDownloadRequest();
            // The download handler runs before conversion, and the callback below reads from its
            // result.
            var downloadResult = _reportDownloadHandler.Handle(request);

            // The response is built in a callback passed to the converter rather than up front.
            // The attachment disposition tells the client to save the body under Filename instead
            // of displaying it.
            return _resultConverter.Convert(this, downloadResult, () =>
            {
                // Content type, file name and length all come from the handler's result, and the
                // length header is set from ContentLength rather than worked out from the byte
                // array.
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.OK)
                {
                    Content = new ByteArrayContent(downloadResult.Content)
                    {
                        Headers =
                        {
                            ContentType = new System.Net.Http.Headers.MediaTypeHeaderValue(downloadResult.ContentType),
                            ContentDisposition = new System.Net.Http.Headers.ContentDispositionHeaderValue("attachment") { FileName = downloadResult.Filename },
                            ContentLength = downloadResult.ContentLength
                        }
                    }
                });
            });
        }

        /// <summary>
        /// Import a custom report that is in the native XML format from a uploaded file.
        /// </summary>
        /// <param name="request">Report import request.</param>
        /// <returns>Result of the operation.</returns>
        [HttpPost]
        [Route("import", Name = "ImportCustomReport")]
        [ResponseType(typeof(ReportDetailedModel))]
        [SwaggerResponseRemoveDefaults]
        [SwaggerResponse(HttpStatusCode.Created, Type = typeof(ReportDetailedModel))]
        [TransferErrorResponse((HttpStatusCode)422)]
        public async Task<IHttpActionResult> ImportReport([FromUri] EmptyRequest request)
        {
            // The request body is taken from the provider instead of being read directly from
            // Request.Content.
            var content = _bufferlessContentProvider.GetContent(Request);
            ReportAddResult result;
            // Only multipart bodies are processed; anything else skips the upload handler and
            // falls through to the invalid content type error at the end.
            if (content.IsMimeMultipartContent())
            {
                // The provider is built for this request, and the upload handler is passed in.
                var provider = new FileUploadMultipartStreamProvider<EmptyRequest, ReportAddResult>(request, _reportUploadHandler);
                try
                {
                    // Awaiting the whole multipart read makes sure every part has gone through the
                    // provider before the handler's result is fetched.
                    await content.ReadAsMultipartAsync(provider);
                    result = _reportUploadHandler.GetResult();
                }
                catch (Exception ex)
                {
                    // Any exception from reading the parts or from GetResult becomes an
                    // UnhandledException error with the exception message, so the converter builds
                    // the error response instead of the exception escaping the action.
                    result = new ReportAddResult();
                    result.SetError(ErrorType.UnhandledException, "Error processing request: " + ex.Message);
                }

                // A successful import maps the added report to ReportDetailedModel and answers 201
                // Created with an empty location.
                return _resultConverter.Convert(
                    this,
                    result,
                    r => Mapper.Map<ReportDto, ReportDetailedModel>(r.Report),
                    model => Created(string.Empty, model));
            }

            // The error is set before conversion, so the converter receives a result that is
            // already marked with the invalid content type.
            var errorResult = new HasErrorResult();
            errorResult.SetError(ErrorType.UnhandledException, "Invalid content type.");
            return _resultConverter.Convert(
                this,
                errorResult,
                r => r,
                model => Created(string.Empty, model));
        }
    }
}
