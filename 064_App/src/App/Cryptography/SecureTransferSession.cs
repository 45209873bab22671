/*
 * Wraps one SSH connection that carries four session channels (shell, exec, SCP and SFTP) and
 * routes properties, commands and transfers to the one that channelType selects. The constructor
 * creates one default channel of each kind. Public operations check the channel type and then call
 * RunOperation, which, under a lock on zs, dispatches on a numeric operation code and records any
 * returned operation id with its channel in pendingOperations. Synchronous shell, exec and SCP
 * runs use a fresh channel seeded from the default one, while SFTP passes a sync flag to its
 * single channel. Completion callbacks remove the id from pendingOperations and forward events to
 * the ISshplexHost when the constructor received one. GetConfigValue exposes most settings and
 * actions by name.
 */
using System;
using System.Collections;
using System.IO;
using System.Collections.Generic;

namespace App.Cryptography {
	/// <summary>
	/// Channel state lives in the base connection's channels table plus the four default channel
	/// references. Per-call synchronous channels are added to that table by CreateChannel and
	/// closed later by CleanupChannels.
	/// </summary>
	internal sealed class SecureTransferSession : SshConnection, ISftpSession {

		// channel types
		private const int SShell = 0;
		/// <summary>
		/// Channel type codes. They also serve as the kind argument of CreateChannel and as the
		/// values compared against channelType in every typed setter, getter and
		/// RequireChannelTypes check.
		/// </summary>
		private const int SExec = 1;
		private const int SCP = 2;
		private const int Sftp = 3;

		// package accessible members (fields and methods)

		bool scpClosing = false;
		/// <summary>
		/// Disconnect2 sets one of these flags under zs, so a second close request for SCP or SFTP
		/// returns early. GetLocalIdentification exposes the SCP flag.
		/// </summary>
		bool sftpClosing = false;

		/// <summary>
		/// Starts at 0, so a new session behaves as a shell session until SetChannelType changes
		/// it. Values other than the four constants match none of the typed branches.
		/// </summary>
		int channelType = 0;
		string lastMessage = "";

		HashCalculator primaryHash = new HashCalculator();
		HashCalculator secondaryHash = new HashCalculator();

		/// <summary>
		/// Maps operation id strings to CommandSnapshot entries created at the end of RunOperation.
		/// The On*Complete handlers remove entries, CancelOperation looks them up, and
		/// CancelPendingOperations loops until the table is empty.
		/// </summary>
		Hashtable pendingOperations = new Hashtable();

		/// <summary>
		/// Incremented by NextOperationId on each call and never reset in this class.
		/// </summary>
		int operationCounter = 0;

		// references
		ShellChannel shell = null;
		ExecChannel exec = null;
		ScpCommand scp = null;
		SftpSession2 sftp = null;

		/// <summary>
		/// Result slots for operations 16 and 17. RunOperation writes them inside the lock, and
		/// IsAuthenticated and GetActiveChannelCount read them right after the call returns.
		/// </summary>
		bool fileExists = false;
		/// <summary>
		/// Also written by SetFileAttributes. Operations 18 and 19 send whatever value is here, so
		/// a later GetActiveChannelCount call replaces a value set by the caller.
		/// </summary>
		SftpFileAttributes fileAttributes = null;
		/// <summary>
		/// Filled by OnDirectoryEntry and cleared by operation 9 and at the start of operations 24
		/// and 25. It therefore holds only the entries of the most recent listing.
		/// </summary>
		ObjectList fileList = new ObjectList();
		/// <summary>
		/// Stays null unless the constructor's first argument implements ISshplexHost. Every On*
		/// forwarder below then does nothing.
		/// </summary>
		ISshplexHost host = null;

		// package accessible methods

		public SecureTransferSession(object ab, object ai) : base(ab, ai) {
			if (ab is ISshplexHost)
				host = (ISshplexHost)ab;
			// The order of creation sets the ids. Each CreateChannel call starts probing at
			// lastChannelId and takes the first free id. Starting from a free id n, the four
			// channels receive n, n+1, n+2 and n+3, as long as those ids are free and below the
			// maximum.
			shell = (ShellChannel)CreateChannel(0);
			exec = (ExecChannel)CreateChannel(1);
			scp = (ScpCommand)CreateChannel(2);
			sftp = (SftpSession2)CreateChannel(3);
		}
		/// <summary>
		/// The value is stored without any check. Validation happens later, in RequireChannelTypes
		/// or in the per-type branches.
		/// </summary>
		public void SetChannelType(int ab) {
			channelType = ab;
		}

		/// <summary>
		/// Forwards to the SCP channel's SetFileMode whatever the channel type. GetRemoteFileName
		/// reads the same value back.
		/// </summary>
		public void SetUserName(string ab) {
			scp.SetFileMode(ab);
		}

		/// <summary>
		/// Stored on the SFTP channel through SetStartByte. GetKeepAliveInterval reads it back
		/// through GetStartByte.
		/// </summary>
		public void SetTransferLimit(long ab) {
			sftp.SetStartByte(ab);
		}

		public bool GetLocalIdentification() {
			return scpClosing;
		}

		public int GetHostKeyAlgorithms() {
			return channelType;
		}

		/// <summary>
		/// Combines this object's hash code with the counter. For example, the third call on an
		/// object whose hash code is 42 returns "42.3".
		/// </summary>
		public string NextOperationId() {
			operationCounter++;
			return GetHashCode() + "." + operationCounter;
		}

		public long GetKeepAliveInterval() {
			return sftp.GetStartByte();
		}

		public string GetRemoteFileName() {
			return scp.GetFileMode();
		}

		public string GetShellInfo() {
			return shell.GetCommandText();
		}

		// package accessible methods for properties / properties which invoke methods

		public void SetFingerprintHashAlgorithm(string ab) { // Execute
			ExecuteCommand2(ab);
		}

		/// <summary>
		/// This and the following setters and getters act only for SCP or SFTP. For shell or exec
		/// the setters do nothing and the getters return false or "".
		/// </summary>
		public void SetRecursiveMode(bool ab) {
			if (channelType == SCP)
				scp.SetOverwrite(ab);
			if (channelType == Sftp)
				sftp.SetReadOnlyMode(ab);
		}

		public void SetRemoteDirectory(string ab) {
			if (channelType == SCP)
				scp.SetLocalBasePath(ab);
			if (channelType == Sftp)
				sftp.SetLocalFilePath(ab);
		}

		/// <summary>
		/// For SFTP the value is not stored. It is sent at once as operation 9, which changes the
		/// remote directory and clears fileList.
		/// </summary>
		public void SetMacAlgorithms(string ab) {
			if (channelType == SCP)
				scp.SetRemoteDirectory(ab);
			if (channelType == Sftp)
				RunOperation(9, ab);
		}

