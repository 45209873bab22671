/*
 * Runs SFTP file operations over an SSH channel, either by delegating to an SftpSession2 when
 * useSession is set or by storing an operand in fields and calling PerformAction, which claims the
 * single currentAction slot under the zs lock and restores it in finally. Requests leave through
 * SendPacket, which stamps the length and a fresh request id. OnChannelData reassembles replies
 * into incomingPackets, where ReceiveResponse checks their id, type and status. Transfers come in
 * a one-request-at-a-time form and a pipelined form, the latter keeping several requests and
 * several files from pendingTransfers in flight. Progress and errors reach the host through
 * eventSink.
 */
using System;
using System.IO;

namespace App.Cryptography {
	/// <summary>
	/// Only one action runs at a time: PerformAction throws error 143 while currentAction is not
	/// ActionIdle, so each operation must finish or be interrupted before the next one starts.
	/// </summary>
	internal sealed class SftpClient : SshConnection, ISftpSession {
		/// <summary>
		/// Values stored in currentAction. ActionIdle means no action is running, and passing it to
		/// PerformAction runs ProcessRekey instead of an operation. Code 2 has no name here, but
		/// PerformAction exempts it from the connection check together with connect, change
		/// directory and reset.
		/// </summary>
		private const int ActionIdle = 0;
		private const int ActionConnect = 1;
		private const int ActionDownload = 3;
		private const int ActionUpload = 4;
		private const int ActionResumeUpload = 5;
		private const int ActionDelete = 6;
		private const int ActionRename = 7;
		private const int ActionListDirectory = 8;
		private const int ActionMakeDirectory = 9;
		private const int ActionRemoveDirectory = 10;
		private const int ActionChangeDirectory = 11;
		private const int ActionUpdateAttributes = 12;
		private const int ActionGetAttributes = 13;
		private const int ActionCreateFile = 14;
		private const int ActionCheckFileHash = 15;
		private const int ActionSpaceInfo = 16;
		private const int ActionReset = 26;

		/// <summary>
		/// Per-transfer states for the pipelined loops; each Wait state follows the state that sent
		/// the matching request. The interrupt handling relies on the numeric order: states above
		/// StateOpen and below StateClose are moved to StateClose, while states up to StateOpen,
		/// where no open request has gone out, are moved straight to StateDone.
		/// </summary>
		private const int StateGetAttributes = 0;
		private const int StateRemoved = 1;
		private const int StateWaitAttributes = 2;
		private const int StateOpen = 3;
		private const int StateWaitOpen = 4;
		private const int StateTransfer = 5;
		private const int StateClose = 6;
		private const int StateWaitClose = 7;
		private const int StateSetAttributes = 8;
		private const int StateWaitSetAttributes = 9;
		private const int StateDone = 10;

		/// <summary>
		/// transferMode values; in ASCII mode, when the two differ, transfers rewrite line endings
		/// between localEol and serverEol. SetKeepAliveCountMax rejects any other value with error
		/// 202.
		/// </summary>
		private const int TransferModeBinary = 0;
		private const int TransferModeAscii = 1;

		/// <summary>
		/// These match the SFTP status codes for success, end of file and no such file.
		/// ReceiveResponse stores the code of every STATUS reply in lastStatus and lets through
		/// only 0 or the one value the caller allows.
		/// </summary>
		private const int StatusOk = 0;
		private const int StatusEof = 1;
		private const int StatusNoSuchFile = 2;

		/// <summary>
		/// SFTP message type bytes from the protocol drafts. Open, FSTAT and the symlink type have
		/// no constant here: open packets are built by FileHelpers.CreateFileRecord, and the other
		/// two appear only in FormatPacketForLog.
		/// </summary>
		private const byte SSH_FXP_INIT = 1;
		private const byte SSH_FXP_VERSION = 2;
		private const byte SSH_FXP_CLOSE = 4;
		private const byte SSH_FXP_READ = 5;
		private const byte SSH_FXP_WRITE = 6;
		private const byte SSH_FXP_LSTAT = 7;
		private const byte SSH_FXP_SETSTAT = 9;
		private const byte SSH_FXP_FSETSTAT = 10;
		private const byte SSH_FXP_OPENDIR = 11;
		private const byte SSH_FXP_READDIR = 12;
		private const byte SSH_FXP_REMOVE = 13;
		private const byte SSH_FXP_MKDIR = 14;
		private const byte SSH_FXP_RMDIR = 15;
		private const byte SSH_FXP_REALPATH = 16;
		private const byte SSH_FXP_STAT = 17;
		private const byte SSH_FXP_RENAME = 18;
		private const byte SSH_FXP_READLINK = 19;
		private const byte SSH_FXP_STATUS = 101;
		private const byte SSH_FXP_HANDLE = 102;
		private const byte SSH_FXP_DATA = 103;
		private const byte SSH_FXP_NAME = 104;
		private const byte SSH_FXP_ATTRS = 105;
		private const byte SSH_FXP_EXTENDED = 200;
		private const byte SSH_FXP_EXTENDED_REPLY = 201;

		/// <summary>
		/// Set on connect to the smaller of protocolVersion and the server's version. It selects
		/// packet layouts (extra fields from version 4, a long name only up to 3, status text from
		/// 3) and blocks rename on version 1.
		/// </summary>
		public int NegotiatedVersion = 0;

		/// <summary>
		/// Version offered in SSH_FXP_INIT; a change made through the ProtocolVersion setting takes
		/// effect on the next connect.
		/// </summary>
		private int protocolVersion = 3;

		private int transferMode = 0;

		/// <summary>
		/// True while one thread is writing a packet; SendPacket loops on qD() until it clears, so
		/// packets are not interleaved on sftpChannel.
		/// </summary>
		private bool sending = false;

		private bool waitingForResponse = false;

		/// <summary>
		/// Raised once by ProcessRekey and cleared when the next action starts. Transfer loops read
		/// it to wind files down, and CheckInterrupted turns it into error 301.
		/// </summary>
		private bool interrupted = false;

		/// <summary>
		/// Status code of the latest STATUS reply, reset to StatusOk by SendRequest before each
		/// send. A caller that allowed one non-OK status reads it right after the call to tell the
		/// two outcomes apart.
		/// </summary>
		private int lastStatus = 0;

		private int lastResponseId = 0;

		/// <summary>
		/// Action now running; PerformAction sets it under zs and puts back the previous value in
		/// its finally block, which is the change ProcessRekey waits for.
		/// </summary>
		private int currentAction = 0;

		/// <summary>
		/// Channel opened by the connect action. SendPacket writes every direct-mode packet to it,
		/// so no request can go out before ActionConnect has run.
		/// </summary>
		private ISubsystemHandler sftpChannel = null;

		private bool realPathEnabled = true;

		/// <summary>
		/// Current remote directory, to which relative names are joined. Connect and
		/// ChangeDirectory store the REALPATH result here, and ResolveRealPath makes that result
		/// end with KexAlgorithms.bca.
		/// </summary>
		private string remotePath = "";

		private string remoteFile = "";

		/// <summary>
		/// Path operand for the next create, delete, rename, mkdir, rmdir or change-directory
		/// action, written by SetHostKeyAlgorithms. PerformAction clears it after every action
		/// except connect.
		/// </summary>
		private string actionPath = "";

		private string localFile = "";

		private bool ignoreFileMaskCasing = true;

		/// <summary>
		/// Set by SetUploadSource; the download methods write into it instead of opening localFile.
		/// Initialize calls k() on it and drops it.
		/// </summary>
		private DataStream downloadStream = null;

		/// <summary>
		/// Set by SetDownloadTarget; the upload methods read from it instead of opening localFile,
		/// after first skipping startByte bytes.
		/// </summary>
		private DataStream uploadStream = null;

		/// <summary>
		/// Offset the next transfer starts at; the transfer methods reset it to 0 once they have
		/// used it, so it applies to one transfer only.
		/// </summary>
		private long startByte = 0;

		/// <summary>
		/// Copied into each TransferState.Index. When above zero, downloads cut the data at that
		/// many bytes and then close the file.
		/// </summary>
		private long transferredDataLimit = 0;

		/// <summary>
		/// Chunk size of each READ and WRITE, held between 4096 and 131072 by SetMaxFileData.
		/// </summary>
		private int maxFileData = 0;

		/// <summary>
		/// Reassembly state for OnChannelData: lengthBuffer gathers the 4-byte length prefix and
		/// packetBuffer the body. readState is 0 while the prefix is incomplete and 1 while the
		/// body is, and the byte counters let one packet span any number of channel chunks.
		/// </summary>
		private byte[] lengthBuffer = null;

		private int lengthBytesRead = 0;

		private int packetLength = 0;

		/// <summary>
		/// Grown on demand by EnsurePacketCapacity and replaced by SetMaxFileData.
		/// </summary>
		private byte[] packetBuffer = null;

		private int packetBytesRead = 0;

		/// <summary>
		/// Complete packets waiting to be consumed, placed by FileHelpers.InsertSorted.
		/// ReceiveResponse takes index 0, and the pipelined loops read the request id of index 0
		/// before deciding to consume it.
		/// </summary>
		private ObjectList incomingPackets = new ObjectList();

		private int readState = 0;

		/// <summary>
		/// Id of the last request sent. SendPacket pre-increments it, so the first stamped request
		/// carries 1, and SendRequest expects its reply to carry this same value.
		/// </summary>
		private int requestId = 0;

		/// <summary>
		/// Handle from the last OPENDIR. It is reset to IEngineBase.a after closing, and
		/// CloseRemoteHandle sends nothing for that value.
		/// </summary>
		private byte[] directoryHandle = IEngineBase.a;

		/// <summary>
		/// Cached attributes of remoteFile. They are set to null whenever remoteFile or the
		/// GetSymLinkAttrs setting changes, so GetRemoteAttributes fetches them again.
		/// </summary>
		private SftpFileAttributes fileAttributes = null;

		private string fileTimeFormat = "";

		/// <summary>
		/// Entries from the last listing, filled by AddDirectoryEntry and cleared at the start of
		/// each listing and after every change-directory action.
		/// </summary>
		private ObjectList directoryEntries = new ObjectList();

		private bool overwrite = false;

		private bool allowBackslashInName = false;

		private bool asyncTransfer = true;

		private bool preserveFileTime = false;

		/// <summary>
		/// Passed to Chunks.K for every pipelined transfer.
		/// </summary>
		private int maxOutstandingPackets = 8;

		private IComponentBase eventSink = null;

		/// <summary>
		/// Line-ending byte sequences used in ASCII mode. When the negotiated version is above 3,
		/// connect replaces serverEol with the server's "newline" extension value.
		/// </summary>
		private byte[] serverEol = IEngineBase.F;

		private byte[] localEol = IEngineBase.zm;

		/// <summary>
		/// When set, a zero-byte read from the upload source does not end the file while the
		/// DateFormatter object made from realTimeUploadAgeLimit still compares above zero against
		/// DateFormatter.Ux(). That object is renewed after each write.
		/// </summary>
		private bool realTimeUpload = false;

		private bool checkInterrupt = true;

		private int realTimeUploadAgeLimit = 1;

		/// <summary>
		/// Flat list of pairs, remote name then local name, filled by AddPendingTransfer and
		/// consumed two entries at a time from the front.
		/// </summary>
		private ObjectList pendingTransfers = new ObjectList();

		/// <summary>
		/// Upper bound on the number of files open at once in multi-file transfers.
		/// </summary>
		private int simultaneousTransferLimit = 5;

		/// <summary>
		/// Only the values 2 and 3 are appended as an extra byte to REALPATH requests; any other
		/// value sends the path alone.
		/// </summary>
		private int realPathControlFlag = 1;

		private int cacheSweepInterval = 2000;

		/// <summary>
		/// Names dropped from listings; AddDirectoryEntry compares against each item after
		/// lowercasing it.
		/// </summary>
		private String[] ignoreEntries = new String[0];

		private String fileMaskDelimiter = "";

		private long freeSpace = 0;

		private long totalSpace = 0;

		/// <summary>
		/// Used instead of the direct protocol code when useSession is true; built by
		/// OpenSessionChannel.
		/// </summary>
		private SftpSession2 session = null;

		/// <summary>
		/// When false, PerformAction rethrows the recorded error after restoring currentAction.
		/// When true, the error reaches only OnError and lastError.
		/// </summary>
		private bool suppressErrors = false;

		private bool getSymLinkAttrs = false;

		/// <summary>
		/// When set, PerformAction connects first for actions that need a connection, instead of
		/// failing with 32000.
		/// </summary>
		private bool autoConnect = true;

		private bool normalizeRemotePath = true;

		private bool useSession = false;

		private SshException lastError = null;
		/// <summary>
		/// Attributes of the entry being handled during a listing. ListRemoteDirectory sets it
		/// around AddDirectoryEntry, so the Attr* settings return real values only from inside the
		/// FireDirList callback and defaults otherwise.
		/// </summary>
		private SftpFileAttributes currentAttributes = null;

		/// <summary>
		/// The owner becomes the event sink when it is an IComponentBase; Initialize then brings
		/// every field to its default and allocates the packet buffers.
		/// </summary>
		public SftpClient(Object owner, Object context) : base(owner, context) {
			if (owner is IComponentBase) {
				this.eventSink = (IComponentBase)owner;
			}
			this.Initialize();
			this.SetLogChannelData(false);
		}

		/// <summary>
		/// Resets the protocol state so the object can run a new session after ResetSession. Both
		/// transfer streams get k() with IOException ignored and are dropped, so a later transfer
		/// opens localFile unless a stream is set again.
		/// </summary>
		private void Initialize() {
			this.NegotiatedVersion = 0;
			this.protocolVersion = 3;
			this.transferMode = TransferModeBinary;
			this.sending = false;
			this.waitingForResponse = false;
			this.interrupted = false;
			this.lastStatus = StatusOk;
			this.lastResponseId = 0;
			this.currentAction = ActionIdle;
			this.sftpChannel = null;
			this.realPathEnabled = true;
			this.remotePath = "";
			this.remoteFile = "";
			this.actionPath = "";
			this.localFile = "";
			this.ignoreFileMaskCasing = true;
			this.startByte = 0;
			this.transferredDataLimit = 0;
			this.maxFileData = 0;
			this.freeSpace = 0;
			this.totalSpace = 0;
			this.lengthBuffer = null;
			this.lengthBytesRead = 0;
			this.packetLength = 0;
			this.packetBuffer = null;
			this.packetBytesRead = 0;
			this.incomingPackets = new ObjectList();
			this.readState = 0;
			this.requestId = 0;
			this.directoryHandle = IEngineBase.a;
			this.fileAttributes = null;
			this.fileTimeFormat = "";
			this.directoryEntries = new ObjectList();
			this.overwrite = false;
			this.allowBackslashInName = false;
			this.asyncTransfer = true;
			this.preserveFileTime = false;
			this.maxOutstandingPackets = 8;
			this.serverEol = IEngineBase.F;
			this.localEol = IEngineBase.zm;
			this.realTimeUpload = false;
			this.checkInterrupt = true;
			this.realTimeUploadAgeLimit = 1;
			this.pendingTransfers = new ObjectList();
			this.simultaneousTransferLimit = 5;
			this.realPathControlFlag = 1;
			this.ignoreEntries = new String[0];
			this.fileMaskDelimiter = "";
			if (this.downloadStream != null) {
				try {
					this.downloadStream.k();
				} catch (IOException) {
				}
				this.downloadStream = null;
			}
			if (this.uploadStream != null) {
				try {
					this.uploadStream.k();
				} catch (IOException) {
				}
				this.uploadStream = null;
			}
			// OnChannelData copies exactly four prefix bytes into this buffer before it reads the
			// length, so its size must stay 4.
			this.lengthBuffer = new byte[4];
			this.o(true);
			((ITimeoutSettings)this).N(true);
			// Must run after maxFileData and packetBuffer were cleared above. With 32768 it sets
			// maxFileData to 32768 and allocates a 33024-byte packetBuffer; without this call
			// OnChannelData would have no buffer.
			this.SetMaxFileData(32768);
			((IEngineBase)this).K("UTF-8");
		}

		public override void SetEventSinks(Object sink) {
			if (sink is IComponentBase) {
				this.eventSink = (IComponentBase)sink;
			}
			base.SetEventSinks(sink);
		}

