/*
 * Carries the outcome of adding a contact, where success is derived only from Error being null.
 */
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;

namespace ValvoVex.DMZ.Application.Contracts.Contacts
{
    public class ContactAddResult : IHasErrorResult, IResult
    {
        public ContactDto Contact { get; set; }

        public bool IsSuccessful => Error == null;
        public Error Error { get; set; }
    }
}
