/*
 * Exposes a versioned Web API for groups: creating a group, listing groups, listing a group's
 * members, and adding or removing a member. Each action passes a request object to its injected
 * request handler, then hands the handler's result to the shared result converter along with
 * delegates that map result data to response models via AutoMapper's static Mapper. The converter,
 * not the actions, builds the returned HTTP result.
 */
using System.Net;
using System.Web.Http;
using System.Web.Http.Description;

using AutoMapper;

using Microsoft.Web.Http;

using ValvoVex.DMZ.Application.Contracts.Groups;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Users;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger;
using ValvoVex.DMZ.WebApi.Models.Collection;
using ValvoVex.DMZ.WebApi.Models.Users;

using BaseGroupModel = ValvoVex.DMZ.WebApi.Models.Groups.BaseGroupModel;
using GroupModel = ValvoVex.DMZ.WebApi.Models.Groups.GroupModel;

namespace ValvoVex.DMZ.WebApi.Controllers
{
    /// <summary>
    ///     Endpoint responsible for returning groups
    /// </summary>
    [ApiVersion("1.0")]
    [RoutePrefix("api/v{version:apiVersion}/groups")]
    [TransferErrorResponse(HttpStatusCode.InternalServerError)]
    [TransferErrorResponse(HttpStatusCode.Forbidden)]
    public class GroupsController : ApiController
    {
        private readonly IRequestHandler<GetGroupsListRequest, GetGroupsListResult> _groupsListHandler;
        private readonly IRequestHandler<GetGroupMemberListRequest, GetGroupMemberListResult> _groupMembersListHandler;
        private readonly IRequestHandler<GroupAddRequest, GetGroupResult> _addGroupHandler;
        private readonly IRequestHandler<GroupAddMemberRequest, GetGroupMemberListResult> _groupAddMemberHandler;
        private readonly IRequestHandler<GroupRemoveMemberRequest, GetGroupMemberListResult> _groupRemoveMemberHandler;
        private readonly IRequestResultConverter _resultConverter;
        /// <summary>
        /// All handlers and the converter come from the constructor and are stored as given, one
        /// handler per action.
        /// </summary>
        public GroupsController(
            IRequestHandler<GetGroupsListRequest, GetGroupsListResult> groupsListHandler,
            IRequestHandler<GetGroupMemberListRequest, GetGroupMemberListResult> groupMembersListHandler,
            IRequestHandler<GroupAddRequest, GetGroupResult> addGroupHandler,
            IRequestHandler<GroupAddMemberRequest, GetGroupMemberListResult> groupAddMemberHandler,
            IRequestHandler<GroupRemoveMemberRequest, GetGroupMemberListResult> groupRemoveMemberHandler,

            IRequestResultConverter resultConverter
            )
        {
            _groupsListHandler = groupsListHandler;
            _groupMembersListHandler = groupMembersListHandler;
            _addGroupHandler = addGroupHandler;
            _groupAddMemberHandler = groupAddMemberHandler;
            _groupRemoveMemberHandler = groupRemoveMemberHandler;
            _resultConverter = resultConverter;
        }

        [Route("", Name = "GroupAdd")]
        [ResponseType(typeof(GroupModel))]
        public IHttpActionResult Post(BaseGroupModel body)
        {
            GroupAddRequest mapped = new GroupAddRequest();
            // Mapper.Map with a destination fills the existing request from the body's matching
            // members and returns it.
            mapped = Mapper.Map(body, mapped);

            var result = _addGroupHandler.Handle(mapped);

            // The converter receives a projection of the result's Group to GroupModel and a
            // factory that wraps that model in a 201 Created result whose location is an empty
            // string.
            return _resultConverter.Convert(this, result,
                r => Mapper.Map<GroupModel>(r.Group),
                model => Created(string.Empty, model)
            );
        }

        [ResponseType(typeof(PagedModel<GroupModel>))]
        [Route("", Name = "GroupsList")]
        public IHttpActionResult Get([FromUri]GetGroupsListRequest request)
        {
            // The bound request may be null, so a default request is substituted and the handler
            // always receives an instance.
            request = request ?? new GetGroupsListRequest();

            var result = _groupsListHandler.Handle(request);

            // The converter gets a selector for the result's Groups and a per-item mapper to
            // GroupModel, so the response takes the PagedModel<GroupModel> shape.
            return _resultConverter.ConvertPaged(this, result,
                r => r.Groups,
                Mapper.Map<GroupDto, GroupModel>,
                null);
        }

        [ResponseType(typeof(PagedModel<SimpleUserModel>))]
        [Route("{Id}/members", Name = "GroupMembers")]
        public IHttpActionResult Get([FromUri]GetGroupMemberListRequest request)
        {
            // The request's Id is bound from the {Id} route segment, alongside any query-string
            // values.
            var result = _groupMembersListHandler.Handle(request);

            return _resultConverter.ConvertPaged(this, result,
                r => r.Users,
                Mapper.Map<UserDto, SimpleUserModel>,
                null);
        }

        [HttpPost]
        [ResponseType(typeof(PagedModel<SimpleUserModel>))]
        [Route("{Id}/members", Name = "GroupAddMember")]
        public IHttpActionResult AddMember(
            string Id,
            [FromBody]GroupAddMemberRequest body)
        {
            // The route Id overwrites any Id in the body, so the URL alone decides which group is
            // changed.
            body.Id = Id;
            var result = _groupAddMemberHandler.Handle(body);

            // The response is the member list carried in the handler's result, mapped to
            // SimpleUserModel items, not the added member alone.
            return _resultConverter.ConvertPaged(this, result,
                r => r.Users,
                Mapper.Map<UserDto, SimpleUserModel>,
                null);
        }

        [HttpDelete]
        [ResponseType(typeof(PagedModel<SimpleUserModel>))]
        [Route("{Id}/members/{UserId}", Name = "GroupRemoveMember")]
        public IHttpActionResult RemoveMember([FromUri] GroupRemoveMemberRequest request)
        {
            // Both Id and UserId are bound from the route segments into the request.
            var result = _groupRemoveMemberHandler.Handle(request);

            // As with adding, the response pages through the result's Users.
            return _resultConverter.ConvertPaged(this, result,
                r => r.Users,
                Mapper.Map<UserDto, SimpleUserModel>,
                null);
        }
    }
}
