/*
 * Base request that names a folder by integer Id. The add, copy, move, upload and update folder
 * requests derive from it.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class FolderRequest : IIdRequest<int>, IRequest
    {
        public FolderRequest()
        {
        }

        public FolderRequest(int id)
        {
            Id = id;
        }

        public int Id { get; set; }
    }
}
