/*
 * Result that returns a single ContactDto alongside the HasErrorResult base members.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Contacts {
    public class ContactDetailsResult: HasErrorResult {
        public ContactDto Contact { get; set; }
    }
}
