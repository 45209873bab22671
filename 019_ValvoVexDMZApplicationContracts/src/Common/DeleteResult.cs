/*
 * Delete outcome: success is computed, not stored, so any non-null Error means failure.
 */
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;

namespace ValvoVex.DMZ.Application.Contracts.Common
{
    public class DeleteResult : IHasErrorResult
    {
        public bool IsSuccessful => Error == null;
        public Error Error { get; set; }
    }
}
