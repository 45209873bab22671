/*
 * Supplies the version string as a fixed literal in the code, with no lookup.
 */
using ValvoVex.DMZ.Application.Contracts.ServerInfo;

namespace ValvoVex.DMZ.Application.ServerInfo
{
    public class ServerInfoService : IServerInfoService
    {
        public string GetVersion()
        {
            return "13.0.3.41";
        }
    }
}
