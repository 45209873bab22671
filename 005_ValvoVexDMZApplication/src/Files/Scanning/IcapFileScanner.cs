using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using ValvoVex.DMZ.Application.Contracts.Files.Scanning;
using ValvoVex.Net.Icap;

namespace ValvoVex.DMZ.Application.Files.Scanning {
	// Represents a file scanner that uses an ICAP (RFC 3507) server for scanning.
	public class IcapFileScanner : ValvoVex.DMZ.Application.Contracts.Files.Scanning.IFileScanner {
		// The http service name that the ICAP protocol asks for
		private const string ICAP_HEADER_SERVICE = "Service";
		// The http server name that the ICAP protocol asks for
		private const string ICAP_HEADER_SERVER = "Server";
		// The ICAP blocked-by header
		private const string ICAP_HEADER_BLOCKED_BY = "X-Blocked-By";
		// Holds the ICAP server that handles the request
		private const string ICAP_HEADER_VIA = "Via";
		// The ICAP scan signature identifier
		private const string ICAP_HEADER_ISTAG = "ISTag";
		// The ICAP infection found header
		private const string ICAP_HEADER_INFECTION_FOUND = "X-Infection-Found";
		// The ICAP classifications header
		private const string ICAP_HEADER_CLASSIFICATIONS = "Classifications";
		// Contains the parsed ICAP scanner URI
		private readonly Uri _icapUri;
		// Contains the scan result
		private readonly FileScanResult _result;
		// Contains the default engine name to use when not provided by server
		private readonly string _defaultEngineName;
		// Holds the tied ICAP client "write stream" we use to send data
		private Stream _writeStream;
		// Contains the remaining bytes allowed to send to the ICAP server
		private long _remainingBytes;
		// Identifies types of encapsulated body prefixes and corresponding violation type
		private static readonly Dictionary<string, FileScanType> ENCAPS_BODY_PREFIXES = new Dictionary<string, FileScanType>() {
			{"Virus Name: </b>", FileScanType.Content},
			{"Rule Name: </b>", FileScanType.DataLoss},
			{"Content blocked due to ", FileScanType.DataLoss} // McAfee uses this in certain cases
		};

		// Identifies a function that reads the engine name from an given ICAP server's response
		private delegate bool EngineParser(IcapResponse serverResponse, out string engine);

		// Identifies a function that reads the violation name from an given ICAP server's response
		private delegate bool ViolationParser(IcapResponse serverResponse, ref string violation);

		// Initializes a new instance of the class.
		public IcapFileScanner(IIcapClientFactory clientFactory, string scannerName, FileScanType scannerType,
			string scannerUri, long maxWriteBytes, bool allowNoContentResult, int connectionTimeout, int maxConnectionAttempts,
			int sendTimeout, int receiveTimeout, string defaultEngineName) {
			// The result object is created before the try so that a failure in the constructor is
			// still reported through FinishScan with error 6102.
			_result = new FileScanResult {ScannerName = scannerName, ScanType = scannerType};
			try {
				_icapUri = new Uri(scannerUri);
				_remainingBytes = maxWriteBytes;
				_defaultEngineName = defaultEngineName;
				// Get the right kind of client depending on the URI
				Client = clientFactory.GetClient(_icapUri);
				Client.ConnectionTimeout = connectionTimeout;
				Client.MaxConnectionAttempts = maxConnectionAttempts;
				// Timeouts arrive in seconds; 30 becomes 30000 ms on the client.
				Client.SendTimeout = sendTimeout * 1000; // convert from seconds to milliseconds
				Client.ReceiveTimeout = receiveTimeout * 1000; // convert from seconds to milliseconds
				Client.AllowNoContentResult = allowNoContentResult;
			} catch (Exception e) {
				_result.ErrorCode = 6102;
				_result.ErrorDescription = "Cannot start content scan: " + e.Message;
				// Cleanup, i.e. disconnect scanner
				CompleteIcapSession();
			}
        }

