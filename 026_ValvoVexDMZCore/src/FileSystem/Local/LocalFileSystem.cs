using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.AccessControl;
using System.Security.Cryptography;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

namespace ValvoVex.DMZ.Core.FileSystem.Local
{
  /// <summary>
  /// Maps FolderPath and FilePath identifiers onto paths under the configured files base directory,
  /// and back again. Only IOException becomes an error result; any other exception from the file
  /// system reaches the caller.
  /// </summary>
  internal class LocalFileSystem : IFileSystem
  {
    private readonly DmzFilesSettings _filesConfig;
    private readonly RandomNumberGenerator _rng;
    private readonly ILogger _logger;

    public LocalFileSystem(ILogger logger, DmzFilesSettings filesConfig)
    {
      _logger = logger;
      _filesConfig = filesConfig;
      // Source of the random bytes that DeleteSecure writes over file contents.
      _rng = new RNGCryptoServiceProvider();
    }

    #region Public members

    /// <summary>
    /// Creates a header stream from the data file with the given identifier to read from.
    /// The file must exist.
    /// </summary>
    /// <param name="dataFilePath">Identifier of the file to open reader for.</param>
    /// <returns>Open stream to read from.</returns>
    public FileHeaderStream OpenRead(FilePath dataFilePath)
    {
      return LocalFileHeaderStream.OpenRead(GetLocalPath(dataFilePath));
    }

    /// <summary>
    /// Creates a header stream to the data file with the given identifier to write to.
    /// </summary>
    /// <param name="dataFilePath">Identifier of the file to open writer for.</param>
    /// <returns>Open stream to write to.</returns>
    public FileHeaderStream OpenWrite(FilePath dataFilePath)
    {
      return LocalFileHeaderStream.OpenWrite(GetLocalPath(dataFilePath));
    }

    /// <summary>
    /// Creates the given folder and any non-existent parent folders.
    /// </summary>
    /// <param name="folderPath">Identifier of the folder to create.</param>
    /// <returns>A Result representing the success or failure of the operation.</returns>
    public IHasErrorResult CreateDirectoryIfNotExists(FolderPath folderPath)
    {
      IHasErrorResult result = Result.Success();
      string localPath = GetLocalPath(folderPath);
      // CreateDirectory also creates any missing parents, so one call builds the whole chain.
      if (!Directory.Exists(localPath))
      {
        try
        {
          Directory.CreateDirectory(localPath);
        }
        catch (IOException ex)
        {
          result.SetError(ErrorType.Fatal, "Unable to create directory '" + localPath + "'. Error: " + ex.Message);
        }
      }
      return result;
    }

    /// <summary>
    /// Lists all the immediate subdirectories of the given directory.
    /// </summary>
    /// <param name="parentFolder">Identifier of the folder to list subdirectories of.</param>
    /// <returns>The full identifiers for the subdirectories within the given directory.</returns>
    public IEnumerable<FolderPath> ListDirectories(FolderPath parentFolder)
    {
      // Each subdirectory goes back through ParseFolderFromLocalPath, so numeric names come back
      // as organisation or data folders.
      return Directory.GetDirectories(GetLocalPath(parentFolder), "*", SearchOption.TopDirectoryOnly).Select(ParseFolderFromLocalPath);
    }

    /// <summary>
    /// Removes the given empty folder. If the folder doesn't exist, will do nothing.
    /// This will not recursively delete child folders and files.
    /// </summary>
    /// <param name="folderPath">Identifier of the folder to delete.</param>
    public IHasErrorResult DeleteFolder(FolderPath folderPath)
    {
      IHasErrorResult result = Result.Success();
      string localPath = GetLocalPath(folderPath);
      if (Directory.Exists(localPath))
      {
        try
        {
          // This overload is not recursive. It throws IOException when the folder still holds
          // files or subfolders, and that becomes a Fatal error result.
          Directory.Delete(localPath);
        }
        catch (IOException ex)
        {
          result.SetError(ErrorType.Fatal, "Unable to delete directory '" + localPath + "'. Error: " + ex.Message);
        }
      }
      return result;
    }