		/// <summary>
		/// Runs the action at once on the calling thread through PerformAction and returns after
		/// the action ends.
		/// </summary>
		public void QueueAction(int action) {
			this.PerformAction(action);
		}

		/// <summary>
		/// Only stores the path operand in actionPath. The action that reads it must follow,
		/// because PerformAction clears the operand at the end of every action but connect.
		/// </summary>
		public void SetHostKeyAlgorithms(String value) {
			this.actionPath = value;
		}

		/// <summary>
		/// Returns the live directoryEntries list, which the next listing or change-directory
		/// action clears.
		/// </summary>
		public ObjectList GetCompressionAlgorithms() {
			return this.directoryEntries;
		}

		public bool IsIdle() {
			return this.currentAction == ActionIdle;
		}

		public void SetIgnoreFileMaskCasing(bool value) {
			this.ignoreFileMaskCasing = value;
		}

		public bool GetFingerprintHashAlgorithm() {
			return this.ignoreFileMaskCasing;
		}

		/// <summary>
		/// Clamps the chunk size to 4096..131072 and sizes packetBuffer for one DATA reply plus 256
		/// bytes of header room, never below 32768. For example, 1000 gives 4096 with a 32768-byte
		/// buffer, and 200000 gives 131072 with a 131328-byte buffer.
		/// </summary>
		public void SetMaxFileData(int value) {
			this.maxFileData = Math.Max(4096, Math.Min(value, 131072));
			int bufferSize = Math.Max(this.maxFileData + 256, 32768);
			this.packetBuffer = new byte[bufferSize];
		}

		public int GetMacAlgorithms() {
			return this.maxFileData;
		}

		private String GetLocalEol() {
			return ByteBufferHelper.Er(this.localEol);
		}

		private void SetLocalEol(String value) {
			this.localEol = ByteBufferHelper.Et(value);
		}

		private String GetServerEol() {
			return ByteBufferHelper.Er(this.serverEol);
		}
		private void SetServerEol(String value) {
			this.serverEol = ByteBufferHelper.Et(value);
		}

		/// <summary>
		/// Accepts only TransferModeBinary or TransferModeAscii and throws error 202 for any other
		/// value, leaving transferMode unchanged.
		/// </summary>
		public void SetKeepAliveCountMax(int mode) {
			if (!(mode == TransferModeBinary || mode == TransferModeAscii)) {
				throw new SshException(202, "TransferMode must be either tmBinary or tmASCII.");
			}
			this.transferMode = mode;
		}

		public int IsAuthenticated() {
			return this.transferMode;
		}

		/// <summary>
		/// Stores the flag in overwrite, which open requests and local file creation receive, and
		/// copies it into an existing session through SetReadOnlyMode.
		/// </summary>
		public void SetCompression(bool value) {
			this.overwrite = value;
			if (session != null) session.SetReadOnlyMode(value);
		}

		public bool GetHostKeyAlgorithms() {
			return this.overwrite;
		}

		public void SetCompressionAlgorithms(String value) {
			this.localFile = value;
		}

		public String GetActiveChannelCount() {
			return this.localFile;
		}

		/// <summary>
		/// Clearing fileAttributes makes the next GetRemoteAttributes fetch the new file's
		/// attributes instead of the previous file's.
		/// </summary>
		public void SetRemoteFile(String value) {
			if (this.useSession) this.session.SetRemotePath(value); else this.remoteFile = value;
			this.fileAttributes = null;
		}

		public String GetHostKey() {
			if (this.useSession) return this.session.GetRemotePath(); else return this.remoteFile;
		}

		public long GetRemoteVersion() {
			return this.startByte;
		}

		public void SetStartByte(long value) {
			this.startByte = value;
		}

		public long GetTransferredDataLimit() {
			return this.transferredDataLimit;
		}

		public void SetTransferredDataLimit(long value) {
			this.transferredDataLimit = value;
		}

		/// <summary>
		/// Holds zs across the whole change-directory action, unlike most callers. C# locks are
		/// re-entrant, so PerformAction's own lock on zs does not block here.
		/// </summary>
		public void ChangeRemoteDirectory(String path) {
			if (this.useSession) {
				this.session.ChangeDirectory(path);
			} else {
				lock (zs) {
					this.SetHostKeyAlgorithms(path);
					this.PerformAction(ActionChangeDirectory);
				}
			}
		}

		public String GetRemoteDirectory() {
			if (this.useSession) return this.session.GetCurrentPath();
			lock (zs) {
				return this.remotePath;
			}
		}

		public void SetRealPathEnabled(bool value) {
			this.realPathEnabled = value;
		}

		public bool IsRealPathEnabled() {
			return this.realPathEnabled;
		}

		/// <summary>
		/// Resets the base connection first, then this object's fields.
		/// </summary>
		public override void ResetSession() {
			base.ResetSession();
			this.Initialize();
		}

		public void ResumeUpload() {
			this.PerformAction(ActionResumeUpload);
		}

		public void CreateRemoteFile(String path) {
			if (this.useSession) {
				this.session.SetRemotePath(path);
				this.session.CreateFile(false);
			} else {
				this.SetHostKeyAlgorithms(path);
				this.PerformAction(ActionCreateFile);
			}
		}

		public void DeleteRemoteFile(String path) {
			if (this.useSession) {
				this.session.SetRemotePath(path);
				this.session.DeleteFile(false);
			} else {
				this.SetHostKeyAlgorithms(path);
				this.PerformAction(ActionDelete);
			}
		}

		public void Download() {
			this.PerformAction(ActionDownload);
		}

		/// <summary>
		/// Passing ActionIdle makes PerformAction call ProcessRekey, which interrupts the running
		/// action rather than starting one.
		/// </summary>
		public override void Disconnect3() {
			this.PerformAction(ActionIdle);
		}

		public void ListDirectory() {
			if (this.useSession) {
				this.session.ListDirectory(false);
			} else this.PerformAction(ActionListDirectory);
		}

		/// <summary>
		/// In session mode the session channel is replaced and its directory set to "". Otherwise
		/// the full connect action runs, and that action calls base.ResetForReconnect itself.
		/// </summary>
		protected internal override void ResetForReconnect() {
			if (this.useSession) {
				base.ResetForReconnect();
				this.Uk();
				this.session = null;
				this.OpenSessionChannel();
				this.session.ChangeDirectory("");
			} else this.PerformAction(ActionConnect);
		}

		/// <summary>
		/// ActionReset calls base.Disconnect inside PerformAction and is exempt from the connection
		/// check, so it does not trigger autoConnect.
		/// </summary>
		public override void Disconnect() {
			this.PerformAction(ActionReset);
		}

		public void CreateDirectory(String path) {
			if (this.useSession) {
				this.session.CreateDirectory(path, false);
			} else {
				this.SetHostKeyAlgorithms(path);
				this.PerformAction(ActionMakeDirectory);
			}
		}

		public void RemoveDirectory(String path) {
			if (this.useSession) {
				this.session.RemoveDirectory(path, false);
			} else {
				this.SetHostKeyAlgorithms(path);
				this.PerformAction(ActionRemoveDirectory);
			}
		}

		public void RenameRemoteFile(String newName) {
			if (this.useSession) {
				this.session.RenameFile(newName, false);
			} else {
				this.SetHostKeyAlgorithms(newName);
				this.PerformAction(ActionRename);
			}
		}

		public void SetUploadSource(DataStream stream) {
			this.downloadStream = stream;
		}

		public void Upload() {
			this.PerformAction(ActionUpload);
		}

		public void SetDownloadTarget(DataStream stream) {
			this.uploadStream = stream;
		}

		/// <summary>
		/// In direct mode fileAttributes must be set first, through SetRemoteAttributes or
		/// GetRemoteAttributes, or the action throws 1100.
		/// </summary>
		public void SetFileAttributes() {
			if (this.useSession) {
				this.session.SetAttributes(this.fileAttributes, false);
			} else this.QueueAction(ActionUpdateAttributes);
		}

		/// <summary>
		/// Stored remote first: the transfer loops read index 0 as the remote name and index 1 as
		/// the local name, so AddPendingTransfer("a.txt", "/r/a.txt") queues "/r/a.txt" and then
		/// "a.txt".
		/// </summary>
		public void AddPendingTransfer(String localName, String remoteName) {
			lock (zs) {
				this.pendingTransfers.Add(remoteName);
				this.pendingTransfers.Add(localName);
			}
		}

		public void ClearPendingTransfers() {
			lock (zs) {
				this.pendingTransfers.Clear();
			}
		}

		/// <summary>
		/// Each branch matches the setting name with setting.v. When setting.m() is true the branch
		/// returns the current value as text; otherwise it parses and stores the new value, and the
		/// method returns "". Names tested together with setting.m() or !setting.m() fall through
		/// in the other case to later branches and finally to the base class.
		/// </summary>
		protected internal override String GetConfigValue(SettingReader setting) {
			if (setting.v("FileTimeFormat")) {
				if (setting.m()) {
					return this.fileTimeFormat;
				}
				this.fileTimeFormat = setting.p();
			} else if (setting.v("TransferMode")) {
				if (setting.m()) {
					return this.IsAuthenticated() + "";
				}
				this.SetKeepAliveCountMax(setting.K());
			} else if (setting.v("DisableRealPath")) {
				if (setting.m()) {
					return !this.IsRealPathEnabled() + "";
				}
				this.SetRealPathEnabled(!setting.H());
			} else if (setting.v("MaxFileData")) {
				if (setting.m()) {
					return this.GetMacAlgorithms() + "";
				}
				this.SetMaxFileData(setting.K());
			} else if (setting.v("ProtocolVersion")) {
				if (setting.m()) {
					return this.protocolVersion + "";
				}
				this.protocolVersion = setting.K();
			} else if (setting.v("IgnoreFileMaskCasing")) {
				if (setting.m()) {
					return this.GetFingerprintHashAlgorithm() + "";
				}
				this.SetIgnoreFileMaskCasing(setting.H());
			} else if (setting.v("StartByte")) {
				if (setting.m()) {
					return this.GetRemoteVersion() + "";
				}
				this.SetStartByte(setting.x());
			} else if (setting.v("TransferredDataLimit")) {
				if (setting.m()) {
					return this.GetTransferredDataLimit() + "";
				}
				this.SetTransferredDataLimit(setting.x());
			} else if (setting.v("ResetRemotePath")) {
				if (setting.m()) {
					return this.remotePath;
				}
				this.SetRemotePathValue(setting.p());
			} else if (setting.v("LocalEOL")) {
				if (setting.m()) {
					return this.GetLocalEol() ?? "";
				}
				this.SetLocalEol(setting.p());
			} else if (setting.v("ServerEOL")) {
				if (setting.m()) {
					return this.GetServerEol() ?? "";
				}
				this.SetServerEol(setting.p());
			} else if (setting.v("RealTimeUpload")) {
				if (setting.m()) {
					return this.realTimeUpload + "";
				}
				this.realTimeUpload = setting.H();
			} else if (setting.v("CheckInterrupt")) {
				if (setting.m()) {
					return this.checkInterrupt + "";
				}
				this.checkInterrupt = setting.H();
			} else if (setting.v("RealTimeUploadAgeLimit")) {
				if (setting.m()) {
					return this.realTimeUploadAgeLimit + "";
				}
				this.realTimeUploadAgeLimit = setting.K();
			} else if (setting.v("IgnoreEntries")) {
				if (setting.m()) {
					return ByteBufferHelper.pd(this.ignoreEntries, ",");
				}
				// The value is split on commas by ByteBufferHelper.W; reading joins the items back
				// with commas.
				this.ignoreEntries = ByteBufferHelper.W(setting.p(), ",", true, false);
			} else if (setting.v("SimultaneousTransferLimit")) {
				if (setting.m()) {
					return this.simultaneousTransferLimit + "";
				}
				this.simultaneousTransferLimit = setting.K();
			} else if (setting.v("NegotiatedProtocolVersion") && setting.m()) {
				return this.NegotiatedVersion + "";
			} else if (setting.v("RealPathControlFlag")) {
				if (setting.m()) {
					return this.realPathControlFlag + "";
				}
				this.realPathControlFlag = setting.K();
			} else if (setting.v("AllowBackslashInName")) {
				if (setting.m()) {
					return this.allowBackslashInName + "";
				}
				this.allowBackslashInName = setting.H();
			} else if (setting.v("ReadLink") && !setting.m()) {
				return this.ReadLink(setting.p());
			} else if (setting.v("SendSFTPPacket") && !setting.m()) {
				return this.SendRawPacket(setting.p());
			} else if (setting.v("AsyncTransfer")) {
				if (setting.m()) {
					return this.asyncTransfer + "";
				}
				this.asyncTransfer = setting.H();
			} else if (setting.v("PreserveFileTime")) {
				if (setting.m()) {
					return this.preserveFileTime + "";
				}
				this.preserveFileTime = setting.H();
			} else if (setting.v("MaxOutstandingPackets")) {
				if (setting.m()) {
					return this.maxOutstandingPackets + "";
				}
				this.maxOutstandingPackets = setting.K();
			} else if (setting.v("FileMaskDelimiter")) {
				if (setting.m()) {
					return this.fileMaskDelimiter;
				}
				this.fileMaskDelimiter = setting.e();
			} else if (setting.v("CheckFileHash") && setting.m()) {
				this.PerformAction(ActionCheckFileHash);
			} else if (setting.v("FreeSpace") && setting.m()) {
				return this.freeSpace + "";
			} else if (setting.v("TotalSpace") && setting.m()) {
				return this.totalSpace + "";
			} else if (setting.v("GetSpaceInfo") && setting.m()) {
				if (this.useSession) {
					this.session.GetVolumeStats(false);
					this.freeSpace = this.session.GetTotalSpace();
					this.totalSpace = this.session.GetAvailableSpace();
				} else {
					this.PerformAction(ActionSpaceInfo);
				}
			} else if (setting.v("GetSymLinkAttrs")) {
				if (setting.m()) return this.getSymLinkAttrs + "";
                // The cached attributes are cleared only when the flag actually changes, because
                // the flag switches StatRemoteFile between LSTAT and STAT.
                if (this.getSymLinkAttrs != setting.H()) {
                    this.getSymLinkAttrs = setting.H();
                    this.fileAttributes = null;
                }
			} else if (setting.v("NormalizeRemotePath")) {
				if (setting.m()) return this.normalizeRemotePath + "";
                this.normalizeRemotePath = setting.H();
			} else if (setting.v("AttrAccessTime") && setting.m()) {
				// These read currentAttributes, which is non-null only while a listing is
				// delivering an entry. Outside that window, text values come back as "" and
				// numbers as "-1".
				return this.currentAttributes == null ? "" : FileHelpers.FormatDate(this.currentAttributes.Size, this.fileTimeFormat, "MM/dd/yyyy HH:mm:ss");
			} else if (setting.v("AttrCreationTime") && setting.m()) {
				return this.currentAttributes == null ? "" : FileHelpers.FormatDate(this.currentAttributes.ChangeTime, this.fileTimeFormat, "MM/dd/yyyy HH:mm:ss");
			} else if (setting.v("AttrFileType") && setting.m()) {
				return this.currentAttributes == null ? "-1" : this.currentAttributes.FileType + "";
			} else if (setting.v("AttrGroupId") && setting.m()) {
				return this.currentAttributes == null ? "" : this.currentAttributes.GroupName;
			} else if (setting.v("AttrLinkCount") && setting.m()) {
				return this.currentAttributes == null ? "-1" : this.currentAttributes.ExtensionCount + "";
			} else if (setting.v("AttrOwnerId") && setting.m()) {
				return this.currentAttributes == null ? "" : this.currentAttributes.OwnerName;
			} else if (setting.v("AttrPermission") && setting.m()) {
				return this.currentAttributes == null ? "-1" : this.currentAttributes.Permissions + "";
			} else {
				return base.GetConfigValue(setting);
			}
			return "";
		}

