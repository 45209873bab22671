namespace ValvoVex.DMZ.Crosscutting.Contracts.Settings
{
  /// <summary>
  /// DMZ configuration settings for files
  /// </summary>
  public class DmzFilesSettings
  {
    /// <summary>
    /// An (existing) directory in the file system for values temporarily stored in the database.
    /// </summary>
    public string WebBaseDir { get; set; }

    /// <summary>
    /// An (existing) directory in the file system for uploads and downloads and quarantined, but non-encrypted DMZ files.
    /// </summary>
    public string FilesBaseDir { get; set; }

    /// <summary>
    /// Disable encryption for all DMZ files
    /// </summary>
    public bool DisableEncryption { get; set; }
  }
}
