/*
 * Plain holder of per-channel settings: enabled and read-only flags, a byte limit, an owning
 * stream, and several text labels.
 */
namespace App.Cryptography
{
  internal sealed class ChannelSettings
  {
    public bool IsEnabled = true;

    public long MaxBytes = 0L;

    public DataStream Owner = null;

    public string Label = "";
    public string Description = "";
    public string Path = "";
    public string EncodingName = "";
    public bool IsReadOnly = false;
  }
}
