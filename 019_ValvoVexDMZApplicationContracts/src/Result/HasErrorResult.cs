/*
 * Base result whose success is derived solely from Error being null, not stored separately.
 */
using ValvoVex.DMZ.Application.Contracts.Result.Errors;

namespace ValvoVex.DMZ.Application.Contracts.Result
{
    public class HasErrorResult : IHasErrorResult, IResult
    {
        public bool IsSuccessful => Error == null;
        public Error Error { get; set; }
    }
}
