using ValvoVex.DMZ.Application.Contracts.Files.Scanning;

namespace ValvoVex.DMZ.Application.Files.Scanning {
	// Represents a file scanner that uses the McAfee VirusScan Enterprise for Storage
	public class McAfeeVsesIcapFileScanner : IcapFileScanner {
		// VSES limits the body chunk size
		private const int MCAFEE_VSES_MAX_CHUNK_SIZE = 8190;

		// McAfee VSES returns its results in multiple chunks on complete scan, so we have to explicitly function in preview mode
		protected override bool DoPreview => true;

		// Initializes a new instance of the class.
		public McAfeeVsesIcapFileScanner(string scannerName, string scannerUri, long maxWriteBytes,
			bool allowNoContentResult, int connectionTimeout, int maxConnectionAttempts, int sendTimeout,
			int receiveTimeout)
			: base(scannerName, FileScanType.Content, scannerUri, maxWriteBytes, allowNoContentResult, connectionTimeout,
				maxConnectionAttempts, sendTimeout, receiveTimeout, "McAfee VirusScan Enterprise for Storage") {
			// Runs after the base constructor; if that failed, Client may be null here.
			Client.MaxBodyChunkSize = MCAFEE_VSES_MAX_CHUNK_SIZE;
		}
	}
}
