/*
 * Result carrying ServerInfoDto, or an Error on failure.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.ServerInfo
{
    public class ServerInfoResult : HasErrorResult
    {
        public ServerInfoDto ServerInfo { get; set; }
    }
}
