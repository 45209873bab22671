/*
 * Request carrying the email and name of a contact to add, for dispatch as a CQRS request.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Validation;

namespace ValvoVex.DMZ.Application.Contracts.Contacts {
    public class ContactAddRequest : IRequest {
        public string Email { get; set; }
        public string Name { get; set; }
    }
}
