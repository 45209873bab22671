/*
 * Returns an organization's public information to anonymous callers. When no orgId is supplied it
 * uses the configured organization, then maps the handler result to the public model through the
 * result converter.
 */
using System.Security;
using System.Web.Http;
using System.Web.Http.Description;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Organizations;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger;
using ValvoVex.DMZ.WebApi.Models.Organizations;
using Microsoft.Web.Http;
using System;
using System.Net;
using AutoMapper;

namespace ValvoVex.DMZ.WebApi.Controllers
{
  /// <summary>
  /// Web API that handles public org info requests.
  /// </summary>
  [ApiVersion("1.0")]
  [RoutePrefix("api/v{version:apiVersion}/info")]
  public class PublicOrganizationInfoController : ApiController
  {
    /// <summary>
    /// Holds configuration; here only its OrgID string is read, as the fallback organization id.
    /// </summary>
    private readonly SILGlobals _globals;
    private readonly IRequestHandler<OrgInfoRequest, OrgInfoResult> _publicOrgInfoHandler;
    private readonly IRequestResultConverter _resultConverter;

    /// <summary>
    /// PublicOrganizationInfoController constructor
    /// </summary>
    /// <param name="resultConverter"></param>
    /// <param name="globals">Used to determine the default OrgId</param>
    /// <param name="publicOrgInfoHandler"></param>
    public PublicOrganizationInfoController(SILGlobals globals,
      IRequestHandler<OrgInfoRequest, OrgInfoResult> publicOrgInfoHandler,
      IRequestResultConverter resultConverter)
    {
      _globals = globals;
      _publicOrgInfoHandler = publicOrgInfoHandler;
      _resultConverter = resultConverter;
    }
    
    [ResponseType(typeof(PublicOrgModel))]
    [Route("", Name = "PublicOrgInfo")]
    [AllowAnonymous]
    [TransferErrorResponse(HttpStatusCode.InternalServerError)]
    public IHttpActionResult Get([FromUri] int orgId = -1)
    {
      // A caller who sends -1 explicitly gets the same fallback. Int32.Parse throws if the
      // configured OrgID is not a valid integer, for example "12" gives 12 but "" throws a
      // FormatException.
      orgId = orgId == -1 ? Int32.Parse(_globals.OrgID) : orgId;
      var getPublicOrgInfoRequest = new OrgInfoRequest(orgId, false);

      var result = _publicOrgInfoHandler.Handle(getPublicOrgInfoRequest);

      // The converter's generic types are inferred from the result and from the lambda that maps
      // OrgInfo to PublicOrgModel.
      return _resultConverter.Convert(this, result, r => Mapper.Map<OrgInfoDto, PublicOrgModel>(r.OrgInfo));
    }
  }
}