    /// <summary>
    /// Removes the given folder and all its contents e.g. files, subfolders.
    /// </summary>
    /// <param name="folder">Identifier of the folder to delete.</param>
    public IHasErrorResult DeleteFolderWithContents(FolderPath folder)
    {
      IHasErrorResult result = Result.Success();
      string localPath = GetLocalPath(folder);
      LogLev logLevel = LogLev.MoreDebug;

      try
      {
        // Each file is overwritten and deleted through DeleteSecure first. The recursive
        // Directory.Delete then removes the folders and anything left. If a failure happens
        // part-way, files already handled stay deleted.
        IEnumerable<FilePath> dataFiles = ListDataFilesInternal(folder, true);
        foreach (FilePath dataFile in dataFiles)
        {
          DeleteSecure(dataFile);
        }
        Directory.Delete(localPath, true);
      }
      catch (IOException ex)
      {
        HandleIOException(ex, result, 2234, ref logLevel);
      }
      string msg = result.IsSuccessful ? "Delete folder " + localPath + " OK" : "Failed to delete folder " + localPath + ": " + result.Error.Description;

      _logger.LogMessage(logLevel, "LocalFileSystem.DeleteFolderWithContents: " + msg);
      return result;
    }

    /// <summary>
    /// Determines if the given folder exists in the file system.
    /// </summary>
    /// <param name="folderPath">Identifier of the folder to check exists.</param>
    /// <returns>True if exists; false otherwise.</returns>
    public bool Exists(FolderPath folderPath)
    {
      return Directory.Exists(GetLocalPath(folderPath));
    }

    /// <summary>
    /// Lists all the files in the given folder and its subfolders.
    /// </summary>
    /// <param name="parentFolder">Identifier of the folder to list child files of.</param>
    /// <returns>The full identifiers for the files within the given folder.</returns>
    public IEnumerable<FilePath> ListFiles(FolderPath parentFolder)
    {
      return ListDataFilesInternal(parentFolder, true);
    }

    /// <summary>
    /// Lists all the files in the given folder and its subfolders.
    /// </summary>
    /// <param name="parentFolder">Identifier of the folder to list child files of.</param>
    /// <returns>The full identifiers for the files within the given folder.</returns>
    public IEnumerable<FilePathWithTimeStamp> ListFilesWithTimeStamp(FolderPath parentFolder, FileTimestampType timestampType)
    {
      // The timestamp type is checked per file while the caller enumerates. An unsupported type
      // therefore throws NotSupportedException during iteration, not when this returns.
      return ListFilesInternal(parentFolder, true, fileInfo => new FilePathWithTimeStamp
      {
        Path = FromFileInfo(fileInfo),
        Timestamp = GetFileTimestamp(fileInfo, timestampType),
        TimestampType = timestampType
      });
    }
    
    /// <summary>
    /// Removes the given file.
    /// If the file doesn't exist, does nothing.
    /// </summary>
    /// <remarks>
    /// This method isn't secure for protecting the data in the given file.
    /// If data protection is required, call <see cref="DeleteSecure"/> instead.
    /// </remarks>
    /// <param name="dataFilePath">Identifier of the file to delete.</param>
    public IHasErrorResult Delete(FilePath dataFilePath)
    {
      string localPath = GetLocalPath(dataFilePath);
      return DeleteInternal(localPath);
    }

