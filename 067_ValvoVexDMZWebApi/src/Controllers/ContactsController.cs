using AutoMapper;
using Microsoft.Web.Http;
using ValvoVex.DMZ.Application.Contracts.Contacts;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger;
using ValvoVex.DMZ.WebApi.Models.Contacts;
using Swagger.Net.Annotations;
using System;
using System.Net;
using System.Web.Http;
using System.Web.Http.Description;

namespace ValvoVex.DMZ.WebApi.Controllers
{
    /// <summary>
    /// Endpoints for adding, listing and updating the contacts of the signed-in user. Every action
    /// documents 500 and 403 error responses. Update also documents 404 and 422.
    /// </summary>
    [ApiVersion("1.0")]
    [RoutePrefix("api/v{version:apiVersion}/contacts")]
    [TransferErrorResponse(HttpStatusCode.InternalServerError)]
    [TransferErrorResponse(HttpStatusCode.Forbidden)]
    public class ContactsController : ApiController
    {
        private readonly IRequestHandler<ContactAddRequest, ContactDetailsResult> _contactAddHandler;
        private readonly IRequestHandler<ContactListRequest, ContactListResult> _contactListHandler;
        private readonly IRequestHandler<ContactDeleteRequest,Application.Contracts.Result.HasErrorResult> _contactDeleteHandler;
        private readonly IRequestHandler<ContactUpdateRequest, ContactDetailsResult> _contactUpdateHandler;
        private readonly IRequestResultConverter _resultConverter;

        public ContactsController(IRequestHandler<ContactAddRequest, ContactDetailsResult> contactAddHandler,
                                   IRequestHandler<ContactListRequest, ContactListResult> contactListHandler,
                                   IRequestHandler<ContactDeleteRequest, Application.Contracts.Result.HasErrorResult> contactDeleteHandler,
                                   IRequestHandler<ContactUpdateRequest, ContactDetailsResult> contactUpdateHandler,
                                   IRequestResultConverter resultConverter)
        {
            _contactAddHandler = contactAddHandler;
            _contactListHandler = contactListHandler;
            _contactDeleteHandler = contactDeleteHandler;
            _contactUpdateHandler = contactUpdateHandler;
            _resultConverter = resultConverter;
        }

        /// <summary>
        /// Add one new contact.
        /// </summary>
        /// <header name="Authorization">
        /// Authenticates with a Bearer token. Pass in /Token endpoint to retrieve the access token.
        /// </header>
        /// <usageNotes>
        /// Creates a new contact for the current logged in user.
        /// Contacts are usually created implicitly when a new email address is entered.
        /// This endpoint is used when a contact has to be created explicitly.
        /// </usageNotes>
        /// <response is="ContactModel">
        /// </response>
        /// <statusCode code="201" condition="If creating the contacts successfully." />
        /// <errorResponse statusCode="400">If the request is invalid.</errorResponse>
        /// <errorResponse statusCode="403">If the user is forbidden to create contacts.</errorResponse>
        /// <errorResponse statusCode="422">If the input data is invalid.</errorResponse>
        [Route("", Name = "ContactAdd")]
        [HttpPost]
        [SwaggerResponseRemoveDefaults]
        [SwaggerResponse(HttpStatusCode.Created, type: typeof(ContactModel))]
        public IHttpActionResult Post(ContactAddModel body)
        {
            // The web model is mapped to the handler's request contract. The handler's ContactDto
            // is mapped back to ContactModel for the response.
            var request = Mapper.Map<ContactAddModel, ContactAddRequest>(body);
            var result = _contactAddHandler.Handle(request);

            // Success returns 201 Created with an empty string as the location, so the response
            // carries no URI for the new contact.
            return _resultConverter.Convert<ContactDetailsResult, ContactModel>(this,
                                                     result,
                                                    r => Mapper.Map<ContactDto, ContactModel>(r.Contact),
                                                    (model => Created(string.Empty, model)));
        }

        /// <summary>
        /// Get all contacts of the logged on user.
        /// </summary>
        /// <header name="Authorization">
        /// Authenticates with a Bearer token. Pass in /Token endpoint to retrieve the access token.
        /// </header>
        /// <params>
        ///     <param name="count"><see cref="ContactListRequest.Count"/></param>
        ///     <param name="offset"><see cref="ContactListRequest.Offset"/></param>
        ///     <param name="orderBy"><see cref="ContactListRequest.OrderBy"/></param>
        ///     <param name="reverseSort"><see cref="ContactListRequest.ReverseSort"/></param>
        ///     <param name="searchExpression"><see cref="ContactListRequest.SearchExpression"/></param>
        /// </params>
        /// <response is="PagedModel{ContactModel}" />
        /// <statusCode code="200" condition="If retrieving contacts successfully." />
        /// <errorResponse statusCode="400">If the request is invalid.</errorResponse>
        /// <errorResponse statusCode="403">If the user is forbidden to retrieve contacts.</errorResponse>
        [Route("", Name = "ListContact")]
        [HttpGet]
        [ResponseType(typeof(Models.Collection.PagedModel<ContactModel>))]
        public IHttpActionResult Get([FromUri] ContactListRequest request)
        {
            // Web API can leave a [FromUri] complex parameter null when the query string has no
            // matching values. A fresh request then supplies the defaults for count, offset, sort
            // and search.
            request = request ?? new ContactListRequest();
            var result = _contactListHandler.Handle(request);

            // Each ContactDto on the page is mapped to ContactModel, and the paging data comes
            // from the list result.
            return _resultConverter.ConvertPaged<ContactListResult, ContactDto, ContactModel>(this,
                                                 result,
                                                 r =>
                                                     r.Contacts,
                                                 Mapper.Map<ContactDto, ContactModel>);
        }

        /// <summary>
        /// Updates a contact and returns the details.
        /// </summary>
        /// <header name="Authorization">
        /// Authenticates with a Bearer token. Pass in /Token endpoint to retrieve the access token.
        /// </header>
        [Route("{Id}", Name = "ContactUpdate")]
        [HttpPatch]
        [SwaggerResponseRemoveDefaults]
        [TransferErrorResponse(HttpStatusCode.NotFound)]
        [TransferErrorResponse((HttpStatusCode)422)]
        [ResponseType(typeof(ContactModel))]
        public IHttpActionResult Patch(string Id, [FromBody] ContactUpdateModel body)
        {
            // Id is assigned after mapping, so the route value always replaces whatever the
            // mapping put into Id.
            var request = Mapper.Map<ContactUpdateModel, ContactUpdateRequest>(body);
            request.Id = Id;
            var result = _contactUpdateHandler.Handle(request);

            // No success factory is passed here, so the converter's default builds the success
            // response.
            return _resultConverter.Convert<ContactDetailsResult, ContactModel>(this,
                result,
                r => Mapper.Map<ContactDto, ContactModel>(r.Contact));
        }
    }
}
