/*
 * Result listing mailboxes, with error state inherited from HasErrorResult. The list starts empty,
 * not null.
 */
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Result;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.Mailboxes
{
    public class GetMailboxListResult : HasErrorResult
    {
        public List<MailboxDto> Mailboxes { get; set; } = new List<MailboxDto>();
    }
}
