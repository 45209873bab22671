using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Organizations;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Models.Collection;
using ValvoVex.DMZ.WebApi.Models.Organizations;
using Microsoft.Web.Http;
using Swagger.Net.Annotations;
using System;
using System.Linq;
using System.Net;
using System.Web.Http;
using System.Web.Http.Description;

namespace ValvoVex.DMZ.WebApi.Controllers
{
	/// <summary>
	/// Versioned under the route prefix, so the list endpoint answers at api/v1.0/organizations and
	/// one organization at api/v1.0/organizations/5.
	/// </summary>
	[ApiVersion("1.0")]
	[RoutePrefix("api/v{version:apiVersion}/organizations")]
	public class OrganizationsController : ApiController
	{
		/// <summary>
		/// There is one handler per request and result pair. Each endpoint only maps the request,
		/// calls its handler, and hands the result to _resultConverter.
		/// </summary>
		private readonly IRequestHandler<OrgAddRequest, OrgInfoResult> _orgAddHandler;
		private readonly IRequestHandler<OrgDeleteRequest, HasErrorResult> _orgDeleteHandler;
		private readonly IRequestHandler<OrgUpdateUiConfigurationRequest, OrgUpdateUiConfigurationResult> _orgUpdateUiConfigurationHandler;
		private readonly IRequestHandler<OrgUpdateMaxUserCountsRequest, OrgUpdateUserCountsResult> _orgUpdateMaxUserCountsHandler;
		private readonly IRequestHandler<OrgUpdatePackageAccessRequest, OrgUpdatePackageAccessResult> _orgUpdatePackageAccessHandler;
		private readonly IRequestHandler<OrgUpdateAdminPasswordResetSettingsRequest, OrgUpdateAdminPasswordResetSettingsResult> _orgUpdateAdminPasswordResetSettingsHandler;
		private readonly IRequestHandler<OrgInfoRequest, OrgInfoResult> _orgInfoHandler;
		private readonly IRequestHandler<GetOrgListRequest, GetOrgListResult> _orgListHandler;
		private readonly IRequestHandler<UpdateOrgRequest, OrgInfoResult> _orgUpdateHandler;
		/// <summary>
		/// This builds every HTTP response in the controller from the handler result, so status
		/// codes such as 404 or the warning codes are not set in this class.
		/// </summary>
		private readonly IRequestResultConverter _resultConverter;

		public OrganizationsController(
			IRequestHandler<OrgAddRequest, OrgInfoResult> orgAddHandler,
			IRequestHandler<OrgDeleteRequest, HasErrorResult> orgDeleteHandler,
			IRequestHandler<OrgUpdateUiConfigurationRequest, OrgUpdateUiConfigurationResult> orgUpdateUiConfigurationHandler,
			IRequestHandler<OrgUpdateMaxUserCountsRequest, OrgUpdateUserCountsResult> orgUpdateMaxUserCountsHandler,
			IRequestHandler<OrgUpdatePackageAccessRequest, OrgUpdatePackageAccessResult> orgUpdatePackageAccessHandler,
			IRequestHandler<OrgUpdateAdminPasswordResetSettingsRequest, OrgUpdateAdminPasswordResetSettingsResult> orgUpdateAdminPasswordResetSettingsHandler,
			IRequestHandler<OrgInfoRequest, OrgInfoResult> orgInfoHandler,
			IRequestHandler<UpdateOrgRequest, OrgInfoResult> orgUpdateHandler,
			IRequestHandler<GetOrgListRequest, GetOrgListResult> orgListHandler,
			IRequestResultConverter resultConverter)
		{
			_orgAddHandler = orgAddHandler;
			_orgUpdateUiConfigurationHandler = orgUpdateUiConfigurationHandler;
			_orgUpdateMaxUserCountsHandler = orgUpdateMaxUserCountsHandler;
			_orgUpdatePackageAccessHandler = orgUpdatePackageAccessHandler;
			_orgUpdateAdminPasswordResetSettingsHandler = orgUpdateAdminPasswordResetSettingsHandler;
			_orgInfoHandler = orgInfoHandler;
			_orgUpdateHandler = orgUpdateHandler;
			_orgListHandler = orgListHandler;
			_orgDeleteHandler = orgDeleteHandler;
			_resultConverter = resultConverter;
		}

