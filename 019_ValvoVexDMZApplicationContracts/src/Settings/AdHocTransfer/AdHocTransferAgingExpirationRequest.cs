/*
 * Request for the ad hoc transfer aging settings; it has no parameters.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Settings.AdHocTransfer
{
    public class AdHocTransferAgingExpirationRequest : IRequest
    {
    }
}
