using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Mailboxes
{
    /// <summary>
    /// Mailbox is expected to be null when the request fails.
    /// </summary>
    public class MailboxDetailsResult : HasErrorResult
    {
        /// <summary>
        /// The sought after mailbox details.
        /// </summary>
        public MailboxDto Mailbox { get; set; }
    }
}