    /// <summary>
    /// Removes the given file after overwriting the start of its contents with random data.
    /// If the file doesn't exist, does nothing.
    /// </summary>
    /// <param name="dataFilePath">Identifier of the file to delete.</param>
    public IHasErrorResult DeleteSecure(FilePath dataFilePath)
    {
      IHasErrorResult result = Result.Success();
      string localPath = GetLocalPath(dataFilePath);
      LogLev logLevel = LogLev.MoreDebug;

      // A missing file counts as success, and nothing is logged.
      if (!File.Exists(localPath))
      {
        return result;
      }

      byte[] buffer = new byte[8192];
      try
      {
        using (LocalFileHeaderStream outputStream = LocalFileHeaderStream.OpenWrite(localPath))
        {
          _rng.GetBytes(buffer);
          // At most 4096 bytes are overwritten, so with the 8192-byte buffer the loop runs once. A
          // 10,000-byte file gets 4,096 random bytes, a 100-byte file gets 100, and an empty file
          // gets none.
          long bytesRemaining = Math.Min(outputStream.Length, 4096);
          while (bytesRemaining > 0)
          {
            int writeThisIteration = (int) Math.Min(bytesRemaining, 8192);
            outputStream.Write(buffer, 0, writeThisIteration);
            bytesRemaining -= writeThisIteration;
          }
          // Flushing before the stream closes and the file is deleted pushes the random bytes out
          // of the stream's buffers first.
          outputStream.Flush();
        }
        File.Delete(localPath);
      }
      catch (IOException ex)
      {
        HandleIOException(ex, result, 2240, ref logLevel);
      }
      string msg = result.IsSuccessful ? "Deleted " + localPath + " OK" : "Failed to delete " + localPath + ": " + result.Error.Description;

      _logger.LogMessage(logLevel, "LocalFileSystem.DeleteSecure: " + msg);
      return result;
    }

    /// <summary>
    /// Renames or moves a file from the source identifier to the destination identifier.
    /// </summary>
    /// <param name="sourceFilePath">Identifier of the file to move from.</param>
    /// <param name="destinationFilePath">Identifier of the file to move to.</param>
    public IHasErrorResult Move(FilePath sourceFilePath, FilePath destinationFilePath)
    {
      IHasErrorResult result = Result.Success();
      LogLev logLevel = LogLev.MoreDebug;
      string srcPath = GetLocalPath(sourceFilePath);
      string dstPath = GetLocalPath(destinationFilePath);

      try
      {
        // File.Move throws IOException when the destination already exists. That is reported as an
        // error result; nothing is overwritten.
        File.Move(srcPath, dstPath);
      }
      catch (IOException ex)
      {
        HandleIOException(ex, result, 2236, ref logLevel);
      }

      string msgPrefix = "'" + srcPath + "' to '" + dstPath + "'";
      string msg = result.IsSuccessful ? "Moved " + msgPrefix + " OK" : "Failed to move " + msgPrefix + ": " + result.Error.Description;

      _logger.LogMessage(logLevel, "LocalFileSystem.Move: " + msg);
      return result;
    }

    /// <summary>
    /// Copies a file from the source identifier to the destination identifier.
    /// </summary>
    /// <param name="sourceFilePath">Identifier of the file to copy from.</param>
    /// <param name="destinationFilePath">Identifier of the file to copy to.</param>
    public IHasErrorResult Copy(FilePath sourceFilePath, FilePath destinationFilePath)
    {
      IHasErrorResult result = Result.Success();
      LogLev logLevel = LogLev.MoreDebug;
      string srcPath = GetLocalPath(sourceFilePath);
      string dstPath = GetLocalPath(destinationFilePath);

      try
      {
        // The two-argument File.Copy never overwrites, so an existing destination ends in an error
        // result.
        File.Copy(srcPath, dstPath);
      }
      catch (IOException ex)
      {
        HandleIOException(ex, result, 2234, ref logLevel);
      }

      string msgPrefix = "'" + srcPath + "' to '" + dstPath + "'";
      string msg = result.IsSuccessful ? "Copied " + msgPrefix + " OK" : "Failed to copy " + msgPrefix + ": " + result.Error.Description;

      _logger.LogMessage(logLevel, "LocalFileSystem.Copy: " + msg);
      return result;
    }

    /// <summary>
    /// Determines if the given file exists in the file system.
    /// </summary>
    /// <param name="filePath">Identifier of the file to check exists.</param>
    /// <returns>True if exists; false otherwise.</returns>
    public bool Exists(FilePath filePath)
    {
      return File.Exists(GetLocalPath(filePath));
    }
    #endregion