		/// <summary>
		/// Builds one log line for a packet: direction, the numeric type padded so names line up,
		/// the type name, request id, size and a few decoded fields, plus an optional dump of the
		/// packet bytes.
		/// </summary>
		public static String FormatPacketForLog(SftpPacket packet, bool outgoing, bool includeData, bool logDataPackets) {
			AsnWriter text = new AsnWriter();
			text.z("[SFTP] ");
			text.z(outgoing ? "Outgoing" : "Incoming");
			text.z(" packet type ");
			// Outgoing packets still start with the 4-byte length prefix, while OnChannelData has
			// stripped it from incoming ones, so the type byte sits at offset 4 or at offset 0.
			int offset = outgoing ? 4 : 0;
			String typeName = "------";
			int type = packet.v(offset) & 255;
			text.z("(" + type + ")");
			// Pads after the number: type 5 gives "(5)  : ", type 16 gives "(16) : " and type 101
			// gives "(101): ", so the names start in the same column.
			text.z(type >= 100 ? ": " : type >= 10 ? " : " : "  : ");
			switch (type) {
			case 1: typeName = "SSH_FXP_INIT"; break;
			case 2: typeName = "SSH_FXP_VERSION"; break;
			case 3: typeName = "SSH_FXP_OPEN"; break;
			case 4: typeName = "SSH_FXP_CLOSE"; break;
			case 5: typeName = "SSH_FXP_READ"; break;
			case 6: typeName = "SSH_FXP_WRITE"; break;
			case 7: typeName = "SSH_FXP_LSTAT"; break;
			case 8: typeName = "SSH_FXP_FSTAT"; break;
			case 9: typeName = "SSH_FXP_SETSTAT"; break;
			case 10: typeName = "SSH_FXP_FSETSTAT"; break;
			case 11: typeName = "SSH_FXP_OPENDIR"; break;
			case 12: typeName = "SSH_FXP_READDIR"; break;
			case 13: typeName = "SSH_FXP_REMOVE"; break;
			case 14: typeName = "SSH_FXP_MKDIR"; break;
			case 15: typeName = "SSH_FXP_RMDIR"; break;
			case 16: typeName = "SSH_FXP_REALPATH"; break;
			case 17: typeName = "SSH_FXP_STAT"; break;
			case 18: typeName = "SSH_FXP_RENAME"; break;
			case 19: typeName = "SSH_FXP_READLINK"; break;
			case 20: typeName = "SSH_FXP_SYMLINK"; break;
			case 101: typeName = "SSH_FXP_STATUS"; break;
			case 102: typeName = "SSH_FXP_HANDLE"; break;
			case 103: typeName = "SSH_FXP_DATA"; break;
			case 104: typeName = "SSH_FXP_NAME"; break;
			case 105: typeName = "SSH_FXP_ATTRS"; break;
			case 200: typeName = "SSH_FXP_EXTENDED"; break;
			case 201: typeName = "SSH_FXP_EXTENDED_REPLY"; break;
			}
			text.z(typeName);
			SftpPacket body = new SftpPacket(packet.m());
			body.vt(offset);
			// INIT and VERSION carry a version number where other packets carry the request id, so
			// no id is printed for them.
			if (!(packet.v(offset) == 1 || packet.v(offset) == 2)) {
				text.z(", RequestId: " + packet.j(offset + 1));
			}
			// The size leaves out the length prefix in both directions.
			text.z(", Size: " + (packet.N() - offset));
			long length = 0;
			long fileOffset = 0;
			byte[] handle = IEngineBase.a;
			switch (packet.v(offset)) {
			case 5:
				body.o();
				body.E();
				handle = body.W();
				fileOffset = body.K();
				// The 32-bit length is masked into a long, so values above int.MaxValue print as
				// unsigned numbers.
				length = body.E() & 4294967295L;
				text.z(" (Offset=" + fileOffset + " Len=" + length + " Handle=" + ByteBufferHelper.Z(handle) + ")");
				break;
			case 6:
				body.o();
				body.E();
				handle = body.W();
				fileOffset = body.K();
				length = body.E() & 4294967295L;
				text.z(" (Offset=" + fileOffset + " Len=" + length + " Handle=" + ByteBufferHelper.Z(handle) + ")");
				// WRITE and DATA carry file content, so their dump is kept only when
				// logDataPackets is set.
				if (!logDataPackets) includeData = false;
				break;
			case 17:
			case 7:
				body.o();
				body.E();
				text.z(" (Path=" + body.vd("UTF-8") + ")");
				break;
			case 103:
				body.o();
				body.E();
				text.z(" (Len=" + body.E() + ")");
				if (!logDataPackets) includeData = false;
				break;
			case 102:
				body.o();
				body.E();
				handle = body.W();
				text.z(" (Handle=" + ByteBufferHelper.Z(handle) + ")");
				break;
			case 3:
				body.o();
				body.E();
				text.z(" (Path=" + body.vd("UTF-8") + ")");
				break;
			}
			if (includeData) {
				OptionWriter dump = new OptionWriter();
				dump.y("\r\n");
				dump.Q(packet.v(offset, packet.N() - offset));
				text.z(dump.f());
			}
			return text.X();
		}

		/// <summary>
		/// A log level above 1 writes the summary line, and above 2 adds the byte dump. File
		/// content is left out unless IsSftpFileLogging() is true.
		/// </summary>
		public void LogPacket(SftpPacket packet, bool outgoing) {
			if (this.GetLogLevel() > 1) {
				this.OnLog(this.GetLogLevel(), FormatPacketForLog(packet, outgoing, this.GetLogLevel() > 2, this.IsSftpFileLogging()), "Info");
			}
		}

		private void SetRemotePathValue(String path) {
			this.remotePath = path;
		}

		/// <summary>
		/// ProcessRekey stops at once for any other action and waits for these three;
		/// ActionResumeUpload is not in this set.
		/// </summary>
		private bool IsTransferOrListing() {
			lock (zs) {
				return this.currentAction == ActionDownload || this.currentAction == ActionUpload || this.currentAction == ActionListDirectory;
			}
		}

		/// <summary>
		/// Returns at once when vh() is false or interrupted is already set, so a second call does
		/// nothing. For any action outside download, upload and listing, it calls base.ProcessRekey
		/// and D(false, false) immediately. During those three it only raises interrupted; a caller
		/// whose ThreadHelper.N() differs from iz() then spins on qD() until currentAction changes,
		/// which happens when PerformAction's finally block restores it.
		/// </summary>
		internal override void ProcessRekey() {
			if (!vh()) return;
			bool stopNow = !this.IsTransferOrListing();
			lock (zs) {
				if (this.interrupted) return;
				this.interrupted = true;
				ThreadHelper.t(zs);
			}
			if (stopNow) {
				base.ProcessRekey();
				this.D(false, false);
			} else if (ThreadHelper.N() != iz()) {
				int action = this.currentAction;
				while (this.currentAction == action) {
					this.qD();
				}
			}
		}

		/// <summary>
		/// Does nothing when a session already exists. Otherwise it searches channel ids from
		/// lastChannelId upward, wrapping at GetMaxChannelCount, for one with no entry in channels,
		/// and throws 1020 after a full cycle. With lastChannelId 5, a maximum of 8 and ids 5 and 6
		/// taken, it picks 7. The session receives this object's current settings before
		/// InitializeSubsystem starts it.
		/// </summary>
		private void OpenSessionChannel() {
			lock (this) {
				if (this.session != null) return;
				int channelId = this.lastChannelId;
				while (ThreadHelper.n(this.channels, channelId + "") != null) {
					channelId = (channelId + 1) % this.GetMaxChannelCount();
					if (channelId == this.lastChannelId) {
						throw new SshException(1020, "No channels available.");
					}
				}
				this.lastChannelId = channelId;
				this.LogInfo("Attempting to open \"session\" channel [" + channelId + "].");
				this.session = new SftpSession2(this, "session", channelId + "");
				this.session.K(channelId, this.GetMaxWindowSize(), this.GetMaxPacketSize());
				ThreadHelper.t(this.channels, channelId + "", this.session);
				this.session.SetReadOnlyMode(this.overwrite);
				this.session.SetOpenFlags(this.transferMode);
				this.session.SetWindowsPaths(this.allowBackslashInName);
				this.session.SetReadBufferSize(this.maxFileData);
				this.session.SetPathEncodingBytes(this.localEol);
				this.session.SetMaxVersion(this.protocolVersion);
				this.session.SetCacheSweepInterval(this.cacheSweepInterval);
				this.session.InitializeSubsystem(this);
			}
		}

		/// <summary>
		/// Runs one action end to end on the calling thread. The slot is claimed under zs, and the
		/// work itself runs after that lock is released. The finally block restores currentAction,
		/// clears actionPath and rethrows any recorded error unless suppressErrors is set.
		/// </summary>
		private void PerformAction(int action) {
			// Read before locking and put back in finally. It is normally ActionIdle when an
			// action starts, since the busy check below throws otherwise.
			int previousAction = this.currentAction;
			lock (zs) {
				if (action == ActionIdle) {
					ProcessRekey();
					return;
				}
				// Throws before currentAction is touched, so the rejected call leaves the running
				// action undisturbed.
				if (this.currentAction != ActionIdle) {
					throw new SshException(143, "Busy performing current action.");
				}
				switch (action) {
				case ActionConnect:
				case 2:
				case ActionChangeDirectory:
				case ActionReset:
					break;
				default:
					// The automatic connect runs as a nested PerformAction while currentAction is
					// still ActionIdle, so it passes the busy check and completes before this
					// action claims the slot.
					if (!vh()) {
						if (this.autoConnect) this.QueueAction(ActionConnect);
						else throw new SshException(32000, "Connection disconnected.");
					}
					break;
				}
				this.currentAction = action;
				this.interrupted = false;
			}
			this.Uk();
			this.lastError = null;
			try {
				SftpPacket request;
				SftpPacket reply;
				switch (action) {
				case ActionConnect: {
						// Calls base.ResetForReconnect and Uk() and drops any session before
						// opening a new "session" channel. The sftp subsystem is requested first;
						// if that request throws, a shell is started on the same channel instead.
						base.ResetForReconnect();
						this.Uk();
						this.session = null;
						this.sftpChannel = this.CreateChannelAndOpen("session");

						try {
							this.StartChannelService(this.sftpChannel, "subsystem", "sftp");
						} catch (SshException) {
							this.LogInfo("Request for sftp subsystem failed; attempting fallback.");
							this.StartChannelService(this.sftpChannel, "shell", null);
						}
						// The INIT packet carries the offered version where other packets carry a
						// request id. SendPacket leaves that field alone because the type byte is
						// 1, and ReceiveResponse skips the id check for VERSION, so the expected
						// id 0 is never compared.
						request = FileHelpers.CreateHeader(SSH_FXP_INIT);
						request.vq(this.protocolVersion);
						reply = this.SendRequest(request, SSH_FXP_VERSION, 0, "FXP initialization");
						int serverVersion = reply.E();
						// For example, offering 3 to a server that reports 6 gives 3, and offering
						// 6 to a server that reports 3 also gives 3.
						this.NegotiatedVersion = Math.Min(this.protocolVersion, serverVersion);
						if (this.NegotiatedVersion > 3) {
							// Above version 3 the VERSION reply may list name/data string pairs
							// after the version. They are read until the end of the reply; only
							// "newline" is used, replacing serverEol, and reading stops there.
							while (reply.p() < reply.N()) {
								String extensionName = reply.Q();
								String extensionData = reply.Q();
								if (extensionName.Equals("newline")) {
									this.serverEol = ByteBufferHelper.Et(extensionData);
									break;
								}
							}
						}
						this.LogInfo("Negotiated SFTP protocol draft version: " + this.NegotiatedVersion);
						// Resolution stores the server's canonical directory with a trailing
						// separator. A failure is rethrown with the same c() value and a message
						// naming the path, so the whole connect action fails.
						if (this.realPathEnabled) {
							try {
								this.remotePath = this.ResolveRealPath(this.AppendSeparator(this.remotePath));
							} catch (SshException resolveError) {
								String message = "Could not resolve initial remote path \"" + this.remotePath + "\": " + resolveError.G();
								throw new SshException(resolveError.c(), message);
							}
						}
					}
					break;
				case ActionReset:
					base.Disconnect();
					break;
				case ActionDownload:
					if (this.asyncTransfer) {
						this.DownloadAsync();
					} else {
						this.DownloadSync();
					}
					break;
				case ActionUpload:
				case ActionResumeUpload:
					if (this.asyncTransfer) {
						this.UploadAsync();
					} else {
						this.UploadSync();
					}
					break;
				case ActionCreateFile: {
						String path = "";
						// An operand that starts with
						// FileHelpers.NormalizeSeparator(allowBackslashInName, IEngineBase.O) is
						// used as given, and anything else is joined to remotePath. Delete, the
						// rename target, StatRemoteFile and FileExists follow the same rule.
						if (this.actionPath.StartsWith(FileHelpers.NormalizeSeparator(this.allowBackslashInName, IEngineBase.O))) {
							path = this.actionPath;
						} else {
							path = FileHelpers.CombineRelative(this.allowBackslashInName, this.remotePath, this.actionPath);
						}
						TransferState created = null;
						try {
							// The file is created by the open request OpenRemoteFile sends. Its
							// handle is closed in finally, and nothing is closed when the open
							// failed and created is still null.
							created = this.OpenRemoteFile(path, 0);
						} finally {
							if (created != null) {
								this.CloseHandle(created.GetBuffer());
							}
						}
					}
					break;
				case ActionDelete: {
						String path = "";
						if (this.actionPath.StartsWith(FileHelpers.NormalizeSeparator(this.allowBackslashInName, IEngineBase.O))) {
							path = this.actionPath;
						} else {
							path = FileHelpers.CombineRelative(this.allowBackslashInName, this.remotePath, this.actionPath);
						}
						request = FileHelpers.CreateHeader(SSH_FXP_REMOVE);
						request.D(path, ((IEngineBase)this).E());
						this.SendRequest(request, SSH_FXP_STATUS, 0, "File delete");
					}
					break;
				case ActionRename: {
						String newPath = this.actionPath;
						if (!this.actionPath.StartsWith(FileHelpers.NormalizeSeparator(this.allowBackslashInName, IEngineBase.O))) {
							newPath = FileHelpers.CombineRelative(this.allowBackslashInName, this.remotePath, newPath);
						}
						// Checked after the new path is built but before any packet is sent, so a
						// version 1 server never receives a RENAME request.
						if (this.NegotiatedVersion == 1) {
							String message = "Server does not support renaming (version " + this.NegotiatedVersion + ").";
							throw new SshException(1104, message);
						}
						// The source is remoteFile joined to remotePath and the target is
						// actionPath, so a rename needs both SetRemoteFile and the new name.
						String oldPath = FileHelpers.CombineRelative(this.allowBackslashInName, this.remotePath, this.remoteFile);
						request = FileHelpers.CreateHeader(SSH_FXP_RENAME);
						request.D(oldPath, ((IEngineBase)this).E());
						request.D(newPath, ((IEngineBase)this).E());
						this.SendRequest(request, SSH_FXP_STATUS, 0, "File rename");
					}
					break;
				case ActionListDirectory: {
						this.ListRemoteDirectory();
					}
					break;
				case ActionMakeDirectory: {
						String path = null;
						// A leading KexAlgorithms.bca starts from the root, otherwise from
						// remotePath. Each component is then appended in turn and created only
						// when FileExists reports it missing. For actionPath "a/b" it checks the
						// path for a, then the one for a/b, and sends MKDIR only for those that
						// are absent.
						if (this.actionPath.StartsWith(KexAlgorithms.bca)) {
							path = "/";
						} else {
							path = this.remotePath;
						}
						String[] parts = ByteBufferHelper.j(this.actionPath, KexAlgorithms.bca);
						for (int index = 0; index < parts.Length; index++) {
							path = FileHelpers.CombineRelative(this.allowBackslashInName, path, parts[index]);
							if (!this.FileExists(path)) {
								request = FileHelpers.CreateHeader(SSH_FXP_MKDIR);
								request.D(path, ((IEngineBase)this).E());
								// Writes an attribute flags word of 0. Version 4 and later
								// attribute blocks carry an extra byte, written here as 2.
								request.vq(0);
								if (this.NegotiatedVersion >= 4) {
									request.m(2);
								}
								this.SendRequest(request, SSH_FXP_STATUS, 0, "Make directory");
							}
						}
					}
					break;
				case ActionRemoveDirectory: {
						String path = "";
						if (this.actionPath.StartsWith(KexAlgorithms.bca)) {
							path = this.actionPath;
						} else {
							path = FileHelpers.CombineRelative(this.allowBackslashInName, this.remotePath, this.actionPath);
						}
						request = FileHelpers.CreateHeader(SSH_FXP_RMDIR);
						request.D(path, ((IEngineBase)this).E());
						this.SendRequest(request, SSH_FXP_STATUS, 0, "Remove directory");
					}
					break;
				case ActionChangeDirectory: {
						// An empty operand becomes ".", which re-resolves the current directory;
						// any other value is joined to a non-empty remotePath. When vh() is false
						// or REALPATH is disabled, the joined path is stored unresolved, so this
						// action also works before connecting. For example, "docs" is joined to
						// remotePath, gets a trailing "/" from AppendSeparator, and is then
						// resolved.
						String path = this.actionPath;
						if (path == null || path.Length == 0) {
							path = ".";
						}
						if (this.remotePath != null && this.remotePath.Length > 0 && !path.Equals(".")) {
							path = FileHelpers.CombineRelative(this.allowBackslashInName, this.remotePath, path);
						}
						if (this.vh() && this.realPathEnabled) {
							path = this.ResolveRealPath(this.AppendSeparator(path));
						}
						this.remotePath = path;
						// Clearing the entries keeps GetCompressionAlgorithms from returning a
						// listing of the old directory.
						this.directoryEntries.Clear();
					}
					break;
				case ActionUpdateAttributes: {
						if (this.fileAttributes == null) {
							String message = "FileAttributes must be set to a valid value before attempting to update remote file properties.";
							throw new SshException(1100, message);
						}
						TransferState opened = null;
						try {
							// An existing session's cache entry for the file is invalidated before
							// the change, so later session reads do not return the old attributes.
							if (this.session != null) this.session.InvalidateCachePath(this.remotePath, this.remoteFile);
							// From version 4 the attributes are set on an open handle with
							// FSETSTAT; older versions use SETSTAT on the joined path.
							if (this.NegotiatedVersion >= 4) {
								opened = this.OpenRemoteFile(this.remoteFile, this.startByte);
							}
							if (opened != null) {
								request = FileHelpers.CreateHeader(SSH_FXP_FSETSTAT);
								request.vi(opened.GetBuffer());
							} else {
								String path = FileHelpers.CombineRelative(this.allowBackslashInName, this.remotePath, this.remoteFile);
								request = FileHelpers.CreateHeader(SSH_FXP_SETSTAT);
								request.D(path, ((IEngineBase)this).E());
							}
							this.fileAttributes.WriteAttributes(request, this.NegotiatedVersion);
							this.SendRequest(request, SSH_FXP_STATUS, 0, "Set file properties");
						} finally {
							// The handle is closed only when it was opened and vh() still passes.
							// The attributes are then read back, so fileAttributes shows what the
							// server applied.
							if (this.NegotiatedVersion >= 4 && this.vh() && opened != null) {
								this.CloseHandle(opened.GetBuffer());
							}
						}
						this.fileAttributes = this.StatRemoteFile(this.remoteFile, this.getSymLinkAttrs);
					}
					break;
				case ActionGetAttributes:
					this.fileAttributes = this.StatRemoteFile(this.remoteFile, this.getSymLinkAttrs);
					break;
				case ActionCheckFileHash:
					this.CheckFileHash();
					break;
				case ActionSpaceInfo:
					this.QuerySpaceInfo();
					break;
				}
			} catch (SshException error) {
				this.OnError(error.c(), error.G());
				this.lastError = error;
			} finally {
				this.UB();
				lock (zs) {
					// currentAction still holds the finished action here, so the connect action
					// keeps actionPath while every other action clears it.
					if (this.currentAction != ActionConnect) {
						this.actionPath = "";
					}
					this.currentAction = previousAction;

					// The rethrow happens inside finally, so when it fires, B() and
					// session.OnClosing below do not run for this action.
					if (this.lastError != null && this.suppressErrors == false) {
						throw this.lastError;
					}
					this.B();
				}
				if (this.session != null) this.session.OnClosing();
			}
		}

