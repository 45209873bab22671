/*
 * Exposes folder operations as versioned HTTP endpoints under api/v{version}/folders: listing,
 * details, updates, access control entries, copy, move and several settings sections. Each action
 * turns its route and body input into one request object, usually with AutoMapper, and puts the
 * route Id on it. It then passes that request to exactly one injected handler. Finally it gives
 * the handler's result to the shared result converter, which builds the HTTP response and maps the
 * result's payload to a web model. Actions share no mutable state, so they can be called in any
 * order.
 */
using System.Net;
using System.Web.Http;
using System.Web.Http.Description;
using ValvoVex.DMZ.Application.Contracts.Folders;
using Ploeh.Hyprlinkr;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger;
using ValvoVex.DMZ.WebApi.Models.Collection;
using ValvoVex.DMZ.WebApi.Models.Folders;
using Microsoft.Web.Http;
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.Folders.Acls;
using ValvoVex.DMZ.Application.Contracts.Folders.Settings;

namespace ValvoVex.DMZ.WebApi.Controllers
{
    [ApiVersion("1.0")]
    [RoutePrefix("api/v{version:apiVersion}/folders")]
    [TransferErrorResponse(HttpStatusCode.InternalServerError)]
    [TransferErrorResponse(HttpStatusCode.Forbidden)]
    public partial class FoldersController : ApiController
    {
        /// <summary>
        /// Each handler is injected and resolved by its request type and result type together, so
        /// fields with the same request type stay distinct.
        /// </summary>
        private readonly IRequestHandler<GetFolderListRequest, GetFolderListResult> _folderListQuery;
        private readonly IRequestHandler<FolderRequest, HasErrorResult> _folderDeleteQuery;
        private readonly IRequestHandler<FolderRequest, FolderDetailsResult> _folderDetailsQuery;
        private readonly IRequestHandler<UpdateFolderRequest, FolderDetailsResult> _folderUpdateQuery;
        private readonly IRequestHandler<FolderAclListRequest, GetFolderAclListResult> _folderAclsQuery;
        /// <summary>
        /// Shared by the POST and PUT access control actions, which differ only in the overwrite
        /// flag they set on the request.
        /// </summary>
        private readonly IRequestHandler<SetFolderAclsRequest, GetFolderAclListResult> _setFolderAclsQuery;
        private readonly IRequestHandler<UpdateFolderAclRequest, GetFolderAclResult> _updateFolderAclHandler;
        private readonly IRequestHandler<DeleteFolderAclsRequest, HasErrorResult> _deleteFolderAclsQuery;
        private readonly IRequestHandler<FolderCopyRequest, FolderDetailsResult> _folderCopyHandler;
        private readonly IRequestHandler<FolderMoveRequest, FolderDetailsResult> _folderMoveHandler;
        private readonly IRequestHandler<UpdateFolderCharacterRestrictionsRequest, UpdateFolderCharacterRestrictionsResult> _updateFolderCharacterRestrictionsHandler;
        private readonly IRequestHandler<UpdateFolderNotificationSettingsRequest, UpdateFolderNotificationSettingsResult> _updateFolderNotificationSettingsHandler;
        private readonly IRequestHandler<UpdateFolderFileMasksRequest, UpdateFolderFileMasksSettingsResult> _updateFolderFileMasksSettingsHandler;
        private readonly IRequestHandler<UpdateFolderMaintenanceRequest, UpdateFolderMaintenanceSettingsResult> _updateFolderMaintenanceSettingsHandler;
        private readonly IRequestHandler<UpdateFolderMiscellaneousRequest, UpdateFolderMiscellaneousSettingsResult> _updateFolderMiscellaneousSettingsHandler;
        /// <summary>
        /// Builds the HTTP response for every action from a handler result, choosing between the
        /// success payload and an error response.
        /// </summary>
        private readonly IRequestResultConverter _resultConverter;