		public void SetRemoteFileName(string ab) {
			if (channelType == SCP)
				scp.SetRemoteFileName(ab);
			if (channelType == Sftp)
				sftp.SetRemotePath(ab);
		}

		public bool GetAuthMode() {
			if (channelType == SCP)
				return scp.IsOverwrite();
			if (channelType == Sftp)
				return sftp.IsReadOnlyMode();
			return false;
		}

		public string GetHostKeyAlgorithmList() {
			if (channelType == SCP)
				return scp.GetLocalBasePath();
			if (channelType == Sftp)
				return sftp.GetLocalFilePath();
			return "";
		}

		/// <summary>
		/// For SFTP, the channel is attached when vh() is true and the channel is inactive, so the
		/// path returned reflects the server side once it is connected.
		/// </summary>
		public string GetKeyExchangeAlgorithms() { // RemoteDir
			if (channelType == SCP)
				return scp.GetRemoteDirectory();
			if (channelType == Sftp) {
				if (vh() && !sftp.IsActive())
					sftp.Attach(this);
				return sftp.GetCurrentPath();
			}
			return "";
		}

		public string GetMaxRetryCount() { // RemoteFile
			if (channelType == SCP)
				return scp.GetRemoteFileName();
			if (channelType == Sftp)
				return sftp.GetRemotePath();
			return "";
		}

		// package accessible methods for properties / properties which invoke methods (cont.)

		public void WriteInput(byte[] ab) {
			if (channelType == SShell && !shell.IsActive())
				shell.Attach(this);
			SessionChannel ai = channelType == SShell ? (SessionChannel)shell : exec;
			if (ai.IsActive())
				ai.c(ab, 0, ab.Length);
			else
				ai.SetInputStream(ab);
		}

		// additional package-accessible methods

		public Hashtable GetLocalCertificate() {
			return pendingOperations;
		}

		public void SetFileAttributes(SftpFileAttributes ab) {
			fileAttributes = ab;
		}

		/// <summary>
		/// Runs operation 17 synchronously and returns what it stored in fileAttributes. This
		/// replaces any object passed earlier to SetFileAttributes.
		/// </summary>
		public SftpFileAttributes GetActiveChannelCount() {
			RequireChannelType(Sftp);

			RunOperation(17, null);
			return fileAttributes;
		}

		/// <summary>
		/// Returns false without running an operation when vh() is false. Otherwise operation 16
		/// stores its answer in fileExists, which is returned.
		/// </summary>
		public bool IsAuthenticated() {
			RequireChannelType(Sftp);

			if (!vh())
				return false;
			RunOperation(16, null);
			return fileExists;
		}

		public ObjectList GetCompressionAlgorithms() {
			return fileList;
		}

		/// <summary>
		/// After the base reset, each default channel receives OnOpen in the fixed order shell,
		/// exec, SCP, SFTP.
		/// </summary>
		public override void ResetSession() {
			base.ResetSession();

			shell.OnOpen();
			exec.OnOpen();
			scp.OnOpen();
			sftp.OnOpen();
		}

		// package accessible properties

