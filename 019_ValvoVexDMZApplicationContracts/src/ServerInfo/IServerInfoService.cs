/*
 * Single-method contract that returns the server version as a string.
 */
namespace ValvoVex.DMZ.Application.Contracts.ServerInfo
{
    public interface IServerInfoService
    {
        string GetVersion();
    }
}
