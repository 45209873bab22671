/*
 * Paged transfer list that also carries a status distribution next to the page of items.
 */
using ValvoVex.DMZ.Application.Contracts.TransferStatus;
using ValvoVex.DMZ.WebApi.Models.Collection;

namespace ValvoVex.DMZ.WebApi.Models.TransferStatus
{
    public class TransferStatusPagedModel: PagedModel<TransferStatusModel>
    {
        public TransferStatusDistribution StatusDistribution { get; set; }
    }
}
