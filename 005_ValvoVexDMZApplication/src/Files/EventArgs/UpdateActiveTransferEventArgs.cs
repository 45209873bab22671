using System;

namespace ValvoVex.DMZ.Application.Files.EventArgs {
	// Update Active Transfer event args
	public class UpdateActiveTransferEventArgs : System.EventArgs {
		/// <summary>
		/// The progress count is an int, so a single update is limited to int range.
		/// </summary>
		public UpdateActiveTransferEventArgs(int sentBytes) {
			SentBytes = sentBytes;
		}

		// info about progress - passed to the GUI download window
		public int SentBytes { get; }
	}
}
