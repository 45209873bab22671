/*
 * Result returning one FileDto together with the HasErrorResult base members.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Files
{
    public class FileDetailsResult : HasErrorResult
    {
        public FileDto File { get; set; }
    }
}
