/*
 * Public view of a file: its id plus its name and its size as a long.
 */
namespace ValvoVex.DMZ.WebApi.Models.Files
{
    public class PublicFileModel : FileIdModel
    {
        public string Name { get; set; }
        public long Size { get; set; }
    }
}
