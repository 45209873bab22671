/*
 * Carries an organisation identifier as a request; the parameterless constructor leaves Id null,
 * the other sets it directly.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Org
{
    public class OrgRequest : IIdRequest<string>, IRequest
    {
        public OrgRequest()
        {
        }

        public OrgRequest(string id)
        {
            Id = id;
        }

        public string Id { get; set; }
    }
}
