/*
 * Request addressing a single report by integer Id; base for run and download requests.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Reports
{
    public class ReportRequest : IIdRequest<int>, IRequest
    {
        public int Id { get; set; }
    }
}