		/// <summary>
		/// Relative names are joined to remotePath. linkAttributes selects LSTAT, which reports on
		/// a link itself, instead of STAT. From version 4 a flags word with the value 65535 follows
		/// the path.
		/// </summary>
		private SftpFileAttributes StatRemoteFile(String path, bool linkAttributes) {
			if (!path.StartsWith(FileHelpers.NormalizeSeparator(this.allowBackslashInName, IEngineBase.O))) {
				path = FileHelpers.CombineRelative(this.allowBackslashInName, this.remotePath, path);
			}
			SftpPacket request = FileHelpers.CreateHeader(linkAttributes ? SSH_FXP_LSTAT : SSH_FXP_STAT);
			request.D(path, ((IEngineBase)this).E());
			if (this.NegotiatedVersion >= 4) {
				request.vq(65535);
			}
			SftpPacket reply = this.SendRequest(request, SSH_FXP_ATTRS, 0, "Get file properties");
			return new SftpFileAttributes(reply, this.NegotiatedVersion);
		}

		/// <summary>
		/// Opens remoteFile at startByte and asks the server for a hash through the
		/// "check-file-handle" extension, with an empty algorithm list, zero offset, zero length
		/// and zero block size. The reply names the algorithm, and the local file is hashed from
		/// offset 0 with that same algorithm over the length from LocalFileInfo.j(). A length
		/// difference or any differing byte raises 1109. The handle is closed in finally whether or
		/// not the check passes.
		/// </summary>
		private void CheckFileHash() {
			TransferState transfer = null;
			try {
				transfer = this.OpenRemoteFile(this.remoteFile, this.startByte);
				SftpPacket request = FileHelpers.CreateHeader(SSH_FXP_EXTENDED);
				request.vB("check-file-handle");
				request.vi(transfer.GetBuffer());
				request.vB("");
				request.vL(0);
				request.vL(0);
				request.vq(0);
				SftpPacket reply = this.SendRequest(request, SSH_FXP_EXTENDED_REPLY, 0, "Check file hash");
				String algorithm = reply.Q();
				byte[] remoteHash = reply.vt(reply.D());
				HashCalculator localHash = new HashCalculator();
				try {
					long length = new LocalFileInfo(this.localFile).j();
					// Errors while hashing the local file are swallowed, so the comparison below
					// then works with whatever localHash holds.
					localHash.H(FileHelpers.ComputeHash(this.localFile, 0, length, algorithm));
				} catch (Exception) {
				}
				if (localHash.t() == remoteHash.Length) {
					bool same = true;
					for (int index = 0; index < remoteHash.Length; index++) {
						if (localHash.N(index) != remoteHash[index]) {
							same = false;
							break;
						}
					}
					if (same) return;
				}
				throw new SshException(1109, "Hashes do not match. The remote file is different from the localfile.");
			} finally {
				if (transfer != null) {
					this.CloseHandle(transfer.GetBuffer());
				}
			}
		}

		private void QuerySpaceInfo() {
			SftpPacket request = FileHelpers.CreateHeader(SSH_FXP_EXTENDED);
			request.vB("statvfs@openssh.com");
			request.vB(this.remotePath);
			SftpPacket reply = new SftpPacket();
			try {
				reply = this.SendRequest(request, SSH_FXP_EXTENDED_REPLY, 0, "Statvfs");
				long blockSize = 0;
				long totalBlocks = 0;
				long freeBlocks = 0;
				blockSize = reply.K();
				reply.K();
				totalBlocks = reply.K();
				freeBlocks = reply.K();
				reply.K();
				reply.K();
				reply.K();
				reply.K();
				reply.K();
				reply.K();
				reply.K();
				this.freeSpace = freeBlocks * blockSize;
				this.totalSpace = totalBlocks * blockSize;
				return;
			} catch (Exception error) {
				this.totalSpace = this.freeSpace = 0;
				this.OnError(error.GetHashCode(), SshException.Q(error));
			}

			request = FileHelpers.CreateHeader(SSH_FXP_EXTENDED);
			request.vB("space-available");
			request.vB(this.remotePath);
			reply = new SftpPacket();
			try {
				reply = this.SendRequest(request, SSH_FXP_EXTENDED_REPLY, 0, "Query avaliable space");
			} catch (Exception error) {
				this.totalSpace = this.freeSpace = 0;
				this.OnError(error.GetHashCode(), SshException.Q(error));
				return;
			}
			try {
				long total = 0;
				long available = 0;
				// The space-available reply is read as four 64-bit values and one 32-bit value.
				// The first goes to totalSpace and the second to freeSpace, and a reply that
				// cannot be read leaves both at 0.
				total = reply.K();
				available = reply.K();
				reply.K();
				reply.K();
				reply.E();
				this.freeSpace = available;
				this.totalSpace = total;
			} catch (Exception) {
				this.totalSpace = this.freeSpace = 0;
			}
		}

		/// <summary>
		/// Pairs one request with its reply: SendPacket stamps the next request id, and
		/// ReceiveResponse expects exactly that id. allowedStatus names one non-OK status that is
		/// returned instead of thrown, and -1 turns off the type and status checks. It must not be
		/// used while other requests are outstanding, since the head of incomingPackets would then
		/// carry a different id.
		/// </summary>
		private SftpPacket SendRequest(SftpPacket request, byte expectedType, int allowedStatus, String description) {
			try {
				lock (zs) {
					this.waitingForResponse = true;
					this.lastStatus = StatusOk;
				}
				this.SendPacket(request);
				return this.ReceiveResponse(expectedType, allowedStatus, this.requestId, description);
			} finally {
				lock (zs) {
					this.waitingForResponse = false;
					ThreadHelper.t(zs);
				}
			}
		}

		/// <summary>
		/// Sends a caller-supplied payload as one request. The payload is base64-decoded and placed
		/// after a 4-byte zero field, which SendPacket overwrites with the real length. Unless the
		/// payload's first byte is 1, SendPacket also writes the next request id at offset 5, right
		/// after that byte. Only the reply id is checked, and the reply body is returned in base64.
		/// </summary>
		private String SendRawPacket(String encoded) {
			byte[] payload = this.DecodeFromBase64(encoded);
			SftpPacket request = new SftpPacket();
			request.vq(0);
			request.W(payload);
			SftpPacket reply = this.SendRequest(request, 0, -1, "");
			return this.EncodeBase64(reply.m());
		}

		/// <summary>
		/// SendPacket waits on this, so no SFTP packet is written while a key re-exchange is
		/// pending.
		/// </summary>
		protected internal override bool IsKeyExchangeComplete() {
			return base.IsKeyExchangeComplete() && !keyReexchangeRequested;
		}

		/// <summary>
		/// Waits under zs until no other send is in progress and key exchange is complete, then
		/// claims the sending flag. The length field excludes itself, so a 13-byte packet gets 9.
		/// Every packet but INIT gets the next request id at offset 5, right after the type byte.
		/// The flag is released and the packet logged in finally, even when the write fails.
		/// </summary>
		private void SendPacket(SftpPacket packet) {
			lock (zs) {
				while (this.sending) { this.qD();
				}
				if (!this.sending) {
					while (!this.IsKeyExchangeComplete()) { this.qD();
					}
				}
				this.sending = true;
			}
			try {
				packet.R(0, (long)(packet.N() - 4));
				if (packet.v(4) != 1) {
					packet.R(5, (long)++this.requestId);
				}
				this.sftpChannel.y(packet.b(), 0, packet.N());
			} finally {
				this.LogPacket(packet, true);
				lock (zs) {
					this.sending = false;
					ThreadHelper.t(zs);
				}
			}
		}

		/// <summary>
		/// Blocks on qD() until a packet is available, throwing 1001 if vh() turns false while
		/// waiting, then removes the head of incomingPackets. Except for VERSION, the reply's id
		/// must equal expectedId, or 1105 is thrown. A STATUS reply passes when it is 0 or
		/// allowedStatus and otherwise becomes error 1103, so a caller expecting another type can
		/// still get a STATUS back and must check the type. Any other type mismatch is 1105.
		/// </summary>
		protected internal SftpPacket ReceiveResponse(int expectedType, int allowedStatus, int expectedId, String description) {
			lock (zs) {
				this.waitingForResponse = true;
				try {
					while (this.incomingPackets.m() == 0) { this.qD();
						if (!this.vh()) {
							String message = "Encountered error while waiting for packet: server disconnected.";
							throw new SshException(1001, message);
						}
					}
				} finally {
					this.waitingForResponse = false;
					ThreadHelper.t(zs);
				}
			}
			SftpPacket reply = (SftpPacket)this.incomingPackets.A(0);
			this.incomingPackets.t(0);
			int type = SshSessionBase.GetMessageType(reply);
			if (type != SSH_FXP_VERSION) {
				this.lastResponseId = reply.E();
				if (this.lastResponseId != expectedId) {
					String message = description + 
							" failed: received invalid response from server (expected response id " 
							+ expectedId + "; received " + this.lastResponseId + ").";
					throw new SshException(1105, message);
				}
			}
			if (allowedStatus != -1) {
				if (type == SSH_FXP_STATUS) {
					this.lastStatus = reply.E();
					if (this.lastStatus != StatusOk && this.lastStatus != allowedStatus) {
						String statusText = null;
						// From version 3, STATUS replies carry a message string; earlier ones get
						// their text from FileHelpers.GetErrorMessage. A delete refused with
						// status 2 and the text "No such file" produces "File delete failed [2]:
						// No such file."
						if (this.NegotiatedVersion > 2) {
							statusText = reply.vd(((IEngineBase)this).E());
						} else {
							statusText = FileHelpers.GetErrorMessage(this.lastStatus);
						}
						String message = description + 
								" failed [" + this.lastStatus + "]";
						if (statusText != null && statusText.Length > 0) {
							message += ": " + statusText;
						}
						if (!message.EndsWith(".")) {
							message += ".";
						}
						throw new SshException(1103, message);
					}
				} else if (type != expectedType) {
					String message = description + 
							" failed: received invalid response from server (expected response type " 
							+ expectedType + "; received " + type + ").";
					throw new SshException(1105, message);
				}
			}
			while (this.sftpChannel.my() <= 0) { this.qD();
			}
			this.LogPacket(reply, false);
			return reply;
		}

		/// <summary>
		/// Sends nothing when vh() is false or the handle equals IEngineBase.a, the value
		/// directoryHandle holds when no directory is open.
		/// </summary>
		private void CloseRemoteHandle(byte[] handle) {
			if (!this.vh()) return;
			if (HashCalculator.V(handle, IEngineBase.a) == false) {
				SftpPacket request = FileHelpers.CreateHeader(SSH_FXP_CLOSE);
				request.vi(handle);
				this.SendRequest(request, SSH_FXP_STATUS, 0, "Close file handle");
			}
		}

		/// <summary>
		/// Used in the finally blocks of the transfer loops. Each transfer still in the list gets
		/// CloseStreams unless IsIdle() is true, and its remote handle is closed when it has one
		/// and vh() passes.
		/// </summary>
		private void CloseTransfers(ObjectList transfers) {
			for (int index = 0; index < transfers.m(); index++) {
				TransferState transfer = (TransferState)transfers.c(index);
				if (!transfer.IsIdle()) transfer.CloseStreams();
				if (transfer.GetBuffer() != null && transfer.GetBuffer().Length > 0 && this.vh()) {
					this.CloseHandle(transfer.GetBuffer());
				}
			}
		}

		public void OpenRemoteDirectory(String path) {
			if (useSession) session.OpenDirectory(path);
			else {
				SftpPacket request = FileHelpers.CreateHeader(SSH_FXP_OPENDIR);
				request.D(path, ((IEngineBase)this).E());
				SftpPacket reply = this.SendRequest(request, SSH_FXP_HANDLE, 0, "Open remote directory");
				this.directoryHandle = reply.W();
			}
		}

		public void CloseRemoteDirectory() {
			if (useSession) session.CloseDirectoryHandle();
			else {
				this.CloseRemoteHandle(this.directoryHandle);
				this.directoryHandle = IEngineBase.a;
			}
		}

