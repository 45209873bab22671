namespace ValvoVex.DMZ.Crosscutting.Contracts.Settings
{
  /// <summary>
  /// Settings for Azure Blob Storage
  /// </summary>
  public class AzureBlobSettings
  {
    /// <summary>
    /// Specifies whether the Azure Blob Storage settings are enabled.
    /// </summary>
    public bool IsEnabled { get; set; }

    /// <summary>
    /// The name of the azure storage account
    /// </summary>
    public string Account { get; set; }

    /// <summary>
    /// The azure account access key
    /// </summary>
    public string Key { get; set; }

    /// <summary>
    /// The azure account blob container
    /// </summary>
    public string Container { get; set; }

    /// <summary>
    /// Maximum block size in bytes when uploading azure blob storage files
    /// </summary>
    public int MaxBlockBytes { get; set; }

    /// <summary>
    /// Optional settings for custom connection string to the blob. 
    /// This value should be left empty unless this should override the settings above 
    /// for <see cref="Account"/>, <see cref="Container"/>, and <see cref="Key"/>.
    /// </summary>
    public string CustomConnectionString { get; set; }
  }
}