		protected internal override string GetConfigValue(SettingReader ab) {
			// Byte-valued settings pass through ByteBufferHelper.Er when returned and
			// ByteBufferHelper.Et when stored.
			if (ab.v("ShellPrompt"))
				if (ab.m())
					return ByteBufferHelper.Er(shell.GetFinalExpect());
				else
					shell.SetFinalExpect(ByteBufferHelper.Et(ab.p()));
			else if (ab.v("ShellPromptExpression"))
				if (ab.m())
					return shell.GetExpectPattern();
				else
					shell.SetExpectPattern(ab.p());
			else if (ab.v("UseTerminal"))
				if (ab.m())
					return "" + shell.GetEchoInput();
				else
					shell.SetEchoInput(ab.H());
			else if (ab.v("TerminalType"))
				if (ab.m())
					return shell.GetStatus();
				else
					shell.SetTerminalType(ab.e());
			else if (ab.v("ExtraUserPrompt"))
				if (ab.m())
					return ByteBufferHelper.Er(shell.GetFirstExpect());
				else
					shell.SetFirstExpect(ByteBufferHelper.Et(ab.p()));
			else if (ab.v("ExtraUser"))
				if (ab.m())
					return ByteBufferHelper.Er(shell.GetExitStatus());
				else
					shell.SetFirstResponse(ByteBufferHelper.Et(ab.p()));
			else if (ab.v("ExtraPasswordPrompt"))
				if (ab.m())
					return ByteBufferHelper.Er(shell.GetSecondExpect());
				else
					shell.SetInputStream(ByteBufferHelper.Et(ab.p()));
			else if (ab.v("ExtraPassword"))
				if (ab.m())
					return ByteBufferHelper.Er(shell.GetSecondResponse());
				else
					shell.SetSecondResponse(ByteBufferHelper.Et(ab.p()));
			else if (ab.v("UpdateTerminalSize") && ab.m()) {
				// Acts only when GetEchoInput is true. The shell is attached first, then
				// ResizeTerminal receives the stored width, height and the GetCrLfMode flag.
				if (shell.GetEchoInput()) {
					if (!shell.IsActive())
						shell.Attach(this);
					ResizeTerminal(shell, shell.GetTerminalWidth(), shell.GetTerminalHeight(), shell.GetCrLfMode());
				}
			}
			else if (ab.v("StripANSI"))
				if (ab.m())
					return (shell.GetInputEncoder() != null ? "True" : "False");
				else if (ab.H())
					shell.SetInputEncoder(new TerminalInputFilter());
				else
					shell.SetInputEncoder(null);
			else if (ab.v("CommandEOL")) {
				// Uses the shell for shell sessions and the exec channel for every other type, the
				// same choice WriteInput makes.
				SessionChannel ai = channelType == SShell ? (SessionChannel)shell : exec;
				if (ab.m())
					return ai.GetLineTerminator();
				ai.SetLineTerminator(ab.p());
			} else if (ab.v("TerminalModes"))
				if (ab.m()) {
					// Reads the shell's mode bytes as pairs: an opcode from o(), then a value from
					// E(). It stops at opcode 0 and joins the pairs as opcode=value, separated by
					// commas, for example "1=5,2=7".
					SftpPacket wcObj = new SftpPacket(shell.Detach());
					byte btIndex = 0;
					AsnWriter strBuilder = new AsnWriter();
					while ((btIndex = wcObj.o()) != 0) {
						if (strBuilder.t() > 0)
							strBuilder.z(",");
						strBuilder.z(btIndex + "=" + wcObj.E());
					}
					return strBuilder.X();
				} else {
					// Parses the same comma-separated opcode=value text. An opcode of 0 ends the
					// loop before its value is parsed, so "1=5,0=9,2=7" sends only opcode 1. Text
					// that byte.Parse or int.Parse rejects, or an opcode above 255, throws.
					string[] strArray = ByteBufferHelper.W(ab.p(), ",", true);
					SftpPacket wcObj = new SftpPacket();
					for (int subIndex = 0; subIndex < strArray.Length; subIndex++) {
						string[] strArray1 = ByteBufferHelper.W(strArray[subIndex], "=", true);
						byte btIndex = byte.Parse(strArray1[0]);
						if (btIndex == 0)
							break;
						wcObj.k(btIndex);
						wcObj.vq(int.Parse(strArray1[1]));
					}
					wcObj.m(0);
					shell.SetTerminalModes(wcObj.m());
				}
			else if (ab.v("EncodedTerminalModes"))
				if (ab.m())
					return ByteBufferHelper.Er(shell.Detach());
				else
					shell.SetTerminalModes(ByteBufferHelper.Et(ab.p()));
			else if (ab.v("TerminalWidth"))
				if (ab.m())
					return "" + shell.GetTerminalWidth();
				else
					shell.SetTerminalWidth(ab.K());
			else if (ab.v("TerminalHeight"))
				if (ab.m())
					return "" + shell.GetTerminalHeight();
				else
					shell.SetTerminalHeight(ab.K());
			else if (ab.v("TerminalUsePixel"))
				if (ab.m())
					return "" + shell.GetCrLfMode();
				else
					shell.SetCrLfMode(ab.H());
			else if (ab.v("StdInFile") && !ab.m()) {
				// Only the write direction is handled. The text goes to the shell or exec channel
				// under the same rule as CommandEOL.
				SessionChannel ai = channelType == SShell ? (SessionChannel)shell : exec;
				ai.SetInputText(ab.p());
			} else if (ab.v("CommandHasExited") && ab.m())
				return "" + exec.IsClosed();
			else if (ab.v("CloseStdIn"))
				try {
					// This branch runs in both directions. UB() sits in finally, so it still runs
					// when WaitForExit throws.
					exec.WaitForExit();
				}
				finally {
					UB();
				}
			else if (ab.v("RecursiveMode"))
				if (ab.m())
					return "" + scp.IsRecursive();
				else
					scp.SetRecursive(ab.H());
			else if (ab.v("DirectoryPermissions"))
				if (ab.m())
					return scp.GetDirectoryMode();
				else
					scp.SetDirectoryMode(ab.p());
			else if (ab.v("IgnoreWarning"))
				if (ab.m())
					return "" + scp.IsContinueOnError();
				else
					scp.SetContinueOnError(ab.H());
			else if (ab.v("ServerResponseWindow"))
				if (ab.m())
					return "" + scp.GetWaitInterval();
				else
					scp.SetWaitInterval(ab.K());
			else if (ab.v("LastModifiedTime") && ab.m())
				return scp.GetModTime(); // <- read only
			else if (ab.v("LastAccessedTime") && ab.m())
				return scp.GetStatus(); // <- read only
			else if (ab.v("PreserveFileTime")) {
				// For SCP or SFTP, the read direction returns. For shell or exec it continues into
				// the write part, where neither condition matches, so nothing changes and "" is
				// returned.
				if (ab.m()) {
					if (channelType == SCP)
						return "" + scp.IsPreserveTimestamps();
					if (channelType == Sftp)
						return "" + sftp.IsPreservingTimes();
				}
				if (channelType == SCP)
					scp.SetPreserveTimestamps(ab.H());
				if (channelType == Sftp)
					sftp.SetPreserveFileTimes(ab.H());
			}
			else if (ab.v("FileTimeFormat"))
				if (ab.m())
					return sftp.GetTimeFormat();
				else
					sftp.SetTimeFormat(ab.e());
			else if (ab.v("TransferMode"))
				if (ab.m())
					return "" + sftp.GetOpenFlags();
				else
					sftp.SetOpenFlags(ab.K());
			else if (ab.v("DisableRealPath"))
				if (ab.m())
					return "" + !sftp.Detach();
				else
					sftp.SetCanonicalizePaths(!ab.H());
			else if (ab.v("MaxFileData"))
				if (ab.m())
					return "" + sftp.GetReadBufferSize();
				else
					sftp.SetReadBufferSize(ab.K());
			else if (ab.v("ProtocolVersion"))
				if (ab.m())
					return "" + sftp.GetMaxVersion();
				else
					sftp.SetMaxVersion(ab.K());
			else if (ab.v("IgnoreFileMaskCasing"))
				if (ab.m())
					return "" + sftp.IsCancelRequested();
				else
					sftp.SetCaseSensitiveMatch(ab.H());
			else if (ab.v("TransferredDataLimit"))
				if (ab.m())
					return "" + sftp.GetMaxBytes();
				else
					sftp.SetMaxBytes(ab.x());
			else if (ab.v("ResetRemotePath"))
				if (ab.m())
					return sftp.GetCurrentPath();
				else
					sftp.SetCurrentPath(ab.p());
			else if (ab.v("LocalEOL"))
				if (ab.m())
					return sftp.GetPathEncoding() ?? "";
				else
					sftp.SetPathEncoding(ab.e());
			else if (ab.v("ServerEOL"))
				if (ab.m())
					return sftp.GetContentEncoding() ?? "";
				else
					sftp.SetContentEncoding(ab.e());
			else if (ab.v("RealTimeUpload"))
				if (ab.m())
					return "" + sftp.IsChecksumEnabled();
				else
					sftp.SetChecksumEnabled(ab.H());
			else if (ab.v("RealTimeUploadAgeLimit"))
				if (ab.m())
					return "" + sftp.GetMaxParallelRequests();
				else
					sftp.SetMaxParallelRequests(ab.K());
			else if (ab.v("IgnoreEntries"))
				if (ab.m())
					return ByteBufferHelper.pd(ignoredEntries, ",");
				else
					ignoredEntries = ByteBufferHelper.W(ab.p(), ",", true, false);
			else if (ab.v("NegotiatedProtocolVersion") && ab.m())
				return "" + sftp.GetProtocolVersion(); // <- read only
			else if (ab.v("AllowBackslashInName"))
				if (ab.m())
					return "" + sftp.IsWindowsPaths();
				else
					sftp.SetWindowsPaths(ab.H());
			else if (ab.v("ReadLink") && !ab.m())
				return sftp.ReadLink(ab.p(), false);
			else if (ab.v("MaxOutstandingPackets"))
				if (ab.m())
					return "" + sftp.GetWindowSize();
				else
					sftp.SetWindowSize(ab.K());
			else if (ab.v("FileMaskDelimiter"))
				if (ab.m())
					return sftp.GetSearchPattern();
				else
					sftp.SetSearchPattern(ab.e());
			else if (ab.v("GetSymLinkAttrs")) {
				// The cached attributes are cleared only when the value actually changes. Writing
				// the current value again leaves the cache untouched.
				if (ab.m())
					return "" + sftp.IsLegacyOpen();
				else if (sftp.IsLegacyOpen() != ab.H()) {
					sftp.SetLegacyOpen(ab.H());
					sftp.ClearCachedAttributes();
				}
			}
			else if (ab.v("Append") && ab.m())
				AppendFile();
			else if (ab.v("CreateFile") && !ab.m())
				CreateFile(ab.p());
			else if (ab.v("DeleteFile") && !ab.m())
				DeleteFile(ab.p());
			else if (ab.v("Download") && ab.m())
				DownloadFile();
			else if (ab.v("Execute") && !ab.m())
				ExecuteCommand2(ab.p());
			else if (ab.v("ListDirectory") && ab.m())
				ListDirectory();
			else if (ab.v("MakeDirectory") && !ab.m())
				MakeDirectory(ab.p());
			else if (ab.v("RemoveDirectory") && !ab.m())
				RemoveDirectory(ab.p());
			else if (ab.v("RenameFile") && !ab.m())
				RenameFile(ab.p());
			else if (ab.v("UpdateFileAttributes") && ab.m())
				UpdateFileAttributes();
			else if (ab.v("Upload") && ab.m())
				UploadFile();
			else
				return base.GetConfigValue(ab);
			// Every handled branch that did not return ends here, including write branches and
			// action names.
			return "";
		}