		/// <summary>
		/// Requires remotePath, throwing 1106 when it is empty, then opens the directory and reads
		/// it with READDIR. The start and end of the listing are reported through OnStartTransfer
		/// and OnEndTransfer with direction 1. CheckInterrupted runs before each READDIR, and the
		/// directory handle is closed in finally even when reading fails. OnEndTransfer fires only
		/// after a listing finishes without an error.
		/// </summary>
		private void ListRemoteDirectory() {
			this.directoryEntries.Clear();
			if (this.remotePath == null || this.remotePath.Length == 0) {
				String message = "You must set RemotePath before attempting to list the directory.";
				throw new SshException(1106, message);
			}
			this.OpenRemoteDirectory(this.remotePath);
			bool done = false;
			try {
				this.OnStartTransfer(1, "", this.remotePath);
				do { this.CheckInterrupted();
					SftpPacket request = FileHelpers.CreateHeader(SSH_FXP_READDIR);
					request.vi(this.directoryHandle);
					// Status 1, end of file, is allowed, so the end of the directory comes back as
					// a STATUS reply instead of an error.
					SftpPacket reply = this.SendRequest(request, SSH_FXP_NAME, 1, "Read remote directory");
					if (SshSessionBase.GetMessageType(reply) == SSH_FXP_NAME) {
						int count = reply.E();
						for (int index = 0; index < count; index++) {
							String fileName = reply.vd(((IEngineBase)this).E());
							String longName = fileName; 
							// Up to version 3 each name is followed by a long listing string.
							// Later versions do not send it, and fileName is used for both.
							if (this.NegotiatedVersion <= 3) {
								longName = reply.vd(((IEngineBase)this).E());
							}
							SftpFileAttributes attributes = new SftpFileAttributes(reply, this.NegotiatedVersion);
							this.currentAttributes = attributes;
							DirectoryEntry entry = 
								new DirectoryEntry(longName, fileName, attributes.IsDirectory, attributes.IsSymbolicLink, attributes.AccessTime, 
									FileHelpers.FormatDate(attributes.AllocatedSize, this.fileTimeFormat, "MM/dd/yyyy HH:mm:ss"));
							// An empty remoteFile lists everything. Otherwise remoteFile is a mask
							// checked with PatternMatcher.w, split into several masks on
							// fileMaskDelimiter when one is set, and a match on any one mask keeps
							// the entry. With delimiter ";" and remoteFile "x;y", a name is kept
							// if it matches x or y.
							bool matches = this.remoteFile == null || this.remoteFile.Length == 0;
							if (!matches) {
								if (!ByteBufferHelper.EW(this.fileMaskDelimiter)) {
									String[] masks = ByteBufferHelper.W(this.remoteFile, this.fileMaskDelimiter, true);
									for (int mask = 0; mask < masks.Length && !matches; mask++) {
										matches = PatternMatcher.w(fileName, masks[mask], this.ignoreFileMaskCasing);
									}
								} else {
									matches = PatternMatcher.w(fileName, this.remoteFile, this.ignoreFileMaskCasing);
								}
							}
							if (matches) this.AddDirectoryEntry(entry);
							this.currentAttributes = null;
						}
					} else if (SshSessionBase.GetMessageType(reply) == SSH_FXP_STATUS) {
						done = this.lastStatus != StatusEof || this.lastStatus != StatusOk;
					}
				} while (!done);
			} finally {
				this.CloseRemoteDirectory();
			}
			this.OnEndTransfer(1, "", this.remotePath);
		}

		/// <summary>
		/// Throws 1107 for an empty path. Downloads, and resumed uploads of files that already
		/// exist, stat the file first, and those attribute values are copied into the
		/// TransferState. The handle from the open reply goes into a new TransferState, whose start
		/// byte comes from the attributes for a resumed upload and from offset otherwise.
		/// </summary>
		private TransferState OpenRemoteFile(String path, long offset) {
			if (path.Length == 0) {
				String message = "You must set RemoteFile before attempting a download or upload.";
				throw new SshException(1107, message);
			}
			SftpFileAttributes attributes = null;

			if (this.currentAction == ActionDownload 
					|| (this.currentAction == ActionResumeUpload && this.FileExists(path))) {
				attributes = this.StatRemoteFile(path, false);
			}
			SftpPacket request = FileHelpers.CreateFileRecord(this.remotePath, path, this.currentAction, offset, 
				this.NegotiatedVersion, this.transferMode, this.overwrite, this.allowBackslashInName, 
				IEngineBase.O, ((IEngineBase)this).E());
			SftpPacket reply = this.SendRequest(request, SSH_FXP_HANDLE, 0, "Open remote file"); 
			TransferState transfer = new TransferState(path, reply.W());

			if (this.currentAction == ActionResumeUpload && attributes != null) {
				transfer.SetStartByte(attributes.AccessTime);
			} else {
				transfer.SetStartByte(offset);
			}
			transfer.Index = this.transferredDataLimit;
			if (attributes != null) {
				transfer.SetOffset(attributes.AccessTime);
				transfer.SetBytesRead(attributes.AllocatedSize);
				transfer.SetFileSize(attributes.Size);
				transfer.SetContentLength(attributes.ChangeTime);
			}
			return transfer;
		}

		public void CloseHandle(byte[] handle) {
			if (this.useSession) this.session.CloseHandle(handle);
			else this.CloseRemoteHandle(handle);
		}

		/// <summary>
		/// Fills transfers from the front of pendingTransfers until fewer than two entries remain
		/// or simultaneousTransferLimit files are open; with a limit of 5, three files open and
		/// four pairs queued, two more start. A file that fails to open is reported through
		/// ReportTransferError and skipped rather than ending the batch, while a failed vh() check
		/// throws 32000.
		/// </summary>
		private void StartPendingTransfers(ObjectList transfers) {
			lock(zs) {
				while (this.pendingTransfers.m() >= 2 && transfers.m() < this.simultaneousTransferLimit) {
					if (!this.vh()) {
						String message = "Connection closed unexpectedly.";
						throw new SshException(32000, message);
					}
					String remoteName = (String)this.pendingTransfers.c(0);
					String localName = (String)this.pendingTransfers.c(1);
					this.pendingTransfers.t(0);
					this.pendingTransfers.t(0);
					try {
						TransferState transfer = null;
						if (this.currentAction == ActionDownload) {
							transfer = this.OpenRemoteFile(remoteName, 0);
							transfer.Open(localName, this.overwrite);
							this.OnStartTransfer(1, transfer.GetLocalFile(), transfer.GetFileName());
						} else {
							long[] size = new long[1];
							DataStream source = null;
							try {
								// For uploads the local source opens before the remote file, so a
								// missing local file fails before any open request goes out. The
								// source gets k() when either step throws SshException.
								source = TransferState.OpenForUpload(localName, size, 0);
								transfer = this.OpenRemoteFile(remoteName, 0);
								transfer.SetResumeStream(localName, source, true);
								transfer.SetOffset(size[0]);
								this.OnStartTransfer(0, transfer.GetLocalFile(), transfer.GetFileName());
							} catch (SshException openError) {
								if (source != null) {
									try {
										source.k();
									} catch (IOException) {
									}
								}

								throw openError;
							}
						}
						if (transfer != null) {
							transfers.Add(transfer);
						}
					} catch (SshException error) {
						this.ReportTransferError(error.c(), error.G(), localName, remoteName);
					}
				}
			}
		}

		/// <summary>
		/// Versions below 3 are refused with 1103. Status 5 is let through by ReceiveResponse and
		/// then turned into 1106; otherwise the reply's count is skipped and the first name is
		/// returned as the target.
		/// </summary>
		private String ReadLink(String path) {
			if (this.NegotiatedVersion < 3) throw new SshException(1103, "Not supported for SFTP version " + this.NegotiatedVersion);
			SftpPacket request = FileHelpers.CreateHeader(SSH_FXP_READLINK);
			request.D(path, ((IEngineBase)this).E());
			SftpPacket reply = this.SendRequest(request, SSH_FXP_NAME, 5, "Read link.");
			if (this.lastStatus == 5) {
				String message = "Cannot resolve symbol link \"" + path + "\": link target does not exist.";
				throw new SshException(1106, message);
			}
			reply.E();
			path = reply.vd(((IEngineBase)this).E());
			return path;
		}

		/// <summary>
		/// Pipelined download. Each round refills the active list from pendingTransfers, then gives
		/// every transfer one step: when Chunks.m() is false it sends the request for its state and
		/// passes the new id to Chunks.I. After that it consumes at most one reply, the one for the
		/// lowest outstanding id. Finished transfers leave the list each round, and the loop ends
		/// when nothing is active or queued.
		/// </summary>
		private void DownloadAsync() {
			ObjectList transfers = new ObjectList();
			bool singleFile = false;
			TransferState transfer;
			lock (zs) {
				// With nothing queued, a single TransferState is built from remoteFile, localFile
				// and startByte, starting at StateGetAttributes with no handle. Errors for this
				// file are thrown instead of reported.
				if (this.pendingTransfers.m() <= 0) {
					singleFile = true;
					transfer = new TransferState(this.remoteFile, null);
					transfer.Index = this.transferredDataLimit;
					transfer.SetStartByte(this.startByte);
					transfer.SetLocalFile(this.localFile);
					transfer.SetFileName(this.remoteFile);
					transfer.Chunks.K(this.maxOutstandingPackets);
					transfer.Chunks.H(StateGetAttributes);
					try {
						if (this.downloadStream != null) {
							transfer.SetStream(this.downloadStream, this.adc);
						} else {
							transfer.Open(this.localFile, this.overwrite);
						}
					} catch (SshException openError) {
						try {
							transfer.CloseStreams();
						} catch (SshException) {
						}
						throw openError;
					}
					transfers.Add(transfer);
					this.OnStartTransfer(1, transfer.GetLocalFile(), transfer.GetFileName());
					// Reset once copied into the TransferState, whose start byte drives the read
					// offsets; the open request built later therefore receives 0.
					this.startByte = 0;
				}
			}

			if (!this.vh()) {
				String message = "Connection closed unexpectedly.";
				throw new SshException(32000, message);
			}
			lock (zs) {
				try {
					while (this.pendingTransfers.m() > 0 || transfers.m() > 0) {
						if (this.pendingTransfers.m() > 0) {
							// An interrupt stops new files from starting, and once no transfer is
							// active the loop ends even though pairs remain queued.
							if (this.interrupted && transfers.m() == 0) break;
							while (!this.interrupted && this.pendingTransfers.m() >= 2 && transfers.m() < this.simultaneousTransferLimit) {
								if (!this.vh()) {
									String message = "Connection closed unexpectedly.";
									throw new SshException(32000, message);
								}
								String remoteName = (String)this.pendingTransfers.c(0);
								String localName = (String)this.pendingTransfers.c(1);
								this.pendingTransfers.t(0);
								this.pendingTransfers.t(0);
								try {
									transfer = new TransferState(remoteName, null);
									transfer.SetLocalFile(localName);
									transfer.SetFileName(remoteName);
									transfer.Chunks.K(this.maxOutstandingPackets);
									transfer.Chunks.H(StateGetAttributes);
									transfer.Open(localName, this.overwrite);
									this.OnStartTransfer(1, transfer.GetLocalFile(), transfer.GetFileName());
									if (transfer != null) {
										transfers.Add(transfer);
									}
								} catch (SshException startError) {
									this.ReportTransferError(startError.c(), startError.G(), localName, remoteName);
								}
							}
						}

						for (int index = 0; index < transfers.m(); index++) {
							if (!this.vh()) {
								String message = "Connection closed unexpectedly.";
								throw new SshException(32000, message);
							}
							transfer = (TransferState)transfers.c(index);
							if (transfer.IsIdle()) {
								transfer.Chunks.H(StateRemoved);
								continue;
							}
							if (this.interrupted && !transfer.Chunks.m()) {
								if (StateOpen < transfer.Chunks.H() && transfer.Chunks.H() < StateClose) {
									transfer.Chunks.H(StateClose);
								} else if (transfer.Chunks.H() <= StateOpen) {
									transfer.Chunks.H(StateDone);
								}
							}
							if (transfer.Chunks.H() == StateGetAttributes && !transfer.Chunks.m()) {
								if (transfer.GetFileName().Length == 0) {
									String message = "You must set RemoteFile before attempting a download or upload.";
									throw new SshException(1107, message);
								}
								String statPath = transfer.GetFileName();
								if (!statPath.StartsWith(FileHelpers.NormalizeSeparator(this.allowBackslashInName, IEngineBase.O))) {
									statPath = FileHelpers.CombineRelative(this.allowBackslashInName, this.remotePath, transfer.GetFileName());
								}
								SftpPacket request = FileHelpers.CreateHeader(SSH_FXP_STAT);
								request.D(statPath, ((IEngineBase)this).E());
								if (this.NegotiatedVersion >= 4) {
									request.vq(65535);
								}
								this.SendPacket(request);
								transfer.Chunks.I(this.requestId);
								transfer.Chunks.H(StateWaitAttributes);
							} else if (transfer.Chunks.H() == StateOpen && !transfer.Chunks.m()) {
								SftpPacket request = FileHelpers.CreateFileRecord(this.remotePath, transfer.GetFileName(), this.currentAction, this.startByte, 
									this.NegotiatedVersion, this.transferMode, this.overwrite, this.allowBackslashInName, 
									IEngineBase.O, ((IEngineBase)this).E());
								this.SendPacket(request);
								transfer.Chunks.I(this.requestId);
								transfer.Chunks.H(StateWaitOpen);
							} else if (transfer.Chunks.H() == StateTransfer && !transfer.Chunks.m()) {
								// The offset is the transfer's start byte plus Chunks.d() chunks:
								// a start of 0, a d() of 3 and 32768-byte chunks give 98304.
								long readOffset = transfer.GetStartByte() + transfer.Chunks.d() * this.maxFileData;
								// Taken together, the conditions skip a read only when Chunks.d()
								// is non-zero and readOffset exceeds GetOffset(). With GetOffset()
								// at 100000, a d() of 3 gives 98304 and the read is sent, while a
								// d() of 4 gives 131072 and it is held back. When GetOffset() is
								// 0, any non-zero d() holds reads back, so only one read is out at
								// a time.
								bool pastEnd = ((transfer.GetOffset() != 0 && readOffset <= transfer.GetOffset()) || transfer.Chunks.d() != 0) 
									&& readOffset > transfer.GetOffset();
								if (!pastEnd) {
									SftpPacket request = FileHelpers.CreateHeader(SSH_FXP_READ);
									request.vi(transfer.GetBuffer());
									request.vL(readOffset);
									request.vq(this.maxFileData);
									this.SendPacket(request);
									transfer.Chunks.I(this.requestId);
								}
							} else if (transfer.Chunks.H() == StateClose && !transfer.Chunks.m()) {
								SftpPacket request = FileHelpers.CreateHeader(SSH_FXP_CLOSE);
								request.vi(transfer.GetBuffer());
								this.SendPacket(request);
								transfer.Chunks.I(this.requestId);
								transfer.Chunks.H(StateWaitClose);
							}
							this.qD();

							SshException error = null;
							try {
								if (this.incomingPackets.m() > 0) {
									// Finds the transfer owning the lowest outstanding id from
									// Chunks.W(). When the head of incomingPackets carries a later
									// id, the step ends, so replies are consumed in id order and
									// matched to the transfer that sent them. transfer is
									// reassigned here, so the rest of this step applies to that
									// transfer.
									int lowestId = this.requestId;
									for (int other = 0; other < transfers.m(); other++) {
										TransferState candidate = (TransferState)transfers.c(other);
										if (candidate.Chunks.d() > 0 && candidate.Chunks.W() < lowestId) {
											transfer = candidate;
											lowestId = candidate.Chunks.W();
										}
									}
									if (((SftpPacket)this.incomingPackets.c(0)).j(1) > lowestId) continue;
									if (transfer.Chunks.H() == StateWaitAttributes) {
										// The attributes wait in Chunks.bes until the open reply
										// arrives, and are copied onto the transfer together with
										// the handle.
										SftpPacket reply = ReceiveResponse(SSH_FXP_ATTRS, 0, lowestId, "Get file properties");
										transfer.Chunks.bes = new SftpFileAttributes(reply, this.NegotiatedVersion);
										transfer.Chunks.t(lowestId);
										transfer.Chunks.H(StateOpen);
									} else if (transfer.Chunks.H() == StateWaitOpen) {
										SftpPacket reply = ReceiveResponse(SSH_FXP_HANDLE, 0, lowestId, "Open remote file");
										transfer.SetBuffer(reply.W());
										if (transfer.Chunks.bes != null) {
											transfer.SetOffset(transfer.Chunks.bes.AccessTime);
											transfer.SetBytesRead(transfer.Chunks.bes.AllocatedSize);
											transfer.SetFileSize(transfer.Chunks.bes.Size);
											transfer.SetContentLength(transfer.Chunks.bes.ChangeTime);
										}
										transfer.Chunks.t(lowestId);
										transfer.Chunks.H(StateTransfer);
									} else if (transfer.Chunks.H() == StateTransfer) {
										SftpPacket reply = ReceiveResponse(SSH_FXP_DATA, 1, lowestId, "Read remote file");
										transfer.Chunks.t(lowestId);
										if (SshSessionBase.GetMessageType(reply) == SSH_FXP_DATA) {
											bool limitReached = false;
											byte[] data = reply.W();
											// With a limit set, the chunk is cut to the bytes
											// still allowed and the transfer then closes. A limit
											// of 100000 with GetElapsedTicks() at 98304 keeps 1696
											// bytes of the next 32768-byte chunk, and limitReached
											// pre-sets cancel for OnTransfer.
											if (transfer.Index > 0) {
												if (data.Length + transfer.GetElapsedTicks() > transfer.Index) {
													data = ByteBufferHelper.T(data, 0, (int)(transfer.Index - transfer.GetElapsedTicks()));
													limitReached = true;
												}
											}
											transfer.SetStartByte(transfer.GetStartByte() + data.Length);
											transfer.AddElapsedTicks(data.Length);

											DataStream target = transfer.GetStream();
											if (target != null) {
												// In ASCII mode with differing line endings, the
												// data is rewritten from serverEol to localEol as it
												// is written; otherwise it is written unchanged.
												if (this.transferMode == TransferModeAscii && FileHelpers.HasDifferentBytes(this.localEol, this.serverEol)) {
													FileHelpers.ReplaceAllBytes(target, data, this.serverEol, this.localEol);
												} else {
													target.Ui(data);
												}
											}
											// Percentage of GetOffset(), or -1 when that total is
											// 0; 65536 of 131072 bytes reports 50. A host that
											// sets cancel[0] closes the file early.
											int percent = transfer.GetOffset() == 0 ? -1 : (int)(((double)transfer.GetStartByte() / transfer.GetOffset()) * 100);
											bool[] cancel = new bool[1] {limitReached};
											this.OnTransfer(1, transfer.GetLocalFile(), transfer.GetFileName(), 
												transfer.GetStartByte(), percent, data, cancel);
											if (cancel[0]) {
												transfer.Chunks.H(StateClose);
											}
										} else if (SshSessionBase.GetMessageType(reply) == SSH_FXP_STATUS) {
											if (this.lastStatus == StatusEof) {
												transfer.Chunks.H(StateClose);
											}
										}
									} else if (transfer.Chunks.H() == StateWaitClose) {
										// The close reply is requested with DATA as the expected
										// type, but ReceiveResponse accepts an OK STATUS for any
										// expected type. The transfer is done only when that
										// STATUS came back with Chunks.d() at 0.
										SftpPacket reply = ReceiveResponse(SSH_FXP_DATA, 1, lowestId, "Close file handle");
										transfer.Chunks.t(lowestId);
										if (SshSessionBase.GetMessageType(reply) == SSH_FXP_STATUS && transfer.Chunks.d() == 0) {
											transfer.Chunks.H(StateDone);
										}
									}
								}
							} catch (SshException receiveError) {
								error = receiveError;
							} catch (IOException writeError) {
								String message = "Cannot write LocalFile: " + SshException.Q(writeError);
								error = new SshException(304, message);
							}

							bool finished = false;
							if (transfer.Chunks.H() == StateDone || error != null) {
								transfer.CloseStreams();
								// Error 1103 is what ReceiveResponse raises for a failing STATUS
								// reply; in that case A() is called on a LocalFileInfo for the
								// local file after its streams are closed.
								if (error != null && error.c() == 1103) {
									LocalFileInfo partialFile = new LocalFileInfo(transfer.GetLocalFile());
									partialFile.A();
								}
								finished = true;
							}
							if (error != null) {
								// A single-file download throws its error out of the loop and
								// through the finally block; queued downloads only report the
								// failed file and carry on.
								if (singleFile) {
									throw error;
								}
								this.ReportTransferError(error.c(), error.G(), transfer.GetLocalFile(), transfer.GetFileName());
							} else if (finished) {
								this.OnEndTransfer(1, transfer.GetLocalFile(), transfer.GetFileName());
								// Local timestamps are applied after the end event from
								// GetBytesRead, GetFileSize and GetContentLength, which the open
								// step filled from the server attributes. SetLocalFileTimes skips
								// any value that is not above 0.
								if (this.preserveFileTime) {
									this.SetLocalFileTimes(transfer.GetLocalFile(), transfer.GetBytesRead(), transfer.GetFileSize(), transfer.GetContentLength());
								}
							}
						}

						// The index advances only when nothing was removed, so no entry is skipped
						// when a removal shifts the list.
						for (int index = 0; index < transfers.m(); ) {
							transfer = (TransferState)transfers.c(index);
							if (transfer.IsIdle() || transfer.Chunks.H() == StateDone || transfer.Chunks.H() == StateRemoved) {
								transfers.t(index);
							} else {
								index++;
							}
						}
					}
				} finally {
					this.CheckInterrupted();
					this.CloseTransfers(transfers);
				}
			}
		}

