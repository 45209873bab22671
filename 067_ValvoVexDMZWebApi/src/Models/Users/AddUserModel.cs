using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.WebApi.Models.Users
{
    /// <summary>
    /// Input for creating a user. Omitted fields take their defaults: Email becomes an empty string
    /// rather than null, OrgID becomes 0, ForceChangePassword becomes false, and
    /// HomeFolderInUseOption takes its enum's default value. Permission stays null when not given.
    /// </summary>
    public class AddUserModel
    {
        /// <summary>
        /// String representing external Single signon system
        /// </summary>
        public string SourceUserId { get; set; }

        /// <summary>
        /// Given by user
        /// The full name
        /// </summary>
        public string FullName { get; set; }

        /// <summary>
        /// Username
        /// </summary>
        public string Username { get; set; }

        /// <summary>
        /// user's password
        /// </summary>
        public string Password { get; set; }

        /// <summary>
        /// The user's permissions
        /// </summary>
        public UserPermissionType? Permission { get; set; }

        /// <summary>
        /// Whether the user must change the password
        /// </summary>
        public bool ForceChangePassword { get; set; }

        /// <summary>
        /// The Organization Id
        /// </summary>
        public int OrgID { get; set; }

        /// <summary>
        /// User email
        /// </summary>
        public string Email { get; set; } = string.Empty;

        /// <summary>
        /// note that can be added to the user for administration purposes
        /// </summary>
        public string Notes { get; set; }

        /// <summary>
        /// Path that will serve as the users home folder.
        /// </summary>
        public string HomeFolderPath { get; set; }

        /// <summary>
        /// Option that is applied to the HomeFolderPath. For example, if a home folder already exists,
        /// the user could indicate AppendNumberAtEnd in order to have a new folder created with a unique name.
        /// </summary>
        public UserAddHomeFolderOptionsEnum HomeFolderInUseOption { get; set; }
    }
}
