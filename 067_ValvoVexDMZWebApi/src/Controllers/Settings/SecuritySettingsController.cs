/*
 * Exposes HTTP endpoints under the versioned security-settings prefix for remote access rules,
 * account expiration policies, password permissions and password aging policies. Each action turns
 * its input into an application request and passes it to its own injected handler. Body models are
 * translated through AutoMapper, while the list actions and the password-permissions action take
 * the request object bound straight from the query string or body. The handler's result then goes
 * to the shared result converter along with a projection into an API model, and the converter
 * builds the HTTP response. Add actions also supply a factory that wraps the model in a 201
 * Created, and list actions use the paged conversion that maps each item. The controller keeps no
 * state beyond its injected dependencies.
 */
using System.Web.Http;
using System.Web.Http.Description;
using Microsoft.Web.Http;
using Swagger.Net.Annotations;
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.RemoteAccess;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.UserAuth;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.Password;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Models.Collection;
using ValvoVex.DMZ.WebApi.Models.Settings.Security.RemoteAccess;
using ValvoVex.DMZ.WebApi.Models.Settings.Security.UserAuth;
using ValvoVex.DMZ.WebApi.Models.Settings.Security.Password;

namespace ValvoVex.DMZ.WebApi.Controllers.Settings
{
    /// <summary>
    /// The apiVersion constraint in the prefix ties these routes to version 1.0, so a path reads
    /// like api/v1.0/settings/security/password/aging.
    /// </summary>
    [ApiVersion("1.0")]
    [RoutePrefix("api/v{version:apiVersion}/settings/security")]
    public class SecuritySettingsController : ApiController
    {
        /// <summary>
        /// Each of the eight handler fields is used by exactly one action; this one backs
        /// RemoteAccessRuleAdd.
        /// </summary>
        private readonly IRequestHandler<RemoteAccessRuleAddRequest, RemoteAccessRuleAddResult> _remoteAccessDefaultRuleAddHandler;
        private readonly IRequestHandler<ExpirationPolicyAddRequest, ExpirationPolicyAddResult> _expirationPolicyAddHandler;
        private readonly IRequestHandler<ExpirationPoliciesListRequest, ExpirationPoliciesListResult> _expirationPolicyListHandler;
        private readonly IRequestHandler<UserClassExpirationPolicyPatchRequest, UserClassExpirationPolicyPatchResult> _userClassExpirationPolicyPatchHandler;
        private readonly IRequestHandler<PasswordPermissionsUpdateRequest, PasswordPermissionsUpdateResult> _passwordPermissionsUpdateHandler;
        private readonly IRequestHandler<PasswordAgingPoliciesListRequest, PasswordAgingPoliciesListResult> _passwordAgingPolicyListHandler;
        private readonly IRequestHandler<PasswordAgingPolicyAddRequest, PasswordAgingPolicyAddResult> _passwordAgingPolicyAddHandler;
        private readonly IRequestHandler<UserClassPasswordAgingPolicyPatchRequest, UserClassPasswordAgingPolicyPatchResult> _userClassPasswordAgingPolicyPatchHandler;
        /// <summary>
        /// Shared by every action to turn a handler result into an IHttpActionResult; the
        /// controller itself never inspects whether a result succeeded.
        /// </summary>
        private readonly IRequestResultConverter _resultConverter;

