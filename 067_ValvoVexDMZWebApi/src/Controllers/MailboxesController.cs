/*
 * Serves version 1.0 mailbox endpoints: listing mailboxes, reading one mailbox, listing a
 * mailbox's packages, and reading, patching or moving a package in it. Each action turns route and
 * body values into a request object, often through AutoMapper, and passes it to the matching
 * injected handler. It then hands the converter the controller, the handler's result and a lambda
 * that maps the result's DTO payload to the response model. The controller holds no state besides
 * the handlers and converter set once in the constructor.
 */
using Microsoft.Web.Http;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Logs;
using ValvoVex.DMZ.Application.Contracts.Mailboxes;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger;
using ValvoVex.DMZ.WebApi.Models.Collection;
using ValvoVex.DMZ.WebApi.Models.Logs;
using ValvoVex.DMZ.WebApi.Models.Mailboxes;
using ValvoVex.DMZ.WebApi.Models.Packages;
using System;
using System.Collections.Generic;
using System.Net;
using System.Web.Http;
using System.Web.Http.Description;

namespace ValvoVex.DMZ.WebApi.Controllers
{
    [ApiVersion("1.0")]
    [RoutePrefix("api/v{version:apiVersion}/mailboxes")]
    [TransferErrorResponse(HttpStatusCode.InternalServerError)]
    [TransferErrorResponse(HttpStatusCode.Forbidden)]
    public class MailboxesController : ApiController
    {
        private readonly IRequestHandler<MailboxesTrashRequest, HasErrorResult> _mailboxTrashHandler;
        private readonly IRequestHandler<MovePackageRequest, PackageDetailsResult> _movePackageHandler;
        private readonly IRequestHandler<MailboxInfoRequest, MailboxDetailsResult> _mailboxInfoHandler;
        private readonly IRequestHandler<PackageRequest, HasErrorResult> _packageDeleteHandler;
        private readonly IRequestHandler<PackageActionRequest, PackageDetailsResult> _packageDetailsQuery;
        private readonly IRequestHandler<UpdatePackageRequest, PackageDetailsResult> _packageUpdateHandler;
        private readonly IRequestHandler<GetMailboxListRequest, GetMailboxListResult> _mailboxListQuery;
        private readonly IRequestHandler<GetMailboxContentRequest, GetMailboxContentResult> _mailboxContentQuery;
        private readonly IRequestResultConverter _resultConverter;

        public MailboxesController(
            IRequestResultConverter resultConverter,
            IRequestHandler<MailboxesTrashRequest, HasErrorResult> mailboxTrashHandler,
            IRequestHandler<MovePackageRequest, PackageDetailsResult> movePackageHandler,
            IRequestHandler<GetMailboxListRequest, GetMailboxListResult> mailboxListQuery,
            IRequestHandler<GetMailboxContentRequest, GetMailboxContentResult> mailboxContentQuery,
            IRequestHandler<MailboxInfoRequest, MailboxDetailsResult> mailboxInfoHandler,
            IRequestHandler<PackageRequest, HasErrorResult> packageDeleteHandler,
            IRequestHandler<PackageActionRequest, PackageDetailsResult> packageDetailsQuery,
            IRequestHandler<UpdatePackageRequest, PackageDetailsResult> packageUpdateHandler
            )
        {
            this._resultConverter = resultConverter;
            this._mailboxTrashHandler = mailboxTrashHandler;
            this._movePackageHandler = movePackageHandler;
            this._mailboxListQuery = mailboxListQuery;
            this._mailboxContentQuery = mailboxContentQuery;
            this._mailboxInfoHandler = mailboxInfoHandler;
            this._packageDeleteHandler = packageDeleteHandler;
            this._packageDetailsQuery = packageDetailsQuery;
            this._packageUpdateHandler = packageUpdateHandler;
        }

