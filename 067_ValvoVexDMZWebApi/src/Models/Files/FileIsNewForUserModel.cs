/*
 * Pairs a user with whether a file counts as new for that user.
 */
using ValvoVex.DMZ.WebApi.Models.Users;

namespace ValvoVex.DMZ.WebApi.Models.Files
{
    public class FileIsNewForUserModel
    {
        public SimpleUserModel User { get; set; }
        public bool IsNew { get; set; }
    }
}
