/*
 * Identifies, by user id, the user for whom a file's new flag is set.
 */
namespace ValvoVex.DMZ.WebApi.Models.Files
{
    public class FileSetIsNewForUserModel
    {
        public string UserId { get; set; }
    }
}