        /// <summary>
        /// This action shares its route template with the package details GET, and the [HttpPatch]
        /// verb decides which of the two runs.
        /// </summary>
        [HttpPatch]
        [Route("{Id}/packages/{packageId}", Name = "PackageUpdateInMailbox")]
        [ResponseType(typeof(SimplePackageModel))]
        [TransferErrorResponse(HttpStatusCode.NotFound)]
        public IHttpActionResult Patch(string Id, string packageId, [FromBody] PackagePatchModel body)
        {
            // The body is mapped first and the route values are written afterwards, so the mailbox
            // and package ids from the URL always override whatever the mapping put into those
            // properties; swapping the order could let body data pick the target package.
            var request = AutoMapper.Mapper.Map<PackagePatchModel, UpdatePackageRequest>(body);
            request.MailboxId = Id;
            request.Id = packageId;

            var res = this._packageUpdateHandler.Handle(request);
            return this._resultConverter.Convert<PackageDetailsResult, SimplePackageModel>(this, res,
             r => AutoMapper.Mapper.Map<PackageDto, SimplePackageModel>(r.Package));
        }

        [Route("{Id}/packages/{packageId}", Name = "PackageDetailsInMailbox")]
        [ResponseType(typeof(PackageDetailsModel))]
        [TransferErrorResponse(HttpStatusCode.NotFound)]
        public IHttpActionResult Get([FromUri] PackageMailboxActionModel model)
        {

            // Both {Id} and {packageId} bind by name onto the model through [FromUri], and
            // AutoMapper then turns that model into the query request.
            var request = AutoMapper.Mapper.Map<PackageMailboxActionModel, PackageActionRequest>(model);

            var result = this._packageDetailsQuery.Handle(request);
            return this._resultConverter.Convert<PackageDetailsResult, PackageDetailsModel>(this, result,
             r => AutoMapper.Mapper.Map<PackageDto, PackageDetailsModel>(r.Package));
        }

        /// <summary>
        /// This action shares the {Id}/packages template with the content listing GET and is told
        /// apart by [HttpPost]. The route Id is written into the move request after mapping, so it
        /// replaces any Id the body mapping set.
        /// </summary>
        [HttpPost]
        [Route("{Id}/packages", Name = "MovePackage")]
        [ResponseType(typeof(PackageDetailsModel))]
        public IHttpActionResult Post(string Id, [FromBody] PackageMovePatchModel body)
        {
            var request = AutoMapper.Mapper.Map<PackageMovePatchModel, MovePackageRequest>(body);
            request.Id = Id;

            var result = this._movePackageHandler.Handle(request);
            return this._resultConverter.Convert<PackageDetailsResult, PackageDetailsModel>(this, result, r => AutoMapper.Mapper.Map<PackageDto, PackageDetailsModel>(r.Package));
        }

        [HttpGet]
        [Route("{Id}/packages", Name = "MailboxContent")]
        [ResponseType(typeof(List<SimplePackageModel>))]
        public IHttpActionResult Get(string Id)
        {
            var request = new GetMailboxContentRequest { Id = Id };
            var result = this._mailboxContentQuery.Handle(request);
            // The whole Packages list is mapped in one call to the response list, with no paging
            // step.
            return this._resultConverter.Convert<GetMailboxContentResult, List<SimplePackageModel>>(this, result, f => AutoMapper.Mapper.Map<List<PackageDto>, List<SimplePackageModel>>(f.Packages));
        }

        [Route("", Name = "Mailboxes")]
        [ResponseType(typeof(List<MailboxModel>))]
        public IHttpActionResult Get([FromUri] GetMailboxListRequest request)
        {
            // A null bound request is replaced by a default one so the list handler never receives
            // null; unlike the logs listing, the result goes through Convert into a plain list
            // rather than ConvertPaged.
            request = request ?? new GetMailboxListRequest();
            var result = this._mailboxListQuery.Handle(request);
            return this._resultConverter.Convert<GetMailboxListResult, List<MailboxModel>>(this, result, f => AutoMapper.Mapper.Map<List<MailboxDto>, List<MailboxModel>>(f.Mailboxes));
        }

        /// <summary>
        /// This action has no verb attribute, and Web API treats it as GET because its name starts
        /// with Get. A different name is needed because a second Get(string) method could not
        /// coexist with Get(string Id) above.
        /// </summary>
        [Route("{Id}", Name = "MailboxInfo")]
        [ResponseType(typeof(MailboxModel))]
        public IHttpActionResult GetMailboxInfo(string Id)
        {
            var request = new MailboxInfoRequest { Id = Id };
            var result = this._mailboxInfoHandler.Handle(request);
            return this._resultConverter.Convert<MailboxDetailsResult, MailboxModel>(this, result, m => AutoMapper.Mapper.Map<MailboxDto, MailboxModel>(m.Mailbox));
        }
    }
}