    #region Private methods
    /// <summary>
    /// Gets the absolute local path of the given file.
    /// </summary>
    /// <param name="dataFilePath">Identifier of the file to get.</param>
    /// <returns>File-system specific full path of the file.</returns>
    private string GetLocalPath(IFileSystemPath dataFilePath)
    {
      if (dataFilePath == null)
      {
        throw new ArgumentNullException("dataFilePath");
      }
      _logger.LogMessage(LogLev.AllDebug, string.Format("{0}.{1}:Parameters:{2}", (object)GetType().Name, (object)"GetLocalPath", (object)dataFilePath));

      // The base directory goes in slot 0 and the identifier's parts follow in order. For example,
      // parts ["12", "34"] give [FilesBaseDir, "12", "34"].
      string[] subdirs = dataFilePath.Parts.ToArray();
      string[] directories = new string[subdirs.Length + 1];
      directories[0] = GetFilesDirectory();
      subdirs.CopyTo(directories, 1);

      string result = FileUtility.ConcatDirs(directories);

      _logger.LogMessage(LogLev.AllDebug, "LocalFileSystem.GetLocalPath:OK. Result:" + result);
      return result;
    }

    private string GetFilesDirectory()
    {
      return _filesConfig.FilesBaseDir;
    }
    /// <summary>
    /// Lists the data files in the given folder.
    /// </summary>
    /// <param name="parentFolder">Identifier of the folder to list child files of.</param>
    /// <param name="isRecursive">Whether files in subfolders are listed too.</param>
    /// <returns>The full identifiers for the child files within the given folder.</returns>
    private IEnumerable<FilePath> ListDataFilesInternal(IFileSystemPath parentFolder, bool isRecursive)
    {
      return ListFilesInternal(parentFolder, isRecursive, FromFileInfo);
    }

    /// <summary>
    /// Lists the files in the given folder.
    /// </summary>
    /// <param name="parentFolder">Identifier of the folder to list child files of.</param>
    /// <param name="isRecursive">Whether files in subfolders are listed too.</param>
    /// <param name="parser">Converts each file's information into the result item.</param>
    /// <returns>The full identifiers for the child files within the given folder.</returns>
    private IEnumerable<T> ListFilesInternal<T>(IFileSystemPath parentFolder, bool isRecursive, Func<FileInfo, T> parser)
    {
      string localPath = GetLocalPath(parentFolder);
      SearchOption searchOption = isRecursive ? System.IO.SearchOption.AllDirectories : System.IO.SearchOption.TopDirectoryOnly;
      // Enumeration is lazy: the disk is scanned as the caller iterates, and again on every new
      // iteration. The "*.*" pattern matches files with or without an extension.
      return Directory.EnumerateFiles(localPath, "*.*", searchOption).Select(file => { return new FileInfo(file); }).Select(parser);
    }
    
    /// <summary>
    /// Parses a data identifier from a FileInfo.
    /// </summary>
    /// <param name="fileInfo">FileInfo containing the file information.</param>
    /// <returns>A data file identifier created from the file information.</returns>
    private FilePath FromFileInfo(FileInfo fileInfo)
    {
      // The identifier is rebuilt from the file's own directory, so its type depends on where the
      // file sits under the base directory.
      FolderPath folder = ParseFolderFromLocalPath(fileInfo.Directory.FullName);
      DataFolderPath dataFolder = folder as DataFolderPath;
      if (dataFolder != null)
      {
        return new DataFilePath(dataFolder, fileInfo.Name);
      }

      // A file named SH (any case) directly inside an organisation folder is treated as that
      // organisation's file. For example, <base>\12\SH gives ShFilePath(12). The cast is valid
      // because IsShFile already checked for OrgFolder.
      if (IsShFile(folder, fileInfo.Name))
      {
        // return "shared files" file
        return new ShFilePath(((OrgFolder)folder).OrgId);
      }

      return new FilePath(folder, fileInfo.Name);
    }

    private IHasErrorResult DeleteInternal(string localPath)
    {
      IHasErrorResult result = Result.Success();
      LogLev logLevel = LogLev.MoreDebug;
      // Same rule as DeleteSecure: a missing file is success with no log entry.
      if (!File.Exists(localPath))
      {
        return result;
      }

      try
      {
        File.Delete(localPath);
      }
      catch (IOException ex)
      {
        HandleIOException(ex, result, 2240, ref logLevel);
      }
      string msg = result.IsSuccessful ? "Deleted " + localPath + " OK" : "Failed to delete " + localPath + ": " + result.Error.Description;

      _logger.LogMessage(logLevel, "LocalFileSystem.Delete: " + msg);
      return result;
    }