        /// <summary>
        /// All nine dependencies are stored as given, with no null checks, so each closed
        /// IRequestHandler type has to be resolvable for the controller to be built.
        /// </summary>
        public SecuritySettingsController(IRequestHandler<RemoteAccessRuleAddRequest, RemoteAccessRuleAddResult> remoteAccessDefaultRuleAddHandler,
            IRequestHandler<ExpirationPolicyAddRequest, ExpirationPolicyAddResult> expirationPolicyAddHandler,
            IRequestHandler<ExpirationPoliciesListRequest, ExpirationPoliciesListResult> expirationPolicyListHandler,
            IRequestHandler<UserClassExpirationPolicyPatchRequest, UserClassExpirationPolicyPatchResult> userClassExpirationPolicyPatchHandler,
            IRequestHandler<PasswordPermissionsUpdateRequest, PasswordPermissionsUpdateResult> passwordPermissionsUpdateHandler,
            IRequestHandler<PasswordAgingPoliciesListRequest, PasswordAgingPoliciesListResult> passwordAgingPolicyListHandler,
            IRequestHandler<PasswordAgingPolicyAddRequest, PasswordAgingPolicyAddResult> passwordAgingPolicyAddHandler,
            IRequestHandler<UserClassPasswordAgingPolicyPatchRequest, UserClassPasswordAgingPolicyPatchResult> userClassPasswordAgingPolicyPatchHandler,
            IRequestResultConverter resultConverter)
        {
            _remoteAccessDefaultRuleAddHandler = remoteAccessDefaultRuleAddHandler;
            _expirationPolicyAddHandler = expirationPolicyAddHandler;
            _expirationPolicyListHandler = expirationPolicyListHandler;
            _userClassExpirationPolicyPatchHandler = userClassExpirationPolicyPatchHandler;
            _passwordPermissionsUpdateHandler = passwordPermissionsUpdateHandler;
            _passwordAgingPolicyListHandler = passwordAgingPolicyListHandler;
            _passwordAgingPolicyAddHandler = passwordAgingPolicyAddHandler;
            _userClassPasswordAgingPolicyPatchHandler = userClassPasswordAgingPolicyPatchHandler;
            _resultConverter = resultConverter;
        }

        /// <summary>
        /// With no HTTP verb attribute and a name that starts with no verb prefix, Web API's
        /// convention makes this a POST action.
        /// </summary>
        [Route("remoteaccess/rules", Name = "RemoteAccessRuleAdd")]
        [SwaggerResponseRemoveDefaults]
        [SwaggerResponse(System.Net.HttpStatusCode.Created, type: typeof(RemoteAccessRuleModel))]
        public IHttpActionResult RemoteAccessRuleAdd(RemoteAccessRuleAddModel body)
        {
            // Uses the static AutoMapper configuration, so a map from this API model to the
            // request type has to exist there.
            var request = Mapper.Map<RemoteAccessRuleAddModel, RemoteAccessRuleAddRequest>(body);
            var result = _remoteAccessDefaultRuleAddHandler.Handle(request);

            // The first lambda picks the created rule out of the result and maps it to the API
            // model; the second builds a 201 Created from that model with an empty location
            // string.
            return _resultConverter.Convert(this, result,
                r => Mapper.Map<RemoteAccessRuleDto, RemoteAccessRuleModel>(r.RemoteAccessRule),
                model => Created(string.Empty, model));
        }

        /// <summary>
        /// Shares its path with GetListExpirationPolicies and is told apart by verb: it is POST by
        /// convention, since it has no verb attribute and its name has no verb prefix.
        /// </summary>
        [Route("userauth/expiration/policies", Name = "ExpirationPolicyAdd")]
        [SwaggerResponseRemoveDefaults]
        [SwaggerResponse(System.Net.HttpStatusCode.Created, type: typeof(ExpirationPolicyModel))]
        public IHttpActionResult ExpirationPolicyAdd(ExpirationPolicyAddModel body)
        {
            var request = Mapper.Map<ExpirationPolicyAddModel, ExpirationPolicyAddRequest>(body);
            var result = _expirationPolicyAddHandler.Handle(request);

            return _resultConverter.Convert(this, result,
                r => Mapper.Map<ExpirationPolicyDto, ExpirationPolicyModel>(r.ExpirationPolicy),
                model => Created(string.Empty, model));
        }

        /// <summary>
        /// Follows the same map, handle and convert sequence as the add actions, but under PATCH
        /// and with no response factory, which leaves the choice of success response to the
        /// converter.
        /// </summary>
        [HttpPatch]
        [Route("userauth/expiration", Name = "AccountExpirationPolicyUpdate")]
        [ResponseType(typeof(UserClassExpirationPolicyModel))]
        public IHttpActionResult AccountExpirationPolicyUpdate(UserClassExpirationPolicyPatchModel body)
        {
            var request = Mapper.Map<UserClassExpirationPolicyPatchModel, UserClassExpirationPolicyPatchRequest>(body);
            var result = _userClassExpirationPolicyPatchHandler.Handle(request);

            return _resultConverter.Convert(this, result,
                r => Mapper.Map<UserClassExpirationPolicyDto, UserClassExpirationPolicyModel>(r.UserClassExpirationPolicy));
        }