		// Initializes a new instance of the class.
		public IcapFileScanner(string scannerName, FileScanType scannerType, string scannerUri,
			long maxWriteBytes, bool allowNoContentResult, int connectionTimeout, int maxConnectionAttempts,
			int sendTimeout, int receiveTimeout, string defaultEngineName) : this(new IcapClientFactory(), scannerName, scannerType, scannerUri,
				maxWriteBytes, allowNoContentResult, connectionTimeout, maxConnectionAttempts, sendTimeout, receiveTimeout, defaultEngineName) {
		}

		// Indicates whether the scanner is in preview mode
		protected virtual bool DoPreview => false;

		// Holds the tied ICAP client
		protected readonly IIcapClient Client;

		// Begin scanning file with the given name; no further scanning may be done if false.
		public void BeginScan(string filename) {
			// Client stays null when construction failed, so every later call becomes a no-op and
			// the constructor's error result stands.
			if (Client == null)
				return;
			// Both encapsulated blocks are built before connecting, so a failure here happens
			// outside the try and is not turned into error 6102.
			var encapsulatedRequestLines = string.Join("\r\n", GetEncapsulatedRequestLines(filename));
			var encapsulatedResponseLines = string.Join("\r\n", GetEncapsulatedResponseLines());
			try {
				// Connect to ICAP server
				Client.Connect();
				Client.IsPreview = DoPreview;
				// With a zero-byte preview the server decides from the headers alone whether it
				// needs the body.
				Client.PreviewCount = 0; // 0-byte preview
				// RESPMOD is used as there is no actual client request
				_writeStream = Client.RespMod(encapsulatedRequestLines, encapsulatedResponseLines,
					true /* *always* provide *full* response body*/);
				// In preview mode, get the server's early answer
				if (DoPreview) {
					// Send an empty preview to get the Continue or the result
					_writeStream.Write(new byte[0], 0, 0);
					var response = Client.GetResponse();
					// A final answer instead of Continue ends the session here, and ContinueScan
					// then returns at once because the write stream is cleared.
					if (!response.IsContinue) {
						CompleteIcapSession(response);
					}
				}
			} catch (Exception e) {
				_result.ErrorCode = 6102;
				_result.ErrorDescription = "Cannot start content scan: " + e.Message;
				// Abort and clean up
				CompleteIcapSession();
			}
		}

		// Feeds the next part of the file to the scanner
		public void ContinueScan(byte[] buffer, int offset, int count) {
			if (_writeStream == null)
				return;
			// The server has answered early; no more data is needed
			if (Client.DataAvailable) {
				CompleteIcapSession();
				return;
			}
			// The cast is safe because the smaller value is taken, so it never exceeds count. With
			// 100 bytes left and count 4096 only 100 are sent; once the budget hits zero nothing
			// more is written.
			var bytesToWrite = count < _remainingBytes ? count : (int)_remainingBytes;
			if (bytesToWrite <= 0)
				return;
			try {
				_writeStream.Write(buffer, offset, bytesToWrite);
				_remainingBytes -= bytesToWrite;
				// Reaching the byte limit ends the scan early, so any remaining file data is never
				// sent to the server.
				if (_remainingBytes == 0)
					CompleteIcapSession();
			} catch (Exception e) {
				// Clearing the stream stops later writes and makes FinishScan skip
				// CompleteIcapSession; the client is not closed on this path.
				_writeStream = null;
				_result.ErrorCode = 6102;
				_result.ErrorDescription = "Cannot scan buffer: " + e.Message;
			}
		}

		// Finishes the scan and returns its result
		public FileScanResult FinishScan() {
			// Calling FinishScan twice is harmless because CompleteIcapSession clears the write
			// stream.
			if (_writeStream != null)
				CompleteIcapSession();
			return _result;
		}

		// Indicates whether the scan has been completed
		public bool IsScanComplete => _result.ScanCompleted;

		// Generate request line || headers || body that is wrapped to the ICAP encapsulation
		private ICollection<string> GetEncapsulatedRequestLines(string filename) {
			// Don't need to set everything, ICAP server has (optional) "default" values, but this may matter
			return new List<string> {
				$"GET /{Uri.EscapeDataString(filename ?? string.Empty)} HTTP/1.1",
				$"Host: {_icapUri.Host}"
			};
		}

