/*
 * Result whose IsHashMatched flag tells whether a validated hash matched.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Downloads
{
    public class DownloadValidateResult : HasErrorResult
    {
        public bool IsHashMatched { get; set; }
    }
}