    /// <summary>
    /// Turns an IOException into a Fatal error with a more specific code where one is known. Only
    /// the code-32 case also changes the caller's log level, to Success.
    /// </summary>
    private static void HandleIOException(IOException e, IHasErrorResult result, int defaultErrorCode, ref LogLev logLevel)
    {
      int errorCode;
      string message = e.Message;
      // The shift pair keeps the low 16 bits of the HRESULT, sign-extended. For IO errors raised
      // by Win32 calls, that is the Win32 error code.
      switch (e.HResult << 16 >> 16)
      {
        case 2:
          errorCode = 2251;
          break;
        case 32:
          errorCode = 2250;
          logLevel = LogLev.Success;
          break;
        default:
          errorCode = defaultErrorCode;
          break;
      }
      result.SetError(ErrorType.Fatal, message, errorCode);
    }

    private FolderPath ParseFolderFromLocalPath(string fullPath)
    {
      string filesPath = GetFilesDirectory();
      // A path no longer than the base directory plus one separator maps to the root folder, which
      // has no parts. Otherwise the base directory and its separator are cut off by length. For
      // example, base "D:\Files" and "D:\Files\12\34" leave "12\34".
      if ((filesPath.Length + 1) >= fullPath.Length)
      {
        return new FolderPath(Enumerable.Empty<string>().ToList());
      }
      string[] subPath = fullPath.Substring(filesPath.Length + 1).Split(new [] {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar});
      int orgId;
      // One numeric segment is an organisation folder, and two numeric segments are a data folder
      // (org id, then folder id). A lone "Checkpoints" in any case is the checkpoints folder. For
      // example, "12" gives OrgFolder(12) and "12\34" gives DataFolderPath(12, 34).
      if (IsOrgFolderPath(subPath, out orgId))
      {
        return new OrgFolder(orgId);
      }
      int folderId;
      if (IsDataFolderPath(subPath, out orgId, out folderId))
      {
        return new DataFolderPath(orgId, folderId);
      }
      if (IsCheckpointsFolder(subPath))
      {
        return new CheckpointsFolder();
      }

      // Otherwise, it must be an unknown folder specification in the root folder
      return new FolderPath(subPath.ToList());
    }

    /// <summary>
    /// The out values only mean something when true is returned. A failed TryParse sets its value
    /// to 0, not to the default set here.
    /// </summary>
    private static bool IsDataFolderPath(string[] parts, out int orgId, out int folderId)
    {
      orgId = -2;
      folderId = -1;
      return parts.Length == 2 && int.TryParse(parts[0], out orgId) && int.TryParse(parts[1], out folderId);
    }

    private static bool IsCheckpointsFolder(string[] parts)
    {
      return parts.Length == 1 && string.Compare(parts[0], "Checkpoints", StringComparison.OrdinalIgnoreCase) == 0;
    }

    private static bool IsOrgFolderPath(string[] parts, out int orgId)
    {
      orgId = -2;
      return parts.Length == 1 && int.TryParse(parts[0], out orgId);
    }
    
    private static bool IsShFile(FolderPath folder, string fileInfoName)
    {
      return folder is OrgFolder && IsExpectedName(fileInfoName, "SH");
    }

    private static bool IsExpectedName(string actual, string expected)
    {
      return string.Compare(actual, expected, StringComparison.OrdinalIgnoreCase) == 0;
    }
    
    private static DateTimeOffset? GetFileTimestamp(FileInfo fileInfo, FileTimestampType timestampType)
    {
      switch (timestampType)
      {
        case FileTimestampType.Uploaded:
          // Uploaded is read as the file's creation time on this disk and Modified as its last
          // write time, both in UTC.
          return fileInfo.CreationTimeUtc;
        case FileTimestampType.Modified:
          return fileInfo.LastWriteTimeUtc;
        default:
          throw new NotSupportedException(string.Format("Unknown timestamp type {0}", timestampType));
      }
    }
    #endregion
  }
}