		/// <summary>
		/// One request at a time. Each round reads one chunk per active transfer through
		/// SendRequest at the transfer's start byte, then drops idle transfers. In multi-file mode
		/// it also calls OnTimerTick(0) and refills from pendingTransfers. The single-file form
		/// opens the remote file immediately at startByte and throws its errors, and the loop ends
		/// when no transfer remains.
		/// </summary>
		private void DownloadSync() {
			ObjectList transfers = new ObjectList();
			bool singleFile = false;
			bool noPending = false;
			TransferState transfer;
			lock (zs) {
				if (this.pendingTransfers.m() > 0) {
					this.StartPendingTransfers(transfers);
				} else {
					noPending = true;
					singleFile = true;
					transfer = this.OpenRemoteFile(this.remoteFile, this.startByte);
					transfer.Index = this.transferredDataLimit;
					try {
						if (this.downloadStream != null) {
							transfer.SetStream(this.downloadStream, this.adc);
						} else {
							transfer.Open(this.localFile, this.overwrite);
						}
					} catch (SshException openError) {
						try {
							transfer.CloseStreams();
							// If the local side cannot be opened, the remote handle just opened is
							// closed too. Failures of that cleanup are ignored, so the original
							// error is the one thrown.
							this.CloseHandle(transfer.GetBuffer());
						} catch (SshException) {
						}
						throw openError;
					}
					transfers.Add(transfer);
					this.OnStartTransfer(1, transfer.GetLocalFile(), transfer.GetFileName());
					this.startByte = 0;
				}
			}
			if (!this.vh()) {
				String message = "Connection closed unexpectedly.";
				throw new SshException(32000, message);
			}
			lock (zs) {
				try {
					while (true) {
						bool anyFinished = false;
						for (int index = 0; index < transfers.m(); index++) {
							if (!this.vh()) {
								String message = "Connection closed unexpectedly.";
								throw new SshException(32000, message);
							}
							// CheckInterrupted runs before every chunk, so an interrupt raises 301
							// out of the loop, and the finally block closes what is left.
							this.CheckInterrupted();
							this.B();
							transfer = (TransferState)transfers.c(index);
							if (transfer.IsIdle()) {
								anyFinished = true;
								continue;
							}
							SshException error = null;
							bool finished = false;
							try {
								SftpPacket request = FileHelpers.CreateHeader(SSH_FXP_READ);
								request.vi(transfer.GetBuffer());
								request.vL(transfer.GetStartByte());
								request.vq(this.maxFileData);
								SftpPacket reply = this.SendRequest(request, SSH_FXP_DATA, 1, "Read remote file");
								if (SshSessionBase.GetMessageType(reply) == SSH_FXP_DATA) {
									bool limitReached = false;
									byte[] data = reply.W();
									if (transfer.Index > 0) {
										if (data.Length + transfer.GetElapsedTicks() > transfer.Index) {
											data = ByteBufferHelper.T(data, 0, (int)(transfer.Index - transfer.GetElapsedTicks()));
											limitReached = true;
										}
									}
									transfer.SetStartByte(transfer.GetStartByte() + data.Length);
									transfer.AddElapsedTicks(data.Length);
									DataStream target = transfer.GetStream();
									if (target != null) {
										if (this.transferMode == TransferModeAscii && FileHelpers.HasDifferentBytes(this.localEol, this.serverEol)) {
											FileHelpers.ReplaceAllBytes(target, data, this.serverEol, this.localEol);
										} else {
											target.Ui(data);
										}
									}
									int percent = transfer.GetOffset() == 0 ? -1 : (int)(((double)transfer.GetStartByte() / transfer.GetOffset()) * 100);
									bool[] cancel = new bool[1] {limitReached};
									this.OnTransfer(1, transfer.GetLocalFile(), transfer.GetFileName(), 
										transfer.GetStartByte(), percent, data, cancel);
									finished = cancel[0];
								} else if (SshSessionBase.GetMessageType(reply) == SSH_FXP_STATUS) {
									// A STATUS reply, which only the allowed code 1 can produce
									// here, finishes the transfer only when it is end of file.
									finished = this.lastStatus == StatusEof;
								}
							} catch (SshException readError) {
								error = readError;
							} catch (IOException writeError) {
								String message = "Cannot write LocalFile: " + SshException.Q(writeError);
								error = new SshException(304, message);
							}
							if (finished || error != null) {
								anyFinished = true;
								transfer.CloseStreams();
								// The handle is closed unless the error has code 201. A close
								// failure becomes the transfer's error when there was none and is
								// reported separately otherwise, so the first error is the one
								// kept.
								if (!(error != null && error.c() == 201)) {
									try {
										this.CloseHandle(transfer.GetBuffer());
									} catch (SshException closeError) {
										if (error == null) {
											error = closeError;
										} else {
											this.ReportTransferError(closeError.c(), "Failed to close remote file: " + closeError.G(), transfer.GetLocalFile(), transfer.GetFileName());
										}
									}
								}
							}
							if (error != null) {
								if (singleFile) {
									throw error;
								}
								this.ReportTransferError(error.c(), error.G(), transfer.GetLocalFile(), transfer.GetFileName());
							} else if (finished) {
								this.OnEndTransfer(1, transfer.GetLocalFile(), transfer.GetFileName());
								if (this.preserveFileTime) {
									this.SetLocalFileTimes(transfer.GetLocalFile(), transfer.GetBytesRead(), transfer.GetFileSize(), transfer.GetContentLength());
								}
							}
						}
						for (int index = 0; anyFinished && index < transfers.m(); ) {
							transfer = (TransferState)transfers.c(index);
							if (transfer.IsIdle()) {
								transfers.t(index);
							} else {
								index++;
							}
						}
						if (!noPending) {
							this.OnTimerTick(0);
							this.StartPendingTransfers(transfers);
						}
						if (transfers.m() <= 0) break;
						// Once more than one transfer is active, errors are reported per file
						// instead of thrown, and that stays so for the rest of the call.
						singleFile = singleFile && transfers.m() <= 1;
					}
				} finally {
					this.CloseTransfers(transfers);
				}
			}
		}

