/*
 * Holds file attributes, per-session state and server-side SSH configuration. SftpFileAttributes
 * reads a version-dependent attribute record from an SftpPacket and writes it back; Flags bits and
 * the protocol version decide which fields are present and in what order. SessionState keeps
 * per-session values together with two lists that change only under a lock on the instance.
 * SshServer keeps algorithm lists, a host key and tuning values, reads and applies them through
 * named settings, and copies them into each connection it builds for an accepted socket. It also
 * keeps a server-wide table of channels that its open, close and disconnect callbacks maintain,
 * and passes events on to an owning ISshComponent.
 */
using System;
namespace App.Cryptography {
	/// <summary>
	/// Pairs a byte array with a long position, Offset, that starts at 0; the constructor stores
	/// the array reference as given.
	/// </summary>
	internal sealed class PacketBuffer {
		public byte[] Data = null;
		public long Offset = 0;
		internal PacketBuffer(byte[] data) {
			Data = data;
		}
	}
}
namespace App.Cryptography {
	/// <summary>
	/// Per-session record: many public fields that callers read and write directly, plus two
	/// private lists reached only through the methods below. Methods that change a list take
	/// lock(this); the read and count methods take no lock, so a caller that reads and then removes
	/// should hold the same lock around both calls.
	/// </summary>
	internal sealed class SessionState {
		public bool HasPendingId(int item) {
			return pendingIds.Contains(item);
		}
		/// <summary>
		/// Inserts through FileHelpers.InsertSorted rather than appending, so list order is
		/// whatever that helper keeps, not arrival order; the lock serializes this with the locked
		/// removals.
		/// </summary>
		public void SendPacket(SftpPacket packet) {
			lock(this) {
				FileHelpers.InsertSorted(packet, packets);
			}
		}
		/// <summary>
		/// Casts what A yields for index 0 to SftpPacket; no lock is taken here, unlike the methods
		/// that change the list.
		/// </summary>
		public SftpPacket ReadPacket() {
			return (SftpPacket)packets.A(0);
		}
		/// <summary>
		/// Calls t with index 0 under lock(this), the same lock SendPacket uses.
		/// </summary>
		public void RemoveFirstPending() {
			lock(this) {
				packets.t(0);
			}
		}
		public int GetPendingCount() {
			return packets.m();
		}
		/// <summary>
		/// Same pattern for pendingIds as for packets: changes under lock(this), reads unlocked.
		/// </summary>
		public void AddPendingId(int id) {
			lock(this) {
				pendingIds.d(id);
			}
		}
		/// <summary>
		/// The (int) cast unboxes, so it assumes the element is a boxed int; any other type throws
		/// InvalidCastException.
		/// </summary>
		public int GetFirstId() {
			return (int)pendingIds.A(0);
		}
		public void RemoveFirstId() {
			lock(this) {
				pendingIds.t(0);
			}
		}
		public int GetIdCount() {
			return pendingIds.m();
		}
		/// <summary>
		/// Shuts down in a fixed order. InputStream gets w first, then k only while IsOpen is true;
		/// OutputStream gets only the IsOpen-gated k. Each IOException is swallowed so one failing
		/// step does not stop the rest. Each reference is set to null afterward, which makes a
		/// second call do nothing.
		/// </summary>
		public void CloseStreams() {
			if (InputStream != null) {
				try {
					InputStream.w();
				}
				catch (System.IO.IOException e) {
				}
				if (IsOpen) {
					try {
						InputStream.k();
					}
					catch (System.IO.IOException e) {
					}
				}
				InputStream = null;
			}
			if (OutputStream != null) {
				if (IsOpen) {
					try {
						OutputStream.k();
					}
					catch (System.IO.IOException e) {
					}
				}
				OutputStream = null;
			}
		}
		public int ReadCount = 0;
		public int WriteCount = 0;
		public string LocalHost = "";
		public string RemoteHost = "";
		public byte[] ReadBuffer = null;
		public int Port = 0;
		public long BytesSent = 0;
		public long BytesReceived = 0;
		public long LastActivityTicks = 0;
		public long StartTicks = 0;
		public int RetryCount = 0;
		public int Timeout = 0;
		public byte[] WriteBuffer = null;
		/// <summary>
		/// Starts true and gates the k calls in CloseStreams; with it false, CloseStreams only
		/// drops the references.
		/// </summary>
		public bool IsOpen = true;
		public bool IsClosing = false;
		public bool IsAuthenticated = false;
		public bool ReuseConnection = true;
		public bool IsBusy = false;
		public bool IsReady = false;
		public bool IsDisposed = false;
		public bool UseCompression = false;
		public bool Verbose = false;
		public int MaxRetries = 3;
		public int Attempts = 0;
		public int WindowBits = 8;
		public int Flags = 0;
		public int ErrorCode = 0;
		public int State = 0;
		public long Counter = 0;
		public long Deadline = 0;
		public string Tag = "";
		public string UserName = "";
		public string Password = "";
		public string Label = "";
		public string Alias = "";
		public string Description = "";
		public DataStream InputStream = null;
		public DataStream OutputStream = null;
		public byte[] KeyMaterial = null;
		public byte[] Nonce = null;
		public byte[] Payload = null;
		public DateFormatter Cipher = null;
		public SftpFileAttributes CurrentAttributes = null;
		public ObjectList Queue = new ObjectList();
		public SshException LastError = null;
		/// <summary>
		/// Both lists are private, so every change goes through the locked methods above; Queue, by
		/// contrast, is public and has no locking here.
		/// </summary>
		private ObjectList pendingIds = new ObjectList();
		private ObjectList packets = new ObjectList();
	}
}
namespace App.Cryptography {
	/// <summary>
	/// Version-dependent attribute record. The packet constructor and WriteAttributes walk largely
	/// the same fields in the same order, and a bit in Flags plus the protocol version gates each
	/// field. A gate changed on one side needs the matching change on the other, or later fields
	/// shift. Times and sizes are multiplied by TimeScale when read and divided by it when written.
	/// </summary>
	internal sealed class SftpFileAttributes {
		internal int Flags = 0;
		/// <summary>
		/// Defaults to 1. Only versions 4 and up carry it on the wire, and GetModeString treats 2
		/// and 3 as directory and symbolic link.
		/// </summary>
		internal int FileType = 1;
		internal bool IsDirectory = false;
		internal bool IsSymbolicLink = false;
		internal long AccessTime = 0;
		internal long CreationTime = 0;
		internal string OwnerName = "";
		internal string GroupName = "";
		internal int Permissions = 0;
		internal long Size = 0;
		internal int Uid = 0;
		internal long ChangeTime = 0;
		internal int Gid = 0;
		internal long AllocatedSize = 0;
		internal int HardLinkCount = 0;
		internal string Path = "";
		internal int TimeFraction = 0;
		internal int TimeFractionExt = 0;
		internal int Extension = 0;
		internal string ExtensionName = "";
		internal int ExtensionCount = 0;
		internal string ExtensionValue = "";
		internal SftpFileAttributes() {}
		/// <summary>
		/// Reads fields in wire order, and each read consumes input, so a wrong gate misaligns
		/// everything after it. Flags comes first and decides all later fields. Example, version 3
		/// with Flags 13 (1+4+8): the reads are AccessTime, then Permissions with the mode-type
		/// test, then Size and AllocatedSize, each multiplied by 1000. Owner and group are skipped
		/// because bit 2 is clear.
		/// </summary>
		internal SftpFileAttributes(SftpPacket packet, int version) {
			Flags = packet.E();
			// From version 4 the type is an explicit field: 2 marks a directory and 3 a symbolic
			// link.
			if (version >= 4) {
				FileType = packet.o();
				IsDirectory = FileType == 2;
				IsSymbolicLink = FileType == 3;
			}
			if ((Flags & 1) == 1) {
				AccessTime = packet.K();
			}
			if (version >= 6 && (Flags & 1024) == 1024) {
				CreationTime = packet.K();
			}
			// Before version 4, owner and group arrive as numbers and are kept as decimal text via
			// string.Concat. From version 4 they are strings, gated by bit 128 instead of bit 2.
			if (version < 4) {
				if ((Flags & 2) == 2) {
					OwnerName = string.Concat(packet.E());
					GroupName = string.Concat(packet.E());
				}
			}
			else {
				if ((Flags & 128) == 128) {
					OwnerName = packet.Q();
					GroupName = packet.Q();
				}
			}
			if ((Flags & 4) == 4) {
				Permissions = packet.E();
				if (version < 4) {
					// Versions below 4 have no type field, so the kind comes from the POSIX
					// file-type bits of the mode. 61440 is 0xF000, 16384 (0x4000) means directory
					// and 40960 (0xA000) means symbolic link. Example: mode 0x41ED masks to
					// 0x4000, a directory.
					IsDirectory = (Permissions & 61440) == 16384;
					IsSymbolicLink = (Permissions & 61440) == 40960;
				}
			}
			if (version < 4) {
				if ((Flags & 8) == 8) {
					// Both values are scaled by TimeScale (1000): a wire value of 5 is stored as
					// 5000, and WriteAttributes divides by the same factor to restore it. The
					// product is a long because TimeScale is long.
					Size = packet.E() * TimeScale;
					AllocatedSize = packet.E() * TimeScale;
				}
			}
			else {
				// In versions 4 and up, bit 256 adds a companion value after the size,
				// change-time, allocated-size and bit-32768 fields. The first two are kept as Uid
				// and Gid; the others are read and dropped so the position stays aligned.
				if ((Flags & 8) == 8) {
					Size = packet.K() * TimeScale;
					if ((Flags & 256) == 256) {
						Uid = packet.E();
					}
				}
				if ((Flags & 16) == 16) {
					ChangeTime = packet.K() * TimeScale;
					if ((Flags & 256) == 256) {
						Gid = packet.E();
					}
				}
				if ((Flags & 32) == 32) {
					AllocatedSize = packet.K() * TimeScale;
					if ((Flags & 256) == 256) {
						packet.E();
					}
				}
				// Bit 32768 only consumes its value and the bit-256 companion; nothing is stored.
				if ((Flags & 32768) == 32768) {
					packet.K();
					if ((Flags & 256) == 256) {
						packet.E();
					}
				}
			}
			if (version >= 4 && (Flags & 64) == 64) {
				Path = packet.Q();
			}
			// Bit 512 carries one value from version 5 and a second one from version 6.
			if (version >= 5 && (Flags & 512) == 512) {
				TimeFraction = packet.E();
				if (version >= 6) {
					TimeFractionExt = packet.E();
				}
			}
			if (version >= 6) {
				if ((Flags & 2048) == 2048) {
					Extension = packet.o();
				}
				if ((Flags & 4096) == 4096) {
					ExtensionName = packet.Q();
				}
				if ((Flags & 8192) == 8192) {
					ExtensionCount = packet.E();
				}
				if ((Flags & 16384) == 16384) {
					ExtensionValue = packet.Q();
				}
			}
			// Flags is int and HighBit is uint, so the & is done in long. A negative Flags
			// sign-extends and keeps bit 31, so the test is true exactly when Flags has its top
			// bit set. The count that follows gives pairs of values that are read and discarded; a
			// count of zero or less reads nothing.
			if ((Flags & HighBit) == HighBit) {
				int count = packet.E();
				for (int n = 0; n < count; n++) {
					packet.Q();
					packet.Q();
				}
			}
		}
		/// <summary>
		/// Writes the record for a given version. Flags is first cut down to the bits that version
		/// can carry, and that mask, not Flags, is what gets sent and what gates each field. Bits
		/// outside the version are neither announced nor written. No HighBit pairs or bit-32768
		/// field are written.
		/// </summary>
		public void WriteAttributes(SftpPacket packet, int version) {
			int mask = 0;
			// Masks by version: 15 keeps bits 1, 2, 4 and 8; 509 keeps 1, 4, 8, 16, 32, 64, 128
			// and 256; 1021 adds 512; 31741 also adds 2048, 4096, 8192 and 16384. Example: Flags
			// 1029 (1024+4+1) at version 6 writes 5, because 1024 is not in 31741.
			if (version >= 6) {
				mask = Flags & 31741;
			}
			else {
				if (version >= 5) {
					mask = Flags & 1021;
				}
				else {
					if (version >= 4) {
						mask = Flags & 509;
					}
					else {
						mask = Flags & 15;
					}
				}
			}
			packet.vq(mask);
			if (version >= 4) {
				// From version 4 the type field is written whatever bits the mask holds.
				packet.m(FileType);
			}
			if ((mask & 1) == 1) {
				packet.vL(AccessTime);
			}
			if (version < 4) {
				if ((mask & 2) == 2) {
					// Version 3 sends owner and group as numbers. Empty names are first replaced
					// by "0" in the fields themselves, then each is parsed with int.Parse. Text
					// that does not parse, such as "staff", is sent as 0 instead of failing.
					if (OwnerName.Length == 0) {
						OwnerName = "0";
					}
					if (GroupName.Length == 0) {
						GroupName = "0";
					}
					try {
						packet.vq(int.Parse(OwnerName));
					}
					catch (System.Exception e) {
						packet.vq(0);
					}
					try {
						packet.vq(int.Parse(GroupName));
					}
					catch (System.Exception e) {
						packet.vq(0);
					}
				}
			}
			else {
				if ((mask & 128) == 128) {
					packet.vB(OwnerName);
					packet.vB(GroupName);
				}
			}
			if ((mask & 4) == 4) {
				packet.vq(Permissions);
			}
			if (version < 4) {
				if ((mask & 8) == 8) {
					// Integer division undoes the read-side scaling and drops any remainder, so
					// 5999 becomes 5; the (int) cast keeps only the low 32 bits of the result.
					packet.vq((int)(Size / TimeScale));
					packet.vq((int)(AllocatedSize / TimeScale));
				}
			}
			else {
				if ((mask & 8) == 8) {
					packet.vL(Size / TimeScale);
					// Bit 256 follows each of these three fields with Uid, Gid and HardLinkCount
					// in turn, at the positions where the constructor reads the companion values.
					if ((mask & 256) == 256) {
						packet.vq(Uid);
					}
				}
				if ((mask & 16) == 16) {
					packet.vL(ChangeTime / TimeScale);
					if ((mask & 256) == 256) {
						packet.vq(Gid);
					}
				}
				if ((mask & 32) == 32) {
					packet.vL(AllocatedSize / TimeScale);
					if ((mask & 256) == 256) {
						packet.vq(HardLinkCount);
					}
				}
			}
			if (version >= 4 && (mask & 64) == 64) {
				packet.vB(Path);
			}
			if (version >= 5 && (mask & 512) == 512) {
				packet.vq(TimeFraction);
				if (version >= 6) {
					packet.vq(TimeFractionExt);
				}
			}
			if (version >= 6) {
				if ((mask & 2048) == 2048) {
					packet.m(Extension);
				}
				if ((mask & 4096) == 4096) {
					packet.vB(ExtensionName);
				}
				if ((mask & 8192) == 8192) {
					packet.vq(ExtensionCount);
				}
				if ((mask & 16384) == 16384) {
					packet.vB(ExtensionValue);
				}
			}
		}
		/// <summary>
		/// Builds a mode string in the byte buffer that ByteBufferHelper.EQ returns. Byte 0 becomes
		/// ASCII 'd' for a directory or 'l' for a symbolic link; the link test runs second, so it
		/// wins when both hold. Then bit runs from 256 down to 1, halving each step, over positions
		/// 1 to 9. Where Permissions lacks the bit, the byte becomes '-'; otherwise the buffer's
		/// own byte stays. Example: 420 (octal 644) clears positions 3, 5, 6, 8 and 9.
		/// </summary>
		public string GetModeString() {
			byte[] mode = ByteBufferHelper.EQ("");
			if (IsDirectory || GetFileType() == 2) {
				mode[0] = 100;
			}
			if (IsSymbolicLink || GetFileType() == 3) {
				mode[0] = 108;
			}
			int bit = 256;
			int position = 1;
			while (bit > 0) {
				if ((bit & Permissions) != bit) {
					mode[position] = 45;
				}
				bit /= 2;
				position++;
			}
			return ByteBufferHelper.EV(mode);
		}
		/// <summary>
		/// HighBit is bit 31 as a uint, and TimeScale is the factor for times and sizes. Both are
		/// public static and writable, so a change affects every instance's reads and writes.
		/// </summary>
		public static uint HighBit = 2147483648;
		public static long TimeScale = 1000;
		public int GetFlags() {
			return Flags;
		}
		public void SetFlags(int value) {
			Flags = value;
		}
		public long GetSize() {
			return Size;
		}
		public void SetSize(long value) {
			Size = value;
		}
		public int GetUid() {
			return Uid;
		}
		public void SetUid(int value) {
			Uid = value;
		}
		public string GetPath() {
			return Path;
		}
		public void SetPath(string value) {
			Path = value;
		}
		public long GetCreationTime() {
			return CreationTime;
		}
		public void SetCreationTime(long value) {
			CreationTime = value;
		}
		public int GetTimeFraction() {
			return TimeFraction;
		}
		public void SetTimeFraction(int value) {
			TimeFraction = value;
		}
		public int GetTimeFractionExt() {
			return TimeFractionExt;
		}
		public void SetTimeFractionExt(int value) {
			TimeFractionExt = value;
		}
		public long GetChangeTime() {
			return ChangeTime;
		}
		public void SetChangeTime(long value) {
			ChangeTime = value;
		}
		public int GetGid() {
			return Gid;
		}
		public void SetGid(int value) {
			Gid = value;
		}
		public long GetAccessTime() {
			return AccessTime;
		}
		public void SetAccessTime(long value) {
			AccessTime = value;
		}
		public int GetFileType() {
			return FileType;
		}
		public void SetFileType(int value) {
			FileType = value;
		}
		public string GetGroupName() {
			return GroupName;
		}
		public void SetGroupName(string value) {
			GroupName = value;
		}
		public bool HasDirectoryFlag() {
			return IsDirectory;
		}
		public bool HasSymbolicLinkFlag() {
			return IsSymbolicLink;
		}
		public int GetExtensionCount() {
			return ExtensionCount;
		}
		public void SetExtensionCount(int value) {
			ExtensionCount = value;
		}
		public string GetExtensionValue() {
			return ExtensionValue;
		}
		public void SetExtensionValue(string value) {
			ExtensionValue = value;
		}
		public string GetExtensionName() {
			return ExtensionName;
		}
		public void SetExtensionName(string value) {
			ExtensionName = value;
		}
		public long GetAllocatedSize() {
			return AllocatedSize;
		}
		public void SetAllocatedSize(long value) {
			AllocatedSize = value;
		}
		public int GetHardLinkCount() {
			return HardLinkCount;
		}
		public void SetHardLinkCount(int value) {
			HardLinkCount = value;
		}
		public string GetOwnerName() {
			return OwnerName;
		}
		public void SetOwnerName(string value) {
			OwnerName = value;
		}
		public int GetPermissions() {
			return Permissions;
		}
		public void SetPermissions(int value) {
			Permissions = value;
		}
		/// <summary>
		/// Formats Permissions in base 8: 493 gives "755".
		/// </summary>
		public string GetPermissionsOctal() {
			return System.Convert.ToString(Permissions, 8);
		}
		/// <summary>
		/// When EW reports true for the text, Permissions becomes 0. Otherwise Convert.ToInt32
		/// parses it as octal, so "755" gives 493, and text containing 8 or 9 throws
		/// FormatException.
		/// </summary>
		public void SetPermissionsOctal(string value) {
			if (ByteBufferHelper.EW(value)) {
				Permissions = 0;
			}
			else {
				Permissions = System.Convert.ToInt32(value, 8);
			}
		}
		public int GetExtension() {
			return Extension;
		}
		public void SetExtension(int value) {
			Extension = value;
		}
		/// <summary>
		/// MemberwiseClone copies every instance field. All of them are value types or immutable
		/// strings, so changing the copy leaves the original untouched.
		/// </summary>
		public object Clone() {
			return MemberwiseClone();
		}
	}
}
namespace App.Cryptography {
	/// <summary>
	/// Holds server-wide SSH settings. k reads and applies them as named settings, and T copies
	/// them into each connection built for an accepted socket. A channel table keyed by channel id
	/// is kept in step by the open, close and disconnect callbacks. Events go on to the owner when
	/// it implements ISshComponent.
	/// </summary>
	internal class SshServer : ConnectionEngine {
		private string[] keyExchangeAlgorithms = KexAlgorithms.bcd;
		private string[] publicKeyAlgorithms = KexAlgorithms.U;
		private string[] encryptionAlgorithms = KexAlgorithms.p;
		private string[] macAlgorithms = KexAlgorithms.bce;
		private string[] compressionAlgorithms = KexAlgorithms.k;
		private CertificateData hostKey = null;
		/// <summary>
		/// Maps channel id to ISubsystemHandler. OpenChannel and OnChannelOpened add entries;
		/// OnChannelClosed and V remove them.
		/// </summary>
		private System.Collections.Hashtable channels = new System.Collections.Hashtable();
		private string serverVersion = "";
		private string authMethods = "password,publickey";
		private bool shutdownOnEof = false;
		/// <summary>
		/// 1073741824 is 2^30.
		/// </summary>
		private long keyRenegotiationThreshold = 1073741824;
		private ObjectList extraBanners = new ObjectList();
		private string serverBanner = "";
		private int gssapiFlags = 0;
		private string kerberosSpn = "";
		private bool logDebug = false;
		private ISshComponent component = null;
		private int maxAuthAttempts = 3;
		private bool utf8Auth = true;
		private int keepAliveInterval = 0;
		private int keepAliveCountMax = 5;
		private int logLevel = 1;
		/// <summary>
		/// Patterns that SetServerVersion checks every version string against. InitializeDefaults
		/// does not reset them.
		/// </summary>
		private string versionPattern = "*SSH-1.99-*,*SSH-2.0-*";
		/// <summary>
		/// Keeps the owner as component only when it implements ISshComponent; otherwise the
		/// callbacks below do only their own table bookkeeping.
		/// </summary>
		public SshServer(object owner, object parent) : base(owner, parent) {
			if (owner is ISshComponent) {
				component = (ISshComponent)owner;
			}
			InitializeDefaults();
		}
		/// <summary>
		/// Restores defaults; runs from the constructor and from iM. The version string is set
		/// last, through SetServerVersion, so it is checked against versionPattern, which stays as
		/// last set. A pattern that rejects the default makes this throw SshException 1002 after
		/// the other fields are reset. Uz(60) goes through the override below and passes its check.
		/// </summary>
		private void InitializeDefaults() {
			channels = new System.Collections.Hashtable();
			keyExchangeAlgorithms = KexAlgorithms.bcd;
			publicKeyAlgorithms = KexAlgorithms.U;
			encryptionAlgorithms = KexAlgorithms.p;
			macAlgorithms = KexAlgorithms.bce;
			compressionAlgorithms = KexAlgorithms.k;
			hostKey = null;
			serverVersion = "";
			authMethods = "password,publickey";
			shutdownOnEof = false;
			keyRenegotiationThreshold = 1073741824;
			extraBanners = new ObjectList();
			serverBanner = "";
			gssapiFlags = 0;
			kerberosSpn = "";
			maxAuthAttempts = 3;
			utf8Auth = true;
			logLevel = 1;
			Ux(22);
			Uz(60);
			SetServerVersion("SSH-2.0-RaldaRix Daemon 2020");
		}
		public bool GetUtf8AuthEnabled() {
			return utf8Auth;
		}
		public CertificateData GetHostKey() {
			return hostKey;
		}
		public string[] GetCompressionAlgorithms() {
			return compressionAlgorithms;
		}
		public string[] GetEncryptionAlgorithms() {
			return encryptionAlgorithms;
		}
		public string[] GetKeyExchangeAlgorithms() {
			return keyExchangeAlgorithms;
		}
		public string[] GetMacAlgorithms() {
			return macAlgorithms;
		}
		/// <summary>
		/// Chooses the host key algorithms to offer. Without a host key, the configured list is
		/// returned as is. With one, hostKey.vZ() and, for values 3 and 4, the curve index B pick a
		/// candidate set; for the other values qS decides whether the x509v3 name joins. The
		/// configured list is then filtered to those candidates, keeping its order. Example: vZ 1,
		/// qS false and a configured list of ssh-ed25519, ssh-rsa yields ssh-rsa only.
		/// </summary>
		public string[] GetHostKeyAlgorithms() {
			string[] supported = null;
			if (hostKey != null) {
				if (hostKey.vZ() == 1) {
					if (hostKey.qS()) {
						supported = new string[]{"ssh-rsa"};
					}
					else {
						supported = new string[]{"ssh-rsa","x509v3-sign-rsa"};
					}
				}
				else {
					if (hostKey.vZ() == 3) {
						// A B value outside those tested leaves supported null, so the configured
						// list is returned unfiltered; the same holds for vZ 4.
						CngKeyData keyData = (CngKeyData)SshSessionBase.GetKeyParameters(hostKey, false);
						if (keyData.B == 0) {
							supported = new string[]{"ecdsa-sha2-nistp256"};
						}
						else {
							if (keyData.B == 1) {
								supported = new string[]{"ecdsa-sha2-nistp384"};
							}
							else {
								if (keyData.B == 2) {
									supported = new string[]{"ecdsa-sha2-nistp521"};
								}
							}
						}
					}
					else {
						if (hostKey.vZ() == 4) {
							CngKeyData keyData = (CngKeyData)SshSessionBase.GetKeyParameters(hostKey, false);
							if (keyData.B == 3) {
								supported = new string[]{"ssh-ed25519"};
							}
							else {
								if (keyData.B == 4) {
									supported = new string[]{"ssh-ed448"};
								}
							}
						}
						else {
							// Any vZ value other than 1, 3 or 4 takes the DSA names.
							if (hostKey.qS()) {
								supported = new string[]{"ssh-dss"};
							}
							else {
								supported = new string[]{"ssh-dss","x509v3-sign-dss"};
							}
						}
					}
				}
			}
			if (supported == null) {
				return publicKeyAlgorithms;
			}
			ObjectList matching = new ObjectList();
			for (int index = 0; index < publicKeyAlgorithms.Length; index++) {
				string algorithm = publicKeyAlgorithms[index];
				if (ByteBufferHelper.I((object[])supported, algorithm) >= 0) {
					matching.Add(algorithm);
				}
			}
			// If filtering leaves nothing, the candidate set itself is returned, so a recognised
			// key never yields an empty offer, even when it holds names the configured list left
			// out.
			if (matching.m() > 0) {
				string[] result = new string[matching.m()];
				for (int position = 0; position < matching.m(); position++) {
					result[position] = (string)matching.c(position);
				}
				return result;
			}
			return supported;
		}
		/// <summary>
		/// These joiners give the comma-separated text that k's query branches return.
		/// </summary>
		public string GetCompressionList() {
			return ByteBufferHelper.H(",", GetCompressionAlgorithms());
		}
		public string GetEncryptionList() {
			return ByteBufferHelper.H(",", GetEncryptionAlgorithms());
		}
		public string GetKeyExchangeList() {
			return ByteBufferHelper.H(",", GetKeyExchangeAlgorithms());
		}
		public string GetMacList() {
			return ByteBufferHelper.H(",", GetMacAlgorithms());
		}
		public string GetHostKeyAlgorithmList() {
			return ByteBufferHelper.H(",", GetHostKeyAlgorithms());
		}
		public int GetKeepAliveInterval() {
			return keepAliveInterval;
		}
		public int GetKeepAliveCountMax() {
			return keepAliveCountMax;
		}
		public string GetKerberosSpn() {
			return serverBanner;
		}
		public void SetServerBanner(string value) {
			serverBanner = (value != null)?value : "";
		}
		public ObjectList GetExtraBanners() {
			return extraBanners;
		}
		public int GetGssapiFlags() {
			return gssapiFlags;
		}
		public void SetGssapiFlags(int value) {
			gssapiFlags = value;
		}
		/// <summary>
		/// Returns kerberosSpn; the KerberosSPN query reads it through here, and T passes it to
		/// SetBanner.
		/// </summary>
		public override string iC() {
			return kerberosSpn;
		}
		public void SetKerberosSpn(string value) {
			kerberosSpn = value;
		}
		public override int Ux() {
			return logLevel;
		}
		public override void Uh(int value) {
			logLevel = value;
		}
		public bool IsLogDebugEnabled() {
			return logDebug;
		}
		public void SetKeyRenegotiationThreshold(long value) {
			keyRenegotiationThreshold = value;
		}
		public long GetKeyRenegotiationThreshold() {
			return keyRenegotiationThreshold;
		}
		/// <summary>
		/// Runs the base reset first, then this class's defaults.
		/// </summary>
		public override void iM() {
			base.iM();
			InitializeDefaults();
		}
		/// <summary>
		/// Named setting handler layered on the base one. Each name matched here has two branches:
		/// when setting.m() is true the current value is returned as text; otherwise the value is
		/// applied and control falls through to the final empty-string return. Names not matched go
		/// to base.k, whose result is returned. Booleans are rendered by string.Concat as "True" or
		/// "False".
		/// </summary>
		protected internal override string k(SettingReader setting) {
			if (setting.v("ServerSSHVersion") || setting.v("ServerSSHVersionString")) {
				if (setting.m()) {
					return GetServerVersion();
				}
				else {
					SetServerVersion(setting.p());
				}
			}
			else {
				if (setting.v("ShutdownChannelOutputOnEOF") || setting.v("ShutdownChannelOnEOF")) {
					if (setting.m()) {
						return string.Concat(shutdownOnEof);
					}
					else {
						shutdownOnEof = setting.H();
					}
				}
				else {
					if (setting.v("SSHEncryptionAlgorithms")) {
						if (setting.m()) {
							return GetEncryptionList();
						}
						else {
							SetEncryptionAlgorithms(setting.p());
						}
					}
					else {
						if (setting.v("SSHMacAlgorithms")) {
							if (setting.m()) {
								return GetMacList();
							}
							else {
								SetMacAlgorithms(setting.p());
							}
						}
						else {
							if (setting.v("SSHCompressionAlgorithms")) {
								if (setting.m()) {
									return GetCompressionList();
								}
								else {
									SetCompressionAlgorithms(setting.p());
								}
							}
							else {
								if (setting.v("SSHKeyExchangeAlgorithms")) {
									if (setting.m()) {
										return GetKeyExchangeList();
									}
									else {
										SetKeyExchangeAlgorithms(setting.p());
									}
								}
								else {
									if (setting.v("SSHPublicKeyAlgorithms")) {
										if (setting.m()) {
											return GetHostKeyAlgorithmList();
										}
										else {
											SetPublicKeyAlgorithms(setting.p());
										}
									}
									else {
										if (setting.v("GSSAPIMechanisms")) {
											if (setting.m()) {
												return string.Concat(GetGssapiFlags());
											}
											else {
												SetGssapiFlags(setting.K());
											}
										}
										else {
											if (setting.v("KerberosSPN")) {
												if (setting.m()) {
													return iC();
												}
												else {
													SetKerberosSpn(setting.p());
												}
											}
											else {
												if (setting.v("LogDebug")) {
													if (setting.m()) {
														return string.Concat(logDebug);
													}
													else {
														logDebug = setting.H();
													}
												}
												else {
													if (setting.v("LogSSHPackets")) {
														if (setting.m()) {
															return string.Concat(logLevel>1);
														}
														else {
															// Setting this true raises logLevel to 3; setting it
															// false caps logLevel at 1 without raising a lower
															// value. Example: 3 set false becomes 1, and 0 stays
															// 0. The query reports whether logLevel is above 1.
															if (setting.H()) logLevel = 3; else logLevel = (logLevel<1)?logLevel : 1;
														}
													}
													else {
														if (setting.v("LogSSHPacketsBytes")) {
															if (setting.m()) {
																return string.Concat(logLevel>2);
															}
															else {
																// Same rule with a cap of 2: 3 set false becomes 2,
																// so the LogSSHPackets query still reads True. The
																// query here reports logLevel above 2.
																if (setting.H()) logLevel = 3; else logLevel = (logLevel<2)?logLevel : 2;
															}
														}
														else {
															if (setting.v("KeyRenegotiationThreshold")) {
																if (setting.m()) {
																	return string.Concat(GetKeyRenegotiationThreshold());
																}
																else {
																	SetKeyRenegotiationThreshold(setting.x());
																}
															}
															else {
																if (setting.v("MaxAuthAttempts")) {
																	if (setting.m()) {
																		return string.Concat(maxAuthAttempts);
																	}
																	else {
																		maxAuthAttempts = setting.K();
																	}
																}
																else {
																	if (setting.v("UserAuthBanner")) {
																		// These two settings look up a connection with
																		// F(setting.n()). When that gives null, neither
																		// query nor change happens and the empty string is
																		// returned.
																		SshServerConnection connection = (SshServerConnection)F(setting.n());
																		if (connection != null) {
																			if (setting.m()) {
																				return connection.GetAuthMessage();
																			}
																			else {
																				connection.SetCompressionAlgorithms(setting.p());
																			}
																		}
																	}
																	else {
																		if (setting.v("KeyboardInteractivePrompts")) {
																			SshServerConnection connection = (SshServerConnection)F(setting.n());
																			if (connection != null) {
																				if (setting.m()) {
																					return connection.GetCompressionAlgorithms();
																				}
																				else {
																					connection.ParseOptions(setting.p());
																				}
																			}
																		}
																		else {
																			// Needs setting.n() to be non-empty as judged by EW;
																			// otherwise the name falls through the later checks
																			// to base.k. An id missing from channels makes
																			// GetChannel throw SshException 1021.
																			if (setting.v("AcceptData") && !ByteBufferHelper.EW(setting.n())) {
																				if (setting.m()) {
																					return string.Concat(GetChannel(setting.n()).mv());
																				}
																				else {
																					GetChannel(setting.n()).G(setting.H());
																				}
																			}
																			else {
																				if (setting.v("Utf8Auth")) {
																					if (setting.m()) {
																						return string.Concat(utf8Auth);
																					}
																					else {
																						utf8Auth = setting.H();
																					}
																				}
																				else {
																					if (setting.v("SSHKeepAliveInterval")) {
																						if (setting.m()) {
																							return string.Concat(keepAliveInterval);
																						}
																						else {
																							keepAliveInterval = setting.K();
																						}
																					}
																					else {
																						if (setting.v("SSHKeepAliveCountMax")) {
																							if (setting.m()) {
																								return string.Concat(keepAliveCountMax);
																							}
																							else {
																								keepAliveCountMax = setting.K();
																							}
																						}
																						else {
																							if (setting.v("LogLevel")) {
																								if (setting.m()) {
																									return string.Concat(logLevel);
																								}
																								else {
																									logLevel = setting.K();
																								}
																							}
																							else {
																								if (setting.v("SSHVersionPattern")) {
																									// The query returns early. Otherwise e() supplies
																									// the new pattern, which only later SetServerVersion
																									// calls use.
																									if (setting.m()) return versionPattern;
																									versionPattern = setting.e();
																								}
																								else {
																									return base.k(setting);
																								}
																							}
																						}
																					}
																				}
																			}
																		}
																	}
																}
															}
														}
													}
												}
											}
										}
									}
								}
							}
						}
					}
				}
			}
			return "";
		}
		public string GetServerVersion() {
			return serverVersion;
		}
		/// <summary>
		/// A string that does not match versionPattern throws SshException 1002 and leaves the old
		/// value; a matching one is stored and handed to every connection T builds afterward.
		/// </summary>
		public void SetServerVersion(string value) {
			if (!SshSessionBase.MatchesVersionPattern(value, versionPattern)) {
				string message = "Unrecognized remote SSH version string format: " + value;
				throw(new SshException(1002, message));
			}
			serverVersion = value;
		}
		public string GetAuthenticationMethods() {
			return authMethods;
		}
		public void SetAuthenticationMethods(string value) {
			authMethods = value;
		}
		/// <summary>
		/// Negative values throw SshException 202; zero is accepted.
		/// </summary>
		public override void Uz(int value) {
			if (value < 0) {
				throw(new SshException(202, "DefaultTimeout must be a positive value."));
			}
			base.Uz(value);
		}
		public void SetHostKey(CertificateData key) {
			hostKey = key;
		}
		/// <summary>
		/// Each comma list is split by ByteBufferHelper.W and passed to the matching array setter,
		/// where a KexAlgorithms method produces the array that is stored.
		/// </summary>
		public void SetCompressionAlgorithms(string value) {
			SetCompressionArray(ByteBufferHelper.W(value, ",", true));
		}
		public void SetEncryptionAlgorithms(string value) {
			SetEncryptionArray(ByteBufferHelper.W(value, ",", true));
		}
		public void SetKeyExchangeAlgorithms(string value) {
			SetKeyExchangeArray(ByteBufferHelper.W(value, ",", true));
		}
		public void SetMacAlgorithms(string value) {
			SetMacArray(ByteBufferHelper.W(value, ",", true));
		}
		public void SetPublicKeyAlgorithms(string value) {
			SetPublicKeyArray(ByteBufferHelper.W(value, ",", true));
		}
		public void SetCompressionArray(string[] values) {
			compressionAlgorithms = KexAlgorithms.j(values);
		}
		public void SetEncryptionArray(string[] values) {
			encryptionAlgorithms = KexAlgorithms.X(values);
		}
		public void SetKeyExchangeArray(string[] values) {
			keyExchangeAlgorithms = KexAlgorithms.m(values);
		}
		public void SetMacArray(string[] values) {
			macAlgorithms = KexAlgorithms.E(values);
		}
		public void SetPublicKeyArray(string[] values) {
			publicKeyAlgorithms = KexAlgorithms.v(values);
		}
		public System.Collections.Hashtable GetChannels() {
			return channels;
		}
		/// <summary>
		/// Returns at once when value equals base.o(). When value is true, a host key must be set
		/// and report vx() true; otherwise SshException 1301 is thrown before the base call, so
		/// nothing changes.
		/// </summary>
		public override void Uk(bool value) {
			if (value == base.o()) {
				return;
			}
			if (value) {
				if (hostKey == null || !hostKey.vx()) {
					throw(new SshException(1301, "No server certificate specified or no private key found."));
				}
			}
			base.Uk(value);
		}
		/// <summary>
		/// An unknown id throws SshException 1021 rather than returning null, so every caller below
		/// throws for a stale id.
		/// </summary>
		public ISubsystemHandler GetChannel(string channelId) {
			if (!channels.ContainsKey(channelId)) {
				throw(new SshException(1021, "Invalid channel id."));
			}
			return (ISubsystemHandler)ThreadHelper.n(channels, channelId);
		}
		/// <summary>
		/// Calls mu and then mD on the channel; OnChannelEof calls this when shutdownOnEof is set.
		/// </summary>
		public void ResetChannel(string channelId) {
			ISubsystemHandler channel = GetChannel(channelId);
			channel.mu();
			channel.mD();
		}
		public byte[] ProtectData(byte[] data, string value) {
			return PacketEncoding.l(data, value);
		}
		public string UnprotectData(byte[] data, string value) {
			return PacketEncoding.E(data, value);
		}
		public byte[] ProtectDataWithKey(byte[] data, string value, string key) {
			return PacketEncoding.P(data, value, key);
		}
		public void SendChannelData(string channelId, byte[] data) {
			ISubsystemHandler channel = GetChannel(channelId);
			channel.I(data);
		}
		/// <summary>
		/// The id's form picks the target. Without a '.', it is treated as a connection id and data
		/// follows the packet built from type. With a '.', it is a channel id, and channel.mm() is
		/// written before data. Both paths pass whether qa() is 0 as the last argument.
		/// </summary>
		public void SendRequest(string id, int type, byte[] data) {
			SftpPacket packet = SshSessionBase.CreatePacket((byte)type);
			if (id.IndexOf('.') == -1) {
				SshServerConnection connection = (SshServerConnection)F(id);
				packet.W(data);
				connection.SendPacketInternal(packet, false, ((ITimeoutSettings)this).qa() == 0);
			}
			else {
				ISubsystemHandler channel = GetChannel(id);
				packet.vq(channel.mm());
				packet.W(data);
				channel.E(packet, false, ((ITimeoutSettings)this).qa() == 0);
			}
		}
		public void CloseConnection(string connectionId) {
			SshServerConnection connection = (SshServerConnection)F(connectionId);
			if (connection != null) {
				connection.StartKeyExchange();
			}
		}
		/// <summary>
		/// Has the connection allocate and send the open for a channel of the given type, registers
		/// the channel under its N() id and returns that id. An unknown connection id throws
		/// SshException 1021.
		/// </summary>
		public string OpenChannel(string connectionId, string channelType) {
			SshServerConnection connection = (SshServerConnection)F(connectionId);
			if (connection != null) {
				ISubsystemHandler channel = connection.AllocateChannel(channelType);
				connection.SendChannelOpen(channel, null);
				ThreadHelper.t(channels, channel.N(), channel);
				return channel.N();
			}
			else {
				throw(new SshException(1021, "Invalid connection id."));
			}
		}
		/// <summary>
		/// Builds the connection for a newly accepted socket and copies the server's current
		/// settings into it. The host key algorithm list comes from GetHostKeyAlgorithms, so it
		/// reflects the key set at this moment. When qq() is non-empty, K receives it joined to the
		/// connection id with '_'.
		/// </summary>
		protected internal override SocketSessionBase T(System.Net.Sockets.Socket socket, string connectionId) {
			SshServerConnection connection = new SshServerConnection(this, socket, connectionId);
			connection.SetLocalCertificate(hostKey);
			connection.ApplyCompressionList(GetCompressionAlgorithms());
			connection.ApplyEncryptionList(GetEncryptionAlgorithms());
			connection.ApplyKeyExchangeList(GetKeyExchangeAlgorithms());
			connection.ApplyMacList(GetMacAlgorithms());
			connection.ApplyHostKeyList(GetHostKeyAlgorithms());
			connection.SetRemoteVersionString(serverVersion);
			connection.SetFlags(GetGssapiFlags());
			connection.SetBanner(iC());
			connection.I("LogDebug=" + IsLogDebugEnabled());
			connection.SetLogLevel(Ux());
			connection.SetUsername(GetAuthenticationMethods());
			connection.SetKeyRenegotiationThreshold(GetKeyRenegotiationThreshold());
			connection.SetMaxAuthAttempts(maxAuthAttempts);
			connection.SetKeepAliveInterval(GetKeepAliveInterval());
			connection.SetKeepAliveCountMax(GetKeepAliveCountMax());
			if (((ITimeoutSettings)this).qq().Length > 0) connection.K(((ITimeoutSettings)this).qq() + "_" + connectionId);
			return connection;
		}
		/// <summary>
		/// After the base tick, and only when keep-alive is enabled server-wide, each connection
		/// with a positive interval of its own gets OnTimerTick. agk is cloned first because a
		/// Hashtable enumerator throws InvalidOperationException if the table changes during the
		/// loop. Null entries are skipped.
		/// </summary>
		internal override void UR(int tick) {
			base.UR(tick);
			if (keepAliveInterval > 0) {
				System.Collections.Hashtable snapshot = (System.Collections.Hashtable)agk.Clone();
				System.Collections.IEnumerator enumerator = ThreadHelper.r(snapshot);
				while (enumerator.MoveNext()) {
					SshServerConnection connection = (SshServerConnection)ThreadHelper.n(snapshot, enumerator.Current);
					if (connection != null && connection.GetKeepAliveInterval() > 0) {
						connection.OnTimerTick(tick);
					}
				}
			}
		}
		/// <summary>
		/// The cast means any item that is not an SshServerConnection throws InvalidCastException.
		/// </summary>
		protected internal override void ig(object item) {
			SshServerConnection connection = (SshServerConnection)item;
			connection.ResetForReconnect();
		}
		/// <summary>
		/// The handler answers by writing into accept; with no component, the array keeps whatever
		/// the caller put there.
		/// </summary>
		protected internal override void M(string host, int port, bool[] accept) {
			if (component != null) {
				component.FireConnectionRequest(host, port, accept);
			}
		}
		/// <summary>
		/// With shutdownOnEof set, the channel is reset before the event fires, and a channel id no
		/// longer registered makes ResetChannel throw SshException 1021.
		/// </summary>
		public virtual void OnChannelEof(string connectionId, string channelId) {
			if (shutdownOnEof) {
				ResetChannel(channelId);
			}
			if (component != null) {
				component.FireSSHChannelEOF(connectionId, channelId);
			}
		}
		/// <summary>
		/// accept, partialSuccess and availableMethods are arrays the handler writes its answers
		/// into.
		/// </summary>
		public virtual void OnUserAuthRequest(string connectionId, string user, string service, string authMethod, string authParam, bool[] accept, bool[] partialSuccess, string[] availableMethods, string keyAlgorithm) {
			if (component != null) {
				component.FireSSHUserAuthRequest(connectionId, user, service, authMethod, authParam, accept, partialSuccess, availableMethods, keyAlgorithm);
			}
		}
		public virtual void OnChannelOpenRequest(string connectionId, string channelId, string service, byte[] parameters, bool[] accept) {
			if (component != null) {
				component.FireSSHChannelOpenRequest(connectionId, channelId, service, parameters, accept);
			}
		}
		public virtual void OnChannelDataIn(string connectionId, string channelId, byte[] data) {
			if (component != null) {
				component.FireSSHChannelDataIn(connectionId, channelId, data);
			}
		}
		public virtual void OnChannelRequest(string connectionId, string channelId, string requestType, byte[] packet, bool[] success) {
			if (component != null) {
				component.FireSSHChannelRequest(connectionId, channelId, requestType, packet, success);
			}
		}
		public virtual void OnChannelRequested(string connectionId, string channelId, string requestType, byte[] packet) {
			if (component != null) {
				component.FireSSHChannelRequested(connectionId, channelId, requestType, packet);
			}
		}
		public virtual void OnServiceRequest(string connectionId, string service, bool[] accept) {
			if (component != null) {
				component.FireSSHServiceRequest(connectionId, service, accept);
			}
		}
		public virtual void OnChannelReadyToSend(string connectionId, string channelId) {
			if (component != null) {
				component.FireSSHChannelReadyToSend(connectionId, channelId);
			}
		}
		public virtual void OnStatus(string connectionId, string message) {
			if (component != null) {
				component.FireSSHStatus(connectionId, message);
			}
		}
		public virtual void OnLog(string connectionId, int level, string message, string logType) {
			if (component != null) {
				component.FireLog(connectionId, level, message, logType);
			}
		}
		/// <summary>
		/// Removes the channel before firing, so a handler that calls GetChannel with this id gets
		/// SshException 1021.
		/// </summary>
		public virtual void OnChannelClosed(string connectionId, ISubsystemHandler channel) {
			channels.Remove(channel.N());
			if (component != null) {
				component.FireSSHChannelClosed(connectionId, channel.N());
			}
		}
		/// <summary>
		/// Registers before firing, so a handler can already find the channel with GetChannel.
		/// </summary>
		public virtual void OnChannelOpened(string connectionId, ISubsystemHandler channel) {
			ThreadHelper.t(channels, channel.N(), channel);
			if (component != null) {
				component.FireSSHChannelOpened(connectionId, channel.N());
			}
		}
		protected internal override void T(string connectionId, int statusCode, string description) {
			if (component != null) {
				component.FireConnected(connectionId, statusCode, description);
			}
		}
		/// <summary>
		/// Drops from the server table every channel the connection still lists, skipping null
		/// entries, and only then fires the event, so those ids no longer resolve through
		/// GetChannel.
		/// </summary>
		protected internal override void V(string connectionId, int statusCode, string description) {
			SshServerConnection connection = (SshServerConnection)(object)F(connectionId);
			System.Collections.ICollection connectionChannels = connection.GetChannels().Values;
			System.Collections.IEnumerator enumerator = ThreadHelper.G(connectionChannels);
			while (enumerator.MoveNext()) {
				ISubsystemHandler channel = (ISubsystemHandler)enumerator.Current;
				if (channel != null) {
					channels.Remove(channel.N());
				}
			}
			if (component != null) {
				component.FireDisconnected(connectionId, statusCode, description);
			}
		}
		/// <summary>
		/// Empty virtual hooks; overrides supply behaviour, and here port and accept are left as
		/// passed.
		/// </summary>
		public virtual void OnPortForwardRequest(string connectionId, string address, int[] port, bool[] accept) {
		}
		public virtual void OnPortForwardData(string connectionId, string address, int port) {
		}
	}
}