		/// <summary>
		/// Returns the Organization object with the specified id. Only the attributes supplied in the Json Load are changed. All other attributes retain their existing value.
		/// </summary>
		/// <remarks>
		/// Additional info from product: Organizations may be highly classified based on business need, for example a separation of easier and harder push, pull, and encryption policies divided by Information Security level.
		///
		/// Built-in fields are any of the database fields in the Organizations table. The ORG_BILLTRACKCODE and ORG_DEFAULTHOMEDIR are 2 examples. The supplied NewValue (in a JSON array format) ex: &quot;50% of X Dept charges&quot;, &quot;ProjectY&quot;, or &quot;home/MyDefaultDirectory&quot; would supersede the pre-existing value.
		///
		/// Data needs to be left/notated in either decimal, array, true/false, or text formats appropriate to the table. They also have to be valid business rule values to pass validation checks.
		///
		/// </remarks>
		/// <httpCodes>
		/// <Choice code="200">Successful operation.</Choice>
		/// <Choice code="207">Successful operation with warnings.</Choice>
		/// <Choice code="400">Input parameter not valid.</Choice>
		/// <Choice code="404">Organization not found.</Choice>
		/// </httpCodes>
		/// <summary>
		/// Organization attributes
		/// </summary>
		/// <returns cref="OrgDetailedModel"/>
		[HttpPatch]
		[Route("{orgId}", Name = "OrganizationEdit")]
		[ResponseType(typeof(OrgDetailedModel))]
		public IHttpActionResult Patch(
			int orgId,
			[FromBody] OrgPatchModel body)
		{
			// This uses AutoMapper's static Mapper, so the OrgPatchModel to UpdateOrgRequest map
			// must be in the global configuration before the first request.
			var updateRequest = Mapper.Map<OrgPatchModel, UpdateOrgRequest>(body);
			// The id from the route is assigned after mapping, so it always replaces any OrgId the
			// mapping produced from the body.
			updateRequest.OrgId = orgId;
			var result = _orgUpdateHandler.Handle(updateRequest);

			// The response body comes from the OrgInfo the handler returns, not from the patch
			// body. It shows the organization as the handler reports it after the update.
			return _resultConverter.Convert(this, result, r => Mapper.Map<OrgInfoDto, OrgDetailedModel>(r.OrgInfo));
		}

		/// <summary>
		/// Retrieves the organization detailed info for the specified organization id
		/// </summary>
		/// <returns cref="OrgDetailedModel"/>
		[ResponseType(typeof(OrgDetailedModel))]
		[Route("{OrgId}", Name = "OrganizationInfo")]
		public IHttpActionResult Get(
			[FromUri] OrgRequest orgRequest)
		{
			// Custom fields are loaded only here and not in the list. The detailed model for a
			// single organization carries them, and SimpleOrgModel items do not.
			var request = new OrgInfoRequest(orgRequest.OrgId, includeAllFields: true);

			var result = _orgInfoHandler.Handle(request);
			return _resultConverter.Convert(this, result, r => Mapper.Map<OrgInfoDto, OrgDetailedModel>(r.OrgInfo));
		}

		/// <summary>
		/// Returns the list of Organizations.
		/// </summary>
		/// <remarks>
		/// Additional Info from product: Administrative users have the ability to modify org level settigs without LMC to improve ease-of-use...
		/// </remarks>
		/// <httpCodes>
		/// <Choice code="200">Successful operation.</Choice>
		/// </httpCodes>
		/// <summary>
		/// Organization info
		/// </summary>
		/// <returns cref="PagedModel{SimpleOrgModel}"/>
		[ResponseType(typeof(PagedModel<SimpleOrgModel>))]
		[Route("", Name = "OrgList")]
		public IHttpActionResult Get(
			[FromUri] GetOrgListRequest request)
		{
			// A list request with no query values can bind as null. Replacing it with a default
			// GetOrgListRequest means the handler never receives null.
			request = request ?? new GetOrgListRequest();

			var result = _orgListHandler.Handle(request);

			// ConvertPaged takes r.Orgs as the page items and maps each OrgInfoDto to a
			// SimpleOrgModel separately. Paging values come from the result, not from this method.
			return _resultConverter.ConvertPaged(
				this,
				result,
				r => r.Orgs,
				Mapper.Map<OrgInfoDto, SimpleOrgModel>);
		}