		// package accessible methods (methods) 		

		public string GetRemoteVersion() { // Append (sync)
			// Runs synchronous append (operation 31) and returns its operation id.
			RequireChannelType(Sftp);

			return RunOperation(31, null);
		}

		public void AppendFile() { // Append
			RequireChannelType(Sftp);
			RunOperation(30, null);
		}

		/// <summary>
		/// An empty name throws error 1107 before any connection attempt. A null name fails with
		/// NullReferenceException at the Length check.
		/// </summary>
		public void CreateFile(string ab) { // CreateFile
			RequireChannelType(Sftp);

			if (ab.Length == 0) {
				string ai = "You must set RemoteFile before attempting a download or upload.";
				throw new SshException(1107, ai);
			}

			RunOperation(10, ab);
		}

		public string ReadRemoteFile(string ab) { // CreateFileSync
			RequireChannelType(Sftp);

			if (ab.Length == 0) {
				string ai = "You must set RemoteFile before attempting a download or upload.";
				throw new SshException(1107, ai);
			}

			return RunOperation(11, ab);
		}

		public void DeleteFile(string ab) { // DeleteFile
			RequireChannelType(Sftp);
			RunOperation(12, ab);
		}

		public string SetEncryptionAlgorithms(string ab) { // DeleteFileSync
			RequireChannelType(Sftp);
			return RunOperation(13, ab);
		}

		/// <summary>
		/// SCP validation reports through OnError and returns without an exception, while SFTP
		/// validation throws SshException 1107. For SCP, a download needs a local target (a
		/// non-null IsCancelRequested() result or a local base path) and a remote file name or
		/// remote directory.
		/// </summary>
		public void DownloadFile() { // Download
			RequireChannelTypes(SCP, Sftp);

			if (channelType == SCP) {
				if (scp.IsCancelRequested() == null && ByteBufferHelper.EW(scp.GetLocalBasePath())) {
					OnError(1101, "You must set LocalFile or DownloadStream before attempting to download.");
				} else if (ByteBufferHelper.EW(scp.GetRemoteFileName()) && ByteBufferHelper.EW(scp.GetRemoteDirectory())) {
					OnError(1101, "You must set RemoteFile or RemotePath before attempting a download or upload.");
				} else
					RunOperation(5, null);
			} else if (channelType == Sftp) {
				if (ByteBufferHelper.EW(sftp.GetRemotePath()))
					throw new SshException(1107, "You must set RemoteFile before attempting a download or upload.");
				RunOperation(26, null);
			}
		}

		/// <summary>
		/// Same checks as DownloadFile, but after an SCP OnError it returns "" instead of an id. A
		/// shell or exec type never gets here, because RequireChannelTypes throws first.
		/// </summary>
		public string DownloadFileData() { // DownloadSync
			RequireChannelTypes(SCP, Sftp);

			if (channelType == SCP) {
				if (scp.IsCancelRequested() == null && ByteBufferHelper.EW(scp.GetLocalBasePath())) {
					OnError(1101, "You must set LocalFile or DownloadStream before attempting to download.");
					return "";
				} else if (ByteBufferHelper.EW(scp.GetRemoteFileName()) && ByteBufferHelper.EW(scp.GetRemoteDirectory())) {
					OnError(1101, "You must set RemoteFile or RemotePath before attempting a download or upload.");
					return "";
				} else
					return RunOperation(6, null);
			} else if (channelType == Sftp) {
				if (ByteBufferHelper.EW(sftp.GetRemotePath()))
					throw new SshException(1107, "You must set RemoteFile before attempting a download or upload.");
				return RunOperation(27, null);
			}
			return "";
		}

		public void ListDirectory() { // ListDirectory
			RequireChannelType(Sftp);

			// An empty path is rejected only while the SFTP channel is already active. Before
			// that, the call proceeds and RunOperation attaches the channel.
			if (sftp.IsActive() && sftp.GetCurrentPath().Length == 0)
				throw new SshException(1106, "You must set RemotePath before attempting to list the directory.");
			
			RunOperation(24, null);
		}

		public string ListDirectoryText() { // ListDirectorySync
			RequireChannelType(Sftp);

			if (sftp.IsActive() && sftp.GetCurrentPath().Length == 0)
				throw new SshException(1106, "You must set RemotePath before attempting to list the directory.");
		
			return RunOperation(25, null);
		}

		public void MakeDirectory(string ab) { // MakeDirectory
			RequireChannelType(Sftp);
			RunOperation(20, ab);
		}

		public string GetMakeDirectoryResult(string ab) { // MakeDirectorySync
			RequireChannelType(Sftp);
			return RunOperation(21, ab);
		}

		public void RemoveDirectory(string ab) { // RemoveDirectory
			RequireChannelType(Sftp);
			RunOperation(22, ab);
		}

		public string GetRemoveDirectoryResult(string ab) { // RemoveDirectorySync
			RequireChannelType(Sftp);
			return RunOperation(23, ab);
		}