        /// <summary>
        /// Parameter order differs from field order, but arguments are matched by their distinct
        /// generic types. A swapped argument therefore fails to compile instead of wiring the wrong
        /// handler. The two FolderRequest handlers differ only in their result type.
        /// </summary>
        public FoldersController(
            IRequestHandler<GetFolderListRequest, GetFolderListResult> folderListQuery,
            IRequestHandler<FolderRequest, FolderDetailsResult> folderDetailsQuery,
            IRequestHandler<FolderRequest, HasErrorResult> folderDeleteQuery,
            IRequestHandler<UpdateFolderRequest, FolderDetailsResult> folderUpdateQuery,
            IRequestHandler<FolderAclListRequest, GetFolderAclListResult> folderAclsQuery,
            IRequestHandler<SetFolderAclsRequest, GetFolderAclListResult> setFolderAclsQuery,
            IRequestHandler<DeleteFolderAclsRequest, HasErrorResult> deleteFolderAclsQuery,
            IRequestHandler<FolderCopyRequest, FolderDetailsResult> folderCopyHandler,
            IRequestHandler<FolderMoveRequest, FolderDetailsResult> folderMoveHandler,
            IRequestHandler<UpdateFolderAclRequest, GetFolderAclResult> updateFolderAclHandler,
            IRequestHandler<UpdateFolderCharacterRestrictionsRequest, UpdateFolderCharacterRestrictionsResult> updateFolderCharacterRestrictionsHandler,
            IRequestHandler<UpdateFolderNotificationSettingsRequest, UpdateFolderNotificationSettingsResult> updateFolderNotificationSettingsHandler,
            IRequestHandler<UpdateFolderFileMasksRequest, UpdateFolderFileMasksSettingsResult> updateFolderFileMasksSettingsHandler,
            IRequestHandler<UpdateFolderMaintenanceRequest, UpdateFolderMaintenanceSettingsResult> updateFolderMaintenanceSettingsHandler,
            IRequestHandler<UpdateFolderMiscellaneousRequest, UpdateFolderMiscellaneousSettingsResult> updateFolderMiscellaneousSettingsHandler,
            IRequestResultConverter resultConverter)
        {
            _folderListQuery = folderListQuery;
            _folderDeleteQuery = folderDeleteQuery;
            _folderDetailsQuery = folderDetailsQuery;
            _folderUpdateQuery = folderUpdateQuery;
            _folderAclsQuery = folderAclsQuery;
            _setFolderAclsQuery = setFolderAclsQuery;
            _deleteFolderAclsQuery = deleteFolderAclsQuery;
            _folderCopyHandler = folderCopyHandler;
            _folderMoveHandler = folderMoveHandler;
            _resultConverter = resultConverter;
            _updateFolderFileMasksSettingsHandler = updateFolderFileMasksSettingsHandler;
            _updateFolderMaintenanceSettingsHandler = updateFolderMaintenanceSettingsHandler;
            _updateFolderAclHandler = updateFolderAclHandler;
            _updateFolderCharacterRestrictionsHandler = updateFolderCharacterRestrictionsHandler;
            _updateFolderNotificationSettingsHandler = updateFolderNotificationSettingsHandler;
            _updateFolderMiscellaneousSettingsHandler = updateFolderMiscellaneousSettingsHandler;
        }

        /// <summary>
        /// Lists folders at the bare prefix, with filtering and paging parameters bound from the
        /// query string.
        /// </summary>
        [Route("", Name = "Folders")]
        [ResponseType(typeof(PagedModel<SimpleFolderModel>))]
        public IHttpActionResult Get([FromUri] GetFolderListRequest request)
        {
            // Replaces a null binding with a default-constructed request, so the handler always
            // receives an object.
            if (request == null)
            {
                request = new GetFolderListRequest();
            }

            var result = _folderListQuery.Handle(request);

            // The converter gets two functions: one picks the folder collection out of the result,
            // and the other maps each item to SimpleFolderModel. This yields the PagedModel
            // declared in ResponseType.
            return _resultConverter.ConvertPaged(
                this,
                result,
                r => r.Folders,
                Mapper.Map<SimpleFolderModel>);
        } 