        /// <summary>
        /// Request properties bind from the query string rather than the body.
        /// </summary>
        [HttpGet]
        [Route("userauth/expiration/policies", Name = "ListExpirationPolicies")]
        [ResponseType(typeof(PagedModel<SimpleExpirationPolicyModel>))]
        public IHttpActionResult GetListExpirationPolicies([FromUri]ExpirationPoliciesListRequest request)
        {
            // Replaces a null binding with a fresh request so the handler always receives an
            // instance.
            request = request ?? new ExpirationPoliciesListRequest();
            var result = _expirationPolicyListHandler.Handle(request);

            // ConvertPaged takes a selector for the collection inside the result and a per-item
            // mapper passed as a method group; the documented body is a PagedModel of the simple
            // models.
            return _resultConverter.ConvertPaged(this, result,
                r => r.ExpirationPolicies,
                Mapper.Map<ExpirationPolicyDto, SimpleExpirationPolicyModel>);
        }

        /// <summary>
        /// Unlike the other write actions, the application request is bound straight from the body
        /// with no API-model mapping, and a missing body falls back to an empty request.
        /// </summary>
        [HttpPost]
        [Route("password/permissions", Name = "UpdatePasswordPermissions")]
        [ResponseType(typeof(PasswordPermissionsModel))]
        public IHttpActionResult UpdatePasswordPermissions(PasswordPermissionsUpdateRequest request)
        {
            request = request ?? new PasswordPermissionsUpdateRequest();
            var result = _passwordPermissionsUpdateHandler.Handle(request);

            return _resultConverter.Convert(this, result,
                r => Mapper.Map<PasswordPermissionsDto, PasswordPermissionsModel>(r.PasswordPermissions));
        }

        /// <summary>
        /// Follows the same pattern as GetListExpirationPolicies, but for password aging policies
        /// and their handler.
        /// </summary>
        [HttpGet]
        [Route("password/aging/policies", Name = "ListPasswordAgingPolicies")]
        [ResponseType(typeof(PagedModel<SimplePasswordAgingPolicyModel>))]
        public IHttpActionResult GetListPasswordAgingPolicies([FromUri]PasswordAgingPoliciesListRequest request)
        {
            request = request ?? new PasswordAgingPoliciesListRequest();
            var result = _passwordAgingPolicyListHandler.Handle(request);

            return _resultConverter.ConvertPaged(this, result,
                r => r.PasswordAgingPolicies,
                Mapper.Map<PasswordAgingPolicyDto, SimplePasswordAgingPolicyModel>);
        }

        /// <summary>
        /// Is POST by the same convention as the other add actions, and shares its path with
        /// GetListPasswordAgingPolicies, which is chosen by verb.
        /// </summary>
        [Route("password/aging/policies", Name = "PasswordAgingPolicyAdd")]
        [SwaggerResponseRemoveDefaults]
        [SwaggerResponse(System.Net.HttpStatusCode.Created, type: typeof(PasswordAgingPolicyModel))]
        public IHttpActionResult PasswordAgingPolicyAdd(PasswordAgingPolicyAddModel body)
        {
            var request = Mapper.Map<PasswordAgingPolicyAddModel, PasswordAgingPolicyAddRequest>(body);
            var result = _passwordAgingPolicyAddHandler.Handle(request);

            // Responds like the other add actions: the created policy is mapped and wrapped in 201
            // Created with an empty location string.
            return _resultConverter.Convert(this, result,
                r => Mapper.Map<PasswordAgingPolicyDto, PasswordAgingPolicyModel>(r.PasswordAgingPolicy),
                model => Created(string.Empty, model));
        }

        /// <summary>
        /// Mirrors AccountExpirationPolicyUpdate for password aging, with the success response
        /// again left to the converter.
        /// </summary>
        [HttpPatch]
        [Route("password/aging", Name = "AccountPasswordAgingPolicyUpdate")]
        [ResponseType(typeof(UserClassPasswordAgingPolicyModel))]
        public IHttpActionResult AccountPasswordAgingPolicyUpdate(UserClassPasswordAgingPolicyPatchModel body)
        {
            var request = Mapper.Map<UserClassPasswordAgingPolicyPatchModel, UserClassPasswordAgingPolicyPatchRequest>(body);
            var result = _userClassPasswordAgingPolicyPatchHandler.Handle(request);

            return _resultConverter.Convert(this, result,
                r => Mapper.Map<UserClassPasswordAgingPolicyDto, UserClassPasswordAgingPolicyModel>(r.UserClassPasswordAgingPolicy));
        }

    }
}