		/// <summary>
		/// The argument goes whole to sftp.RenameFile. Unlike create and delete, the channel's
		/// remote path is not overwritten first.
		/// </summary>
		public void RenameFile(string ab) { // RenameFile
			RequireChannelType(Sftp);
			RunOperation(14, ab);
		}

		public string GetRenameFileResult(string ab) { // RenameFileSync
			RequireChannelType(Sftp);
			return RunOperation(15, ab);
		}

		/// <summary>
		/// Routes the stream to the SCP output stream or the SFTP download target, depending on the
		/// channel type. Shell and exec ignore it.
		/// </summary>
		public void SetFilePermissions(DataStream ab) {
			if (channelType == SCP) {
				scp.SetOutputStream(ab);
			} else if (channelType == Sftp) {
				sftp.SetDownloadTarget(ab);
			}
		}

		public void UpdateFileAttributes() { // UpdateFileAttributes
			RequireChannelType(Sftp);

			// Operations 18 and 19 send fileAttributes as they are, so a value is required.
			// SetFileAttributes or GetActiveChannelCount provide one.
			if (fileAttributes == null) {
				string ab = "FileAttributes must be set to a valid value before attempting to update remote file properties.";
				throw new SshException(1100, ab);
			}

			RunOperation(18, null);
		}

		public string GetUpdateFileAttributesResult() { // UpdateFileAttributesSync
			RequireChannelType(Sftp);

			if (fileAttributes == null) {
				string ab = "FileAttributes must be set to a valid value before attempting to update remote file properties.";
				throw new SshException(1100, ab);
			}

			return RunOperation(19, null);
		}

		/// <summary>
		/// Checks the remote name before the local source, the reverse of the download order. The
		/// SCP local source is an input stream or a local base path.
		/// </summary>
		public void UploadFile() { // Upload
			RequireChannelTypes(SCP, Sftp);

			if (channelType == SCP) {
				if (ByteBufferHelper.EW(scp.GetRemoteFileName()) && ByteBufferHelper.EW(scp.GetRemoteDirectory())) {
					OnError(1101, "You must set RemoteFile or RemotePath before attempting a download or upload.");
				} else if (scp.GetInputStream() == null && ByteBufferHelper.EW(scp.GetLocalBasePath())) {
					OnError(1101, "You must set LocalFile or DownloadStream before attempting to download.");
				} else
					RunOperation(7, null);
			} else if (channelType == Sftp) {
				if (ByteBufferHelper.EW(sftp.GetRemotePath()))
					throw new SshException(1107, "You must set RemoteFile before attempting a download or upload.");
				RunOperation(28, null);
			}
		}

		public string UploadFileData() { // UploadSync
			RequireChannelTypes(SCP, Sftp);

			if (channelType == SCP) {
				if (ByteBufferHelper.EW(scp.GetRemoteFileName()) && ByteBufferHelper.EW(scp.GetRemoteDirectory())) {
					OnError(1101, "You must set RemoteFile or RemotePath before attempting a download or upload.");
					return "";
				} else if (scp.GetInputStream() == null && ByteBufferHelper.EW(scp.GetLocalBasePath())) {
					OnError(1101, "You must set LocalFile or DownloadStream before attempting to download.");
					return "";
				} else
					return RunOperation(8, null);
			} else if (channelType == Sftp) {
				if (ByteBufferHelper.EW(sftp.GetRemotePath()))
					throw new SshException(1107, "You must set RemoteFile before attempting a download or upload.");
				return RunOperation(29, null);
			}
			return "";
		}

		public void SetFileMode(DataStream ab) { // UploadStream
			if (channelType == SCP) {
				scp.SetInputStream(ab);
			} else if (channelType == Sftp) {
				sftp.SetUploadSource(ab);
			}
		}

		public void ExecuteCommand2(string ab) { // Execute
			RequireChannelTypes(SShell, SExec);
			// The type check runs first, so a wrong channel type throws even for empty text. When
			// EW(ab) is true, nothing is sent.
			if (ByteBufferHelper.EW(ab))
				return;
					
			if (channelType == SShell)
				RunOperation(1, ab);

			if (channelType == SExec)
				RunOperation(3, ab);
		}

		public string ExecuteCommandOutput(string ab) { // ExecuteSync
			RequireChannelTypes(SShell, SExec);
			if (ByteBufferHelper.EW(ab))
				return "";
			
			if (channelType == SShell)
				return RunOperation(2, ab);

			// After a synchronous exec run, the default exec channel's input text and input stream
			// are cleared, so a later command starts with no stored input.
			if (channelType == SExec) {
				string o = RunOperation(4, ab);
				exec.SetInputText("");
				exec.SetInputStream(null);
				return o;
			}
			return "";
		}

		// private methods

