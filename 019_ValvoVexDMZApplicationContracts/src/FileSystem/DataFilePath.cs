/*
 * File path inside an org's data folder, built from org and folder ids or from an existing
 * DataFolderPath.
 */
namespace ValvoVex.DMZ.Application.Contracts.FileSystem
{
    public class DataFilePath : FilePath
    {
        public DataFilePath(DataFolderPath folder, string fileName)
            : base(folder, fileName)
        {
            this.Folder = folder;
        }

        public DataFilePath(int orgId, int folderId, string fileName)
            : this(new DataFolderPath(orgId, folderId), fileName)
        {
        }

        /// <summary>
        /// Hides the base Folder so callers get the DataFolderPath type; the constructor sets both
        /// to the same object.
        /// </summary>
        public new DataFolderPath Folder { get; set; }
    }
}
