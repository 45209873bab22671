/*
 * Request for server information; it carries no parameters.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.ServerInfo
{
    public class ServerInfoRequest : IRequest
    {
    }
}
