using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;

namespace ValvoVex.DMZ.WebApi.Controllers
{
	/// <summary>
	/// Http content for handling streams that provides the option of running a callback after stream contents are completely sent.
	/// </summary>
	public class StreamContentWithCompletion : StreamContent
	{
		/// <summary>
		/// Null when the single-argument constructor is used; the completion step then does
		/// nothing.
		/// </summary>
		private readonly Action<Exception> onComplete;

		/// <summary>
		/// Initializes a new instance of the <see cref="StreamContentWithCompletion"/> class.
		/// </summary>
		/// <param name="stream">The data source stream for the contents.</param>
		public StreamContentWithCompletion(Stream stream) : base(stream)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="StreamContentWithCompletion"/> class.
		/// </summary>
		/// <param name="stream">The data source stream for the contents. Stream can not be null.</param>
		/// <param name="onComplete">Callback action that will be invoked after successfully streaming the contents of the stream. If an exception occurs while sending/streaming the stream the exception will provided to the callback.</param>
		public StreamContentWithCompletion(Stream stream, Action<Exception> onComplete) : this(stream)
		{
			this.onComplete = onComplete;
		}

		/// <summary>
		/// Serializes the content of the http response to the output stream for the response.
		/// </summary>
		/// <param name="stream">Output stream for the response</param>
		/// <param name="context">The transport context</param>
		/// <returns>The task that serializes the stream into the output stream for the response.</returns>
		protected override Task SerializeToStreamAsync(Stream stream, TransportContext context)
		{
			// This runs only when the content is serialized, so buffering or reading the content
			// elsewhere can mean the callback never fires.
			var task = base.SerializeToStreamAsync(stream, context);
			// The continuation is not awaited and the original task is returned, so the caller
			// sees the send result whether or not the callback throws. A canceled send passes
			// null, the same as success.
			task.ContinueWith(x => { this.onComplete?.Invoke(x.IsFaulted ? x.Exception.GetBaseException() : null); },
				TaskContinuationOptions.ExecuteSynchronously);
			return task;
		}
	}
}