        /// <summary>
        /// Overloads Get by route: "{Id}" fills FolderRequest.Id by name from the URI. Unlike the
        /// list action, there is no null fallback here.
        /// </summary>
        [Route("{Id}", Name = "FolderDetails")]
        [ResponseType(typeof(FolderDetailsModel))]
        public IHttpActionResult Get([FromUri] FolderRequest request)
        {
            // Reads use the details handler, even though another injected handler also accepts
            // FolderRequest.
            var result = _folderDetailsQuery.Handle(request);

            // On success, only r.Folder is mapped into the response body.
            return _resultConverter.Convert<FolderDetailsResult, FolderDetailsModel>(this, result, r => Mapper.Map<FolderDetailsModel>(r.Folder));
        }

        [HttpPatch]
        [Route("{Id}", Name = "FolderUpdate")]
        [ResponseType(typeof(FolderDetailsModel))]
        public IHttpActionResult Patch(int Id, [FromBody] FolderPatchModel body)
        {
            // The body is mapped first, and Id is assigned afterwards. This way the folder from
            // the route is the one updated, whatever the mapping put into Id.
            var request = Mapper.Map<UpdateFolderRequest>(body);
            request.Id = Id;

            var result = _folderUpdateQuery.Handle(request);

            return _resultConverter.Convert<FolderDetailsResult, FolderDetailsModel>(this, result, r => Mapper.Map<FolderDetailsModel>(r.Folder));
        }

        /// <summary>
        /// Lists access control entries for the folder in {Id}, returning the same paged shape as
        /// the set actions below.
        /// </summary>
        [HttpGet]
        [Route("{Id}/acls", Name = "FolderAccessControlList")]
        [ResponseType(typeof(PagedModel<FolderAclEntryResourceModel>))]
        public IHttpActionResult ListAccessControlEntries([FromUri] FolderAclListRequest request)
        {
            var result = _folderAclsQuery.Handle(request);

            return _resultConverter.ConvertPaged(
                this,
                result,
                r => r.FolderAcls,
                Mapper.Map<FolderAclEntryResourceModel>);
        }

        /// <summary>
        /// POST on the acls route: the complex body parameter is read from the request body by Web
        /// API's default binding.
        /// </summary>
        [HttpPost]
        [Route("{Id}/acls", Name = "SetFolderAccessControl")]
        [ResponseType(typeof(PagedModel<FolderAclEntryResourceModel>))]
        public IHttpActionResult SetFolderAccessControl(int Id, SetFolderAclEntryRequestModel body)
        {
            var request = Mapper.Map<SetFolderAclsRequest>(body);
            // FolderId comes from the route, never from the body.
            request.FolderId = Id;

            var result = _setFolderAclsQuery.Handle(request);

            // Responds with the folder's resulting entry list, mapped per entry, instead of
            // echoing the input.
            return _resultConverter.ConvertPaged(
                this,
                result,
                r => r.FolderAcls,
                Mapper.Map<FolderAclEntryResourceModel>);
        }

        /// <summary>
        /// Same route and handler as the POST above. This action alone is pinned to version 1.0
        /// through MapToApiVersion.
        /// </summary>
        [HttpPut]
        [Route("{Id}/acls", Name = "ChangeFolderAccessControl")]
        [ResponseType(typeof(PagedModel<FolderAclEntryResourceModel>))]
        [Microsoft.Web.Http.MapToApiVersion("1.0")]
        public IHttpActionResult ChangeFolderAccessControl(int Id, PutFolderAclEntryRequestModel body)
        {
            var request = Mapper.Map<SetFolderAclsRequest>(body);
            request.FolderId = Id;
            // This flag is the only difference from the POST action. For example, the same body
            // sent by POST leaves the flag as mapped, while PUT sends the handler true.
            request.NeedOverwritePermissions = true;

            var result = _setFolderAclsQuery.Handle(request);

            return _resultConverter.ConvertPaged(
                this,
                result,
                r => r.FolderAcls,
                Mapper.Map<FolderAclEntryResourceModel>);
        }

        /// <summary>
        /// Declares no ResponseType, since success carries no mapped payload.
        /// </summary>
        [HttpDelete]
        [Route("{Id}/acls", Name = "DeleteFolderAccessControl")]
        public IHttpActionResult DeleteFolderAccessControl(int Id, DeleteFolderAclEntryRequestModel body)
        {
            var request = Mapper.Map<DeleteFolderAclsRequest>(body);
            request.FolderId = Id;

            var result = _deleteFolderAclsQuery.Handle(request);

            // This Convert overload takes a parameterless factory instead of a mapping. On
            // success, the response comes from this.Deleted().
            return _resultConverter.Convert(this, result, () => this.Deleted());
        }

