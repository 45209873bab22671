/*
 * Exposes versioned HTTP endpoints for an organization's keys, key rotation, key rotation
 * estimate, passphrase and key rotation reminder. Every action follows the same path: it builds or
 * binds a request object, passes it to the one injected handler for that request type, and hands
 * the handler's result to a shared result converter that produces the HTTP response. Most actions
 * return the handler result as the body unchanged. The keys listing returns a paged body with each
 * item mapped to a public model, and passphrase validation returns no projected body. The only
 * state is the set of handler references, assigned once in the constructor and only read
 * afterwards.
 */
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.Application.Contracts.Organizations;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger;
using ValvoVex.DMZ.WebApi.Models.Collection;
using ValvoVex.DMZ.WebApi.Models.Organizations.KeyManagement;
using Microsoft.Web.Http;
using Swagger.Net.Annotations;
using System;
using System.Web.Http;
using ValvoVex.DMZ.Application.Contracts.Result;
using System.Net.Http;
using System.Web.Http.Description;

namespace ValvoVex.DMZ.WebApi.Controllers
{
    /// <summary>
    /// Every route below is prefixed with api/v{version}/organizations, with the version taken from
    /// the URL segment. IgnoreApi keeps these actions out of the API explorer, so generated API
    /// descriptions do not list them.
    /// </summary>
    [ApiVersion("1.0")]
    [RoutePrefix("api/v{version:apiVersion}/organizations")]
    [ApiExplorerSettings(IgnoreApi = true)]
    public class KeyManagementController : ApiController
    {
        /// <summary>
        /// Each field holds the handler for one request/result pair. Every field is readonly and
        /// assigned only in the constructor. Each action calls exactly one of these handlers.
        /// </summary>
        private readonly IRequestHandler<GetOrgKeysRequest, GetOrgKeysResult> _orgKeysHandler;
        private readonly IRequestHandler<GetKeyRotationStatusRequest, KeyRotationStatusResult> _keyRotationStatusHandler;
        private readonly IRequestHandler<BeginKeyRotationEstimateRequest, KeyRotationStatusResult> _beginKeyRotationEstimateHandler;
        private readonly IRequestHandler<RemoveKeyRotationEstimateRequest, HasErrorResult> _removeKeyRotationEstimateHandler;
        private readonly IRequestHandler<GetRandomOrgPassphraseRequest, RandomOrgPassphraseResult> _randomOrgPassphraseHandler;
        private readonly IRequestHandler<ValidateOrgKeyPassphraseRequest, HasErrorResult> _validateOrgKeyPassphraseHandler;
        private readonly IRequestHandler<BeginKeyRotationRequest, KeyRotationStatusResult> _beginKeyRotationHandler;
        private readonly IRequestHandler<PauseKeyRotationRequest, KeyRotationStatusResult> _pauseKeyRotationHandler;
        private readonly IRequestHandler<ResumeKeyRotationRequest, KeyRotationStatusResult> _resumeKeyRotationHandler;
        private readonly IRequestHandler<SetRotationScheduleRequest, KeyRotationStatusResult> _setRotationScheduleHandler;
        private readonly IRequestHandler<RemoveKeyRotationStatusRequest, HasErrorResult> _removeKeyRotationStatusHandler;
        private readonly IRequestHandler<OrgRequest, KeyRotationReminderResult> _getKeyRotationReminderHandler;
        private readonly IRequestHandler<SetKeyRotationReminderRequest, KeyRotationReminderResult> _setKeyRotationReminderHandler;
        /// <summary>
        /// Turns a handler result into an IHttpActionResult. Every action passes the controller
        /// itself as the first argument, so the converter can build responses in the context of the
        /// current request.
        /// </summary>
        private readonly IRequestResultConverter _resultConverter;

