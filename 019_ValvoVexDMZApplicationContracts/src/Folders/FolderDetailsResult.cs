/*
 * Returns one folder, beside whatever error state the base result carries.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class FolderDetailsResult : HasErrorResult
    {
        public FolderDto Folder { get; set; }
    }
}
