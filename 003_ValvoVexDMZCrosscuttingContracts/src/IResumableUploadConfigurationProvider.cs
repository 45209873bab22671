namespace ValvoVex.DMZ.Crosscutting.Contracts
{
  /// <summary>
  /// Used to check what are the configuration settings for accessing resumable uploads.
  /// </summary>
  public interface IResumableUploadConfigurationProvider
  {
    /// <summary>
    /// Gets the maximum number of bytes in one upload chunk for this DMZ.
    /// </summary>
    long MaxUploadChunkSize { get; }
  }
}
