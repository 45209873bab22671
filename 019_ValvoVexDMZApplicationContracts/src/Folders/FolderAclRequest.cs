/*
 * Request that names a single ACL entry by Id and EntryId, with no paging or sorting.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class FolderAclRequest : IRequest
    {
        public string Id { get; set; }

        public string EntryId { get; set; }
    }
}
