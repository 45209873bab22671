/*
 * Request naming a contact by its string Id; it serves as both an id request and a CQRS request.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Contacts
{
    public class ContactDeleteRequest: IIdRequest<string>, IRequest
    {
        public string Id { get; set; }
    }
}