		/// <summary>
		/// Pipelined upload, with the same round structure as DownloadAsync but with WRITE requests
		/// and an optional set-attributes step after the close. A plain upload starts at StateOpen,
		/// and a resumed one at StateGetAttributes so the server's attributes can set where writing
		/// resumes.
		/// </summary>
		private void UploadAsync() {
			ObjectList transfers = new ObjectList();
			bool singleFile = false;
			bool noPending = false;
			TransferState transfer;
			lock (zs) {
				this.Uk();
				if (this.pendingTransfers.m() <= 0) {
					singleFile = true;
					noPending = true;
					long[] size = new long[1];
					DataStream source = null;
					try {
						if (this.uploadStream == null) {
							// The local file is opened at startByte and size[0] is filled. A
							// caller-supplied uploadStream is used instead and skipped by
							// startByte through Ug; a failed skip is reported as 305 but does not
							// stop the upload.
							source = TransferState.OpenForUpload(this.localFile, size, this.startByte);
						}
					} catch (SshException openError) {
						if (source != null) {
							try {
								source.k();
							} catch (IOException) {
							}
						}
						throw openError;
					}
					transfer = new TransferState(this.remoteFile, null);
					transfer.Index = this.transferredDataLimit;
					transfer.SetStartByte(this.startByte);
					transfer.SetLocalFile(this.localFile);
					transfer.SetFileName(this.remoteFile);
					transfer.Chunks.K(this.maxOutstandingPackets);
					if (this.currentAction == ActionUpload) {
						transfer.Chunks.H(StateOpen);
					} else if (this.currentAction == ActionResumeUpload) {
						transfer.Chunks.H(StateGetAttributes);
					}
					try {
						if (this.uploadStream != null) {
							try {
								if (this.startByte > 0) this.uploadStream.Ug(this.startByte);
							} catch (IOException) {
								this.OnError(305, "Failed to skip '" + this.startByte + "' bytes for upload stream.");
							}
							transfer.SetResumeStream("", this.uploadStream, this.adc);
							try {
								// GetOffset() is the total used for the percentage. With size[0]
								// at 10000 and startByte at 4000, a plain upload keeps 10000 and
								// adds 4000 to the byte count below, so progress starts at 40
								// percent; a resumed upload uses 6000 as the total.
								transfer.SetOffset(this.uploadStream.x() + (this.currentAction == ActionUpload ? this.startByte : 0));
							} catch (Exception) {
							}
						} else {
							transfer.SetResumeStream(this.localFile, source, true);
							transfer.SetOffset(size[0] - (this.currentAction == ActionUpload ? 0 : this.startByte));
						}
						if (this.currentAction == ActionUpload) transfer.AddTotalBytes(this.startByte);
					} catch (SshException setupError) {
						try {
							transfer.CloseStreams();
							this.CloseHandle(transfer.GetBuffer());
						} catch (SshException) {
						}
						throw setupError;
					}
					transfers.Add(transfer);
					this.OnStartTransfer(0, transfer.GetLocalFile(), transfer.GetFileName());
				}
			}
			if (!this.vh()) {
				String message = "Connection closed unexpectedly.";
				throw new SshException(32000, message);
			}
			byte[] buffer = new byte[this.maxFileData];
			byte[] lastData = null;
			SshException error = null;
			lock (zs) {
				try {
					while (this.pendingTransfers.m() > 0 || transfers.m() > 0) {
						if (this.pendingTransfers.m() > 0) {
							if (this.interrupted && transfers.m() == 0) break;
							while (!this.interrupted && this.pendingTransfers.m() >= 2 && transfers.m() < this.simultaneousTransferLimit) {
								if (!this.vh()) {
									String message = "Connection closed unexpectedly.";
									throw new SshException(32000, message);
								}
								String remoteName = (String)this.pendingTransfers.c(0);
								String localName = (String)this.pendingTransfers.c(1);
								this.pendingTransfers.t(0); 
								this.pendingTransfers.t(0);
								try {
									transfer = new TransferState(remoteName, null);
									transfer.SetLocalFile(localName);
									transfer.SetFileName(remoteName);
									transfer.Chunks.K(this.maxOutstandingPackets);
									if (this.currentAction == ActionUpload) transfer.Chunks.H(StateOpen);
									else if (this.currentAction == ActionResumeUpload) transfer.Chunks.H(StateGetAttributes);
									long[] size = new long[1];
									DataStream source = null;
									try {
										source = TransferState.OpenForUpload(localName, size, 0);
										transfer.SetResumeStream(localName, source, true);
										transfer.SetOffset(size[0]);
										this.OnStartTransfer(0, transfer.GetLocalFile(), transfer.GetFileName());
									} catch (SshException openError) {
										if (source != null) {
											try {
												source.k();
											} catch (IOException) {
											}
										}
										throw openError;
									}
									if (transfer != null) {
										transfers.Add(transfer);
									}
								} catch (SshException startError) {
									this.ReportTransferError(startError.c(), startError.G(), localName, remoteName);
								}
							}
						}
						for (int index = 0; index < transfers.m(); index++) {
							if (!this.vh()) {
								String message = "Connection closed unexpectedly.";
								throw new SshException(32000, message);
							}
							transfer = (TransferState)transfers.c(index);
							if (transfer.IsIdle()) {
								transfer.Chunks.H(StateRemoved);
								continue;
							}
							if (this.interrupted && !transfer.Chunks.m()) {
								if (StateOpen < transfer.Chunks.H() && transfer.Chunks.H() < StateClose) {
									transfer.Chunks.H(StateClose);
								} else if (transfer.Chunks.H() <= StateOpen) {
									transfer.Chunks.H(StateDone);
								}
							}
							if (transfer.Chunks.H() == StateGetAttributes && !transfer.Chunks.m()) {
								// Only resumed uploads stat the remote file; plain uploads move to
								// StateOpen and send it on the next round through continue.
								if (this.currentAction == ActionResumeUpload) {
									if (transfer.GetFileName().Length == 0) {
										String message = "You must set RemoteFile before attempting a download or upload.";
										throw new SshException(1107, message);
									}
									String statPath = transfer.GetFileName();
									if (!statPath.StartsWith(FileHelpers.NormalizeSeparator(this.allowBackslashInName, IEngineBase.O))) {
										statPath = FileHelpers.CombineRelative(this.allowBackslashInName, this.remotePath, transfer.GetFileName());
									}
									SftpPacket request = FileHelpers.CreateHeader(SSH_FXP_STAT);
									request.D(statPath, ((IEngineBase)this).E());
									if (this.NegotiatedVersion >= 4) {
										request.vq(65535);
									}
									this.SendPacket(request);
									transfer.Chunks.I(this.requestId);
									transfer.Chunks.H(StateWaitAttributes);
								} else {
									transfer.Chunks.H(StateOpen);
									continue;
								}
							} else if (transfer.Chunks.H() == StateOpen && !transfer.Chunks.m()) {
								if (transfer.GetFileName().Length == 0) {
									String message = "You must set RemoteFile before attempting a download or upload.";
									throw new SshException(1107, message);
								}
								// The open request receives this.startByte, which is reset to 0
								// only when the open reply arrives, so the first file's open sees
								// the caller's offset.
								SftpPacket request = FileHelpers.CreateFileRecord(this.remotePath, transfer.GetFileName(), this.currentAction, this.startByte, 
									this.NegotiatedVersion, this.transferMode, this.overwrite, this.allowBackslashInName, 
									IEngineBase.O, ((IEngineBase)this).E());
								this.SendPacket(request);
								transfer.Chunks.I(this.requestId);
								transfer.Chunks.H(StateWaitOpen);
							} else if (transfer.Chunks.H() == StateTransfer && !transfer.Chunks.m()) {
								if (this.realTimeUpload && transfer.GetErrorHandler() == null) {
									transfer.SetErrorHandler(new DateFormatter().m(this.realTimeUploadAgeLimit));
								}
								try {
									int count = transfer.GetBackupStream().h(buffer, 0, buffer.Length);
									if (count <= 0) {
										if (this.realTimeUpload && (transfer.GetErrorHandler().l(DateFormatter.Ux()) > 0)) {
											continue;
										}
										// End of the source closes the file only once Chunks.d()
										// is 0, so every write reply has been collected before
										// CLOSE is sent.
										if (transfer.Chunks.d() == 0) transfer.Chunks.H(StateClose);
									} else {
										SftpPacket request = FileHelpers.CreateHeader(SSH_FXP_WRITE);
										request.vi(transfer.GetBuffer());
										request.vL(transfer.GetStartByte());
										if (this.transferMode == TransferModeAscii && FileHelpers.HasDifferentBytes(this.localEol, this.serverEol)) {
											int originalCount = count;
											// Line-ending rewriting can change the chunk length.
											// The difference is added to GetOffset() so the
											// percentage is measured against the converted size,
											// except in real-time mode, where no percentage is
											// shown.
											lastData = FileHelpers.ReplaceBytes(buffer, this.localEol, this.serverEol, count);
											count = lastData.Length;
											request.R(lastData, 0, count);
											if (!this.realTimeUpload) transfer.SetOffset(transfer.GetOffset() + (count - originalCount));
										} else {
											request.R(buffer, 0, count);
											// lastData keeps a copy of the chunk just sent, which
											// OnTransfer receives when a write reply is consumed;
											// the one variable is shared by all transfers in the
											// loop.
											lastData = new byte[count];
											ArrayHelper.N(buffer, 0, lastData, 0, count);
										}
										this.SendPacket(request);
										transfer.Chunks.I(this.requestId);
										transfer.SetStartByte(transfer.GetStartByte() + count);
										transfer.AddTotalBytes(count);
									}
								} catch (SshException sendError) {
									error = sendError;
								} catch (IOException readError) {
									String message = "Cannot read LocalFile: " + SshException.Q(readError);
									error = new SshException(305, message);
								}
							} else if (transfer.Chunks.H() == StateClose && !transfer.Chunks.m()) {
								SftpPacket request = FileHelpers.CreateHeader(SSH_FXP_CLOSE);
								request.vi(transfer.GetBuffer());
								this.SendPacket(request);
								transfer.Chunks.I(this.requestId);
								transfer.Chunks.H(StateWaitClose);
							} else if (transfer.Chunks.H() == StateSetAttributes && !transfer.Chunks.m()) {
								SftpPacket request = this.CreateSetTimesPacket(transfer);
								this.SendPacket(request);
								transfer.Chunks.I(this.requestId);
								transfer.Chunks.H(StateWaitSetAttributes);
							}
							this.qD();
							try {
								if (this.incomingPackets.m() > 0) {
									int lowestId = this.requestId;
									for (int other = 0; other < transfers.m(); other++) {
										TransferState candidate = (TransferState)transfers.c(other);
										if (candidate.Chunks.d() > 0 && candidate.Chunks.W() < lowestId) {
											transfer = candidate;
											lowestId = candidate.Chunks.W();
										}
									}
									if (((SftpPacket)this.incomingPackets.c(0)).j(1) > lowestId) continue;
									if (transfer.Chunks.H() == StateWaitAttributes) {
										// A failed stat during a resume is ignored: the transfer
										// continues to StateOpen without attributes and writes
										// from its current start byte.
										try {
											SftpPacket reply = ReceiveResponse(SSH_FXP_ATTRS, 0, lowestId, "Get file properties");
											transfer.Chunks.bes = new SftpFileAttributes(reply, this.NegotiatedVersion);
										} catch (SshException) {
										}
										transfer.Chunks.t(lowestId);
										transfer.Chunks.H(StateOpen);
									} else if (transfer.Chunks.H() == StateWaitOpen) {
										SftpPacket reply = null;
										// With a single file, the open error propagates and is
										// thrown. With queued files, the source is released, the
										// file is marked done, the error is reported, and the loop
										// moves on.
										if (noPending) {
											reply = ReceiveResponse(SSH_FXP_HANDLE, 0, lowestId, "Open remote file");
										} else {
											try {
												reply = ReceiveResponse(SSH_FXP_HANDLE, 0, lowestId, "Open remote file");
											} catch (SshException openError) {
												if (transfer.GetBackupStream() != null) {
													try {
														transfer.GetBackupStream().k();
													} catch (IOException) {
													}
												}

												transfer.Chunks.t(lowestId);
												transfer.Chunks.H(StateDone); 
												this.ReportTransferError(openError.c(), openError.G(), transfer.GetLocalFile(), transfer.GetFileName());
												continue;
											}
										}
										if (error == null) {
											transfer.SetBuffer(reply.W());
											// A resumed upload continues writing at the offset
											// taken from Chunks.bes.AccessTime. startByte is
											// cleared now that its open request has gone out.
											if (this.currentAction == ActionResumeUpload && transfer.Chunks.bes != null) {
												transfer.SetStartByte(transfer.Chunks.bes.AccessTime);
											}
											transfer.Chunks.H(StateTransfer);
										}
										this.startByte = 0;
										transfer.Chunks.t(lowestId);
									} else if (transfer.Chunks.H() == StateTransfer) {
										// Each write is answered by a STATUS, and a non-OK one
										// becomes error 1103 for this transfer. The percentage
										// compares the bytes counted so far against GetOffset().
										ReceiveResponse(SSH_FXP_STATUS, 0, lowestId, "Write remote file");
										transfer.Chunks.t(lowestId);
										int percent = transfer.GetOffset() == 0 || this.realTimeUpload ? -1 :
											(int)(((double)transfer.GetTotalBytes() / (double)transfer.GetOffset()) * 100);
										bool[] cancel = new bool[1];
										this.OnTransfer(0, transfer.GetLocalFile(), transfer.GetFileName(), 
											transfer.GetTotalBytes(), percent, lastData, cancel);
										if (cancel[0]) {
											transfer.Chunks.H(StateClose);
										}
										if (this.realTimeUpload) {
											transfer.SetErrorHandler(new DateFormatter().m(this.realTimeUploadAgeLimit));
										}
									} else if (transfer.Chunks.H() == StateWaitClose) {
										SftpPacket reply = ReceiveResponse(SSH_FXP_DATA, 1, lowestId, "Close file handle");
										transfer.Chunks.t(lowestId);
										if (SshSessionBase.GetMessageType(reply) == SSH_FXP_STATUS && transfer.Chunks.d() == 0) {
											// With preserveFileTime set, a SETSTAT step follows
											// the close, but it is skipped when the upload was
											// interrupted; otherwise the transfer is done.
											if (this.preserveFileTime && !this.interrupted) transfer.Chunks.H(StateSetAttributes);
											else transfer.Chunks.H(StateDone);
										}
									} else if (transfer.Chunks.H() == StateWaitSetAttributes) {
										SftpPacket reply = ReceiveResponse(SSH_FXP_STATUS, 0, lowestId, "Set file properties");
										transfer.Chunks.t(lowestId);
										if (SshSessionBase.GetMessageType(reply) == SSH_FXP_STATUS && transfer.Chunks.d() == 0) {
											transfer.Chunks.H(StateDone);
										}
									}
								}
							} catch (SshException receiveError) {
								error = receiveError;
							}

							bool finished = false;
							if (transfer.Chunks.H() == StateDone || error != null) {
								transfer.CloseStreams();
								finished = true;
							}

							if (error != null) {
								if (singleFile) {
									throw error;
								}

								this.ReportTransferError(error.c(), error.G(), transfer.GetLocalFile(), transfer.GetFileName());
							} else if (finished == true) {
								this.OnEndTransfer(1, transfer.GetLocalFile(), transfer.GetFileName());
							}
						}
						for (int index = 0; index < transfers.m(); ) {
							transfer = (TransferState)transfers.c(index);
							if (transfer.IsIdle() || transfer.Chunks.H() == StateDone || transfer.Chunks.H() == StateRemoved) {
								transfers.t(index);
							} else {
								index++;
							}
						}
					}
				} finally {
					this.CheckInterrupted();
					this.CloseTransfers(transfers);
				}
			}
		}

		/// <summary>
		/// Uploads without outstanding-request limits per file. A single file opens its local
		/// source, then the remote file at startByte, and pipelines its writes through
		/// writeRequests; files from pendingTransfers instead send each write with SendRequest and
		/// wait for its reply. The outer loop repeats until no transfer remains, refilling from
		/// pendingTransfers only while writeRequests is null.
		/// </summary>
		private void UploadSync() {
			ObjectList transfers = new ObjectList();
			bool singleFile = false;
			ObjectList writeRequests = null;
			TransferState transfer;
			lock (zs) {
				this.Uk();
				if (this.pendingTransfers.m() > 0) {
					this.StartPendingTransfers(transfers);
				} else {
					writeRequests = new ObjectList();
					singleFile = true;
					long[] size = new long[1];
					DataStream source = null;
					try {
						if (this.uploadStream == null) {
							source = TransferState.OpenForUpload(this.localFile, size, this.startByte);
						}
					} catch (SshException openError) {
						if (source != null) {
							try {
								source.k();
							} catch (IOException) {
							}
						}
						throw openError;
					}
					transfer = null;
					try {
						transfer = this.OpenRemoteFile(this.remoteFile, this.startByte);
					} catch (SshException openError) {
						if (source != null) {
							try {
								source.k();
							} catch (IOException) {
							}
						}
						// When the remote open fails, the caller's uploadStream also gets k(), but
						// only when adc is true.
						if (this.uploadStream != null && this.adc) {
							try {
								this.uploadStream.k();
							} catch (IOException) {
							}
						}
						throw openError;
					}
					try {
						if (this.uploadStream != null) {
							try { 
								if (this.startByte > 0) this.uploadStream.Ug(this.startByte);
							} catch (IOException) {
								this.OnError(305, "Failed to skip '" + this.startByte + "' bytes for upload stream.");
							}
							transfer.SetResumeStream("", this.uploadStream, this.adc);
							try {
								transfer.SetOffset(this.uploadStream.x() + (this.currentAction == ActionUpload ? this.startByte : 0));
							} catch (IOException) {
							}
						} else {
							transfer.SetResumeStream(this.localFile, source, true);
							transfer.SetOffset(size[0] - (this.currentAction == ActionUpload ? 0 : this.startByte));
						}
						if (this.currentAction == ActionUpload) transfer.AddTotalBytes(this.startByte);
					} catch (SshException setupError) {
						try {
							transfer.CloseStreams();
							this.CloseHandle(transfer.GetBuffer());
						} catch (SshException) {
						}
						throw setupError;
					}
					transfers.Add(transfer);
					this.OnStartTransfer(0, transfer.GetLocalFile(), transfer.GetFileName());
					this.startByte = 0;
				}
			}
			if (!this.vh()) {
				String message = "Connection closed unexpectedly.";
				throw new SshException(32000, message);
			}
			lock (zs) {
				try {
					byte[] buffer = new byte[this.maxFileData];
					while (true) {
						bool anyFinished = false;
						for (int index = 0; index < transfers.m(); index++) {
							if (!this.vh()) {
								String message = "Connection closed unexpectedly.";
								throw new SshException(32000, message);
							}
							this.CheckInterrupted();
							this.B();
							transfer = (TransferState)transfers.c(index);
							if (transfer.IsIdle()) {
								anyFinished = true;
								continue;
							}
							if (this.realTimeUpload && transfer.GetErrorHandler() == null) {
								transfer.SetErrorHandler(new DateFormatter().m(this.realTimeUploadAgeLimit));
							}
							SshException error = null;
							bool finished = false;
							byte[] data = null;
							try {
								int count = transfer.GetBackupStream().h(buffer, 0, buffer.Length);
								if (count <= 0) {
									// In real-time mode an empty read keeps the file open while
									// the age-limit object still compares above zero against
									// DateFormatter.Ux(); otherwise an empty read finishes the
									// file.
									if (this.realTimeUpload && (transfer.GetErrorHandler().l(DateFormatter.Ux()) > 0)) {
										continue;
									}
									finished = true;
								}
								if (!finished) {
									SftpPacket request = FileHelpers.CreateHeader(SSH_FXP_WRITE);
									request.vi(transfer.GetBuffer());
									request.vL(transfer.GetStartByte());
									if (this.transferMode == TransferModeAscii 
											&& FileHelpers.HasDifferentBytes(this.localEol, this.serverEol)) {
										int originalCount = count;
										data = FileHelpers.ReplaceBytes(buffer, this.localEol, this.serverEol, count);
										count = data.Length;
										request.R(data, 0, count);
										if (!this.realTimeUpload) transfer.SetOffset(transfer.GetOffset() + (count - originalCount));
									} else {
										request.R(buffer, 0, count);
										data = new byte[count];
										ArrayHelper.N(buffer, 0, data, 0, count);
									}
									this.lastStatus = StatusOk;
									// Single-file writes are sent without waiting. Each id goes to
									// the end of writeRequests, and after each send every reply
									// already received is matched against the oldest queued id,
									// which is removed in finally so a failing reply still
									// advances the queue. Only the first write error is kept, and
									// OnTimerTick(0) is called once more than 200 ids are queued.
									if (writeRequests != null) {
										this.SendPacket(request);
										writeRequests.d(this.requestId);
										if (writeRequests.m() > 200) this.OnTimerTick(0);
										while (this.incomingPackets.m() > 0) {
											try {
												this.ReceiveResponse(SSH_FXP_STATUS, 0, 
													(int)writeRequests.A(0), "Write remote file");
											} catch (SshException writeError) {
												if (error == null) {
													error = writeError;
												}
											} finally { 
												writeRequests.t(0);
											}
										}
									} else {
										this.SendRequest(request, SSH_FXP_STATUS, 0, "Write remote file");
									}
									transfer.SetStartByte(transfer.GetStartByte() + count);
									transfer.AddTotalBytes(count);
									int percent = transfer.GetOffset() == 0 || this.realTimeUpload ? -1 : (int) 
										(((double)transfer.GetTotalBytes() / (double)transfer.GetOffset()) * 100);
									bool[] cancel = new bool[1];
									this.OnTransfer(0, transfer.GetLocalFile(), transfer.GetFileName(), 
										transfer.GetTotalBytes(), percent, data, cancel);
									finished = cancel[0];
									if (this.realTimeUpload) {
										transfer.SetErrorHandler(new DateFormatter().m(this.realTimeUploadAgeLimit));
									}
								}
							} catch (SshException sendError) {
								error = sendError;
							} catch (IOException readError) {
								String message = "Cannot read LocalFile: " + SshException.Q(readError);
								error = new SshException(305, message);
							}
							SftpPacket setTimes = null;
							if (finished || error != null) {
								anyFinished = true;
								// The set-times packet is built before CloseStreams, but it is
								// sent only after all outstanding write replies are drained and
								// the handle is closed, so the times are applied last.
								if (error == null && finished && this.preserveFileTime) {
									setTimes = this.CreateSetTimesPacket(transfer);
								}
								transfer.CloseStreams();
								try {
									while (writeRequests != null && writeRequests.m() > 0) {
										try {
											this.ReceiveResponse(SSH_FXP_STATUS, 0, 
												(int)writeRequests.A(0), "Write remote file");
										} catch (SshException writeError) {
											if (error == null) {
												error = writeError;
											}
										} finally { 
											writeRequests.t(0);
										}
									}
									// Clearing writeRequests switches the outer loop to refilling
									// from pendingTransfers after the single file.
									writeRequests = null;
									this.CloseHandle(transfer.GetBuffer());
								} catch (SshException closeError) {
									error = closeError;
								}
							}
							if (error != null) {
								if (singleFile) {
									throw error;
								}
								this.ReportTransferError(error.c(), error.G(), transfer.GetLocalFile(), transfer.GetFileName());
							} else if (finished) {
								if (setTimes != null) {
									try {
										// A failed SETSTAT is reported as 1100, and the end event
										// still fires for the file.
										this.SendRequest(setTimes, SSH_FXP_STATUS, 0, "Set file properties");
									} catch (Exception timesError) {
										this.OnError(1100, 
											"Failed to set remote file times. (" 
											+ SshException.Q(timesError) + ")");
									}
								}
								this.OnEndTransfer(1, transfer.GetLocalFile(), transfer.GetFileName());
							}
						}
						for (int index = 0; anyFinished && index < transfers.m(); ) {
							transfer = (TransferState)transfers.c(index);
							if (transfer.IsIdle()) {
								transfers.t(index);
							} else {
								index++;
							}
						}
						if (writeRequests == null) {
							this.OnTimerTick(0);
							this.StartPendingTransfers(transfers);
						}
						if (transfers.m() <= 0) break;
						singleFile = singleFile && !(transfers.m() > 1);
					}
				} finally {
					this.CloseTransfers(transfers);
				}
			}
		}