        /// <summary>
        /// The dependency container supplies every handler and the converter. The constructor
        /// stores them without checking for null, so a missing registration only fails when an
        /// action that uses it runs.
        /// </summary>
        public KeyManagementController(
            IRequestHandler<GetOrgKeysRequest, GetOrgKeysResult> orgKeysHandler,
            IRequestHandler<GetKeyRotationStatusRequest, KeyRotationStatusResult> keyRotationStatusHandler, 
            IRequestHandler<BeginKeyRotationEstimateRequest, KeyRotationStatusResult> beginKeyRotationEstimateHandler, 
            IRequestHandler<RemoveKeyRotationEstimateRequest, HasErrorResult> removeKeyRotationEstimateHandler,
            IRequestHandler<GetRandomOrgPassphraseRequest, RandomOrgPassphraseResult> randomOrgPassphraseHandler,
            IRequestHandler<ValidateOrgKeyPassphraseRequest, HasErrorResult> validateOrgKeyPassphraseHandler,
            IRequestHandler<BeginKeyRotationRequest, KeyRotationStatusResult> beginKeyRotationHandler, 
            IRequestHandler<PauseKeyRotationRequest, KeyRotationStatusResult> pauseKeyRotationHandler,
            IRequestHandler<ResumeKeyRotationRequest, KeyRotationStatusResult> resumeKeyRotationHandler,
            IRequestHandler<SetRotationScheduleRequest, KeyRotationStatusResult> setRotationSchedulerHandler,
            IRequestHandler<RemoveKeyRotationStatusRequest, HasErrorResult> removeKeyRotationStatusHandler,
            IRequestHandler<OrgRequest, KeyRotationReminderResult> getKeyRotationReminderHandler,
            IRequestHandler<SetKeyRotationReminderRequest, KeyRotationReminderResult> setKeyRotationReminderHandler,
            IRequestResultConverter resultConverter
        )
        {
            _orgKeysHandler = orgKeysHandler;
            _keyRotationStatusHandler = keyRotationStatusHandler;
            _beginKeyRotationEstimateHandler = beginKeyRotationEstimateHandler;
            _removeKeyRotationEstimateHandler = removeKeyRotationEstimateHandler;
            _randomOrgPassphraseHandler = randomOrgPassphraseHandler;
            _validateOrgKeyPassphraseHandler = validateOrgKeyPassphraseHandler;
            _beginKeyRotationHandler = beginKeyRotationHandler;
            _pauseKeyRotationHandler = pauseKeyRotationHandler;
            _resumeKeyRotationHandler = resumeKeyRotationHandler;
            // The parameter name differs slightly from the field name, but the value is the
            // schedule handler that SetRotationSchedule uses.
            _setRotationScheduleHandler = setRotationSchedulerHandler;
            _removeKeyRotationStatusHandler = removeKeyRotationStatusHandler;
            _getKeyRotationReminderHandler = getKeyRotationReminderHandler;
            _setKeyRotationReminderHandler = setKeyRotationReminderHandler;
            _resultConverter = resultConverter;
        }

        /// <summary>
        /// Gets a paged set of organization public keys.
        /// </summary>
        /// <remarks>
        /// <para>An organization's public keys represent the set of asymmetric keys that a solution client can use in conjunction with the organization key passphrase to perform cryptographic operations on DMZ file
        /// transfers.</para>
        /// <para>See the CreateMailboxFile operation for more context on file encryption.</para>
        /// </remarks>
        /// <param name="request">The request object details which organization and paging options to process.</param>
        [HttpGet]
        [Route("{OrgId}/keys", Name = "GetPublicOrgKeys")]
        [ResponseType(typeof(PagedModel<OrgKeyPublicModel>))]
        public IHttpActionResult GetPublicOrgKeys([FromUri] GetOrgKeysRequest request)
        {
            // The request is bound from the URI, which carries the OrgId route value and any
            // paging options in the query string.
            var result = _orgKeysHandler.Handle(request);
            // ConvertPaged takes OrgKeys from the result and converts each OrgKeyDto to an
            // OrgKeyPublicModel with the static AutoMapper configuration. That configuration must
            // contain this map, or the mapping throws when the action runs.
            return _resultConverter.ConvertPaged<GetOrgKeysResult, OrgKeyDto, OrgKeyPublicModel>(
                this, result, r => r.OrgKeys, Mapper.Map<OrgKeyDto, OrgKeyPublicModel>);
        }