		// Generate response line || headers || body that is wrapped to the ICAP encapsulation
		private ICollection<string> GetEncapsulatedResponseLines() {
			return new List<string> {
				"HTTP/1.1 200 OK", // This is an uploadable file and is "fine" from file server's standpoint
				"Transfer-Encoding: chunked", // The actual data will be fed to Write(byte[], int, int) in separate chunks
				"Content-Type: application/octet-stream" // Uploaded content can be of any type
			};
		}

		// Updates the current scanning process state using the given ICAP response
		private void UpdateScanResult(IcapResponse serverResponse) {
			// The scanner ID is set even when response is null, in which case it falls back to the
			// default engine name with no ISTag.
			_result.ScannerId = GetScannerId(serverResponse);
			string violation;
			if (serverResponse != null && HasViolation(serverResponse, out violation)) {
				_result.HasViolation = true;
				_result.ErrorCode = GetViolationErrorCode(_result.ScanType);
				_result.ErrorDescription = GetViolationErrorDescription(violation);
			}
		}

		// Gets the scanner identifier (engine and ISTag) based on ICAP response
		private string GetScannerId(IcapResponse serverResponse) {
			var engine = GetScannerEngine(serverResponse);
			var isTag = GetScannerIsTag(serverResponse);
			// Example: engine "AV" and ISTag "123" give "AV 123"; with no engine only the ISTag is
			// kept.
			return (string.IsNullOrEmpty(engine) ? string.Empty : engine + " ") + isTag;
		}

		// Gets the scanner engine name (or the default engine name if none found) based on ICAP response
		private string GetScannerEngine(IcapResponse serverResponse) {
			// Parsers are tried in order and the first header found wins, so Service overrides
			// Server, X-Blocked-By and Via.
			foreach (var invoker in GetEngineParsers())
				if (invoker(serverResponse, out var scannerEngine))
					return scannerEngine;
			return _defaultEngineName;
		}

		// Gets all engine parse methods
		private IEnumerable<EngineParser> GetEngineParsers() {
			yield return HasEngineInServiceHeader;
			yield return HasEngineInServerHeader;
			yield return HasEngineInBlockedByHeader;
			yield return HasEngineInViaHeader;
		}

		// Determines whether a server response provides the scanner engine from the Service header; invoked by GetEngineParsers
		private static bool HasEngineInServiceHeader(IcapResponse serverResponse, out string engine) {
			engine = string.Empty;
			var service = serverResponse?.Headers[ICAP_HEADER_SERVICE];
			if (string.IsNullOrEmpty(service)) return false;
			engine = service;
			return true;
		}

		// Determines whether a server response provides the scanner engine from the Server header; invoked by GetEngineParsers
		private static bool HasEngineInServerHeader(IcapResponse serverResponse, out string engine) {
			engine = string.Empty;
			var server = serverResponse?.Headers[ICAP_HEADER_SERVER];
			if (string.IsNullOrEmpty(server)) return false;
			engine = server;
			return true;
		}

		// Determines whether a server response provides the scanner engine from the X-Blocked-By header; invoked by GetEngineParsers
		private static bool HasEngineInBlockedByHeader(IcapResponse serverResponse, out string engine) {

			engine = string.Empty;
			var blockedBy = serverResponse?.EncapsulatedResponseHeaders[ICAP_HEADER_BLOCKED_BY];
			if (string.IsNullOrEmpty(blockedBy)) return false;
			engine = blockedBy;
			return true;
		}

		// Determines whether a server response provides the scanner engine from the Via header; invoked by GetEngineParsers
		private static bool HasEngineInViaHeader(IcapResponse serverResponse, out string engine) {
			engine = string.Empty;
			var via = serverResponse?.EncapsulatedResponseHeaders[ICAP_HEADER_VIA];
			// Value into round brackets in the Via header is the engine name
			if (string.IsNullOrEmpty(via)) return false;
			// Both brackets must exist, in this order
			var openBracketIdx = via.IndexOf('(');
			var closeBracketIdx = via.LastIndexOf(')');
			// The open bracket must not be the first character and at least one character must sit
			// between the brackets. "proxy (Eng)" yields "Eng"; "x ()" is rejected.
			if (openBracketIdx <= 0 || closeBracketIdx - openBracketIdx <= 1) return false;
			engine = via.Substring(openBracketIdx + 1, closeBracketIdx - openBracketIdx - 1);
			return true;
		}

