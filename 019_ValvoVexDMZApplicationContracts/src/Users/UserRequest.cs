/*
 * Base request naming a user by string Id; the one-argument constructor stores the given id, null
 * included.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Users
{
    public class UserRequest : IIdRequest<string>, IRequest
    {
        public UserRequest() : base() { }
        public UserRequest(string id) : base()
        {
            this.Id = id;
        }

        public string? Id { get; set; }
    }
}
