/*
 * Server information payload holding just a version string.
 */
namespace ValvoVex.DMZ.Application.Contracts.ServerInfo
{
    public class ServerInfoDto
    {
        public string Version { get; set; }
    }
}
