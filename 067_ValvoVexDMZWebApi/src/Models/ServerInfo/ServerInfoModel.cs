/*
 * Response holding the server's version as a string.
 */
namespace ValvoVex.DMZ.WebApi.Models.ServerInfo
{
    public class ServerInfoModel
    {
        public string Version { get; set; }
    }
}
