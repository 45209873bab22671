/*
 * Exposes the users resource: adding a user, listing users with paging, listing a user's groups,
 * reading one user or the caller, and patching a user. Each action builds an application-layer
 * request, either bound directly or mapped from a Web API model with AutoMapper, and hands it to
 * the matching injected handler. The handler's result goes to the shared converter with a lambda,
 * or an item mapper for paged lists, that turns DTOs into response models. Handlers are injected
 * one per operation and kept in read-only fields.
 */
using System.Web.Http;
using ValvoVex.DMZ.Application.Contracts.Groups;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users;
using ValvoVex.DMZ.WebApi.Infrastructure;
using System.Linq;
using ValvoVex.DMZ.WebApi.Models.Collection;
using JetBrains.Annotations;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger;
using System.Net;
using System.Web.Http.Description;
using ValvoVex.DMZ.WebApi.Models;
using AutoMapper;
using ValvoVex.DMZ.WebApi.Models.Groups;
using ValvoVex.DMZ.WebApi.Models.Users;
using Microsoft.Web.Http;

namespace ValvoVex.DMZ.WebApi.Controllers
{
    [ApiVersion("1.0")]
    [RoutePrefix("api/v{version:apiVersion}/users")]
    [TransferErrorResponse(HttpStatusCode.InternalServerError)]
    [TransferErrorResponse(HttpStatusCode.Forbidden)]
    public partial class UsersController :ApiController
    {
        #region fields // ================================================================

        /// <summary>
        /// Handler fields are distinguished by request and result type together. UserRequest is the
        /// input of both the get and delete handlers, and only their result types tell them apart.
        /// </summary>
        private readonly IRequestHandler<UserListRequest, UserListResult> _listUsersHandler;
        private readonly IRequestHandler<UserGroupsRequest, GetGroupsListResult> _listUserGroupsHandler;
        private readonly IRequestHandler<UserRequest, UserDetailsResult> _getUserHandler;
        private readonly IRequestHandler<CurrentUserRequest, UserDetailsResult> _getCurrentUserHandler;
        private readonly IRequestHandler<UserRequest, HasErrorResult> _deleteUserHandler;
        private readonly IRequestHandler<UserAddRequest, UserAddResult> _addUserHandler;
        private readonly IRequestHandler<UpdateUserRequest, UserDetailsResult> _updateUserHandler;
        private readonly IRequestResultConverter _resultConverter;

        #endregion // fields ============================================================
        

        /// <summary>
        /// CTOR
        /// </summary>
        public UsersController([NotNull] IRequestHandler<UserListRequest, UserListResult> listUsersHandler,
            [NotNull] IRequestHandler<UserGroupsRequest, GetGroupsListResult> listUserGroupsHandler,
            [NotNull] IRequestHandler<UserRequest, UserDetailsResult> getUserHandler,
            [NotNull] IRequestHandler<CurrentUserRequest, UserDetailsResult> getCurrentUserHandler,
            [NotNull] IRequestHandler<UserRequest, HasErrorResult> deleteUserHandler,
            [NotNull] IRequestHandler<UserAddRequest, UserAddResult> addUserHandler,
            [NotNull] IRequestHandler<UpdateUserRequest, UserDetailsResult> updateUserHandler,
            [NotNull] IRequestResultConverter resultConverter)
        {
            _listUsersHandler = listUsersHandler;
            _listUserGroupsHandler = listUserGroupsHandler;
            _getUserHandler = getUserHandler;
            _getCurrentUserHandler = getCurrentUserHandler;
            _deleteUserHandler = deleteUserHandler;
            _addUserHandler = addUserHandler;
            _updateUserHandler = updateUserHandler;
            _resultConverter = resultConverter;
        }
        
