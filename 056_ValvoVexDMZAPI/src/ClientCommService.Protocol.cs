using System;
using System.IO;
using System.Text;

namespace ValvoVex.DMZ.API
{
	#region IClientCommService Interface

	// Lowest level interface that works with fileIDs
	internal interface IClientCommService
	{
		#region Class Members
		// results of the last async call
		ResponseContainer Response { get; }

		// the session ID
		string SessionID { get; }

		// fires when a chunk of file bytes have been transferred during an upload
		event EventHandler<BytesTransferredEventArgs> FileUploadBytesTransferredEvent;

		// fires when a chunk of file bytes have been downloaded during a file download
		event EventHandler<BytesTransferredEventArgs> FileDownloadBytesTransferredEvent;
		#endregion

		#region Class Properties
		// Agent Identification
		String AgentName { get; set; }
		/// <summary>
		/// Sent to the server in the X-siLock-AgentVersion header, alongside AgentName.
		/// </summary>
		String AgentVersion { get; set; }

		// URL
		String Host { get; set; }
		/// <summary>
		/// Used with Host and ScriptPath to build the server URL. Secure chooses https.
		/// </summary>
		int Port { get; set; }
		String ScriptPath { get; set; }

		// https?
		bool Secure { get; set; }

		// Ignore certificate problems
		bool IgnoreCertProbs
		{ get; set; }

		// user credentials
		String Username { get; set; }
		/// <summary>
		/// These credentials correspond to the X-siLock-Username and X-siLock-Password request
		/// headers.
		/// </summary>
		String Password { get; set; }

		// proxy
		String ProxyHost { get; set; }
		/// <summary>
		/// Used only together with ProxyHost.
		/// </summary>
		int ProxyPort { get; set; }
		String ProxyUsername { get; set; }
		String ProxyPassword { get; set; }
		#endregion

		#region Class Methods
		///<summary>
		/// This is 'all-purpose' method to invoke a transaction on the server-side. This method was developed to prevent hard-coded protocol-level
		///  specific behavior (such as using siLock specific headers, or hard-coded body content).  It is possible that there may be cases where
		///  a protocol specific method is easier to implement because the specific semantics of the call require it.  It is recommended that this
		///  method only be used in those agent applications where the protocol being communicated is well known and controlled.
		///</summary>
		/// <param name="Transaction">Transaction to execute</param>
		/// <param name="Parameters">Parameters to pass to transaction</param>
		bool DoTransactionRequest(string Transaction, RequestParams Parameters);

		// Download the specified fileID (as ValvoVex Transaction) to a File
		bool DoFileDownloadToHandle(string FileID, FileInfo FileHandle);

		// Download the specified fileID (as ValvoVex Transaction) to a Stream
		bool DoFileDownloadToStream(string FileID, Stream OutputStream);

		// Upload from the input Stream - returns a new fileID
		string DoFileUploadFromStream(String UploadAsName, String UploadComments, String FolderID, Int64 FileSize, Stream InputStream);
		#endregion
	}
	#endregion

	#region CALDEZO Error Classes

	// List of CALDEZO Error Codes
	internal static class CALDEZOErrors
	{
		// No error
		public const int NONE = 0;

		// An unknown internal error occurred
		public const int INTERNAL = 100;

		// Missing header: the source filename could not be determined
		public const int FILESYSTEM_FILEMOVE = 2236;

		// Something is wrong with an input argument. Check the description to see which one.
		public const int INVALID_PARAMETER = 2850;
	}
	#endregion

	#region CALDEZO Header Classes
	// CALDEZOHeaders is a collection of constants for HTTP ValvoVex Server headers
	internal static class CALDEZOHeaders
	{
		// Headers used for both the request and response
		public const String ERRORCODE = "X-siLock-ErrorCode"; // CALDEZO error code
		/// <summary>
		/// Accompanies ERRORCODE and describes the failure, for example which argument was wrong
		/// for INVALID_PARAMETER.
		/// </summary>
		public const String ERRORDESCRIPTION = "X-siLock-ErrorDescription"; // CALDEZO error description

		// Headers used for responses only:
		public const String FILESIZE = "X-siLock-FileSize"; // size of the file being transferred
		public const String NOTIFICATIONID = "X-siLock-NotificationID"; // CALDEZOMessageAdapter notificationid
		/// <summary>
		/// This has the same header name as TRANSFERFORMAT below, so both constants refer to one
		/// header.
		/// </summary>
		public const String XFERFORMAT = "X-siLock-XferFormat";

		// Headers used for requests only:
		public const String SKIPBYTECOUNT = "X-siLock-SkipByteCount";
		/// <summary>
		/// When this is true, file names in headers are expected to be Q-encoded as produced by
		/// MimeEncodeString.
		/// </summary>
		public const String QUOTEDFILENAMES = "X-siLock-QuotedFilenames"; // true|false to enable mime encoding
		/// <summary>
		/// Non-ASCII names sent here can be Q-encoded with MimeEncodeString.
		/// </summary>
		public const String ORIGINALFILENAME = "X-siLock-OriginalFilename"; // for uploads, original source file name
		public const String FOLDERID = "X-siLock-FolderID"; // destination folder id
		public const String AGENTBRAND = "X-siLock-AgentBrand"; // agent name (brand)
		public const String AGENTVERSION = "X-siLock-AgentVersion";	// agent version
		public const String USERNAME = "X-siLock-Username";	// ValvoVex Username
		public const String PASSWORD = "X-siLock-Password";	// ValvoVex Password
		public const String UPLOADCOMMENT = "X-siLock-UploadComment"; // Comment variable for uploaded file
		/// <summary>
		/// This identifies the file for DoFileDownloadToHandle and DoFileDownloadToStream.
		/// </summary>
		public const String FILEID = "X-siLock-FileID"; // ValvoVex file id of download file

		// Header to specify transfer type (http is HTTP, gzip is HTTP in GZIP format)
		public const String TRANSFERFORMAT = "X-siLock-XferFormat"; // http, gzip

		// Headers used for feature detection
		public const String CANACCEPTLUMPS = "X-siLock-CanAcceptLumps";
		/// <summary>
		/// Feature headers like these advertise an optional capability, such as the server's own
		/// compression, during negotiation.
		/// </summary>
		public const String CANACCEPTCOMPRESS = "X-siLock-CanAcceptCompress"; // 'siLock' specific compression
		public const String CANCHECKHASH = "X-siLock-CanCheckHash";
		/// <summary>
		/// Values read back through getHeader are decoded with MimeDecodeString, which handles one
		/// Q-encoded word.
		/// </summary>
		public const String ACCEPTSQENCODING = "X-siLock-AcceptsQEncoding"; // Q Encoding (MIME encoding, like rfc2047
																			// continuation and all)
		public const String HASHOK = "X-siLock-HashOK"; // did the hashes match?
	}
	#endregion
}