		/// <summary>
		/// Create and Returns a new Organization.
		/// </summary>
		/// <remarks>
		/// Additional info from product: Organizations may be highly classified based on business need, for example a separation of easier and harder push, pull, and encryption policies divided by Information Security level.
		///
		/// Built-in fields are any of the database fields in the Organizations table. The ORG_BILLTRACKCODE and ORG_DEFAULTHOMEDIR are 2 examples. The supplied NewValue (in a JSON array format) ex: &quot;50% of X Dept charges&quot;, &quot;ProjectY&quot;, or &quot;home/MyDefaultDirectory&quot; would supersede the pre-existing value.
		///
		/// Data needs to be left/notated in either decimal, array, true/false, or text formats appropriate to the table. They also have to be valid business rule values to pass validation checks.
		///
		/// </remarks>
		/// <httpCodes>
		/// <Choice code="201">Created </Choice>
		/// <Choice code="400">Input parameter not valid.</Choice>
		/// </httpCodes>
		/// <summary>
		/// Organization attributes
		/// </summary>
		/// <returns cref="OrgDetailedModel"/>
		[Route("", Name = "OrganizationAdd")]
		[SwaggerResponseRemoveDefaults]
		[SwaggerResponse(HttpStatusCode.Created, null, typeof(OrgDetailedModel))]
		public IHttpActionResult Post(
			OrgAddModel body)
		{
			// The add request is built only from the body. Unlike the update endpoints, no route
			// id is set, so the new id comes from the handler's OrgInfo.
			var request = Mapper.Map<OrgAddModel, OrgAddRequest>(body);
			var result = _orgAddHandler.Handle(request);

			// The last argument replaces the default success response with 201 Created carrying
			// the mapped model. The location passed is an empty string, so the response names no
			// URI for the new organization.
			return _resultConverter.Convert(
				this,
				result,
				r => Mapper.Map<OrgInfoDto, OrgDetailedModel>(r.OrgInfo),
				model => Created(string.Empty, model));
		}

		/// <summary>
		/// Updates interface configuration of an Organization for the specified org id. Only the attributes supplied in the Json Load are changed. To change an attribute to a blank value, specifiy with an empty string. All other attributes retain their existing value.
		/// </summary>
		/// <httpCodes>
		/// <Choice code="200">Successful operation.</Choice>
		/// <Choice code="206">Successful operation with warnings.</Choice>
		/// <Choice code="400">Input parameter not valid.</Choice>
		/// <Choice code="404">Organization not found.</Choice>
		/// </httpCodes>
		/// <summary>
		/// Update organization configuration specified attributes
		/// </summary>
		[HttpPost]
		[Route("{OrgId}/interfaceconfiguration", Name = "UpdateOrganizationInterfaceConfiguration")]
		[ResponseType(typeof(OrgUiConfigurationModel))]
		public IHttpActionResult UpdateUiConfiguration(int orgId, [FromBody] OrgUiConfigurationModel body)
		{
			// The route token is {OrgId} while the parameter is orgId. Web API matches route
			// values without regard to case, so the id still binds. As in the other update
			// endpoints, it is set after mapping so it always replaces any OrgId mapped from the
			// body.
			var updateRequest = Mapper.Map<OrgUiConfigurationModel, OrgUpdateUiConfigurationRequest>(body);
			updateRequest.OrgId = orgId;
			var result = _orgUpdateUiConfigurationHandler.Handle(updateRequest);

			// The response reflects the configuration the handler returns. Attributes left out of
			// the request appear with their stored values rather than missing.
			return _resultConverter.Convert(this, result, r => Mapper.Map<OrgUiConfigurationDto, OrgUiConfigurationModel>(r.OrgUiConfiguration));
		}

