/*
 * Result contract exposing a success flag and a settable Error of the contracts' error type.
 */
using ValvoVex.DMZ.Application.Contracts.Result.Errors;

namespace ValvoVex.DMZ.Application.Contracts.Result
{
    public interface IHasErrorResult : IResult
    {
        bool IsSuccessful { get; }

        Error Error { get; set; }
    }
}
