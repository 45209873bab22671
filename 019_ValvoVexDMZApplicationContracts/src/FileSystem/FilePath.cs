/*
 * Path to a file, held as its folder and its file name and also exposed as one flat list of parts.
 */
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.FileSystem
{
    public class FilePath : IFileSystemPath
    {
        public const string SH_FILE_NAME = "SH";

        public FilePath(FolderPath folder, string fileName)
        {
            this.Folder = folder;
            this.FileName = fileName;
            // Copies the folder's parts and appends the file name, so folder ["7"] with "SH" gives
            // ["7","SH"]; a null folder throws here.
            this.Parts = new List<string>(this.Folder.Parts) {fileName};
        }

        public FolderPath Folder { get; }

        public string FileName { get; }

        public IReadOnlyCollection<string> Parts { get; }

        public override string ToString() => string.Format("File={0} in Folder={1}", this.FileName, this.Folder);
    }
}
