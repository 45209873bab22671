/*
 * Result holding the ad hoc transfer aging and expiration settings, or an Error when retrieval
 * fails.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Settings.AdHocTransfer
{
    public class AdHocTransferAgingExpirationResult : HasErrorResult
    {
        public AdHocTransferAgingExpirationDto AdHocTransferAgingExpirationDto { get; set; }
    }
}
