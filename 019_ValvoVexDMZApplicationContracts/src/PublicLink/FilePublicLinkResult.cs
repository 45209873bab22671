/*
 * Result of a file public link operation: the link, or an Error on failure.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.PublicLink
{
    public class FilePublicLinkResult : HasErrorResult
    {
        public FilePublicLinkDto FilePublicLink { get; set; }
    }
}
