using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    /// <summary>
    /// Request that supports retrieving or updating information about a given organization
    /// </summary>
    public class OrgRequest : IRequest
    {
        /// <summary>
        /// The parameterless constructor leaves OrgId at 0, so it must be set before the request is
        /// used.
        /// </summary>
        public OrgRequest() { }
        public OrgRequest(int id)
        {
            this.OrgId = id;
        }
        /// <summary>
        /// Gets the Org ID.
        /// </summary>
        /// <value>
        /// The Org ID.
        /// </value>
        public int OrgId { get; set; }
    }
}
