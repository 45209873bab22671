/*
 * Patch body for a file; IsNew is nullable, so leaving it unset can be told apart from setting it
 * to false.
 */
namespace ValvoVex.DMZ.WebApi.Models.Files
{
    public class FilePatchModel : PatchModelBase
    {
        public string Name { get; set; }

        public bool? IsNew { get; set; }
    }
}