		/// <summary>
		/// Builds a SETSTAT request for the remote file, with times taken from the local file
		/// through LocalFileInfo and flags 56. A failure while building is reported as 1100, and
		/// the request built so far, possibly null, is returned.
		/// </summary>
		private SftpPacket CreateSetTimesPacket(TransferState transfer) {
			SftpPacket request = null;
			try {
				String path = FileHelpers.CombineRelative(this.allowBackslashInName, this.remotePath, transfer.GetFileName());
				request = FileHelpers.CreateHeader(SSH_FXP_SETSTAT);
				request.D(path, ((IEngineBase)this).E());
				SftpFileAttributes attributes = new SftpFileAttributes();
				LocalFileInfo file = new LocalFileInfo(transfer.GetLocalFile());
				attributes.SetFlags(56);
				attributes.SetAllocatedSize(file.N());
				attributes.SetSize(file.W());
				attributes.SetChangeTime(file.X());
				attributes.WriteAttributes(request, this.NegotiatedVersion);
			} catch (Exception error) {
				this.OnError(1100, 
					"Failed to set remote file times. (" + SshException.Q(error) + ")");
			}
			return request;
		}

		/// <summary>
		/// Does nothing when checkInterrupt is false; otherwise throws 301 once interrupted is set.
		/// </summary>
		private void CheckInterrupted() {
			if (checkInterrupt) {
				lock (zs) {
					ThreadHelper.t(zs, 0);
					if (this.interrupted) {
						throw new SshException(301, "Interrupted.");
					}
				}
			}
		}

		/// <summary>
		/// Adds "/" unless ByteBufferHelper.EW(path) is true, normalizeRemotePath is off, or the
		/// path already ends with "/", "." or "..". So "/home/u" becomes "/home/u/", while
		/// "/home/u/." is left alone.
		/// </summary>
		private String AppendSeparator(String path) {
			return (!ByteBufferHelper.EW(path) 
				&& this.normalizeRemotePath 
				&& !path.EndsWith("/") 
				&& !path.EndsWith(".") 
				&& !path.EndsWith(".."))
				? path + "/" 
				: path;
		}

		/// <summary>
		/// Sends REALPATH, appending realPathControlFlag as a byte when it is 2 or 3. Status 2 is
		/// let through and then turned into 1106 naming the path. Otherwise the count is skipped,
		/// the first name is taken, and KexAlgorithms.bca is appended when missing, so stored
		/// directories end with that separator.
		/// </summary>
		private String ResolveRealPath(String path) {
			SftpPacket request = FileHelpers.CreateHeader(SSH_FXP_REALPATH);
			request.D(path, ((IEngineBase)this).E());
			if (this.realPathControlFlag == 2
					|| this.realPathControlFlag == 3) {
				request.k((byte)this.realPathControlFlag);
			}
			SftpPacket reply = this.SendRequest(request, SSH_FXP_NAME, StatusNoSuchFile, "Canonicalize path");
			if (this.lastStatus == StatusNoSuchFile) {
				String message = "Cannot resolve path \"" 
					+ path + "\": path does not exist.";
				throw new SshException(1106, message);
			}
			reply.E();
			path = reply.vd(((IEngineBase)this).E());
			if (!path.EndsWith(KexAlgorithms.bca)) path = path + KexAlgorithms.bca;
			return path;
		}

		public bool RemoteFileExists() {
			return this.FileExists(this.remoteFile);
		}

		/// <summary>
		/// Returns false without sending a request when vh() is false. An ATTRS reply, or an OK
		/// STATUS, means present and status 2 means absent; any other failing status throws 1103
		/// rather than returning false. From version 4 a flags word of 0 follows the path.
		/// </summary>
		public bool FileExists(String path) {
			if (!this.vh()) {
				return false;
			}
			if (!path.StartsWith(FileHelpers.NormalizeSeparator(this.allowBackslashInName, IEngineBase.O))) {
				path = FileHelpers.CombineRelative(this.allowBackslashInName, this.remotePath, path);
			}
			SftpPacket request = FileHelpers.CreateHeader(SSH_FXP_STAT);
			request.D(path, ((IEngineBase)this).E());
			if (this.NegotiatedVersion >= 4) {
				request.vq(0);
			}
			SftpPacket reply = this.SendRequest(request, SSH_FXP_ATTRS, StatusNoSuchFile, "Get file properties");
			if (SshSessionBase.GetMessageType(reply) == SSH_FXP_STATUS) {
				return this.lastStatus != StatusNoSuchFile;
			} else {
				return SshSessionBase.GetMessageType(reply) == SSH_FXP_ATTRS;
			}
		}

		/// <summary>
		/// Fetches lazily: only a null cache triggers a stat, through the session in session mode
		/// and otherwise through ActionGetAttributes, which needs the action slot to be free.
		/// </summary>
		public SftpFileAttributes GetRemoteAttributes() {
			if (this.fileAttributes == null) {
				if (this.useSession) {
					this.fileAttributes = this.session.GetAttributes(false);
				} else {
					this.QueueAction(ActionGetAttributes);
				}
			}
			return this.fileAttributes;
		}

		public void SetRemoteAttributes(SftpFileAttributes attributes) {
			this.fileAttributes = attributes;
		}

		/// <summary>
		/// Each timestamp is applied only when above 0, and each failure is reported separately as
		/// 1100, so one failed time does not stop the others.
		/// </summary>
		private void SetLocalFileTimes(String path, long modifiedTime, long accessedTime, long creationTime) {
			LocalFileInfo file = new LocalFileInfo(path);
			if (modifiedTime > 0) {
				try {
					file.F(modifiedTime);
				} catch (Exception) {
					this.OnError(1100, 
						"Failed to set last modified time. (file: " + path + ")");
				}
			}
			if (accessedTime > 0) {
				try {
					file.v(accessedTime);
				} catch (Exception) {
					this.OnError(1100, 
						"Failed to set last accessed time. (file: " + path + ")");
				}
			}
			if (creationTime > 0) {
				try {
					file.j(creationTime);
				} catch (Exception) {
					this.OnError(1100, 
						"Failed to set creation time. (file: " + path + ")");
				}
			}
		}

		/// <summary>
		/// These forward to the eventSink methods named in their bodies and do nothing when there
		/// is no sink.
		/// </summary>
		public override void OnErrorMessage(int code, String description) {
			if (this.eventSink != null) {
				this.eventSink.FireConnected(code, description);
			}
		}

		/// <summary>
		/// Reassembles SFTP packets from channel chunks of any size, taking the value from data.E()
		/// as the number of bytes to consume. The 4-byte length prefix is collected first, possibly
		/// over several calls, then exactly that many body bytes. If a prefix arrives as 2 bytes
		/// and then 3, the first call stores 2 and returns, and the second completes the prefix and
		/// passes 1 byte to the body. Each finished packet is sorted into incomingPackets.
		/// </summary>
		protected internal override void OnChannelData(ISubsystemHandler channel, SftpPacket data) {
			int remaining = data.E();
			int count = 0;
			while (remaining > 0) {
				if (this.readState == 0) {
					count = Math.Min(remaining, 4 - this.lengthBytesRead);
					data.B(this.lengthBuffer, this.lengthBytesRead, count);
					this.lengthBytesRead += count;
					remaining -= count;
					if (this.lengthBytesRead < 4) break;
					this.packetLength = ByteBufferHelper.pe(this.lengthBuffer, 0);
					// The length is read as a signed int, so a prefix with the top bit set is
					// negative and rejected with 1105; only the prefix counter is reset.
					if (this.packetLength < 0) {
						this.lengthBytesRead = 0;
						String message = "Received invalid packet length from server: " + this.packetLength + ".";
						throw new SshException(1105, message);
					}
					this.packetBytesRead = 0;
					this.readState = 1;
					continue;
				} else {
					count = Math.Min(remaining, this.packetLength - this.packetBytesRead);
					this.EnsurePacketCapacity(this.packetBytesRead + count);
					data.B(this.packetBuffer, this.packetBytesRead, count);
					this.packetBytesRead += count;
					remaining -= count;
					if (this.packetBytesRead == this.packetLength) {
						SftpPacket packet = new SftpPacket(this.packetBuffer, 0, this.packetLength);
						packet.o();
						FileHelpers.InsertSorted(packet, this.incomingPackets);
						this.lengthBytesRead = 0;
						this.readState = 0;
						ThreadHelper.t(this.zs);
					}
				}
			}
		}

		/// <summary>
		/// Grows packetBuffer to the larger of double its size and the bytes needed, but never past
		/// the declared packet length, and keeps the bytes read so far. With a 33024-byte buffer, a
		/// 100000-byte packet and 40000 bytes needed, it grows to 66048.
		/// </summary>
		private void EnsurePacketCapacity(int required) {
			if (required > this.packetBuffer.Length) {
				int newSize = (int)Math.Min((long)this.packetLength, Math.Max((long)this.packetBuffer.Length * 2, (long)required));
				byte[] grown = new byte[newSize];
				Array.Copy(this.packetBuffer, 0, grown, 0, this.packetBytesRead);
				this.packetBuffer = grown;
			}
		}

		public override void OnConnectionStatus(String eventName, int code, String description, String extra) {
			if (this.eventSink != null) {
				this.eventSink.FireConnectionStatus(eventName, code, description);
			}
		}

		/// <summary>
		/// After the base handling, D(false, false) runs unless loggingOff is set.
		/// </summary>
		protected internal override void OnChannelClosed(ISubsystemHandler channel) {
			base.OnChannelClosed(channel);
			if (!this.loggingOff) {
				this.D(false, false);
			}
		}

		/// <summary>
		/// An entry whose C equals a lowercased ignoreEntries item is dropped before it is stored
		/// or passed to FireDirList.
		/// </summary>
		public void AddDirectoryEntry(DirectoryEntry entry) {
			for (int index = 0; index < this.ignoreEntries.Length; index++) {
				if (entry.C.Equals(this.ignoreEntries[index].ToLower())) {
					return;
				}
			}
			this.directoryEntries.d(entry);
			if (this.eventSink != null) {
				this.eventSink.FireDirList(entry.J, entry.C, entry.R, entry.x, entry.i, entry.aga);
			}
		}

		public override void OnLogMessage(int code, String description) {
			if (this.eventSink != null) {
				this.eventSink.FireDisconnected(code, description);
			}
		}

		public void OnEndTransfer(int direction, String localName, String remoteName) {
			if (this.eventSink != null) {
				this.eventSink.FireEndTransfer(direction, localName, remoteName);
			}
		}

		/// <summary>
		/// General errors go out through the same FireError event as transfer errors, with empty
		/// local and remote names.
		/// </summary>
		public override void OnError(int code, String description) {
			this.ReportTransferError(code, description, "", "");
		}

		public void ReportTransferError(int code, String description, String localName, String remoteName) {
			if (this.eventSink != null) {
				this.eventSink.FireError(code, description, localName, remoteName);
			}
		}

		public void OnStartTransfer(int direction, String localName, String remoteName) {
			if (this.eventSink != null) {
				this.eventSink.FireStartTransfer(direction, localName, remoteName);
			}
		}

		public void OnTransfer(int direction, String localName, String remoteName, long bytesTransferred, int percentDone, byte[] text, bool[] cancel) {
			if (this.eventSink != null) {
				this.eventSink.FireTransfer(direction, localName, remoteName, bytesTransferred, percentDone, text, cancel);
			}
		}

		public String GetEmptyValue() {
			return "";
		}

		/// <summary>
		/// These ISftpSession callbacks relay session events to this object's own events, dropping
		/// the id and extra arguments.
		/// </summary>
		public void ReportTransferErrorFor(String id, int code, String description, String localName, String remoteName) {
			this.ReportTransferError(code, description, localName, remoteName);
		}

		public void ForwardTransfer(String id, int direction, String localName, String remoteName, String extra, long bytesTransferred, int percentDone, byte[] text, bool[] cancel) {
			this.OnTransfer(direction, localName, remoteName, bytesTransferred, percentDone, text, cancel);
		}

		public void ForwardStartTransfer(String id, int direction, String localName, String remoteName, String extra, String[] values) {
			this.OnStartTransfer(direction, localName, remoteName);
		}

		public void ForwardEndTransfer(String id, int direction, String localName, String remoteName, String extra) {
			this.OnEndTransfer(direction, localName, remoteName);
		}

		public void ForwardDirectoryEntry(String id, DirectoryEntry entry) {
			this.AddDirectoryEntry(entry);
		}

		/// <summary>
		/// These handlers have empty bodies, so these session notifications produce no event here.
		/// </summary>
		public void HandleQueuedTransfer(String id, int direction, String localName, String remoteName, String extra, String value) {
		}

		public void HandleCompletedTransfer(String id, int direction, String localName, String remoteName, String extra, String value) {
		}

		public void HandleSkippedTransfer(String id, int direction, String localName, String remoteName, String extra, String value) {
		}

		public void HandleDirectoryProgress(String id, int direction, String localName, String remoteName, String extra) {
		}

		public void HandleFileProgress(String id, int direction, String localName, String remoteName, String extra) {
		}

		public void HandleRetry(String id, int direction, String localName, String remoteName) {
		}

		public void HandleCancel(String id, int direction, String localName, String remoteName) {
		}

		public void HandleTimeUpdate(String id, int direction, String localName, String remoteName, String extra) {
		}

		public void HandleWarning(String id, int direction, String localName, String remoteName, String extra, String value) {
		}

		public void HandleAttributeUpdate(String id, int direction, String localName, String remoteName, String extra) {
		}
	}
}