		// Gets ISTAG (or an empty string if none found) based on ICAP response
		private static string GetScannerIsTag(IcapResponse serverResponse) {
			var isTag = serverResponse?.Headers[ICAP_HEADER_ISTAG];
			if (string.IsNullOrEmpty(isTag))
				return string.Empty;
			// Only surrounding double quotes are stripped; "\"abc\"" becomes abc.
			return isTag.Trim('"'); // ISTAG is placed into double quotes by ICAP standard spec
		}

		// Gets a collection of method that are used to determine the violation (or none) in an ICAP response
		private IEnumerable<ViolationParser> GetViolationParsers() {
			yield return HasViolationInInfectionFoundHeader;
			yield return HasViolationInClassificationsHeader;
			yield return HasViolationInEncapsulatedResponseBody;
			// The 403 check sets no violation text, so it must run last to avoid hiding a name
			// that an earlier parser would find.
			yield return IsForbiddenStatusInEncapsulatedResponse; // must be last
		}

		// Gets a flag that indicates whether a the given ICAP server response has a violation
		private bool HasViolation(IcapResponse serverResponse, out string violation) {
			violation = string.Empty;
			foreach (var invoker in GetViolationParsers()) {
				if (invoker(serverResponse, ref violation)) {
					return true;
				}
			}
			return false;
		}

		// Determines whether the list of scan results have a violation result
		private bool HasViolationInInfectionFoundHeader(IcapResponse serverResponse, ref string violation) {
			// This is how RESPMOD scan results might be returned
			var infectionFound = serverResponse.Headers[ICAP_HEADER_INFECTION_FOUND];
			// The header's existence alone indicates a violation
			if (infectionFound != null) {
				// this is most likely
				SetScanTypeIfUnknown(FileScanType.Content);
				if (!string.IsNullOrEmpty(infectionFound))
				{
					// The non-greedy match takes text up to the first semicolon: "Threat=Eicar;"
					// gives Eicar. Without the match the violation text stays empty.
					var match = Regex.Match(infectionFound, "Threat=(.*?);");
					if (match.Success)
					{
						// override violation with actual engine's result
						violation = match.Groups[1].Value;
					}
				}

				return true;
			}

			return false;
		}

		// Determines whether the list of scan results have a violation result
		private bool HasViolationInClassificationsHeader(IcapResponse serverResponse, ref string violation) {
			// This is how ICAP bridges also return such info
			var classifications =
				serverResponse.EncapsulatedResponseHeaders[ICAP_HEADER_CLASSIFICATIONS];
			if (!string.IsNullOrEmpty(classifications)) {
				// this is most likely
				SetScanTypeIfUnknown(FileScanType.DataLoss);
				violation = classifications;
				return true;
			}

			return false;
		}

		// Determines whether the list of scan results have a violation result
		private bool HasViolationInEncapsulatedResponseBody(IcapResponse serverResponse, ref string violation) {
			// A known prefix in the encapsulated body carries the violation name
			var encapsBody = serverResponse.EncapsulatedBody;
			// EncapsulatedBody must be non-null here; an empty body skips the prefix scan.
			if (encapsBody.Length == 0)
				return false;
			var encapsBodyAsString = IcapClient.NetworkEncoding.GetString(encapsBody);
			foreach (var encapsBodyPrefix in ENCAPS_BODY_PREFIXES) {
				// Prefix keys go into the pattern without escaping, so regex metacharacters in a
				// new key would change the match.
				var match = Regex.Match(encapsBodyAsString, encapsBodyPrefix.Key + "(.*)$",
					RegexOptions.Multiline); // "." doesn't match CR nor LF unless we use "multiline" mode
				if (match.Success) {
					SetScanTypeIfUnknown(encapsBodyPrefix.Value);
					violation = match.Groups[1].Value.Trim();
					// McAfee formats the output as HTML
					violation = TrimPrefixesSuffixes(violation, new [] {"McAfeeGW: "}, new [] {"<br>", "<br/>", "<br />"});
					// A prefix that leaves empty text after trimming does not count; the next
					// prefix is tried.
					if (!string.IsNullOrEmpty(violation)) {
						return true;
					}
				}
			}
			return false;
		}

