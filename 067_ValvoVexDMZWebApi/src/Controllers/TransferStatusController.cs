using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using System.Collections.Generic;
using System.Web.Http;
using System.Web.Http.Description;
using Microsoft.Web.Http;
using ValvoVex.DMZ.WebApi.Models.Collection;
using AutoMapper;
using ValvoVex.DMZ.WebApi.Models.TransferStatus;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger;
using System.Net;
using ValvoVex.DMZ.Application.Contracts.TransferStatus;
using ValvoVex.DMZ.WebApi.Infrastructure;
using System.Web;

namespace ValvoVex.DMZ.WebApi.Controllers
{
    /// <summary>
    /// Status and Activity reporting enpoints
    /// </summary>
    [ApiVersion("1.0")]
    [RoutePrefix("api/v{version:apiVersion}/xferstatus")]
    [TransferErrorResponse(HttpStatusCode.InternalServerError)]
    [TransferErrorResponse(HttpStatusCode.Forbidden)]
    public class TransferStatusController : ApiController
    {
        private readonly IRequestHandler<GetTransferStatusListRequest, GetTransferStatusListResult> _transferStatusListHandler;
        private readonly IRequestResultConverter _resultConverter;

        /// <summary>
        /// Initializes a new instance of the <see cref="TransferStatusController" /> class.
        /// </summary>
        /// <param name="transferStatusListHandler">The transfer status list handler.</param>
        /// <param name="resultConverter">The result converter.</param>
        public TransferStatusController(
            IRequestHandler<GetTransferStatusListRequest, GetTransferStatusListResult> transferStatusListHandler,
            IRequestResultConverter resultConverter)
        {
            _transferStatusListHandler = transferStatusListHandler;
            _resultConverter = resultConverter;
        }

        /// <summary>
        /// Gets transfer status list.
        /// </summary>
        /// <param name="request">Search parameters.</param>
        /// <returns>Transfer status list for the given search.</returns>
        [Route("", Name = "GetTransferStatus")]
        [ResponseType(typeof(TransferStatusPagedModel))]
        public IHttpActionResult Get([FromUri]GetTransferStatusListRequest request)
        {
            // A missing query string binds null, so a default request keeps null away from both
            // the decode step and the handler.
            request = request ?? new GetTransferStatusListRequest();
            // Text filters are HTML-decoded before the handler sees them, so a value sent as
            // "a&amp;b" is searched as "a&b". HtmlDecode returns null for null, so unset filters
            // stay unset.
            DecodeRequestProperties(request);
            GetTransferStatusListResult result = this._transferStatusListHandler.Handle(request);

            return this._resultConverter.ConvertPaged(
                this, 
                result, 
                r => r.TransferStatuses, 
                Mapper.Map<TransferStatusDto, TransferStatusModel>,
                (pm =>
                {
                    // The converter's default paged model is replaced with
                    // TransferStatusPagedModel so that StatusDistribution from the handler result
                    // travels with the page. Paging, sorting and items are copied over from the
                    // model the converter built.
                    TransferStatusPagedModel pagedModel = new TransferStatusPagedModel()
                    {
                        StatusDistribution = result.StatusDistribution,
                        Paging = pm.Paging,
                        Sorting = pm.Sorting
                    };
                    pagedModel.Items.AddRange(pm.Items);
                    // Answers 200 OK with the combined model, serialized by content negotiation.
                    return new System.Web.Http.Results.OkNegotiatedContentResult<TransferStatusPagedModel>(pagedModel, this);    
                }));
        }

        /// <summary>
        /// Only these five string filters are decoded. Every other request field reaches the
        /// handler exactly as bound.
        /// </summary>
        private static void DecodeRequestProperties(GetTransferStatusListRequest request)
        {
            request.Search = HttpUtility.HtmlDecode(request.Search);
            request.FileName = HttpUtility.HtmlDecode(request.FileName);
            request.FolderName = HttpUtility.HtmlDecode(request.FolderName);
            request.UserLoginName = HttpUtility.HtmlDecode(request.UserLoginName);
            request.UserFullName = HttpUtility.HtmlDecode(request.UserFullName);
        }
    }
}