        /// <summary>
        /// The route carries two keys: the numeric folder Id and a string entryId for one entry.
        /// </summary>
        [HttpPatch]
        [Route("{Id}/acls/{entryId}", Name = "UpdateFolderAccessControl")]
        [ResponseType(typeof(FolderAclEntryResourceModel))]
        public IHttpActionResult UpdateFolderAccessControl(int Id, string entryId, UpdateFolderAclEntryRequestModel body)
        {
            var request = Mapper.Map<UpdateFolderAclRequest>(body);
            request.FolderId = Id;
            // The string route value is stored as EntityId, with no parsing or validation here.
            request.EntityId = entryId;

            var result = _updateFolderAclHandler.Handle(request);

            // On success, only the single entry r.FolderAcl is mapped to the response model.
            return _resultConverter.Convert<GetFolderAclResult, FolderAclEntryResourceModel>(
                this,
                result,
                r => Mapper.Map<FolderAclEntryResourceModel>(r.FolderAcl)
            );
        }

        /// <summary>
        /// Adds Conflict and NotFound to the Forbidden and InternalServerError responses declared
        /// on the class.
        /// </summary>
        [HttpPost]
        [Route("{Id}/copy", Name = "FolderCopy")]
        [ResponseType(typeof(FolderDetailsModel))]
        [TransferErrorResponse(HttpStatusCode.Conflict)]
        [TransferErrorResponse(HttpStatusCode.NotFound)]
        public IHttpActionResult Copy(int Id, [FromBody] FolderCopyMoveModel body)
        {
            // The request is built directly from body.DestinationFolderId instead of through
            // AutoMapper. The route Id names the source folder.
            var request = new FolderCopyRequest(body.DestinationFolderId) {Id = Id};

            var result = _folderCopyHandler.Handle(request);

            // Responds with the details from the handler's result, mapped the same way as the
            // details and update actions.
            return _resultConverter.Convert<FolderDetailsResult, FolderDetailsModel>(this, result, r => Mapper.Map<FolderDetailsModel>(r.Folder));
        }

        /// <summary>
        /// Same shape, routes and error responses as Copy, but it sends a FolderMoveRequest to the
        /// move handler.
        /// </summary>
        [HttpPost]
        [Route("{Id}/move", Name = "FolderMove")]
        [ResponseType(typeof(FolderDetailsModel))]
        [TransferErrorResponse(HttpStatusCode.Conflict)]
        [TransferErrorResponse(HttpStatusCode.NotFound)]
        public IHttpActionResult Move(int Id, [FromBody] FolderCopyMoveModel body)
        {
            var request = new FolderMoveRequest(body.DestinationFolderId) {Id = Id};

            var result = _folderMoveHandler.Handle(request);

            return _resultConverter.Convert<FolderDetailsResult, FolderDetailsModel>(this, result, r => Mapper.Map<FolderDetailsModel>(r.Folder));
        }

        /// <summary>
        /// The settings PATCH actions below all follow one pattern: map the body, then set Id from
        /// the route, then call the handler for that section. Each returns only that section's
        /// settings.
        /// </summary>
        [HttpPatch]
        [Route("{Id}/characterRestrictions", Name = "UpdateFolderCharacterRestrictions")]
        [ResponseType(typeof(FolderCharacterRestrictionsModel))]
        public IHttpActionResult UpdateFolderCharacterRestrictions(int Id, UpdateFolderCharacterRestrictionsModel body)
        {
            var request = Mapper.Map<UpdateFolderCharacterRestrictionsRequest>(body);
            request.Id = Id;

            var result = _updateFolderCharacterRestrictionsHandler.Handle(request);

            // Only r.FolderCharacterRestrictions is mapped, so the response holds this section and
            // not the whole folder.
            return _resultConverter.Convert<UpdateFolderCharacterRestrictionsResult, FolderCharacterRestrictionsModel>(
                this,
                result,
                r => Mapper.Map<FolderCharacterRestrictionsModel>(r.FolderCharacterRestrictions));
        }