        /// <summary>
        /// Gets a snapshot of the current key rotation status.
        /// </summary>
        [HttpGet]
        [Route("{OrgId}/keys/rotation", Name = "GetKeyRotationStatus")]
        [ResponseType(typeof(KeyRotationStatusResult))]
        public IHttpActionResult GetKeyRotationStatus([FromUri] GetKeyRotationStatusRequest request)
        {
            var result = _keyRotationStatusHandler.Handle(request);
            // The identity projection r => r sends the handler's KeyRotationStatusResult back as
            // the response body without reshaping it.
            return _resultConverter.Convert<KeyRotationStatusResult, KeyRotationStatusResult>(this, result, r => r);
        }

        /// <summary>
        /// Starts an estimate of how long the key rotation will take.
        /// </summary>
        /// <remarks>
        /// <para>This will begin the estimate process on the machines being affected by the organization key
        /// change. Poll the estimate by calling the GetKeyRotationStatus operation.</para>
        /// </remarks>
        /// <param name="request">Estimate request paramters that include the new organization key passphrase.</param>
        [HttpPost]
        [Route("{OrgId}/keys/rotation/estimate", Name = "BeginKeyRotationEstimate")]
        [ResponseType(typeof(KeyRotationStatusResult))]
        public IHttpActionResult BeginKeyRotationEstimate([FromUri] BeginKeyRotationEstimateRequest request)
        {
            // Every property of this request is bound from the route and query string, because the
            // request is marked FromUri and not FromBody. The returned status is the same type
            // that GetKeyRotationStatus returns, so a client can poll that action to follow the
            // estimate.
            var result = _beginKeyRotationEstimateHandler.Handle(request);
            return _resultConverter.Convert<KeyRotationStatusResult, KeyRotationStatusResult>(this, result, r => r);
        }

        /// <summary>
        /// Gets a randomly generated organization passphrase.
        /// </summary>
        [HttpGet]
        [Route("{OrgId}/keys/passphrase", Name = "GetRandomOrgPassphrase")]
        [ResponseType(typeof(RandomOrgPassphraseResult))]
        public IHttpActionResult GetRandomOrgPassphrase([FromUri] GetRandomOrgPassphraseRequest request)
        {
            // Reading the organization from the URI, the handler generates the passphrase. The
            // controller only relays what the handler returns.
            var result = _randomOrgPassphraseHandler.Handle(request);

            return _resultConverter.Convert<RandomOrgPassphraseResult, RandomOrgPassphraseResult>(this, result, r => r);
        }

        /// <summary>
        /// Verifies the specified organization passphrase is correct.
        /// </summary>
        /// <param name="orgId">The int representing the current organization.</param>
        /// <param name="body">The OrgPassphraseModel object representing the organization passphrase to verify.</param>
        [HttpPost]
        [Route("{orgId}/keys/passphrase", Name = "ValidateOrgPassphrase")]
        [SwaggerResponseRemoveDefaults]
        [SwaggerNoContentResponse]
        public IHttpActionResult ValidateOrgPassphrase(int orgId, [FromBody]OrgPassphraseModel body)
        {
            // Unlike most actions, this one builds the request by hand from the route's orgId and
            // the Passphrase property of the posted body.
            var request = new ValidateOrgKeyPassphraseRequest(orgId, body.Passphrase);
            var result = _validateOrgKeyPassphraseHandler.Handle(request);
            // This Convert overload takes no projection, so the response reflects only the outcome
            // of the HasErrorResult. That matches the no-content response that the Swagger
            // attributes declare.
            return _resultConverter.Convert(this, result);
        }

        /// <summary>
        /// Begins a key rotation operation.
        /// </summary>
        /// <param name="orgId">The organization ID.</param>
        /// <param name="body">The key rotation model.</param>
        [HttpPost]
        [Route("{orgId}/keys/rotation", Name = "BeginKeyRotation")]
        [ResponseType(typeof(KeyRotationStatusResult))]
        public IHttpActionResult BeginKeyRotation(int orgId, [FromBody]BeginKeyRotationModel body)
        {
            // AutoMapper builds the request from the posted model, using the static
            // configuration's map from BeginKeyRotationModel to BeginKeyRotationRequest.
            var request = Mapper.Map<BeginKeyRotationModel, BeginKeyRotationRequest>(body);
            // OrgId is set after mapping, so the organization in the route always wins over any
            // value the mapping may have produced.
            request.OrgId = orgId;
            var result = _beginKeyRotationHandler.Handle(request);
            return _resultConverter.Convert<KeyRotationStatusResult, KeyRotationStatusResult>(this, result, r => r);
        }