		private string RunOperation(int ab, object ai) {
			// ab is the operation code from the public methods: 1 to 8 for shell, exec and SCP,
			// and 9 to 31 for SFTP. ai is the string argument, or null. The return value is the id
			// of a tracked operation, or "" when there is none.
			ShellChannel shellChannel = null;
			ExecChannel execChannel = null;
			ScpCommand scpChannel = null;
			SftpSession2 sftpChannel = null;

			string operationId = "";
			TransferSession operation = null;

			// The whole dispatch, including each channel call, runs while holding zs. Concurrent
			// calls therefore wait for one another and for Disconnect2's flag updates.
			lock (zs) {

				// Every code except 9 calls ConnectOrDisconnect(true) when vh() is false. Codes 9
				// to 31 then attach the SFTP channel when vh() is true and the channel is
				// inactive.
				if (ab != 9 && !vh())
					ConnectOrDisconnect(true);

				// SFTP Transfer Check
				if (ab >= 9 && ab <= 31 && !sftp.IsActive() && vh())
					sftp.Attach(this);

				switch (ab) {
				case 1: // execute (async)
					shellChannel = shell;
					shellChannel.SetCommandText((string)ai);
					if (!shellChannel.IsActive())
						shellChannel.Attach(this);
					shellChannel.RunExpectLoop();
					break;
				// Synchronous shell, exec and SCP runs (codes 2, 4, 6, 8) use a new channel from
				// CreateChannel, seeded from the default one through OnSessionChanged and marked
				// with SetCancelRequested(true). CleanupChannels closes shell, exec and SCP
				// channels carrying that mark.
				case 2: // execute (sync)
					shellChannel = (ShellChannel)CreateChannel(0);
					shellChannel.OnSessionChanged(shell);
					shellChannel.SetCommandText((string)ai);
					shellChannel.SetCancelRequested(true);

					if (!shellChannel.IsActive())
						shellChannel.Attach(this);
					operationId = shellChannel.RunExpectLoop();
					operation = shellChannel;
					break;
				case 3: // execute shell command
					execChannel = exec;
					execChannel.SetCommandText((string)ai);
					if (!execChannel.IsActive())
						execChannel.Attach(this);
					execChannel.GetCommandText();
					break;
				case 4: // execute shell command (sync)
					execChannel = (ExecChannel)CreateChannel(1);
					execChannel.OnSessionChanged(exec);
					execChannel.SetCommandText((string)ai);
					execChannel.SetCancelRequested(true);

					if (!execChannel.IsActive())
						execChannel.Attach(this);
					operationId = execChannel.GetCommandText();
					operation = execChannel;
					break;
				// BuildCommandLine gets true for downloads (codes 5 and 6) and false for uploads
				// (codes 7 and 8).
				case 5: // download
					scpChannel = scp;
					scpChannel.BuildCommandLine(true);
					if (!scpChannel.IsActive())
						scpChannel.Attach(this);
					scpChannel.ReceiveFiles();
					break;
				case 6: // download (sync)
					scpChannel = (ScpCommand)CreateChannel(2);
					scpChannel.OnSessionChanged(scp);
					scpChannel.BuildCommandLine(true);
					scpChannel.SetCancelRequested(true);
					if (!scpChannel.IsActive())
						scpChannel.Attach(this);
					operationId = scpChannel.ReceiveFiles();
					operation = scpChannel;
					break;
				case 7: // upload
					scpChannel = scp;
					scpChannel.BuildCommandLine(false);
					if (!scpChannel.IsActive())
						scpChannel.Attach(this);
					scpChannel.SendFiles();
					break;
				case 8: // upload (sync)
					scpChannel = (ScpCommand)CreateChannel(2);
					scpChannel.OnSessionChanged(scp);
					scpChannel.BuildCommandLine(false);
					scpChannel.SetCancelRequested(true);
					if (!scpChannel.IsActive())
						scpChannel.Attach(this);
					operationId = scpChannel.SendFiles();
					operation = scpChannel;
					break;
				// Clears fileList, because the previous listing no longer belongs to the current
				// directory.
				case 9: // change remote directory
					sftpChannel = sftp;
					sftpChannel.ChangeDirectory((string)ai);
					fileList.Clear(); // LastFileList
					break;
				// Paired async and sync codes share a case, and the sync flag is ab equal to the
				// odd code. For example, 11 passes true and 10 passes false.
				case 10: // create file (async)
				case 11: // create file (sync)
					sftpChannel = sftp;
					// Create and delete overwrite the channel's remote path with the argument, so
					// GetMaxRetryCount reports this name afterwards.
					sftpChannel.SetRemotePath((string)ai);
					operationId = sftpChannel.CreateFile(ab == 11);
					operation = sftpChannel;
					break;
				case 12: // delete file (async)
				case 13: // delete file (sync)
					sftpChannel = sftp;
					sftpChannel.SetRemotePath((string)ai);
					operationId = sftpChannel.DeleteFile(ab == 13);
					operation = sftpChannel;
					break;
				case 14: // rename file (async)
				case 15: // rename file (sync)
					sftpChannel = sftp;
					operationId = sftpChannel.RenameFile((string)ai, ab == 15);
					operation = sftpChannel;
					break;
				// Codes 16 and 17 produce no id. Their results go into fields that the calling
				// method reads after the lock is released.
				case 16: // exists (sync)
					sftpChannel = sftp;
					fileExists = sftpChannel.FileExists(false);
					break;
				case 17: // get file properties (sync)
					sftpChannel = sftp;
					fileAttributes = sftpChannel.GetAttributes(false);
					break;
				case 18: // update file properties (async)
				case 19: // update file properties (sync)
					sftpChannel = sftp;
					operationId = sftpChannel.SetAttributes(fileAttributes, ab == 19);
					operation = sftpChannel;
					break;
				case 20: // create directory (async)
				case 21: // create directory (sync)
					sftpChannel = sftp;
					operationId = sftpChannel.CreateDirectory((string)ai, ab == 21);
					operation = sftpChannel;
					break;
				case 22: // remove directory (async)
				case 23: // remove directory (sync)
					sftpChannel = sftp;
					operationId = sftpChannel.RemoveDirectory((string)ai, ab == 23);
					operation = sftpChannel;
					break;
				case 24: // list directory (async)
				case 25: // list directory (sync)
					sftpChannel = sftp;
					fileList.Clear(); // LastFileList
					operationId = sftpChannel.ListDirectory(ab == 25);
					operation = sftpChannel;
					break;
				case 26: // download (async)
				case 27: // download (sync)
					sftpChannel = sftp;
					operationId = sftpChannel.DownloadFile(ab == 27);
					operation = sftpChannel;
					break;
				// Upload and append share UploadFile. The first flag is true for 28 and 29, the
				// second for 29 and 31. Traced: 28 gives (true,false), 29 (true,true), 30
				// (false,false) and 31 (false,true).
				case 28: // upload (async)
				case 29: // upload (sync)
				case 30: // append (async)
				case 31: // append (sync)
					sftpChannel = sftp;
					operationId = sftpChannel.UploadFile(ab == 28 || ab == 29, ab == 31 || ab == 29);
					operation = sftpChannel;
					break;
				}
				
				// Asynchronous shell, exec and SCP codes never set operation, so they are not
				// tracked. SFTP codes are tracked whenever the channel returns an id for which EW
				// is false.
				if (operation != null && !ByteBufferHelper.EW(operationId)) {
					CommandSnapshot snapshot = new CommandSnapshot(operationId, operation);
					ThreadHelper.t(pendingOperations, operationId, snapshot);
				}
			}

			return operationId;
		}

		/// <summary>
		/// Unknown ids are ignored. SFTP operations are cancelled by id through the SFTP channel.
		/// Any other channel gets error 1040 set on it, and its entry stays until a completion
		/// callback removes it.
		/// </summary>
		public void CancelOperation(string ab) { // channelcancel
			CommandSnapshot snapshot = (CommandSnapshot) ThreadHelper.n(pendingOperations, ab);
			if (snapshot != null) {
				if (snapshot.command is SftpSession2) {
					sftp.CancelPendingOperations(ab);
				} else {
					snapshot.command.SetError(1040, "Operation has been canceled.");
				}
			}
		}

		private string GetChannelTypeName(int ab) {
			switch (ab) {
			case SExec: return "SExec";
			case SShell: return "SShell";
			case SCP: return "SCP";
			case Sftp: return "Sftp";
			default: return "Unknown";
			}
		}

		private void RequireChannelType(int ab) { // ValidateChannelType
			RequireChannelTypes(ab, -1);
		}

