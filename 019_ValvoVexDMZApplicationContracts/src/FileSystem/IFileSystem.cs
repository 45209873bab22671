/*
 * Storage operations over typed FolderPath and FilePath values: listing, read and write streams,
 * and delete, move and copy. Calls that change storage report failure through an IHasErrorResult
 * rather than by throwing a typed result. Reads and writes return a FileHeaderStream.
 * FileTimestampType selects which timestamp ListFilesWithTimeStamp attaches to each file, and
 * IFileSystemFactory produces instances.
 */
using ValvoVex.DMZ.Application.Contracts.Result;
using System;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.FileSystem
{
    public enum FileTimestampType
    {
        /// <summary>
        /// Only 0 and 1 exist, and every alias below equals one of them. A switch therefore cannot
        /// have separate case labels for an alias and its target, and ToString on a shared value
        /// may print any of its names.
        /// </summary>
        Created,
        LastModified,

        // Names the file systems and tasks use for the same timestamps.
        Uploaded = Created,
        CreatedAt = Created,
        Modified = LastModified,
        CreatedOrModified = LastModified
    }

    public interface IFileSystem
    {
        IEnumerable<FilePath> ListFiles(FolderPath parentFolder);

        IEnumerable<FilePathWithTimeStamp> ListFilesWithTimeStamp(FolderPath parentFolder, FileTimestampType timestampType);

        IEnumerable<FolderPath> ListDirectories(FolderPath parentFolder);

        IHasErrorResult CreateDirectoryIfNotExists(FolderPath folderPath);

        IHasErrorResult DeleteFolder(FolderPath folderPath);

        FileHeaderStream OpenRead(FilePath dataFilePath);

        FileHeaderStream OpenWrite(FilePath dataFilePath);

        IHasErrorResult Delete(FilePath dataFilePath);

        IHasErrorResult DeleteSecure(FilePath dataFilePath);

        IHasErrorResult Move(FilePath sourceFilePath, FilePath destinationFilePath);

        /// <summary>
        /// Marked Obsolete, so each call site gets a compiler warning.
        /// </summary>
        [Obsolete("Merge with regular Delete")]
        IHasErrorResult DeleteFolderWithContents(FolderPath path);

        IHasErrorResult Copy(FilePath sourceFilePath, FilePath destinationFilePath);

        /// <summary>
        /// Overloaded on path type, so the compiler picks the file or folder check from the
        /// argument's static type.
        /// </summary>
        bool Exists(FilePath filePath);
        bool Exists(FolderPath folderPath);
    }
}