        /// <summary>
        /// Updates notification settings for the folder in the route, using the same map, set Id,
        /// handle and convert steps.
        /// </summary>
        [HttpPatch]
        [Route("{Id}/notifications", Name = "UpdateFolderNotifications")]
        [ResponseType(typeof(FolderNotificationSettingsModel))]
        public IHttpActionResult UpdateFolderNotifications(int Id, UpdateFolderNotificationSettingsModel body)
        {
            var request = Mapper.Map<UpdateFolderNotificationSettingsRequest>(body);
            request.Id = Id;

            var result = _updateFolderNotificationSettingsHandler.Handle(request);

            // The response body is the FolderNotificationSettings part of the result.
            return _resultConverter.Convert<UpdateFolderNotificationSettingsResult, FolderNotificationSettingsModel>(
                this,
                result,
                r => Mapper.Map<FolderNotificationSettingsModel>(r.FolderNotificationSettings));
        }

        /// <summary>
        /// Updates file mask settings. The handler's result type name includes "Settings", while
        /// its request type name does not.
        /// </summary>
        [HttpPatch]
        [Route("{Id}/filemasks", Name = "UpdateFolderFileMasks")]
        [ResponseType(typeof(FolderFileMasksSettingsModel))]
        public IHttpActionResult UpdateFolderFileMasks(int Id, UpdateFolderFileMasksSettingsModel body)
        {
            var request = Mapper.Map<UpdateFolderFileMasksRequest>(body);
            request.Id = Id;

            var result = _updateFolderFileMasksSettingsHandler.Handle(request);

            // On success, the converter maps r.FolderFileMasksSettings to
            // FolderFileMasksSettingsModel.
            return _resultConverter.Convert<
                UpdateFolderFileMasksSettingsResult, 
                FolderFileMasksSettingsModel>(
                this,
                result,
                r => Mapper.Map<FolderFileMasksSettingsModel>(r.FolderFileMasksSettings));
        }

        /// <summary>
        /// Updates maintenance settings for the folder in the route.
        /// </summary>
        [HttpPatch]
        [Route("{Id}/maintenance", Name = "UpdateFolderMaintenance")]
        [ResponseType(typeof(FolderMaintenanceSettingsModel))]
        public IHttpActionResult UpdateFolderMaintenance(int Id, UpdateFolderMaintenanceSettingsModel body)
        {
            var request = Mapper.Map<UpdateFolderMaintenanceRequest>(body);
            request.Id = Id;

            var result = _updateFolderMaintenanceSettingsHandler.Handle(request);

            // The response holds only the mapped FolderMaintenanceSettings.
            return _resultConverter.Convert<UpdateFolderMaintenanceSettingsResult, FolderMaintenanceSettingsModel>(
                this,
                result,
                r => Mapper.Map<FolderMaintenanceSettingsModel>(r.FolderMaintenanceSettings));
        }

        /// <summary>
        /// Updates the miscellaneous settings section, following the same pattern as the other
        /// settings actions.
        /// </summary>
        [HttpPatch]
        [Route("{Id}/miscellaneous", Name = "UpdateFolderMiscellaneousSettings")]
        [ResponseType(typeof(FolderMiscellaneousSettingsModel))]
        public IHttpActionResult UpdateFolderMiscellaneousSettings(int Id, UpdateFolderMiscellaneousSettingsModel body)
        {
            var request = Mapper.Map<UpdateFolderMiscellaneousRequest>(body);
            // As in every update action, the route Id is set after mapping, so it takes precedence
            // over the body.
            request.Id = Id;

            var result = _updateFolderMiscellaneousSettingsHandler.Handle(request);

            // On success, only r.FolderMiscellaneousSettings is mapped into the response body.
            return _resultConverter.Convert<UpdateFolderMiscellaneousSettingsResult, FolderMiscellaneousSettingsModel>(
                this,
                result,
                r => Mapper.Map<FolderMiscellaneousSettingsModel>(r.FolderMiscellaneousSettings));
        }
    }
}
