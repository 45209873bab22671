/*
 * Per-user page sizes for the user list, file list and live view.
 */
namespace ValvoVex.DMZ.WebApi.Models.Users
{
    public class DisplaySettingsModel
    {
        public int UserListPageSize { get; set; }
        public int FileListPageSize { get; set; }
        public int LiveViewPageSize { get; set; }
    }
}