		/// <summary>
		/// Updates user count limits of an Organization for the specified org id.  Only the attributes supplied in the Json Load are changed. To change an attribute to a blank value, specifiy with an empty string. All other attributes retain their existing value.
		/// </summary>
		/// <httpCodes>
		/// <Choice code="200">Successful operation.</Choice>
		/// <Choice code="206">Successful operation with warnings.</Choice>
		/// <Choice code="400">Input parameter not valid.</Choice>
		/// <Choice code="404">Organization not found.</Choice>
		/// </httpCodes>
		/// <summary>
		/// Update organization max user count settings
		/// </summary>
		[HttpPost]
		[Route("{orgId}/maxusercounts", Name = "UpdateOrganizationMaxUserCount")]
		[ResponseType(typeof(OrgMaxUserCountsModel))]
		public IHttpActionResult UpdateOrgMaxUserCounts(int orgId, [FromBody] OrgMaxUserCountsModel body)
		{
			var updateRequest = Mapper.Map<OrgMaxUserCountsModel, OrgUpdateMaxUserCountsRequest>(body);
			updateRequest.OrgId = orgId;
			var result = _orgUpdateMaxUserCountsHandler.Handle(updateRequest);

			return _resultConverter.Convert(this, result, r => Mapper.Map<OrgMaxUserCountsDto, OrgMaxUserCountsModel>(r.OrgMaxUserCounts));
		}

		/// <summary>
		/// Updates the PackageAccess of an Organization for the specified org id.  Only the attributes supplied in the Json Load are changed. To change an attribute to a blank value, specifiy with an empty string. All other attributes retain their existing value.
		/// </summary>
		/// <httpCodes>
		/// <Choice code="200">Successful operation.</Choice>
		/// <Choice code="206">Successful operation with warnings.</Choice>
		/// <Choice code="400">Input parameter not valid.</Choice>
		/// <Choice code="404">Organization not found.</Choice>
		/// </httpCodes>
		/// <summary>
		/// Update organization package access settings
		/// </summary>
		[HttpPost]
		[Route("{orgId}/packageaccess", Name = "UpdateOrganizationPackageAccessSettings")]
		[ResponseType(typeof(OrgPackageAccessModel))]
		public IHttpActionResult UpdatePackageAccessSettings(int orgId, [FromBody] OrgPackageAccessUpdateModel body)
		{
			// The input and output types differ. OrgPackageAccessUpdateModel is read from the
			// body, while OrgPackageAccessModel is returned, built from the handler's
			// OrgAdminPackageAccessSettings.
			var updateRequest = Mapper.Map<OrgPackageAccessUpdateModel, OrgUpdatePackageAccessRequest>(body);
			updateRequest.OrgId = orgId;
			var result = _orgUpdatePackageAccessHandler.Handle(updateRequest);

			return _resultConverter.Convert(
				this,
				result,
				r => Mapper.Map<OrgAdminPackageAccessSettingsDto, OrgPackageAccessModel>(r.OrgAdminPackageAccessSettings));
		}

		/// <summary>
		/// Updates the PasswordReset of an Organization for the specified org id.  Only the attributes supplied in the Json Load are changed. To change an attribute to a blank value, specifiy with an empty string. All other attributes retain their existing value.
		/// </summary>
		/// <httpCodes>
		/// <Choice code="200">Successful operation.</Choice>
		/// <Choice code="206">Successful operation with warnings.</Choice>
		/// <Choice code="400">Input parameter not valid.</Choice>
		/// <Choice code="404">Organization not found.</Choice>
		/// </httpCodes>
		/// <summary>
		/// Update organization admin password reset settings
		/// </summary>
		[HttpPost]
		[Route("{orgId}/passwordreset", Name = "UpdateAdminPasswordResetSettings")]
		[ResponseType(typeof(OrgAdminPasswordResetSettingsModel))]
		public IHttpActionResult UpdateAdminPasswordResetSettings(int orgId, [FromBody] OrgAdminPasswordResetSettingsModel body)
		{
			// The body model is both the input type and the response type, but the response is
			// still mapped from the handler result. Fields the caller omitted come back filled in.
			var updateRequest = Mapper.Map<OrgAdminPasswordResetSettingsModel, OrgUpdateAdminPasswordResetSettingsRequest>(body);
			updateRequest.OrgId = orgId;
			var result = _orgUpdateAdminPasswordResetSettingsHandler.Handle(updateRequest);

			return _resultConverter.Convert(
				this,
				result,
				r => Mapper.Map<OrgAdminPasswordResetSettingsDto, OrgAdminPasswordResetSettingsModel>(r.OrgAdminPasswordResetSettings));
		}
	}
}