		/// <summary>
		/// -1 in ai means there is no second type. Traced for RequireChannelTypes(SCP, Sftp): the
		/// message reads "...A channel of type 'SCP' or 'Sftp' is required but does not exist..."
		/// and SshException 1039 is thrown.
		/// </summary>
		private void RequireChannelTypes(int ab, int ai) { // ValidateChannelType
			if (ab == channelType || ai == channelType)
				return;

			string aq = "This operation cannot be completed with the selected ChannelType. A channel of type '";
			aq += GetChannelTypeName(ab);
			if (ai != -1) {
				aq += "' or '";
				aq += GetChannelTypeName(ai);
			}
			aq += "' is required but does not exist. Set ChannelType and try again.";
			throw new SshException(1039, aq);
		}

		/// <summary>
		/// Logs only above level 1. The level-above-2 flag and the SFTP file-logging setting
		/// control how much FormatPacketForLog includes.
		/// </summary>
		public void LogTerminalModes(SftpPacket ab, bool ai) { // LogPacket
			if (GetLogLevel() > 1) {
				OnLog(GetLogLevel(), SftpClient.FormatPacketForLog(ab, ai, GetLogLevel() > 2, ((SshSessionBase) this).IsSftpFileLogging()), "Info");
			}
		}

		/*
		 *  Registers the four default channels in the channel table.
		 */
		protected internal override void ResetForReconnect() {
			base.ResetForReconnect();

			ThreadHelper.t(channels, shell.N(), shell);
			ThreadHelper.t(channels, exec.N(), exec);
			ThreadHelper.t(channels, ((ISubsystemHandler)scp).N(), scp);
			ThreadHelper.t(channels, ((ISubsystemHandler)sftp).N(), sftp);
		}

		/// <summary>
		/// SCP and SFTP each close at most once. The first call sets the flag and calls
		/// ThreadHelper.t(zs) inside the lock, and any later call returns. SFTP also returns early
		/// when vh() is false. Shell and exec go straight to ProcessRekey. SCP continues with qD(),
		/// and SFTP with base.ProcessRekey.
		/// </summary>
		public override void Disconnect2() {
			if (channelType == SCP) {
				lock (zs) {
					if (scpClosing)
						return;
					scpClosing = true;
					ThreadHelper.t(zs);
				}
				qD();
			} else if (channelType == Sftp) {
				if (!vh())
					return;

				lock (zs) {
					if (sftpClosing)
						return;
					sftpClosing = true;
					ThreadHelper.t(zs);
				}
				base.ProcessRekey();
				
			} else {
				ProcessRekey();
				return;
			}

		}

		/// <summary>
		/// An SshException from OnTimerTick(0) is kept and copied onto every channel through
		/// SetError instead of propagating. Each id in channels is then looked up in GetChannels()
		/// and closed by type: exec when cancel-marked and GetStatus() is nonzero, shell and SCP
		/// when cancel-marked, and SFTP when mK() is false.
		/// </summary>
		public override void CleanupChannels() {
			SshException e = null;
			try {
				OnTimerTick(0);
			} catch (SshException wex) {
				e = wex;
			}

			Hashtable janktable = GetChannels();
			ObjectList sharedKeys = new ObjectList();

			IEnumerator sit = ThreadHelper.r(channels);
			while (sit.MoveNext()) {
				string sid = (string) sit.Current;
				TransferSession s = (TransferSession) ThreadHelper.n(janktable, sid);
				if (e != null)
					s.SetError(e.c(), e.G());

				if (s is ExecChannel) {
					if (s != null && s.IsCancelRequested() && s.GetStatus() != 0) {
						s.OnClosing();
					}
				} else if (s is ShellChannel) {
					if (s != null && s.IsCancelRequested()) {
						s.OnClosing();
					}
				} else if (s is ScpCommand) {
					if (s != null && s.IsCancelRequested()) {
						s.OnClosing();
						// Matching SCP ids are only collected here, because channels is still
						// being enumerated and a Hashtable throws when changed during enumeration.
						if (s.mK() && !s.IsActive())
							sharedKeys.Add(s.N());
					}
				} else if (s is SftpSession2) {
					if (s != null && !s.mK()) {
						s.OnClosing();
					}
				}
			}

			for (int i = sharedKeys.m() - 1; i >= 0; i--) {
				channels.Remove(sharedKeys.c(i));
			}
		}

		/// <summary>
		/// Every pending id is cancelled, then CleanupChannels runs repeatedly until the completion
		/// handlers have emptied pendingOperations. The call therefore blocks until then, and only
		/// after that does the base method run.
		/// </summary>
		public override void CancelPendingOperations(bool z) {
			if (ThreadHelper.A(pendingOperations) > 0) {
				IEnumerator it = ThreadHelper.r(pendingOperations);
				while (it.MoveNext()) {
					string key = (string) it.Current;
					CancelOperation(key);
				}
				while (ThreadHelper.A(pendingOperations) > 0) {
					CleanupChannels();
				}
			}
			base.CancelPendingOperations(z);
		}

		/// <summary>
		/// SCP channels are put back into GetChannels() under their own id before OnFinished runs.
		/// </summary>
		protected internal override void OnChannelClosed(ISubsystemHandler ab) {
			if (ab is ScpCommand)
				ThreadHelper.t(GetChannels(), ab.N(), ab);

			((TransferSession)ab).OnFinished();
		}

		/// <summary>
		/// Incoming channel traffic goes to the owning TransferSession: data to OnFinishedWith,
		/// extended data to OnProgress, and requests to OnResume.
		/// </summary>
		protected internal override void OnChannelData(ISubsystemHandler ab, SftpPacket ai) {
			((TransferSession)ab).OnFinishedWith(ai);
		}

		protected internal override void OnChannelExtendedData(ISubsystemHandler ab, SftpPacket ai) {
			((TransferSession)ab).OnProgress(ai);
		}

		protected internal override void HandleChannelRequest(ISubsystemHandler ab, string ai, SftpPacket aq, bool[] at) {
			((TransferSession)ab).OnResume(ai, aq, at);
		}

		/// <summary>
		/// Probes ids upward from lastChannelId, wrapping at GetMaxChannelCount(), and throws 1020
		/// after a full lap. Traced with last=3 and max=4, where 3 and 0 are taken: 3 is taken, 0
		/// is taken, and 1 is chosen and stored as lastChannelId.
		/// </summary>
		private TransferSession CreateChannel(int ab) { // getNextFreeSocket
			int ai = lastChannelId;
			while (ThreadHelper.n(channels, "" + ai) != null) {
				ai = (ai + 1) % GetMaxChannelCount();
				if (ai == lastChannelId)
					throw new SshException(1020, "No channels available.");
			}
			lastChannelId = ai;
			LogInfo("Attempting to open \"session\" channel [" + ai + "].");

			TransferSession channel = null;
			switch (ab) {
				case SShell: channel = new ShellChannel("" + ai); break;
				case SExec: channel = new ExecChannel("" + ai); break;
				case SCP: channel = new ScpCommand("" + ai); break;
				case Sftp: channel = new SftpSession2("" + ai); break;
			}
			channel.K(ai, GetMaxWindowSize(), GetMaxPacketSize());
			// The channel is registered at once, so the next CreateChannel call skips this id.
			ThreadHelper.t(channels, "" + ai, channel);
			return channel;
		}

