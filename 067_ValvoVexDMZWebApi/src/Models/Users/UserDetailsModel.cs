/*
 * Extends the summary user resource with detail fields and defines the "self" transition that
 * SimpleUserModel declares. UserDetailsOperation offers the link when the UserDto in the model's
 * context data grants CanRead, and builds a GetUser URL from the model's ID.
 */
using System;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.WebApi.Controllers;
using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia;
using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models;
using Newtonsoft.Json;

namespace ValvoVex.DMZ.WebApi.Models.Users
{
    public class UserDetailsModel: SimpleUserModel
    {
        public UserEmailFormatEnum? EmailFormat { get; set; }
        public string Notes { get; set; }
        public string StatusNote { get; set; }
        public DateTime? PasswordChangeStamp { get; set; }
        public UserReceivesNotificationEnum? ReceivesNotification { get; set; }
        public bool? ForceChangePassword { get; set; }
        public long? FolderQuota { get; set; }
        public long? TotalFileSize { get; set; }
        public UserAuthMethodEnum? AuthMethod { get; set; }
        public string Language { get; set; }
        public long HomeFolderID { get; set; }
        public long DefaultFolderID { get; set; }

        /// <summary>
        /// Serialized under the JSON name ExpirationPolicyID while the C# property keeps the
        /// shorter name.
        /// </summary>
        [JsonProperty(PropertyName = "ExpirationPolicyID")]
        public int? ExpirationPolicy { get; set; }

        /// <summary>
        /// Initialized so a new model already has a settings object to fill or serialize.
        /// </summary>
        public DisplaySettingsModel DisplaySettings { get; set; } = new DisplaySettingsModel();
    }

    public class UserDetailsOperation : IResourceOperation
    {
        public HttpMethodEnum HttpMethod { get; }

        public bool CanExecute(IResourceModel model)
        {
            return model.ContextData<DMZ.Application.Contracts.Users.UserDto>().CurrentUserPermissions.CanRead;
        }

        public System.Uri GetUrl(Infrastructure.LinkBuilder.IApiLinkBuilder linkBuilder, IResourceModel model)
        {
            // Casting to the base type lets this link be built for both SimpleUserModel and
            // UserDetailsModel, since only ID is needed.
            SimpleUserModel user = (SimpleUserModel)model;
            return linkBuilder.GetLink<UsersController>(c =>
                c.GetUser(new Application.Contracts.Users.UserRequest { Id = user.ID }));
        }
    }
}
