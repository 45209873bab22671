/*
 * Asks for one log entry by its long Id, the same width as LogDto.ID.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Logs
{
    public class LogRequest : IRequest, IIdRequest<long>
    {
        public long Id { get; set; }
    }
}