        #region actions // ================================================================
        /// <summary>
        /// Add a user to a system.
        /// </summary>
        [HttpPost]
        [Route("", Name = "UserAdd")]
        [ResponseType(typeof(UserDetailsModel))]
        public IHttpActionResult PostUser(AddUserModel body)
        {
            var request = Mapper.Map<UserAddRequest>(body); // hide WebApi entities from Application layer, map it!
            var result = _addUserHandler.Handle(request);
            // The second delegate replaces the converter's default success response with 201
            // Created. It passes an empty location string rather than the new user's URI.
            return _resultConverter.Convert(this, result, r => Mapper.Map<UserDto, UserDetailsModel>(r.UserAdded),
                (model) => Created(string.Empty, model));

        }

        /// <summary>
        /// Get list of Users. Supports paging, limiting, filtering and sorting (by Username, CreationDate and LastLoginDate)
        /// </summary>
        [HttpGet]
        [Route("", Name = "Users")]
        [ResponseType(typeof(PagedModel<SimpleUserModel>))]
        public IHttpActionResult ListUsers([FromUri] UserListRequest request)
        {
            // With no query values the bound request may be null. The default instance lets the
            // handler apply its own paging and filter defaults to an object that is always
            // present.
            request = request ?? new UserListRequest();
            var result = _listUsersHandler.Handle(request);
            // ConvertPaged takes a selector for the result's item collection and a per-item
            // mapper. Each UserDto is converted to a SimpleUserModel individually, and the page is
            // wrapped as the PagedModel declared in ResponseType.
            return _resultConverter.ConvertPaged(this, result,
                r => r.Users,
                Mapper.Map<UserDto, SimpleUserModel>);

        }

        /// <summary>
        /// Get list of Groups that match the UserId
        /// </summary>
        [HttpGet]
        [Route("{Id}/groups", Name = "UserGroups")]
        [ResponseType(typeof(PagedModel<UserGroupModel>))]
        public IHttpActionResult ListUserGroups([FromUri] UserGroupsRequest request)
        {
             // The Id route segment binds into the request's Id property through FromUri. The null
             // fallback mirrors ListUsers, so the handler always receives an object.
             request = request ?? new UserGroupsRequest();
            var result = _listUserGroupsHandler.Handle(request);
            return _resultConverter.ConvertPaged(
                this, result,
                r => r.Groups,
                Mapper.Map<GroupDto, UserGroupModel>
                );
        }



        /// <summary>
        /// Gets settings and other details about the requested user.
        /// </summary>
        [HttpGet]
        [Route("{Id}", Name = "User")]
        [ResponseType(typeof(UserDetailsModel))]
        public IHttpActionResult GetUser([FromUri] UserRequest request)
        {
             // The user Id comes from the {Id} route segment, bound into UserRequest by FromUri.
             // The found user DTO is mapped to the detailed model, not the simple list model.
             var result = _getUserHandler.Handle(request);
            return _resultConverter.Convert(this, result, r => Mapper.Map<UserDto, UserDetailsModel>(r.User));
        }

        /// <summary>
        /// Gets settings and other details about your user.
        /// </summary>
        [HttpGet]
        [Route("self", Name = "CurrentUser")]
        [ResponseType(typeof(UserDetailsModel))]
        public IHttpActionResult GetCurrentUser()
        {
            // Attribute routing ranks the literal self segment ahead of the {Id} parameter, so
            // /users/self reaches this action instead of GetUser. The request is built here
            // because the caller sends no input.
            var result = _getCurrentUserHandler.Handle(new CurrentUserRequest()); 
            return _resultConverter.Convert(this, result, r => Mapper.Map<UserDto, UserDetailsModel>(r.User));
        }



        /// <summary>
        /// Modifies properties of a user in a system.
        /// </summary>
        [HttpPatch]
        [Route("{Id}", Name = "UserUpdate")]
        [ResponseType(typeof(UserDetailsModel))]
        public IHttpActionResult Patch(string Id, [FromBody] UserPatchModel body)
        {
            // Mapping runs first and Id is assigned afterwards, so the route value overrides any
            // Id the mapping produced from the body.
            var request = Mapper.Map<UserPatchModel, UpdateUserRequest>(body);
            request.Id = Id;
            var result = _updateUserHandler.Handle(request);
            return _resultConverter.Convert(this, result, r => Mapper.Map<UserDto, UserDetailsModel>(r.User));

        }

        #endregion // actions
    }
}
