/*
 * Result listing packages, with error state from HasErrorResult. Packages starts empty, not null.
 */
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Result;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.Mailboxes
{
    public class GetMailboxContentResult : HasErrorResult
    {
        public List<PackageDto> Packages { get; set; } = new List<PackageDto>();
    }
}
