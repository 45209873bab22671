/*
 * Path of the file named "SH" directly inside an org's folder.
 */
namespace ValvoVex.DMZ.Application.Contracts.FileSystem
{
    public sealed class ShFilePath : FilePath
    {
        public ShFilePath(int orgId)
            : base(new OrgFolder(orgId), SH_FILE_NAME)
        {
        }
    }
}