		// Removes the first matching prefix and the first matching suffix from the given string
		private static string TrimPrefixesSuffixes(string str, IEnumerable<string> prefixes, IEnumerable<string> suffixes) {
			// At most one prefix and one suffix are removed, in list order, so "<br/>" must stay
			// before "<br />" only if their order matters to the match.
			foreach (var prefix in prefixes) {
				if (str.StartsWith(prefix)) {
					str = str.Substring(prefix.Length);
					break;
				}
			}

			foreach (var suffix in suffixes) {
				if (str.EndsWith(suffix)) {
					str = str.Substring(0, str.Length - suffix.Length);
					break;
				}
			}

			return str;
		}

		// Determines whether the list of scan results have a violation result
		private static bool IsForbiddenStatusInEncapsulatedResponse(IcapResponse serverResponse, ref string violation) {
			// Some scanners return just forbidden
			return serverResponse.EncapsulatedResponseStatusCode == 403; // HTTP Forbidden
		}

		// Gets a violation error code based on given scan type
		private static int GetViolationErrorCode(FileScanType scanType) {
			switch (scanType) {
				case FileScanType.Content:
					return 6100;
				case FileScanType.DataLoss:
					return 6150;
				case FileScanType.Unknown:
					return 2710; // a fall-back error
				default:
					// Adding a new FileScanType value without a case here makes every violation of
					// that type throw.
					throw new ApplicationException($"Unknown scan type {scanType}.");
			}
		}

		// Gets the violation description, or a generic one if none
		private static string GetViolationErrorDescription(string violation) {
			// An empty violation still gets a description, so a bare 403 or empty infection header
			// reports a generic message.
			return string.IsNullOrEmpty(violation) ? "Violation detected but unable to determine violation details" : violation;
		}

		// Please call this whenever:
		// a) response is returned from the ICAP server (that is, no more data needs to be fed, there is enough info to determine the scan result)
		// b) exception is thrown
		private void CompleteIcapSession(IcapResponse response = null) {
			// A null write stream means the session is already closed; the response, if given, is
			// still applied to the result.
			if (_writeStream != null) {
				try {
					_writeStream.Dispose();
					_writeStream = null;
					if (response == null)
						response = Client.GetResponse();
					ValidateResponse(response);
					// ScanCompleted is set only when the response passes validation; a failed or
					// tag-less response leaves it false.
					_result.ScanCompleted = true;
				} catch (Exception e) {
					_result.ErrorCode = 6102;
					_result.ErrorDescription = "Cannot complete scan: " + e.Message;
				} finally {
					// The client is closed even when reading or validating the response throws.
					Client.Close();
				}
			}
			// This runs outside the try, so a response that failed validation can still mark a
			// violation and overwrite error 6102.
			UpdateScanResult(response);
		}

		// Throws when the ICAP server response is not a successful one
		private static void ValidateResponse(IcapResponse response) {
			if (!response.IsSuccess)
				throw new ApplicationException($"ICAP server returned failed response: {response.StatusCode} {response.StatusDescription}");
			// A successful response without an ISTag is still treated as a failed scan.
			if (string.IsNullOrEmpty(GetScannerIsTag(response)))
				throw new ApplicationException("ICAP server response did not contain an ISTag header");
		}

		// Sets the scan type unless it is already known
		private void SetScanTypeIfUnknown(FileScanType type) {
			// A scan type set by the caller always wins over the type guessed from the response.
			if (_result.ScanType == FileScanType.Unknown)
				_result.ScanType = type;
		}
	}
}
