using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    /// <summary>
    /// Paged, sorted result listing the content of a folder.
    /// </summary>
    public interface IFolderContentListResult : IHasErrorResult, IPagedResult, ISortedResult
    {
    }
}