        /// <summary>
        /// Pause an in-progress key rotation operation.
        /// </summary>
        /// <param name="orgId">The organization ID.</param>
        [HttpPost]
        [Route("{orgId}/keys/rotation/pause", Name = "PauseKeyRotation")]
        [ResponseType(typeof(KeyRotationStatusResult))]
        public IHttpActionResult PauseKeyRotation(int orgId)
        {
            // Pausing needs only the organization, so the request is built from the route value
            // and the action reads no body.
            var request = new PauseKeyRotationRequest { OrgId = orgId };
            var result = _pauseKeyRotationHandler.Handle(request);
            return _resultConverter.Convert<KeyRotationStatusResult, KeyRotationStatusResult>(this, result, r => r);
        }

        /// <summary>
        /// Resumes a paused key rotation operation.
        /// </summary>
        /// <param name="orgId">The organization ID.</param>
        [HttpPost]
        [Route("{orgId}/keys/rotation/resume", Name = "ResumeKeyRotation")]
        [ResponseType(typeof(KeyRotationStatusResult))]
        public IHttpActionResult ResumeKeyRotation(int orgId)
        {
            // Mirrors PauseKeyRotation: the route's orgId is the only input, and the result is the
            // updated rotation status.
            var request = new ResumeKeyRotationRequest { OrgId = orgId };
            var result = _resumeKeyRotationHandler.Handle(request);
            return _resultConverter.Convert<KeyRotationStatusResult, KeyRotationStatusResult>(this, result, r => r);
        }

        /// <summary>
        /// Schedules a key rotation
        /// </summary>
        /// <param name="orgId">The organization ID.</param>
        /// <param name="body">The object consisting of the scheduled time.</param>
        [HttpPost]
        [Route("{orgId}/keys/rotation/schedule", Name = "SetRotationSchedule")]
        [ResponseType(typeof(KeyRotationStatusResult))]
        public IHttpActionResult SetRotationSchedule(int orgId, [FromBody]SetRotationScheduleModel body)
        {
            // This overload names only the destination type, so AutoMapper finds the map from the
            // runtime type of body, which is SetRotationScheduleModel.
            var request = Mapper.Map<SetRotationScheduleRequest>(body);
            // As in BeginKeyRotation, the route's orgId is assigned after mapping and replaces any
            // OrgId the mapping produced.
            request.OrgId = orgId;
            var result = _setRotationScheduleHandler.Handle(request);
            return _resultConverter.Convert<KeyRotationStatusResult, KeyRotationStatusResult>(this, result, r => r);
        }

        /// <summary>
        /// Gets the key rotation reminder settings.
        /// </summary>
        [HttpGet]
        [Route("{OrgId}/keys/reminder", Name = "GetKeyRotationReminder")]
        [ResponseType(typeof(KeyRotationReminderResult))]
        public IHttpActionResult GetKeyRotationReminder([FromUri] OrgRequest request)
        {
            // OrgRequest is bound from the URI, so the route's OrgId is the only required input
            // for reading the reminder settings.
            var result = _getKeyRotationReminderHandler.Handle(request);
            return _resultConverter.Convert<KeyRotationReminderResult, KeyRotationReminderResult>(this, result, r => r);
        }

        /// <summary>
        /// Sets the key rotation reminder.
        /// </summary>
        [HttpPost]
        [Route("{OrgId}/keys/reminder", Name = "SetKeyRotationReminder")]
        [ResponseType(typeof(KeyRotationReminderResult))]
        public IHttpActionResult SetKeyRotationReminder(int orgID, [FromBody] SetKeyRotationReminderRequest request)
        {
            // The request object comes straight from the JSON body, with no model mapping.
            // Overwriting OrgId with the route value ties the reminder to the organization in the
            // URL, whatever organization the body names.
            request.OrgId = orgID;
            var result = _setKeyRotationReminderHandler.Handle(request);
            // The handler returns the reminder settings after the change, and the identity
            // projection sends them back unchanged.
            return _resultConverter.Convert<KeyRotationReminderResult, KeyRotationReminderResult>(this, result, r => r);
        }
    }
}
