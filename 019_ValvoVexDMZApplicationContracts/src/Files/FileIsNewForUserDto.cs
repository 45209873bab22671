using ValvoVex.DMZ.Application.Contracts.Users;

namespace ValvoVex.DMZ.Application.Contracts.Files
{
    /// <summary>
    /// The "new" mark of a file for one user.
    /// </summary>
    public class FileIsNewForUserDto
    {
        /// <summary>
        /// Gets or sets the user.
        /// </summary>
        /// <value>The user.</value>
        public UserDto User { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether this instance is new.
        /// </summary>
        /// <value><c>true</c> if this instance is new; otherwise, <c>false</c>.</value>
        public bool IsNew { get; set; }
    }
}
