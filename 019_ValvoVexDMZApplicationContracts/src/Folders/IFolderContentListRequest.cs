using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    /// <summary>
    /// Paged, sorted request for the content of a folder.
    /// </summary>
    public interface IFolderContentListRequest : IPagingRequest, ISortingRequest
    {
    }
}
