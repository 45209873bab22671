using ValvoVex.DMZ.Application.Contracts.Auth;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.SingleSignon;
using ValvoVex.DMZ.Application.Contracts.Organizations;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.WebApi.Models.Collection;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger;
using System;
using System.Net;
using System.Web.Http;
using System.Web.Http.Description;
using AutoMapper;
using Microsoft.Web.Http;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.WebApi.Models.Settings.Security.SingleSignon;
using Swagger.Net.Annotations;

namespace ValvoVex.DMZ.WebApi.Controllers
{
    /// <summary>
    /// Endpoints for acting as an organization administrator and for listing that organization's
    /// identity providers. Every action documents 500 and 403 error responses.
    /// </summary>
    [ApiVersion("1.0")]
    [RoutePrefix("api/v{version:apiVersion}/auth")]
    [TransferErrorResponse(HttpStatusCode.InternalServerError)]
    [TransferErrorResponse(HttpStatusCode.Forbidden)]
    public class AuthController : ApiController
    {
        private readonly SILGlobals _globals;
        private readonly IRequestHandler<OrgRequest, ActAsAdminResult> _actAsAdminHandler;
        private readonly IRequestHandler<IdentityProvidersListRequest, IdentityProvidersListResult> _getIdentityProvidersHandler;
        private readonly IRequestResultConverter _resultConverter;

        public AuthController(SILGlobals globals, 
                              IRequestHandler<OrgRequest, ActAsAdminResult> actAsAdminHandler,
                              IRequestHandler<IdentityProvidersListRequest, IdentityProvidersListResult> getIdentityProvidersHandler,
                              IRequestResultConverter resultConverter)
        {
            _globals = globals;
            _actAsAdminHandler = actAsAdminHandler;
            _getIdentityProvidersHandler = getIdentityProvidersHandler;
            _resultConverter = resultConverter;
        }

        /// <summary>
        /// Act an administrator user.
        /// </summary>
        /// <header name="Authorization">
        /// Authenticates with a Bearer token. Pass in /Token endpoint to retrieve the access token.
        /// </header>
        /// <request>
        ///   <usageNotes>
        ///     In the request body, specify the Organization ID to Act As.
        ///     This will fail with an error if the current user already has full admin privileges,
        ///     the "act as" ability was previously turned off, or the destination org is disabled.
        ///   </usageNotes>
        /// </request>
        /// <response is="ActAsAdminDto">
        /// </response>
        /// <statusCode code="200" condition="If returning the act as admin successfully." />
        /// <errorResponse statusCode="400">If the request is invalid.</errorResponse>
        /// <errorResponse statusCode="401">If the credential is not valid.</errorResponse>
        /// <errorResponse statusCode="403">If the user is not authorized to act as admin.</errorResponse>
        /// <errorResponse statusCode="404">If the specified user is not found.</errorResponse>
        /// <errorResponse statusCode="422">If the input data is invalid.</errorResponse>
        [Route("actasadmin", Name = "ActAsAdmin")]
        [HttpPost]
        [SwaggerResponseRemoveDefaults]
        [SwaggerResponse(HttpStatusCode.OK, type: typeof(ActAsAdminDto))]
        public IHttpActionResult ActAsAdmin([FromBody] OrgRequest request)
        {
            // A missing body becomes an empty request, so the handler always gets a non-null
            // request and its default values decide the outcome.
            if (request is null)
            {
                request = new OrgRequest();
            }

            var result = _actAsAdminHandler.Handle(request);
            // On success the handler's ActAsAdmin value is mapped to ActAsAdminDto and returned
            // through Ok, giving 200.
            return _resultConverter.Convert<ActAsAdminResult, ActAsAdminDto>(this,
                                                     result, 
                                                     r => Mapper.Map<ActAsAdminDto, ActAsAdminDto>(r.ActAsAdmin),
                                                     Ok);
        }

        /// <summary>
        /// List all Identity Providers that are enabled and assigned for this org id
        /// </summary>
        [Route("identityproviders", Name = "IdentityProvidersList")]
        [HttpGet]
        [AllowAnonymous]
        [ResponseType(typeof(PagedModel<PublicIdPInformationModel>))]
        public IHttpActionResult IdentityProvidersList([FromUri] IdentityProvidersListRequest request)
        {
            // No query values leave the request null, so the defaults apply, as for a request
            // with none of them given.
            if (request is null)
            {
                request = new IdentityProvidersListRequest();
            }

            // An OrgId of -1 means the caller's own organization, e.g. -1 with OrgID "7" becomes
            // 7. Any other value, including 0, is passed through unchanged. An OrgID that is not
            // an integer is a bad request.
            if (request.OrgId == -1 && !int.TryParse(_globals.OrgID, out _))
            {
                return BadRequest();
            }
            request.OrgId = request.OrgId == -1 ? int.Parse(_globals.OrgID) : request.OrgId; // If -1 then use user's org
            var result = _getIdentityProvidersHandler.Handle(request);
            // This endpoint allows anonymous callers, so each IdPInformationDto is mapped to
            // PublicIdPInformationModel before it goes into the paged response.
            return _resultConverter.ConvertPaged<IdentityProvidersListResult, IdPInformationDto, PublicIdPInformationModel>(this,
                result,
                r =>
                    r.IdentityProviders,
                    Mapper.Map<IdPInformationDto, PublicIdPInformationModel>);
        }
    }
}
