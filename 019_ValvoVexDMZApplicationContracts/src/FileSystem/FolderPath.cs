/*
 * Folder location held as an ordered list of name parts; Root has no parts. ToString joins the
 * parts with "|", so ["7","42"] prints FolderPath=7|42.
 */
using System.Collections.Generic;
using System.Linq;

namespace ValvoVex.DMZ.Application.Contracts.FileSystem
{
    public class FolderPath : IFileSystemPath
    {
        public static FolderPath Root { get; } = new FolderPath(Enumerable.Empty<string>().ToList());

        public const string CHECKPOINTS_FOLDER_NAME = "Checkpoints";

        public FolderPath(IReadOnlyCollection<string> parts)
        {
            this.Parts = parts;
        }

        public IReadOnlyCollection<string> Parts { get; }

        /// <summary>
        /// Last part, or null for Root.
        /// </summary>
        public string Name => this.Parts.LastOrDefault();

        public override string ToString() => "FolderPath=" + string.Join("|", this.Parts);
    }
}
