/*
 * Returns one log entry beside the base error state.
 */
namespace ValvoVex.DMZ.Application.Contracts.Logs
{
    public class LogDetailsResult : Result.HasErrorResult
    {
        public LogDto Log { get; set; }
    }
}
