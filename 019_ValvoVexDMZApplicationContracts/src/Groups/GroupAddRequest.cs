/*
 * Input for creating a group from a name and a description.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Groups
{
    public class GroupAddRequest : IRequest
    {
        public string Name { get; set; }
        public string Description { get; set; }
    }
}
