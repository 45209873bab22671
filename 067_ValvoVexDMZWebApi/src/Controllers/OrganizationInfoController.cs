/*
 * Exposes an anonymous, versioned GET that returns public organization details. The query's orgId
 * is wrapped in an OrgRequest and passed to the injected handler. The handler's result and a
 * mapping function then go to the injected converter, which builds the HTTP response.
 */
using System;
using System.Net;
using System.Web.Http;
using System.Web.Http.Description;
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Org;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger;
using Microsoft.Web.Http;

namespace ValvoVex.DMZ.WebApi.Controllers
{
    [ApiVersion("1.0")]
    [RoutePrefix("api/v{version:apiVersion}/info")]
    public class OrganizationInfoController : ApiController
    {
        private readonly IRequestHandler<OrgRequest, PublicOrgInfoResult> _publicOrgInfoHandler;
        private readonly IRequestResultConverter _resultConverter;

        public OrganizationInfoController(IRequestHandler<OrgRequest, PublicOrgInfoResult> publicOrgInfoHandler,
            IRequestResultConverter resultConverter)
        {
            _publicOrgInfoHandler = publicOrgInfoHandler;
            _resultConverter = resultConverter;
        }

        [Route("", Name = "OrgInfo")]
        [ResponseType(typeof(OrgInfoDto))]
        [TransferErrorResponse(HttpStatusCode.InternalServerError)]
        [AllowAnonymous]
        public IHttpActionResult Get([FromUri]string orgId = "")
        {
            // An omitted orgId arrives as an empty string rather than null and is passed through
            // unchanged.
            PublicOrgInfoResult orgInfoResult = _publicOrgInfoHandler.Handle(new OrgRequest(orgId));
            // The lambda ignores its argument r and maps the captured orgInfoResult.OrgInfo
            // instead.
            return _resultConverter.Convert(this, orgInfoResult, r => Mapper.Map<OrgInfoDto, OrgInfoDto>(orgInfoResult.OrgInfo), null);
        }
    }
}
