using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Files
{
    /// <summary>
    /// The file's "new" record for a single user.
    /// </summary>
    public class FileIsNewForUserResult : HasErrorResult
    {
        /// <summary>
        /// Gets or sets the file is new for user record.
        /// </summary>
        /// <value>The file is new for user record.</value>
        public FileIsNewForUserDto FileIsNewForUser { get; set; }
    }
}
