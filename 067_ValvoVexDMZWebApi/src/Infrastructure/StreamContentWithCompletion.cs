using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;

namespace ValvoVex.DMZ.WebApi.Infrastructure
{
  /// <summary>
  /// Allows adding custom logic when action completed.
  /// <para>NOTE: In this implementation action will be completed when whole content transferred.</para>
  /// </summary>
  public class StreamContentWithCompletion : StreamContent
  {
    /// <summary>
    /// This is null when the single-argument constructor is used, and then completion does nothing.
    /// </summary>
    private readonly Func<Exception, string> onComplete;
    public StreamContentWithCompletion(Stream stream)
        : base(stream)
    {
    }

    public StreamContentWithCompletion(Stream stream, Func<Exception, string> onComplete)
      : this(stream)
    {
      this.onComplete = onComplete;
    }

    /// <summary>
    /// The callback runs after the body is fully written or the copy fails. It gets the innermost
    /// exception, or null for success or cancellation, and its string return is ignored. The
    /// original task is returned, so exceptions from the callback never reach the caller.
    /// </summary>
    protected override Task SerializeToStreamAsync(Stream stream, TransportContext context)
    {
      var task = base.SerializeToStreamAsync(stream, context);

      task.ContinueWith(
        x =>
        {
          onComplete?.Invoke(x.IsFaulted ? x.Exception.GetBaseException() : null);
        },
        TaskContinuationOptions.ExecuteSynchronously);

      return task;
    }
  }
}
