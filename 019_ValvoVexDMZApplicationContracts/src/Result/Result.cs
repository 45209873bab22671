/*
 * Factory for plain results: Success leaves Error null so IsSuccessful is true, and Error(e)
 * stores e.
 */
namespace ValvoVex.DMZ.Application.Contracts.Result
{
    public static class Result
    {
        public static IHasErrorResult Success()
        {
            return new HasErrorResult { Error = null };
        }

        public static IHasErrorResult Error(Errors.Error error)
        {
            return new HasErrorResult { Error = error };
        }
    }
}
