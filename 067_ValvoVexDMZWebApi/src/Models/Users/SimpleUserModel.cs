/*
 * Defines the summary user resource and the delete transition attached to it. The TransitionsTo
 * attributes pair the link names "self" and "delete" with operation types. UserDeleteOperation
 * checks the UserDto stored in the model's context data before offering deletion, and builds the
 * DeleteUser URL from the model's ID.
 */
using System;
using System.Collections.Generic;
using System.Dynamic;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.WebApi.Controllers;
using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia;
using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models;
using Newtonsoft.Json;

namespace ValvoVex.DMZ.WebApi.Models.Users
{
    [TransitionsTo("self", typeof(UserDetailsOperation))]
    [TransitionsTo("delete", typeof(UserDeleteOperation))]
    public class SimpleUserModel: IResourceModel
    {
        public string ID { get; set; }
        public int OrgID { get; set; }

        /// <summary>
        /// Serialized under the JSON name Username rather than LoginName.
        /// </summary>
        [JsonProperty(PropertyName = "Username")]
        public string LoginName { get; set; }

        public string FullName { get; set; }
        public UserPermissionType Permission { get; set; }
        public string Email { get; set; }
        public UserStatusEnum? Status { get; set; }
        public DateTime? LastLoginStamp { get; set; }
        /// <summary>
        /// Get-only and created with the instance, so Links is never null and is filled in place.
        /// </summary>
        public ExpandoObject Links { get; } = new ExpandoObject();

        /// <summary>
        /// Context data for use with authorization and hypermedia services, serialization should always ignore this property.
        /// </summary>
        public Dictionary<System.Type, object> ContextData { get; set; } = new Dictionary<System.Type, object>();
    }

    public class UserDeleteOperation : IResourceOperation
    {
        public HttpMethodEnum HttpMethod { get; } = HttpMethodEnum.DELETE;

        public bool CanExecute(IResourceModel model)
        {
            // Reads the UserDto from the model's context data and returns its CanDelete flag, not
            // the model's own Permission value.
            return model.ContextData<DMZ.Application.Contracts.Users.UserDto>().CurrentUserPermissions.CanDelete;
        }

        public System.Uri GetUrl(Infrastructure.LinkBuilder.IApiLinkBuilder linkBuilder, IResourceModel model)
        {
            // The cast accepts SimpleUserModel or a subclass such as UserDetailsModel; any other
            // IResourceModel throws InvalidCastException.
            SimpleUserModel detailModel = (SimpleUserModel)model;
            Application.Contracts.Users.UserRequest input = new Application.Contracts.Users.UserRequest
            {
                Id = detailModel.ID
            };
            return linkBuilder.GetLink<UsersController>(o => o.DeleteUser(input));
        }
    }
}
