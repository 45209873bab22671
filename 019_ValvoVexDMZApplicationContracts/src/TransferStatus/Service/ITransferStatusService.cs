/*
 * Returns a transfer status list for a request, with orgId optional as a nullable int.
 */
using ValvoVex.DMZ.Application.Contracts.Common;

namespace ValvoVex.DMZ.Application.Contracts.TransferStatus.Service
{
    public interface ITransferStatusService
    {
        GetTransferStatusListResult Get(
            GetTransferStatusListRequest getTransferStatusListRequest,
            int? orgId);
    }
}