		// Event Dispatch Methods //


		public override void OnErrorMessage(int i, string m) {
			// Reported to the host through FireConnected, with the same code and text.
			if (host != null) {
				host.FireConnected(i, m);
			}
		}


		public override void OnConnectionStatus(string s, int i, string t, string u) {
			if (host != null) {
				host.FireConnectionStatus(s, i, t);
			}

		}


		/// <summary>
		/// For SFTP, the channel's read state is reset and the channel is detached before the host
		/// receives FireDisconnected.
		/// </summary>
		public override void OnLogMessage(int i, string m) {
			if (channelType == Sftp) {
				sftp.ResetReadState();
				((TransferSession)sftp).Detach();
			}
			if (host != null) {
				host.FireDisconnected(i, m);
			}
		}


		/// <summary>
		/// Fills the source and the two trailing fields with empty strings. RaiseError and
		/// RaiseErrorDetails let callers supply them.
		/// </summary>
		public override void OnError(int i, string m) {
			if (host != null) {
				host.FireError("", i, m, "", "");
			}
		}


		public void RaiseError(string s, int i, string m) {
			if (host != null) {
				host.FireError(s, i, m, "", "");
			}
		}


		public void RaiseErrorDetails(string s, int i, string m, string t, string u) {
			if (host != null) {
				host.FireError(s, i, m, t, u);
			}
		}


		public void OnStderr(string s, ISubsystemHandler ab, byte[] abyt) {
			if (host != null) {
				host.FireStderr(s, abyt);
			}
		}


		public void OnStdout(string s, ISubsystemHandler ab, byte[] abyt) {
			if (host != null) {
				host.FireStdout(s, abyt);
			}
		}

		/// <summary>
		/// Filled by the IgnoreEntries setting, which splits on commas. It starts empty, so no
		/// entry is skipped.
		/// </summary>
		private string[] ignoredEntries = {};

		/// <summary>
		/// A skipped entry is neither added to fileList nor reported to the host. Every other entry
		/// is stored before the host event fires.
		/// </summary>
		public void OnDirectoryEntry(string s, DirectoryEntry entry) {
			for (int i = 0; i < ignoredEntries.Length; i++) {
				// Both names are lowercased, so entries match regardless of case.
				if (entry.C.ToLower().Equals(ignoredEntries[i].ToLower())) {
					return;
				}
			}

			fileList.d(entry);

			if (host != null) {
				host.FireDirList(s, entry.J, entry.C, entry.R, entry.x, entry.i, entry.aga);
			}
		}


		public void OnEndTransfer(string s, int i, string t, string u, string v) {
			if (host != null) {
				host.FireEndTransfer(s, i, t, u, v);
			}
		}


		public void OnStartTransfer(string s, int i, string t, string u, string v, string[] strings) {
			if (host != null) {
				host.FireStartTransfer(s, i, t, u, v, strings);
			}
		}


		public void OnTransferProgress(string s, int i, string t, string u, string v, long l, int i1, byte[] abyt) {
			if (host != null) {
				// The host receives a fresh one-element array that nothing reads afterwards.
				// OnTransferData instead passes the caller's array, so the caller sees what the
				// host writes.
				bool[] boolean2 = new bool[1];
				host.FireTransfer(s, i, t, u, v, l, i1, abyt, boolean2);
			}
		}


		public void OnTransferData(string s, int i, string t, string u, string v, long l, int i1, byte[] abyt, bool[] boolean1) {
			if (host != null) {
				host.FireTransfer(s, i, t, u, v, l, i1, abyt, boolean1);
			}
		}


		public void OnExecuteComplete(string s, int i, string t, int i1) {
			// Each completion handler removes its id before notifying the host. Those removals let
			// the drain loop in CancelPendingOperations end.
			pendingOperations.Remove(s);

			if (host != null) {
				host.FireExecuteComplete(s, i, t, i1);
			}
		}


		public void OnDownloadComplete(string s, int i, string t, string u, string v, string w) {
			pendingOperations.Remove(s);

			if (host != null) {
				host.FireDownloadComplete(s, i, t, u, v, w);
			}
		}

		public void OnUploadComplete(string s, int i, string t, string u, string v, string w) {
			pendingOperations.Remove(s);

			if (host != null) {
				host.FireUploadComplete(s, i, t, u, v, w);
			}
		}

		public void OnAppendComplete(string s, int i, string t, string u, string v, string w) {
			pendingOperations.Remove(s);

			if (host != null) {
				host.FireAppendComplete(s, i, t, u, v, w);
			}
		}

		public void OnCreateFileComplete(string s, int i, string t, string u, string v) {
			pendingOperations.Remove(s);

			if (host != null) {
				host.FireCreateFileComplete(s, i, t, u, v);
			}
		}


		public void OnDeleteFileComplete(string s, int i, string t, string u, string v) {
			pendingOperations.Remove(s);

			if (host != null) {
				host.FireDeleteFileComplete(s, i, t, u, v);
			}
		}


		public void OnListDirectoryComplete(string s, int i, string t, string u) {
			pendingOperations.Remove(s);

			if (host != null) {
				host.FireListDirectoryComplete(s, i, t, u);
			}
		}


		public void OnMakeDirectoryComplete(string s, int i, string t, string u) {
			pendingOperations.Remove(s);

			if (host != null) {
				host.FireMakeDirectoryComplete(s, i, t, u);
			}
		}


		public void OnRemoveDirectoryComplete(string s, int i, string t, string u, string v) {
			pendingOperations.Remove(s);

			if (host != null) {
				host.FireRemoveDirectoryComplete(s, i, t, u, v);
			}
		}


		public void OnRenameFileComplete(string s, int i, string t, string u, string v, string w) {
			pendingOperations.Remove(s);

			if (host != null) {
				host.FireRenameFileComplete(s, i, t, u, v, w);
			}
		}


		public void OnUpdateFileAttributesComplete(string s, int i, string t, string u, String v) {
			pendingOperations.Remove(s);

			if (host != null) {
				host.FireUpdateFileAttributesComplete(s, i, t, u, v);
			}
		}

	}

}
