/*
 * Carries a file's string identifier and serves as the base of the public file models.
 */
namespace ValvoVex.DMZ.WebApi.Models.Files
{
    public class FileIdModel
    {
        public string Id { get; set; }
    }
}
