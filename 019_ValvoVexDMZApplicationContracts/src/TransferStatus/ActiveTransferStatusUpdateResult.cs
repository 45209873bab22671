/*
 * Error-only result where success is derived: IsSuccessful is true exactly when Error is null.
 */
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;

namespace ValvoVex.DMZ.Application.Contracts.TransferStatus;

public class ActiveTransferStatusUpdateResult : IHasErrorResult
{
        public bool IsSuccessful => Error is null;
        public Error? Error { get; set; }
}
