/*
 * Declares one query that reports the server's version as a string.
 */
namespace ValvoVex.DMZ.Application.Contracts
{
    public interface IServerInfoService
    {
        string GetVersion();
    }
}
