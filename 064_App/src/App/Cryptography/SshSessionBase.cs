/*
 * Runs the SSH binary packet layer and connection layer over a socket session. It exchanges
 * identification strings, negotiates algorithms through KEXINIT, derives keys from the exchange
 * hash, frames outgoing packets with padding, MAC, encryption and optional zlib compression, and
 * reassembles incoming bytes into packets. OnDataReceived drives a state machine (processState)
 * that decrypts, verifies and inflates each packet and hands it to ProcessPacket; packets that
 * method declines go to packetQueue, where ReceivePacket and WaitForPacketMatch take them. Every
 * send goes through SendPacketInternal, which serializes senders with sendInProgress under the
 * lock zs and holds ordinary packets until keyExchangeState is 4. Channels are kept in the
 * channels table keyed by their local id as a string, and non-blocking sends that stall are
 * tracked with the ChannelBlocked* bits and pendingSendBuffer.
 */
using System;
using System.Collections;
using System.Net.Sockets;
using System.Security.Cryptography;

namespace App.Cryptography {
	
	internal abstract class SshSessionBase : SocketSessionBase {

		/// <summary>
		/// Message numbers compared with the first byte of a received payload (GetMessageType) and
		/// mapped back to names by DescribePacket; changing one changes both dispatch and logging.
		/// </summary>
		private const byte SSH_MSG_DISCONNECT = 1;
		private const byte SSH_MSG_IGNORE = 2;
		private const byte SSH_MSG_UNIMPLEMENTED = 3;
		private const byte SSH_MSG_DEBUG = 4;
		private const byte SSH_MSG_SERVICE_REQUEST = 5;
		private const byte SSH_MSG_SERVICE_ACCEPT = 6;
		private const byte SSH_MSG_KEXINIT = 20;
		private const byte SSH_MSG_NEWKEYS = 21;
		private const byte SSH_MSG_KEXDH_INIT = 30;
		private const byte SSH_MSG_KEXDH_REPLY = 31;
		private const byte SSH_MSG_KEX_DH_GEX_INIT = 32;
		private const byte SSH_MSG_KEX_DH_GEX_REPLY = 33;
		private const byte SSH_MSG_KEX_DH_GEX_REQUEST = 34;
		private const byte SSH_MSG_USERAUTH_REQUEST = 50;
		private const byte SSH_MSG_USERAUTH_FAILURE = 51;
		private const byte SSH_MSG_USERAUTH_SUCCESS = 52;
		private const byte SSH_MSG_USERAUTH_BANNER = 53;
		private const byte SSH_MSG_USERAUTH_PK_OK = 60;
		private const byte SSH_MSG_USERAUTH_INFO_RESPONSE = 61;
		private const byte SSH_MSG_USERAUTH_GSSAPI_COMPLETE = 63;
		private const byte SSH_MSG_USERAUTH_GSSAPI_ERROR = 64;
		private const byte SSH_MSG_USERAUTH_GSSAPI_ERRTOK = 65;
		private const byte SSH_MSG_USERAUTH_GSSAPI_MIC = 66;
		private const byte SSH_MSG_GLOBAL_REQUEST = 80;
		private const byte SSH_MSG_REQUEST_SUCCESS = 81;
		private const byte SSH_MSG_REQUEST_FAILURE = 82;
		private const byte SSH_MSG_CHANNEL_OPEN = 90;
		private const byte SSH_MSG_CHANNEL_OPEN_CONFIRMATION = 91;
		private const byte SSH_MSG_CHANNEL_OPEN_FAILURE = 92;
		private const byte SSH_MSG_CHANNEL_WINDOW_ADJUST = 93;
		private const byte SSH_MSG_CHANNEL_DATA = 94;
		private const byte SSH_MSG_CHANNEL_EXTENDED_DATA = 95;
		private const byte SSH_MSG_CHANNEL_EOF = 96;
		private const byte SSH_MSG_CHANNEL_CLOSE = 97;
		private const byte SSH_MSG_CHANNEL_REQUEST = 98;
		private const byte SSH_MSG_CHANNEL_SUCCESS = 99;
		private const byte SSH_MSG_CHANNEL_FAILURE = 100;

		/// <summary>
		/// Bit flags that SendChannelRange, SendEncryptedBytes and SendChannelRange's error
		/// handling OR into the value read with channel.mb() and stored with channel.K();
		/// ApplyChannelFlush clears the socket or rekey bit and OnChannelEof clears the window bit,
		/// after which a channel whose ma() is true gets OnChannelReady.
		/// </summary>
		private const int ChannelBlockedWindow = 1;
		private const int ChannelBlockedRekey = 2;
		private const int ChannelBlockedSocket = 4;

		/// <summary>
		/// resetConnection runs before the OnSessionReady hook so the override sees default
		/// settings; because the hook is virtual and called from this constructor, a subclass
		/// override runs before the subclass constructor body.
		/// </summary>
		public SshSessionBase(object caller, Socket sock, object socketclient) : base(caller, sock, socketclient) {
		    resetConnection();
			OnSessionReady();
		}

		/// <summary>
		/// Used by SendDhValue to transmit the public Diffie-Hellman value computed from
		/// dhGenerator, dhPrivate and dhPrime.
		/// </summary>
		public abstract void SendMpInt(BigNumber newVarp);

		public abstract void ReceiveMpInt(BigNumber newVarq);

		public abstract void SendBytes(byte[] newData);

		public abstract void ReceiveBytes(byte[] newData);

		/// <summary>
		/// Called by ExchangeVersions with the exact string it is about to send as the local
		/// identification.
		/// </summary>
		public abstract void SetLocalVersion(string newData);

		/// <summary>
		/// Receives everything ExchangeVersions read from the peer up to and including the
		/// identification line, banner lines joined with CRLF.
		/// </summary>
		public abstract void SetRemoteVersion(string newData);

		public abstract string GetHostKeyName();

		/// <summary>
		/// SendAlgorithmList passes the KEXINIT packet from offset 5 onward here before sending it,
		/// so the override sees the same bytes that go on the wire.
		/// </summary>
		public abstract void SetEncryptionIv(byte[] newData);

		/// <summary>
		/// Called at the start of ReadAlgorithmList with packet.m(), before the 16-byte cookie
		/// field is skipped.
		/// </summary>
		public abstract void SetCookie(byte[] newData);

		/// <summary>
		/// Runs first in ComputeExchangeHash, before any of the hashed fields are read, so an
		/// override can still fill them in.
		/// </summary>
		public abstract void OnKeyExchangeStart();

		/// <summary>
		/// Called from the NEWKEYS handler only when sendLocalKeysAfterRemote is true;
		/// OnNewKeysSent is always called there first.
		/// </summary>
		protected internal abstract void OnNewKeysReceived();

		protected internal abstract void OnNewKeysSent();

		/// <summary>
		/// Receives the local list first and the remote list second; returning null makes
		/// NegotiateOrFail throw error 1003. FindMatchingAlgorithm is a ready-made
		/// client-preference implementation.
		/// </summary>
		protected internal abstract string NegotiateAlgorithm(string[] clientAlgList, string[] serverAlgList);

		protected internal abstract void OnChannelClosed(ISubsystemHandler channel);

		protected internal abstract void OnChannelData(ISubsystemHandler channel, SftpPacket packet);

		/// <summary>
		/// accept is a one-element array used as an out parameter; HandleChannelOpen confirms the
		/// channel only when the override sets accept[0] to true.
		/// </summary>
		protected internal abstract void OnChannelOpenRequest(string channelId, string channelType, byte[] data, bool[] accept);

		protected internal abstract void OnChannelOpened(ISubsystemHandler channel);

		/// <summary>
		/// Setting closeAfter[0] to true makes ProcessPacket answer with CHANNEL_SUCCESS (when a
		/// reply is wanted) and then call OnChannelRequest; leaving it false answers
		/// CHANNEL_FAILURE.
		/// </summary>
		protected internal abstract void HandleChannelRequest(ISubsystemHandler channel, string requestType, SftpPacket packet, bool[] closeAfter);

		protected internal abstract void OnChannelRequest(ISubsystemHandler channel, string requestType, SftpPacket packet);

		/// <summary>
		/// Receives every string passed to LogMessageAt and, when logDebug is set, each
		/// LogDebugMessage text with a "[Debug] " prefix.
		/// </summary>
		protected internal abstract void OnDebugMessage(string text);



		/// <summary>
		/// Splits the comma-separated list and returns true at the first entry PatternMatcher.o
		/// accepts for s; a list with no entries yields false. Both SetRemoteVersionString and
		/// ExchangeVersions check against versionPattern through this method.
		/// </summary>
		public static bool MatchesVersionPattern(string s, string list) {
			string[] hosts = ByteBufferHelper.W(list, ",", true);
			for (int i = 0; i < hosts.Length; i++) {
				if (PatternMatcher.o(s, hosts[i])) return true;
			}
			return false;
		}

		/// <summary>
		/// Received packets that ProcessPacket returned false for, kept in arrival order;
		/// ReceivePacket and ProcessQueuedPackets always take index 0.
		/// </summary>
		private ObjectList packetQueue = new ObjectList();
		/// <summary>
		/// When false, ExchangeVersions reports an unmatched peer identification through w and
		/// carries on instead of throwing 1002.
		/// </summary>
		protected internal bool failOnBadVersion = true;
		/// <summary>
		/// Despite its name, this is the identification string ExchangeVersions sends to the peer;
		/// SetRemoteVersionString validates it against versionPattern before storing.
		/// </summary>
		protected internal string remoteVersion = null;
		protected internal string keyExchangeAlgorithm = "";
		protected internal string serverHostKeyAlgorithm = "";
		/// <summary>
		/// Maps the local channel id, as a decimal string, to its ISubsystemHandler;
		/// AllocateChannel and HandleChannelOpen add entries, CHANNEL_CLOSE and open failures
		/// remove them.
		/// </summary>
		protected internal Hashtable channels = new Hashtable();
		/// <summary>
		/// Starting point for the free-id search in AllocateChannel and HandleChannelOpen, and the
		/// id ProcessPacket looks up right after HandleChannelOpen.
		/// </summary>
		protected internal int lastChannelId = 0;
		/// <summary>
		/// 1048576 bytes (1 MiB): the receive window given to channels from AllocateChannel and the
		/// level SendWindowAdjust refills to.
		/// </summary>
		private int maxWindowSize = 1048576;
		/// <summary>
		/// Upper bound handed to channel.I when sizing each outgoing CHANNEL_DATA chunk, and the
		/// packet size offered by AllocateChannel.
		/// </summary>
		private int maxPacketSize = 32768;
		/// <summary>
		/// Key-exchange progress: SendAlgorithmList sets 0, reading the remote KEXINIT sets 1,
		/// NEWKEYS is accepted only at 3 and moves it to 4, which IsKeyExchangeComplete treats as
		/// done.
		/// </summary>
		protected internal int keyExchangeState = 0;
		/// <summary>
		/// Controls whether the NEWKEYS handler also calls OnNewKeysReceived after OnNewKeysSent.
		/// </summary>
		protected internal bool sendLocalKeysAfterRemote = false;
		/// <summary>
		/// Set by ReadAlgorithmList when the peer announced a guessed key-exchange packet and its
		/// first choices differ from the negotiated ones.
		/// </summary>
		protected internal bool algorithmMismatch = false;
		/// <summary>
		/// 1073741824 bytes (1 GiB); once bytesSinceKeyExchange reaches it after a completed
		/// exchange, OnDataReceived starts a renegotiation. Zero turns that trigger off.
		/// </summary>
		private long keyRenegotiationThreshold = 1073741824L;
		/// <summary>
		/// Counts encrypted bytes sent (lReturn) and received (inPacketLength) while
		/// keyExchangeState is 4; reset to 0 on each NEWKEYS.
		/// </summary>
		private long bytesSinceKeyExchange = 0L;
		private bool logDebug = false;
		private bool puttyCompatible = true;
		private bool openSshCompatible = true;
		private string[] keyExchangeAlgorithms = KexAlgorithms.bcd;
		private string[] hostKeyAlgorithms = KexAlgorithms.U;
		private string[] encryptionAlgorithms = KexAlgorithms.p;
		private string[] macAlgorithms = KexAlgorithms.bce;
		private string[] compressionAlgorithms = KexAlgorithms.k;
		private CertificateData localCertificate = null;
		protected internal BigNumber dhPrime = null;
		protected internal BigNumber dhGenerator = null;
		protected internal BigNumber dhPrivate = null;
		protected internal BigNumber sharedSecret = null;
		protected internal BigNumber dhRemoteValue = null;
		protected internal BigNumber dhLocalValue = null;
		protected internal BigNumber dhReplyValue = null;
		/// <summary>
		/// For the key-exchange kinds KexAlgorithms.u accepts, ComputeExchangeHash hashes
		/// initialWindowSize, windowSizeField and initialPacketSize in that order; omitWindowSizes
		/// drops the first and third.
		/// </summary>
		protected internal int windowSizeField = 0;
		protected internal int initialWindowSize = 1024;
		protected internal int initialPacketSize = 8192;
		protected internal bool omitWindowSizes = false;
		protected internal HashAlgorithm exchangeHashAlgorithm = null;
		/// <summary>
		/// sessionHash is recomputed on every exchange, while sessionId keeps the first one ever
		/// computed until ResetForReconnect or resetConnection clears it.
		/// </summary>
		protected internal byte[] sessionHash = null;
		protected internal byte[] sessionId = null;
		/// <summary>
		/// Stored as received, possibly with banner text in front; StripIdentificationPrefix trims
		/// them only when they are hashed.
		/// </summary>
		protected internal string clientIdentification = "";
		protected internal string serverIdentification = "";
		/// <summary>
		/// The KEXINIT payloads hashed by ComputeExchangeHash, along with localHostKeyBlob set
		/// through SetLocalHostKeyBlob.
		/// </summary>
		protected internal byte[] clientKexPayload = null;
		protected internal byte[] serverKexPayload = null;
		protected internal byte[] localHostKeyBlob = null;
		/// <summary>
		/// True while one thread owns the send path in SendPacketInternal; other senders and
		/// ProcessRekey loop on qD until it clears.
		/// </summary>
		private bool sendInProgress = false;
		/// <summary>
		/// Set for the duration of WaitForPacketMatch; ProcessRekey waits for it to clear before
		/// calling the base implementation.
		/// </summary>
		private bool waitingForPacket = false;
		protected internal bool rekeyInProgress = false;
		protected internal string clientCipherName = null;
		protected internal byte[] encryptionKeyClientToServer = null;
		protected internal byte[] ivClientToServer = null;
		protected internal string clientMacName = null;
		protected internal byte[] integrityKeyClientToServer = null;
		/// <summary>
		/// Per-direction IV or counter state set by CreateCipher: a cloned IV for GCM and CTR, a
		/// sequence-derived value for the chacha cipher, null for CBC. TransformCtr and the AEAD
		/// transform advance these arrays in place across packets.
		/// </summary>
		protected internal byte[] decryptIvSnapshot = null;
		protected internal byte[] encryptIvSnapshot = null;
		public string clientCompressionName = null;
		protected internal string serverCipherName = null;
		protected internal byte[] encryptionKeyServerToClient = null;
		protected internal byte[] ivServerToClient = null;
		protected internal string serverMacName = null;
		protected internal byte[] integrityKeyServerToClient = null;
		protected internal CngKeyData hostKeyParams = null;
		/// <summary>
		/// Hashed in ComputeExchangeHash for the key-exchange kinds KexAlgorithms.y accepts, server
		/// seed before client seed.
		/// </summary>
		protected internal byte[] clientIvSeed = IEngineBase.a;
		protected internal byte[] serverIvSeed = IEngineBase.a;
		public string serverCompressionName = null;
		/// <summary>
		/// Null until SetupEncryption runs; while null, SendPacketInternal still frames and pads
		/// packets but sends them unencrypted.
		/// </summary>
		private ICryptoTransform encryptor = null;
		private int encryptBlockSize = 0;
		private ICryptoTransform decryptor = null;
		private int decryptBlockSize = 0;
		/// <summary>
		/// Holds the packet being assembled, starting at its 4-byte length field; it grows in state
		/// 1 when a packet is longer and is replaced with an exact-size array in state 4.
		/// </summary>
		private byte[] inBuffer = new byte[65536];
		/// <summary>
		/// Receive parser state: 0 start of packet, 4 reading the clear length of an
		/// encrypt-then-MAC packet, 1 reading the first block, 2 reading the rest, 3 body complete
		/// while MAC bytes are still arriving.
		/// </summary>
		private int processState = 0;
		private int inPacketLength = 0;
		/// <summary>
		/// inRead counts bytes copied into inBuffer and inDecrypted how many of them are already
		/// decrypted; for block ciphers inDecrypted lags by a partial block until more data
		/// arrives.
		/// </summary>
		private int inRead = 0;
		private int inDecrypted = 0;
		private KeyedHashAlgorithm outMac = null;
		private KeyedHashAlgorithm inMac = null;
		/// <summary>
		/// Derived from the MAC name in SetupEncryption and SetupDecryption; they switch both the
		/// MAC input and the order of MAC and encryption on each side.
		/// </summary>
		private bool outEncryptThenMac = false;
		private bool inEncryptThenMac = false;
		private int outMacLength = 0;
		private int inMacLength = 0;
		/// <summary>
		/// Collects the received MAC across reads; inMacIndex is how many bytes of it have arrived.
		/// </summary>
		private byte[] inMacBuffer = IEngineBase.a;
		private int inMacIndex = 0;
		/// <summary>
		/// Packet counters fed into every MAC computation and into the chacha nonce; incremented
		/// once per packet sent or received, including packets with no MAC.
		/// </summary>
		private int outSequence = 0;
		private int inSequence = 0;
		private ZlibCompressor compressor = null;
		private byte[] compressBuffer = IEngineBase.a;
		/// <summary>
		/// The two zlibHeader bytes are written once per compression context;
		/// decompressorHeaderChecked does the same for the first received bytes.
		/// </summary>
		private bool compressorHeaderSent = false;
		private ZlibDecompressor decompressor = null;
		private byte[] decompressBuffer = IEngineBase.a;
		private bool decompressorHeaderChecked = false;
		/// <summary>
		/// When set, VerifySignature treats the whole blob as the signature instead of parsing an
		/// algorithm name and a nested signature from it.
		/// </summary>
		private bool expectRawSignature = false;
		private bool useBugCompatibleHmac = false;
		protected internal bool keyReexchangeRequested = false;
		/// <summary>
		/// While false, incoming CHANNEL_OPEN messages are not handled by ProcessPacket and end up
		/// in packetQueue.
		/// </summary>
		protected internal bool acceptChannelOpen = false;
		private bool sendEofBeforeClose = true;
		/// <summary>
		/// When true, channel messages with an unknown channel id make GetChannelFromPacket return
		/// null, and the callers skip them, instead of throwing 1023.
		/// </summary>
		private bool ignoreInvalidPackets = false;
		/// <summary>
		/// Interval fed to CheckKeepAlive; 0 disables keep-alives entirely because OnTimerTick
		/// checks for a positive value.
		/// </summary>
		private int keepAliveInterval = 0;
		private int keepAliveCountMax = 5;
		protected internal long nextKeepAliveTick = 0L;
		protected internal int keepAliveMissed = 0;
		private bool keepAliveInProgress = false;
		/// <summary>
		/// Modulus of the channel id search in AllocateChannel and HandleChannelOpen, so ids run
		/// from 0 to maxChannelCount - 1.
		/// </summary>
		private int maxChannelCount = 1024;
		private int defaultChannelIdleTimeout = 0;
		private bool logChannelData = true;
		private bool logSftpFileData = false;
		/// <summary>
		/// 1 logs informational lines only; above 1 LogPacket logs each packet type, and 3 also
		/// dumps packet bytes.
		/// </summary>
		private int logLevel = 1;
		/// <summary>
		/// Encrypted bytes a non-blocking send could not hand over; FlushPendingSends pushes them
		/// out before the next packet is framed so the byte stream stays in order.
		/// </summary>
		private HashCalculator pendingSendBuffer = new HashCalculator();
		/// <summary>
		/// Comma-separated patterns an identification string must match; resetConnection leaves it
		/// unchanged.
		/// </summary>
		private string versionPattern = "*SSH-1.99-*,*SSH-2.0-*";

		/// <summary>
		/// Restores the session's fields to their initializer values; it runs from the constructor
		/// and ResetSession. logChannelData, logSftpFileData, versionPattern and pendingSendBuffer
		/// are not touched here, so they keep their current values.
		/// </summary>
		private void resetConnection() {
			packetQueue = new ObjectList();

			failOnBadVersion = true;
			remoteVersion = null;
			keyExchangeAlgorithm = "";
			serverHostKeyAlgorithm = "";
			channels = new Hashtable();
			lastChannelId = 0;
			maxWindowSize = 1048576;
			maxPacketSize = 32768;
			keyExchangeState = 0;
			sendLocalKeysAfterRemote = false;
			algorithmMismatch = false;
			// 1024 * 1024 * 1024 = 1073741824 still fits in an int, matching the field
			// initializer.
			keyRenegotiationThreshold = 1024 * 1024 * 1024;
			bytesSinceKeyExchange = 0;
			logDebug = false;
			puttyCompatible = true;
			openSshCompatible = true;
			keyExchangeAlgorithms = KexAlgorithms.bcd;
			hostKeyAlgorithms = KexAlgorithms.U;
			encryptionAlgorithms = KexAlgorithms.p;
			macAlgorithms = KexAlgorithms.bce;
			compressionAlgorithms = KexAlgorithms.k;
			localCertificate = null;
			dhPrime = null;
			dhGenerator = null;
			dhPrivate = null;
			sharedSecret = null;
			dhRemoteValue = null;
			dhLocalValue = null;
			dhReplyValue = null;
			windowSizeField = 0;
			initialWindowSize = 1024;
			initialPacketSize = 8192;
			omitWindowSizes = false;
			exchangeHashAlgorithm = null;
			sessionHash = null;
			sessionId = null;
			clientIdentification = "";
			serverIdentification = "";
			clientKexPayload = null;
			serverKexPayload = null;
			localHostKeyBlob = null;
			sendInProgress = false;
			waitingForPacket = false;
			rekeyInProgress = false;
			clientCipherName = null;
			encryptionKeyClientToServer = null;
			ivClientToServer = null;
			clientMacName = null;
			integrityKeyClientToServer = null;
			decryptIvSnapshot = null;
			encryptIvSnapshot = null;
			clientCompressionName = null;
			serverCipherName = null;
			encryptionKeyServerToClient = null;
			ivServerToClient = null;
			clientIvSeed = IEngineBase.a;
			serverIvSeed = IEngineBase.a;
			serverMacName = null;
			integrityKeyServerToClient = null;
			serverCompressionName = null;
			encryptor = null;
			encryptBlockSize = 0;
			decryptor = null;
			decryptBlockSize = 0;
			// A fresh 64 KiB buffer, because state 4 of OnDataReceived may have replaced inBuffer
			// with a smaller exact-size array.
			inBuffer = new byte[65536];
			processState = 0;
			inPacketLength = 0;
			inRead = 0;
			inDecrypted = 0;
			outMac = null;
			inMac = null;
			outEncryptThenMac = false;
			inEncryptThenMac = false;
			outMacLength = 0;
			inMacLength = 0;
			inMacBuffer = IEngineBase.a;
			inMacIndex = 0;
			outSequence = 0;
			inSequence = 0;
			compressor = null;
			compressBuffer = IEngineBase.a;
			compressorHeaderSent = false;
			decompressor = null;
			decompressBuffer = IEngineBase.a;
			decompressorHeaderChecked = false;
			expectRawSignature = false;
			useBugCompatibleHmac = false;
			keyReexchangeRequested = false;
			sendEofBeforeClose = true;
			ignoreInvalidPackets = false;

			o(false);
			iD(65536);
			mP(false);
			ir(true);
			UJ(60);

			nextKeepAliveTick = 0;
			keepAliveInterval = 0;
			keepAliveCountMax = 5;
			keepAliveMissed = 0;
			keepAliveInProgress = false;
			maxChannelCount = 1024;
			defaultChannelIdleTimeout = 0;

			logLevel = 1;
			acceptChannelOpen = false;
		}



		public int GetKeepAliveInterval() {
			return keepAliveInterval;
		}

		public int GetKeepAliveCountMax() {
			return keepAliveCountMax;
		}

		public string GetLocalIdentification() {
			return vn();
		}

		public int GetActiveChannelCount() {
			return vk();
		}

		public override int GetLogLevel() {
			return logLevel;
		}

		public bool IsSftpFileLogging() {
			return logSftpFileData;
		}

		public string GetCompressionAlgorithms() {
			return ByteBufferHelper.H(",", compressionAlgorithms);
		}

		public string GetEncryptionAlgorithms() {
			return ByteBufferHelper.H(",", encryptionAlgorithms);
		}

		public string GetKeyExchangeAlgorithms() {
			return ByteBufferHelper.H(",", keyExchangeAlgorithms);
		}

		public string GetMacAlgorithms() {
			return ByteBufferHelper.H(",", macAlgorithms);
		}

		public string GetHostKeyAlgorithms() {
			return ByteBufferHelper.H(",", hostKeyAlgorithms);
		}

		/// <summary>
		/// Returns the field itself; since arrays are reference types, writing into the result
		/// changes what SendAlgorithmList offers next.
		/// </summary>
		public string[] GetHostKeyAlgorithmList() {
			return hostKeyAlgorithms;
		}

		public CertificateData GetLocalCertificate() {
			return localCertificate;
		}

		public string GetRemoteVersion() {
			return remoteVersion;
		}

		/// <summary>
		/// Returns the live table, not a copy; adding or removing entries affects channel lookups
		/// and id allocation directly.
		/// </summary>
		public Hashtable GetChannels() {
			return channels;
		}

		public int GetMaxPacketSize() {
			return maxPacketSize;
		}

		public int GetMaxWindowSize() {
			return maxWindowSize;
		}

		public bool IsOpenSshCompatible() {
			return openSshCompatible;
		}
		
		/// <summary>
		/// Reads sendInProgress without taking zs, so the answer may already be stale when used.
		/// </summary>
		public bool IsSendingInProgress() {
			return sendInProgress;
		}

		public int GetMaxChannelCount() {
			return maxChannelCount;
		}

		public int GetDefaultChannelIdleTimeout() {
			return defaultChannelIdleTimeout;
		}



		public void SetKeepAliveInterval(int newValue) {
			keepAliveInterval = newValue;
		}

		/// <summary>
		/// A value of 0 or less means CheckKeepAlive never gives up and keeps sending requests.
		/// </summary>
		public void SetKeepAliveCountMax(int newValue) {
			keepAliveCountMax = newValue;
		}

		public void SetLocalKeyPassphrase(string newValue) {
			base.mk(newValue);
		}

		public void ApplyChannelWindowLimit(int newValue) {
			mW(newValue);
		}

		public override void SetLogLevel(int newVal) {
			this.logLevel = newVal;
		}

		public void SetLogChannelData(bool newValue) {
			logChannelData = newValue;
		}

		/// <summary>
		/// Each Set*Algorithms method splits the comma-separated string and hands the array to the
		/// matching Apply*List method.
		/// </summary>
		public void SetCompressionAlgorithms(string newValue) {
			this.ApplyCompressionList(ByteBufferHelper.W(newValue, ",", true));
		}

		public void SetEncryptionAlgorithms(string newValue) {
			ApplyEncryptionList(ByteBufferHelper.W(newValue, ",", true));
		}

		public void SetKeyExchangeAlgorithms(string newValue) {
			ApplyKeyExchangeList(ByteBufferHelper.W(newValue, ",", true));
		}

		public void SetMacAlgorithms(string newValue) {
			ApplyMacList(ByteBufferHelper.W(newValue, ",", true));
		}

		public void SetHostKeyAlgorithms(string newValue) {
			ApplyHostKeyList(ByteBufferHelper.W(newValue, ",", true));
		}

		/// <summary>
		/// Each Apply*List replaces the whole list with the output of a KexAlgorithms filter, so
		/// the order given is what SendAlgorithmList advertises.
		/// </summary>
		public void ApplyCompressionList(string[] newValue) {
			this.compressionAlgorithms = KexAlgorithms.j(newValue);
		}

		public void ApplyEncryptionList(string[] newValue) {
			this.encryptionAlgorithms = KexAlgorithms.X(newValue);
		}

		public void ApplyKeyExchangeList(string[] newValue) {
			this.keyExchangeAlgorithms = KexAlgorithms.m(newValue);
		}

		public void ApplyMacList(string[] newValue) {
			this.macAlgorithms = KexAlgorithms.E(newValue);
		}

		public void ApplyHostKeyList(string[] newValue) {
			this.hostKeyAlgorithms = KexAlgorithms.v(newValue);
		}

		/// <summary>
		/// Null is accepted and clears the local certificate; a non-null certificate for which vx()
		/// is false is rejected with error 223 and the old value stays.
		/// </summary>
		public void SetLocalCertificate(CertificateData newValue) {
			if (newValue != null && !newValue.vx()) {
				throw new SshException(223, "SSHCert must have a private key.");
			} else {
				localCertificate = newValue;
			}
		}

		/// <summary>
		/// The string must match versionPattern; on failure error 1002 is thrown and remoteVersion
		/// keeps its previous value.
		/// </summary>
		public void SetRemoteVersionString(string newValue) {
			if (!MatchesVersionPattern(newValue, versionPattern)) {
				string msg = "Unrecognized remote SSH version string format: " + newValue;
				throw new SshException(1002, msg);
			}
			remoteVersion = newValue;
		}

		/// <summary>
		/// The base reset runs first, then this class's fields return to their defaults.
		/// </summary>
		public override void ResetSession() {
			base.ResetSession();
			resetConnection();
		}

		/// <summary>
		/// Does nothing extra unless the key exchange is complete and vh() holds; keep-alive checks
		/// and idle-channel expiry both run under zs so they do not interleave with packet
		/// handling.
		/// </summary>
		internal override void OnTimerTick(int timeout) {
			base.OnTimerTick(timeout);
			if (IsKeyExchangeComplete() && vh()) {
				if (GetKeepAliveInterval() > 0) {
					lock (zs) {
						CheckKeepAlive();
					}
				}
				// Expired channels are collected during the scan and disposed only after the
				// enumeration finishes.
				lock (zs) {
					IEnumerator keys = ThreadHelper.r(channels);
					ObjectList expired = new ObjectList();
					long now = ArrayHelper.K();
					while (keys.MoveNext()) {
						ISubsystemHandler channel = (ISubsystemHandler)ThreadHelper.n(channels, keys.Current);
						// A channel qualifies only when both channel.y() and channel.m() are
						// positive and the current ArrayHelper.K() value is past channel.m().
						if (channel != null && channel.y() > 0 && channel.m() > 0 && now > channel.m()) {
							expired.Add(channel);
						}
					}

					// An SshException from one disposal is passed to w and the loop continues with
					// the remaining channels.
					for (int i = 0; i < expired.m(); i++) {
						try {
							DisposeChannel((ISubsystemHandler)expired.c(i));
						}
						catch (SshException ex) {
							w(ex);
						}
					}
				}
			}
		}

		/// <summary>
		/// Sends a global request with the keepalive name and the wantReply flag; it goes through
		/// SendPacket, so it waits for a completed key exchange like any ordinary packet.
		/// </summary>
		public void SendKeepAliveRequest(bool wantReply) {
			SftpPacket wire = CreatePacket(SSH_MSG_GLOBAL_REQUEST);
			wire.vB("keepalive@openssh.com");
			wire.x(wantReply);
			SendPacket(wire);
		}
		
		/// <summary>
		/// Fires at most once per interval: it returns while another check is running or while the
		/// current time is not past nextKeepAliveTick, then schedules the next one before doing
		/// anything else.
		/// </summary>
		private void CheckKeepAlive() {
			if (keepAliveInProgress) return;
			if (ArrayHelper.K() <= nextKeepAliveTick) return;

			// The interval is multiplied by 1000 in long arithmetic, so large intervals cannot
			// overflow int.
			nextKeepAliveTick = ArrayHelper.K() + (long)GetKeepAliveInterval()*1000;
			keepAliveInProgress = true;
			keepAliveMissed++;

			try {
				// keepAliveMissed is reset to 0 by every packet ProcessPacket sees. Example with
				// count max 5: the first five silent firings send requests, and the sixth (missed
				// = 6 > 5) calls D(false, false) instead.
				if ((GetKeepAliveCountMax() > 0) && (keepAliveMissed > GetKeepAliveCountMax())) {
					D(false, false);
				} else {
					SendKeepAliveRequest(true);
				}
			}
			catch (Exception e) {
				// Any failure is reported through q rather than thrown, and the finally block
				// clears keepAliveInProgress so later checks can run.
				q(SshException.N(e), SshException.Q(e));
			} finally {
				keepAliveInProgress = false;
			}
		}

		/// <summary>
		/// Reads or writes one named setting. In each branch controlInfo.m() picks the arm: when
		/// true the current value is returned as a string, otherwise the value is applied and an
		/// empty string returned. Names not matched here go to the base class.
		/// </summary>
		protected internal override string GetConfigValue(SettingReader controlInfo) {
			// Reading returns the DH private value as hex (empty when none); writing goes through
			// SetDhValueFromHex, which also sends the public value, so dhGenerator and dhPrime
			// must already be set.
			if (controlInfo.v("X")) {
				if (controlInfo.m()) {
					return this.GetDhValueHex();
				} else {
					this.SetDhValueFromHex(controlInfo.p());
					return "";
				}
			}
			else if (controlInfo.v("SendLocalKeysAfterRemoteKeys")) {
				// Applies to the next NEWKEYS only; see sendLocalKeysAfterRemote.
				if (controlInfo.m()) {
					return "" + this.IsLocalKeysAfterRemote();
				} else {
					this.SetLocalKeysAfterRemote(controlInfo.H());
					return "";
				}
			}
			else if (controlInfo.v("FailOnBadSSHVersion")) {
				if (controlInfo.m()) {
					return "" + this.failOnBadVersion;
				} else {
					this.failOnBadVersion = controlInfo.H();
					return "";
				}
			}
			else if (controlInfo.v("SSHVersion")) {
				// Writing validates against the current versionPattern, so set SSHVersionPattern
				// first when both change.
				if (controlInfo.m()) {
					return this.GetRemoteVersion();
				} else {
					this.SetRemoteVersionString(controlInfo.p());
					return "";
				}
			}
			else if (controlInfo.v("KeyRenegotiationThreshold")) {
				if (controlInfo.m()) {
					return "" + this.GetKeyRenegotiationThreshold();
				} else {
					this.SetKeyRenegotiationThreshold(controlInfo.x());
					return "";
				}
			}
			else if (controlInfo.v("MaxWindowSize")) {
				// Changing these affects channels allocated later and later window adjustments;
				// existing channels keep the sizes given when they were set up.
				if (controlInfo.m()) {
					return "" + maxWindowSize;
				} else {
					maxWindowSize = controlInfo.K();
					return "";
				}
			}
			else if (controlInfo.v("MaxPacketSize")) {
				if (controlInfo.m()) {
					return "" + maxPacketSize;
				} else {
					maxPacketSize = controlInfo.K();
					return "";
				}
			}
			else if (controlInfo.v("SSHKeyRenegotiate") && controlInfo.m()) {
				// Only the read form starts a key exchange; a write with this name matches no
				// branch and reaches the base class.
				this.StartKeyExchange();
				return "";
			}
			else if (controlInfo.v("SSHEncryptionAlgorithms")) {
				if (controlInfo.m()) {
					return "" + this.GetEncryptionAlgorithms();
				} else {
					this.SetEncryptionAlgorithms(controlInfo.p());
					return "";
				}
			}
			else if (controlInfo.v("SSHMacAlgorithms")) {
				if (controlInfo.m()) {
					return "" + this.GetMacAlgorithms();
				} else {
					this.SetMacAlgorithms(controlInfo.p());
					return "";
				}
			}
			else if (controlInfo.v("SSHCompressionAlgorithms")) {
				if (controlInfo.m()) {
					return "" + this.GetCompressionAlgorithms();
				} else {
					this.SetCompressionAlgorithms(controlInfo.p());
					return "";
				}
			}
			else if (controlInfo.v("SSHKeyExchangeAlgorithms")) {
				if (controlInfo.m()) {
					return "" + this.GetKeyExchangeAlgorithms();
				} else {
					this.SetKeyExchangeAlgorithms(controlInfo.p());
					return "";
				}
			}
			else if (controlInfo.v("SSHPublicKeyAlgorithms")) {
				if (controlInfo.m()) {
					return "" + this.GetHostKeyAlgorithms();
				} else {
					this.SetHostKeyAlgorithms(controlInfo.p());
					return "";
				}
			}
			else if (controlInfo.v("PuttyCompatible")) {
				// Controls whether the winadj channel request is recognized in ProcessPacket;
				// recognizing it sets keyRenegotiationThreshold to 0.
				if (controlInfo.m()) {
					return "" + this.puttyCompatible;
				} else {
					this.puttyCompatible = controlInfo.H();
					return "";
				}
			}
			else if (controlInfo.v("OpenSSHCompatible")) {
				if (controlInfo.m()) {
					return "" + this.openSshCompatible;
				} else {
					this.openSshCompatible = controlInfo.H();
					return "";
				}
			}
			else if (controlInfo.v("LogSSHPackets")) {
				if (controlInfo.m()) {
					return "" + (logLevel > 1);
				} else {
					// The packet-logging settings share logLevel: true sets 3, false caps it.
					// Example: at level 3, LogSSHPacketsBytes false gives min(3, 2) = 2, and
					// LogSSHPackets false then gives 1.
					if (controlInfo.H()) { 
						logLevel = 3;
					} else {
						logLevel = (logLevel<1)?logLevel:1;
					}
					return "";
				}
			}
			else if (controlInfo.v("LogSSHPacketsBytes")) {
				if (controlInfo.m()) {
					return "" + (logLevel > 2);
				} else {
					// Reading reports whether byte dumps are on (level above 2), while
					// LogSSHPackets reports level above 1.
					if (controlInfo.H()) { 
						logLevel = 3;
					} else {
						logLevel = (logLevel<2)?logLevel:2;
					}
					return "";
				}
			}
			else if (controlInfo.v("LogSFTPPackets")) {
				if (controlInfo.m()) {
					return "" + (logLevel > 1);
				} else {
					if (controlInfo.H()) { 
						logLevel = 3;
					} else {
						logLevel = (logLevel<1)?logLevel:1;
					}
					return "";
				}
			}
			else if (controlInfo.v("LogSFTPFileData")) {
				if (controlInfo.m()) {
					return "" + this.logSftpFileData;
				} else {
					this.logSftpFileData = controlInfo.H();
					return "";
				}
			}
			else if (controlInfo.v("LogDebug")) {
				if (controlInfo.m()) {
					return "" + this.logDebug;
				} else {
					this.logDebug = controlInfo.H();
					return "";
				}
			}
			else if (controlInfo.v("ExpectRawSignature")) {
				if (controlInfo.m()) {
					return "" + this.expectRawSignature;
				} else {
					this.expectRawSignature = controlInfo.H();
					return "";
				}
			}
			else if (controlInfo.v("UseBugCompatibleHMAC")) {
				if (controlInfo.m()) {
					return "" + this.useBugCompatibleHmac;
				} else {
					this.useBugCompatibleHmac = controlInfo.H();
					return "";
				}
			}
			else if ((controlInfo.v("SSHHostIP") && controlInfo.m())) return this.vm();
			else if (controlInfo.v("SendEOFBeforeCloseChannel")) {
				if (controlInfo.m()) {
					return "" + this.sendEofBeforeClose;
				} else {
					this.sendEofBeforeClose = controlInfo.H();
					return "";
				}
			}
			else if (controlInfo.v("IgnoreInvalidPackets")) {
				if (controlInfo.m()) {
					return "" + this.ignoreInvalidPackets;
				} else {
					this.ignoreInvalidPackets = controlInfo.H();
					return "";
				}
			}
			else if (controlInfo.v("SSHKeepAliveInterval")) {
				if (controlInfo.m()) {
					return "" + this.GetKeepAliveInterval();
				} else {
					this.SetKeepAliveInterval(controlInfo.K());
					return "";
				}
			}
			else if (controlInfo.v("SSHKeepAliveCountMax")) {
				if (controlInfo.m()) {
					return "" + this.GetKeepAliveCountMax();
				} else {
					this.SetKeepAliveCountMax(controlInfo.K());
					return "";
				}
			}
			else if (controlInfo.v("MaxChannelCount")) {
				if (controlInfo.m()) {
					return "" + this.GetMaxChannelCount();
				} else {
					this.maxChannelCount = controlInfo.K();
					return "";
				}
			}
			else if (controlInfo.v("DefaultChannelIdleTimeout")) {
				if (controlInfo.m()) {
					return "" + this.GetDefaultChannelIdleTimeout();
				} else {
					this.defaultChannelIdleTimeout = controlInfo.K();
					return "";
				}
			}
			else if (controlInfo.v("LogLevel")) {
				if (controlInfo.m()) {
					return "" + this.logLevel;
				} else {
					// Sets logLevel directly, with no range check, overriding whatever the
					// packet-logging switches chose.
					this.logLevel = controlInfo.K();
					return "";
				}
			}
			else if (controlInfo.v("AcceptData") && !(ByteBufferHelper.EW(controlInfo.n()))) {
				// Targets the channel whose id is controlInfo.n(); GetChannel throws 1021 for
				// unknown ids. The value read with mv() is also what GetChannelFromPacket checks
				// before sending a window adjustment.
				if (controlInfo.m()) {
					return "" + GetChannel(controlInfo.n()).mv();
				} else {
					GetChannel(controlInfo.n()).G(controlInfo.H());
					return "";
				}
			}
			else if (controlInfo.v("SSHVersionPattern")) {
				// The new pattern takes effect for the next SetRemoteVersionString or
				// ExchangeVersions call.
				if (controlInfo.m()) return versionPattern;
				versionPattern = controlInfo.e();
				return "";
			}
			else {
				// Every name not handled above, including write forms of read-only names, is
				// delegated unchanged.
				return (base.GetConfigValue(controlInfo));
			}
		}

		/// <summary>
		/// When ((ITimeoutSettings)this).qa() is positive the data goes through
		/// SendChannelWindowed, which loops until every byte is sent; otherwise SendChannelRange
		/// throws error 135 whenever it cannot continue, and the caller must retry.
		/// </summary>
		public void SendChannelData(string id, byte[] data) {
			ISubsystemHandler c = GetChannel(id);
			if (((ITimeoutSettings)this).qa() > 0) {
				SendChannelBuffer(c, data);
			} else {
				SendChannelBytes(c, data);
			}
		}

		public void ReleaseChannel(string id) {
			DisposeChannel(GetChannel(id));
		}

		public byte[] EncodeBytes(byte[] data, string charset) {
			return PacketEncoding.l(data, charset);
		}

		public string DecodeBytes(byte[] data, string charset) {
			return PacketEncoding.E(data, charset);
		}

		public byte[] EncryptBytesWithKey(byte[] data, string inCharset, string outCharset) {
			return PacketEncoding.P(data, inCharset, outCharset);
		}

		public string EncodeBase64(byte[] data) {
			return PacketEncoding.b(data);
		}

		public byte[] DecodeFromBase64(string data) {
			return PacketEncoding.P(data);
		}

		/// <summary>
		/// An empty id writes no channel number, so the type and raw data are all that follow the
		/// header; a non-empty id must name an existing channel or GetChannel throws 1021.
		/// </summary>
		public void SendPacketToChannel(string id, int type, byte[] data) {
			SftpPacket p = CreatePacket((byte)type);
			if (!id.Equals("")) {
				ISubsystemHandler c = GetChannel(id);
				p.vq(c.mm());
			}
			p.W(data);
			SendPacket(p);
		}

		/// <summary>
		/// Empty by default; called once from the constructor after resetConnection.
		/// </summary>
		protected internal virtual void OnSessionReady() { }

		protected internal void SendPacket(SftpPacket pkt) {
			SendPacketWithFlag(pkt, false);
		}

		/// <summary>
		/// The values written before the type byte fill the first five bytes, which
		/// SendPacketInternal later replaces with the length and padding count; the type therefore
		/// sits at offset 5 of an outgoing packet, which is why outbound code reads from offset 5.
		/// </summary>
		public static SftpPacket CreatePacket(byte type) {
			SftpPacket p = new SftpPacket();
			p.vq(0);
			p.m(0);
			p.k(type);
			return p;
		}

		/// <summary>
		/// reExchange true lets the packet through during key exchange; only key-exchange messages
		/// such as KEXINIT should use it.
		/// </summary>
		protected internal void SendPacketWithFlag(SftpPacket pkt, bool reExchange) {
			SendPacketInternal(pkt, reExchange, false);
		}

		/// <summary>
		/// Only state 4 counts as complete; SendPacketInternal, OnTimerTick and the data handlers
		/// all rely on this.
		/// </summary>
		protected internal virtual bool IsKeyExchangeComplete() {
			return (keyExchangeState == 4);  
		}

		/// <summary>
		/// Frames and sends one packet: wait for the send path, flush leftover bytes, compress,
		/// pad, MAC and encrypt, then write and bump outSequence. reExchange skips the wait for a
		/// completed key exchange, and bLib selects the non-blocking path, which throws instead of
		/// waiting.
		/// </summary>
		protected internal void SendPacketInternal(SftpPacket pkt, bool reExchange, bool bLib) {
			int paddingLength;
			byte[] p = null;
			// The first critical section only claims the send path; compression, MAC and
			// encryption then run outside zs so receivers are not held up.
			lock (zs) {
				while (sendInProgress) qD();
				if (!reExchange) {
					while (!IsKeyExchangeComplete() || keyReexchangeRequested) {
						// Error 1133 tells SendChannelRange that a key exchange is in the way; it
						// turns that into error 135 for its caller.
						if (bLib) throw new SshException(1133, "would block, reason: key reExchange");
						qD();
					}
				}
				// From here sendInProgress must be cleared on every exit path, or all later
				// senders and ProcessRekey would keep waiting.
				sendInProgress = true;
			}
			try {
				// Leftover bytes from an earlier stalled send must reach the socket before this
				// packet, or the peer would see packets out of order.
				FlushPendingSends(bLib);
			} catch (SshException ex) {
				sendInProgress = false;
				throw ex;
			}

			// Logged before compression so the log shows the plain payload.
			LogPacket(pkt, true);
			int payloadLength = pkt.N();
			int lReturn = 0;

			try {
				// The compressed form is built in compressBuffer, whose fixed size of 65536 bounds
				// one compressed payload.
				if (compressor != null) { // compress the packet
					int clen = 0;
					// The two header bytes precede only the very first compressed output of this
					// context.
					if (!compressorHeaderSent) {
						ArrayHelper.N(zlibHeader, 0, compressBuffer, 0, zlibHeader.Length);
						clen += zlibHeader.Length;
						compressorHeaderSent = true;
					}
					byte[] payload = pkt.b();
					// Offset 5 skips the reserved length and padding-count bytes, so only the
					// message itself is compressed.
					compressor.d(payload, 5, payloadLength - 5);
					do {
						compressor.m();
						clen += compressor.e(compressBuffer, clen, compressBuffer.Length - clen);
					} while (!compressor.b());
					clen += compressor.m(compressBuffer, clen, compressBuffer.Length - clen);
					// payloadLength keeps counting the five reserved bytes, so every size below
					// uses the same base with or without compression.
					payloadLength = 5 + clen;
				}

				// For AEAD ciphers lReturn covers the 4-byte length, the padded body and a 16-byte
				// tag, and ByteBufferHelper.S is given at least 16 and the block size.
				if (IsAeadEncryptor()) {
					lReturn = 4 + ByteBufferHelper.S(Math.Max(payloadLength + 4, 16), encryptBlockSize) + 16;

					// The padding count excludes the tag, so the body region is payload followed
					// by paddingLength filler bytes.
					paddingLength = lReturn - payloadLength - 16;
					p = new byte[lReturn];
					// The length field excludes itself and the tag: lReturn - 4 - 16.
					ByteBufferHelper.K(lReturn - 4 - 16, p, 0, 4);
					p[4] = (byte)paddingLength;

					if (compressor != null) ArrayHelper.N(compressBuffer, 0, p, 5, payloadLength - 5);
					else pkt.c(5, payloadLength - 5, p, 5);

					// Fills the paddingLength bytes that follow the payload; the region starts at
					// lReturn - paddingLength - 16.
					CryptoProvider.f(p, lReturn - paddingLength - 16, paddingLength);
					((AeadCipherTransform)encryptor).r(encryptIvSnapshot, p, 0, p.Length, p, 0);
				} else {
					// With encrypt-then-MAC the length field stays clear, so only the part after
					// it is sized to the block size and 4 is added back.
					if (outEncryptThenMac) {
						int paddingLen = ByteBufferHelper.S(Math.Max(payloadLength - 4 + 4, 12), encryptBlockSize);
						lReturn = paddingLen + 4;
					} else {
						lReturn = ByteBufferHelper.S(Math.Max(payloadLength + 4, 16), encryptBlockSize);
					}

					// Example: if the sizing gives lReturn 48 for payloadLength 30, paddingLength
					// is 18 and the length field written next is 44.
					paddingLength = lReturn - payloadLength;
					p = new byte[lReturn + outMacLength];
					// The length field excludes itself; the MAC bytes at the end are not counted
					// in it either.
					ByteBufferHelper.K(lReturn - 4, p, 0, 4);
					p[4] = (byte)paddingLength;

					if (compressor != null) ArrayHelper.N(compressBuffer, 0, p, 5, payloadLength - 5);
					else pkt.c(5, payloadLength - 5, p, 5);

					CryptoProvider.f(p, lReturn - paddingLength, paddingLength);

					// Encrypt-then-MAC encrypts from offset 4, leaving the length clear, before
					// the MAC is computed, so the MAC covers ciphertext.
					if (encryptor != null && outEncryptThenMac) {
						TransformCtr(encryptor, encryptIvSnapshot, p, 4, lReturn - 4, p, 4);
					}

					// The MAC input is the sequence number (through ByteBufferHelper.En) followed
					// by the first lReturn bytes; the result is copied to the end of p, truncated
					// to outMacLength.
					if (outMac != null) {
						outMac.Initialize();
						byte[] outPacketSeq = ByteBufferHelper.En(outSequence);
						outMac.TransformBlock(outPacketSeq, 0, outPacketSeq.Length, outPacketSeq, 0);
						outMac.TransformBlock(p, 0, lReturn, p, 0);
						outMac.TransformFinalBlock(new byte[0], 0, 0);
						ArrayHelper.N(CryptoProvider.s(outMac), 0, p, lReturn, outMacLength);
					}

					// Without encrypt-then-MAC the MAC was taken over plaintext, so the whole
					// frame, length included, is encrypted only now.
					if (encryptor != null && !outEncryptThenMac)
						TransformCtr(encryptor, encryptIvSnapshot, p, 0, lReturn, p, 0);
				}
			} catch (Exception esub) {
				// Any framing failure closes the session through D(false, false), releases the
				// send path in finally, and surfaces as error 1014.
				string msg = "Error encrypting packet: " + SshException.Q(esub);
				try {
					D(false, false);
				}
				finally {
					lock (zs) {
						sendInProgress = false;
						ThreadHelper.t(zs);
					}
				}
				throw new SshException(esub, 1014, msg);
			}

			SshException customExceptionForClosed = null;
			// The write itself happens under zs again, so outSequence and sendInProgress change
			// together with the bytes handed to the socket.
			lock (zs) {
				try {
					// The non-blocking path goes through SendEncryptedBytes, which keeps any
					// unsent tail in pendingSendBuffer; the blocking path calls B.
					if (bLib) {
						SendEncryptedBytes(p, lReturn + outMacLength);
					}
					else {
						B(p, 0, lReturn + outMacLength, 1);
					}
				} catch (Exception ex) {
					// Error 135 is not treated as a failure: the unsent tail already sits in
					// pendingSendBuffer, so the packet counts as sent and the exception is
					// rethrown only after the bookkeeping below.
					if ((ex is SshException) && ((SshException)ex).c() == 135) {
						customExceptionForClosed = (SshException)ex;
					} else { 
						try {
							D(false, false);
						}
						finally { 
							sendInProgress = false;
						}
						string msg = "Error sending packet: " + SshException.Q(ex);
						throw new SshException(ex, 1000, msg);
					}
				}

				// outSequence must advance exactly once per framed packet, including the error-135
				// case, or every later MAC and chacha nonce would be off by one.
				outSequence++;
				sendInProgress = false;
				// Only bytes sent after a completed exchange count toward the renegotiation
				// threshold; the MAC bytes are not included.
				if (keyExchangeState == 4) {
					bytesSinceKeyExchange += lReturn;
				}

				// ThreadHelper.t(zs) is skipped on this path because the throw leaves the block
				// first.
				if (customExceptionForClosed != null) throw customExceptionForClosed;

				ThreadHelper.t(zs);
			}
		}

		/// <summary>
		/// Returns at once when vh() is false. Otherwise it waits until no packet is being sent or
		/// awaited before calling the base implementation; a second caller arriving while
		/// rekeyInProgress is set does not wait.
		/// </summary>
		internal override void ProcessRekey() {
			if (!vh()) return;
			lock (zs) {
				if (!rekeyInProgress) {
					rekeyInProgress = true;
					while (sendInProgress || waitingForPacket) {
						qD();
					}
				}
				base.ProcessRekey();

				rekeyInProgress = false;

				ThreadHelper.t(zs);
			}
		}

		/// <summary>
		/// Blocks until packetQueue is non-empty, calling qD between checks, and throws 1001 when
		/// vh() turns false while still waiting.
		/// </summary>
		protected internal SftpPacket ReceivePacket() {
			lock (zs) {
				while (packetQueue.m() == 0) {
					qD();
	
					if (!vh())
						throw new SshException(1001, "Encountered error while waiting for packet: remote end disconnected.");
				}
	
				// The finally block removes the head after it has been read, so the returned
				// packet is always taken off the queue.
				try {
					return (SftpPacket)packetQueue.A(0);
				}
				finally {
					packetQueue.t(0);
				}
			}
		}

		/// <summary>
		/// Sends reason code, description and an empty language tag; it uses SendPacket, so it
		/// waits for a completed key exchange like other packets.
		/// </summary>
		protected internal void SendDisconnect(int reason, string desc) {
			LogInfo("Disconnecting: [" + reason + "] " + desc);
			SftpPacket dis = CreatePacket(SSH_MSG_DISCONNECT);
			dis.vq(reason);
			dis.vB(desc);
			// Empty language tag field.
			dis.vB("");
			SendPacket(dis);
		}

		/// <summary>
		/// The disconnect message is sent first, then D(false, false) is called.
		/// </summary>
		protected internal void Disconnect(int reason, string desc) {
			SendDisconnect(reason, desc);
			D(false, false);
		}

		/// <summary>
		/// Checks a signature blob against session using the public key from cert. An empty
		/// sshKeyAlgorithm accepts any name in the blob, a non-empty one must equal it or error
		/// 1010 is thrown. RSA and DSA keys verify with SHA1 here.
		/// </summary>
		protected internal bool VerifySignature(CertificateData cert, string sshKeyAlgorithm, byte[] blob, byte[] session) {
			SftpPacket buff = new SftpPacket(blob);
			byte[] signature = null;
			if(expectRawSignature) {
				signature = blob;
			} else {
				string type = buff.Q();
				if (sshKeyAlgorithm.Length > 0 && !sshKeyAlgorithm.Equals(type)) {
					string msg = "Cannot verify signature: found public key algorithm \"" + type + "\" while parsing signature blob; expected \"" + sshKeyAlgorithm + "\".";
					throw new SshException(1010, msg);
				} else {
					signature = buff.W();
				}
			}

			object pk = GetKeyParameters(cert, true);
			string algorithm = "SHA1";
			// For CngKeyData, B values 0, 1 and 2 choose SHA256, SHA384 and SHA512; other values
			// keep SHA1.
			if (pk is CngKeyData) {
				CngKeyData p = (CngKeyData)pk;
				if (p.B == 0) algorithm = "SHA256";
				else if (p.B == 1) algorithm = "SHA384";
				else if (p.B == 2) algorithm = "SHA512";
				// When p.e() is true the signature bytes are passed as they are and the hash name
				// becomes null.
				if (p.e()) {
					algorithm = null;
				} else {
					SftpPacket buffSig = new SftpPacket(signature);

					// Otherwise the blob holds two length-prefixed values; each is converted with
					// CngKeyData.W using p.O() and the two results are concatenated into the form
					// CryptoProvider.t receives.
					HashCalculator unwrapSig = new HashCalculator();
					unwrapSig.H(CngKeyData.W(buffSig.W(), p.O()));
					unwrapSig.H(CngKeyData.W(buffSig.W(), p.O()));
					signature = unwrapSig.j();
				}
			}

			// The result comes straight from CryptoProvider.t; this method adds no checks of its
			// own.
			return CryptoProvider.t(pk, signature, session, algorithm);
		}

		/// <summary>
		/// Drops a single leading zero byte from v.f() so the arrays hold the unsigned big-endian
		/// magnitude that RSAParameters and DSAParameters expect; only one zero byte is removed,
		/// and null maps to null.
		/// </summary>
		private static byte[] ToUnsignedBytes(BigNumber v) {
			if (v == null) return null;
			byte[] a = v.f();
			if (a[0] == 0) {
				a = ByteBufferHelper.T(a, 1, a.Length - 1);
			}
			return a;
		}

		/// <summary>
		/// Converts a certificate's key into the form CryptoProvider works with: RSAParameters when
		/// vZ() is 1, the KeyConverter result when it is 3 or 4, DSAParameters for any other value.
		/// With pub true the private part is never read; null is returned when neither part exists.
		/// </summary>
		public static object GetKeyParameters(CertificateData certP, bool pub) {
			if (certP.vZ() == 1) {
				RsaPrivateKey certR = null;
				if (!pub) certR = (RsaPrivateKey)certP.qE();
				RsaPublicKey certO = (RsaPublicKey)certP.qd();
				if (certO == null && certR == null) {
					return null;
				}
				RSAParameters cri = new RSAParameters();

				// Public values are filled first; private values then overwrite Modulus, so a
				// private key's modulus wins when both are present.
				if (certO != null) {
					cri.Modulus = ToUnsignedBytes(certO.Ug());
					cri.Exponent = ToUnsignedBytes(certO.UU());
				}

				if (certR != null) {
					cri.Modulus = (ToUnsignedBytes(certR.Ug()));
					cri.D = (ToUnsignedBytes(certR.Ui()));
					// Only a CRT private key supplies Exponent and the CRT factors; a plain
					// private key leaves Exponent from the public part, or unset if there is none.
					if (certR is RsaCrtPrivateKey) {
						RsaCrtPrivateKey certC = (RsaCrtPrivateKey)certR;
						cri.Exponent = (ToUnsignedBytes(certC.Uq()));
						cri.P = (ToUnsignedBytes(certC.Ua()));
						cri.Q = (ToUnsignedBytes(certC.UL()));
						cri.DP = (ToUnsignedBytes(certC.Uh()));
						cri.DQ = (ToUnsignedBytes(certC.UJ()));
						cri.InverseQ = (ToUnsignedBytes(certC.UR()));
					}
				}

				return cri;
			}
			else if (certP.vZ() == 3) {
				EcPrivateKey certL = null;
				if (!pub) certL = (EcPrivateKey)certP.qE();
				EcPublicKey certK = (EcPublicKey)certP.qd();
				if (certK == null && certL == null) {
					return null;
				}

				// Either argument may be null here; KeyConverter.D receives both as they are.
				return KeyConverter.D(certL, certK);
			}
			else if (certP.vZ() == 4) {
				EdwardsPrivateKey certW = null;
				if (!pub) certW = (EdwardsPrivateKey)certP.qE();
				EdwardsPublicKey certU = (EdwardsPublicKey)certP.qd();
				if (certU == null && certW == null) {
					return null;
				}

				return KeyConverter.u(certW, certU);
			}
			else {
				DsaPrivateKey certG = null;
				if (!pub) certG = (DsaPrivateKey)certP.qE();
				DsaPublicKey certF = (DsaPublicKey)certP.qd();
				if (certF == null && certG == null) {
					return null;
				}

				// Y comes from the public key and X from the private one; the domain values P, G
				// and Q come from the public key, or from the private key only when the public key
				// is missing.
				DSAParameters dsap = new DSAParameters();
				DsaDomainParameters dso = null;
				if (certF != null) {
					dsap.Y = (ToUnsignedBytes(certF.UC()));
					dso = certF.UV();
				}
				if (certG != null) {
					dsap.X = (ToUnsignedBytes(certG.UY()));
					if (certF == null) {
						dso = certG.UV();
					}
				}
				if (dso != null) {
					dsap.P = (ToUnsignedBytes(dso.UM()));
					dsap.G = (ToUnsignedBytes(dso.US()));
					dsap.Q = (ToUnsignedBytes(dso.UT()));
				}
				return dsap;
			}
		}

		/// <summary>
		/// Signs toBeSigned with the local certificate's private key and appends the length, the
		/// signature algorithm name and the signature bytes to toReturn. A CryptographicException
		/// becomes error 1013.
		/// </summary>
		protected internal void WriteSignature(SftpPacket toReturn, byte[] toBeSigned, string type) {
			try{
				byte[] b = null;
				object p = null;
				string algorithm = "SHA1";

				try {
					p = GetKeyParameters(localCertificate, false);
					if (p is CngKeyData) {
						CngKeyData psp = (CngKeyData)p;
						if(psp.B == 0) algorithm = "SHA256";
						else if(psp.B == 1) algorithm = "SHA384";
						else if(psp.B == 2) algorithm = "SHA512";
						else if(psp.e()) algorithm = null;
					}

					// Certificate key type names are turned into the plain signature names that go
					// into the output, and the rsa-sha2 forms also pin the hash to SHA256 or
					// SHA512.
					if(type.Equals("ssh-rsa-cert-v01@openssh.com")) {
						type = "ssh-rsa";
					} else if(type.Equals("rsa-sha2-256-cert-v01@openssh.com")) {
						algorithm = "SHA256";
						type = "rsa-sha2-256";
					} else if(type.Equals("rsa-sha2-512-cert-v01@openssh.com"))	{
						algorithm = "SHA512";
						type = "rsa-sha2-512";
					}

					// The signature comes from CryptoProvider.k with the chosen hash name; null is
					// passed for keys where psp.e() is true.
					b = CryptoProvider.k(p, toBeSigned, algorithm);

					// For CngKeyData without e(), the signature is split into two equal halves and
					// each half is written as its own length-prefixed value, the same two-part
					// layout VerifySignature reads.
					if ((p is CngKeyData) && !((CngKeyData)p).e()) {
						SftpPacket wrapSig = new SftpPacket();
						int half = b.Length / 2;
						wrapSig.vi(CryptoProvider.N(ByteBufferHelper.T(b, 0, half)));
						wrapSig.vi(CryptoProvider.N(ByteBufferHelper.T(b, half, half)));
						b = wrapSig.m();
					}
				} catch (NativeCryptoException ex) {
					// Only when IEngineBase.zn is set, a failed native signing is retried with
					// SystemCrypto.SignHash on the certificate handle qu(); if that retry throws,
					// the original exception is rethrown instead.
					if (IEngineBase.zn) {
						try {
							p = GetKeyParameters(localCertificate, true);
							if (localCertificate.qu() != IntPtr.Zero) {
								b = nsoftware.Sys.Internal.Public.SystemCrypto.SignHash(toBeSigned, localCertificate.qu(), 32772);
							}
						} catch {
							throw ex;
						}
					} else {
						throw ex;
					}
				}


				// The name written before the signature: for RSA the possibly renamed type, or
				// ssh-rsa when ByteBufferHelper.EW(type) is true; for CngKeyData one name per B
				// value; otherwise the type, or ssh-dss when EW is true.
				string keyAlgorithm = "";
				if (p is RSAParameters) {
					if (!ByteBufferHelper.EW(type)) {
						keyAlgorithm = type;
					} else {
						keyAlgorithm = "ssh-rsa";
					}
				} else if (p is CngKeyData) {
					CngKeyData px = (CngKeyData)p;
					if (px.B == 0) keyAlgorithm = "ecdsa-sha2-nistp256";
					else if (px.B == 1) keyAlgorithm = "ecdsa-sha2-nistp384";
					else if (px.B == 2) keyAlgorithm = "ecdsa-sha2-nistp521";
					else if (px.B == 3) keyAlgorithm = "ssh-ed25519";
					else if (px.B == 4) keyAlgorithm = "ssh-ed448";
				} else {
					if (!ByteBufferHelper.EW(type)) {
						keyAlgorithm = type;
					} else {
						keyAlgorithm = "ssh-dss";
					}
				}

				// The outer length covers two 4-byte length prefixes plus the name and the
				// signature bytes, hence the + 8.
				toReturn.vq(keyAlgorithm.Length + b.Length + 8);
				toReturn.vB(keyAlgorithm);
				toReturn.vi(b);
			}
			catch (CryptographicException ex) {
				string msg = "Cannot sign data: " + SshException.Q(ex);
				throw new SshException(1013, msg);
			}
		}

		/// <summary>
		/// Sends one CHANNEL_DATA packet, then records the bytes with channel.j(length). Callers
		/// must keep length within what channel.I allowed, since no check is made here.
		/// </summary>
		protected internal virtual void SendChannelDataChunk(ISubsystemHandler channel, byte[] data, int offset, int length) {
			SftpPacket wire = CreatePacket(SSH_MSG_CHANNEL_DATA);
			wire.vq(channel.mm());
			wire.R(data, offset, length);
			SendPacket(wire);
			channel.j(length);
			// Every data path refreshes this value to ArrayHelper.K() plus channel.y() times
			// ITimeoutSettings.a whenever channel.y() is positive.
			if (channel.y() > 0) {
				channel.y(ArrayHelper.K() + channel.y() * ((ITimeoutSettings)this).a);
			}
		}

		/// <summary>
		/// Blocking send: it waits whenever channel.my() is 0 and sends chunks sized by channel.I
		/// until all length bytes are out. Each chunk is sized and sent under zs so the amount
		/// allowed and the packet sent stay paired.
		/// </summary>
		protected internal virtual void SendChannelWindowed(ISubsystemHandler channel, byte[] data, int offset, int length) {
			int off = 0;
			int bytesSent = 0;
			while (off < length) {
				// Throws 1001 when, after a wait, vh() is false or channel.mK() is true, instead
				// of waiting forever for a window adjustment.
				while (channel.my() == 0) {
					qD();
					if (!(vh() && !channel.mK())) {
						string msg = "Cannot send channel data: remote end disconnected before adjusting window.";
						throw new SshException(1001, msg);
					}
				}

				lock (zs) {
					// Example: for 100000 bytes and a 32768 limit, if channel.I allows full chunks
					// each time, the chunks are 32768, 32768, 32768 and 1696.
					bytesSent = channel.I(length - off, maxPacketSize);
					SendChannelDataChunk(channel, data, offset + off, bytesSent);
					off += bytesSent;
				}
			}
		}

		/// <summary>
		/// Sends the whole array through the blocking windowed path.
		/// </summary>
		protected internal void SendChannelBuffer(ISubsystemHandler channel, byte[] data) {
			SendChannelWindowed(channel, data, 0, data.Length);
		}

		/// <summary>
		/// Sends the whole array through the non-blocking path, which may throw error 135.
		/// </summary>
		protected internal void SendChannelBytes(ISubsystemHandler channel, byte[] data) {
			SendChannelRange(channel, data, 0, data.Length);
		}

		/// <summary>
		/// Non-blocking send that never waits: progress within this call is kept in channel.mT(),
		/// and each condition that would need waiting sets a ChannelBlocked bit and throws error
		/// 135, so callers only ever see 135 for would-block cases.
		/// </summary>
		protected internal void SendChannelRange(ISubsystemHandler channel, byte[] data, int offset, int length) {
			// Progress starts from zero on every call, so a retry after 135 must pass only the
			// part not yet accepted.
			channel.r(0);
			// A channel with any blocked reason still pending is refused before anything is sent.
			if (!channel.ma()) throw new SshException(135, "The channel is blocked. Please try to send later.");
			while (channel.mT() < length) {
				// A key exchange in progress marks the channel rekey-blocked; ApplyChannelFlush(2)
				// clears that bit after NEWKEYS.
				if (!(IsKeyExchangeComplete())) {
					channel.K(channel.mb() | ChannelBlockedRekey);
					throw new SshException(135, "The channel key-reexchange is started. Please try to send later.");
				}
				// A zero remote window marks the channel window-blocked; OnChannelEof clears the
				// bit once the window is positive again.
				if (channel.my() == 0) {
					channel.K(channel.mb() | ChannelBlockedWindow);
					throw new SshException(135, "The channel's remote window is 0. Please try to send later.");
				}
				int bytesSent = channel.I(length - channel.mT(), maxPacketSize);
				SftpPacket wire = CreatePacket(SSH_MSG_CHANNEL_DATA);
				wire.vq(channel.mm());
				wire.R(data, offset + channel.mT(), bytesSent);

				try {
					SendPacketInternal(wire, false, true);
				} catch (SshException ex) {
					// With 135 the packet's bytes already sit in pendingSendBuffer, so the chunk
					// counts as sent and the channel is marked socket-blocked before the same
					// exception is rethrown below.
					if (ex.c() == 135) {
						channel.j(bytesSent);
						channel.r(channel.mT() + bytesSent);
						channel.K(channel.mb() | ChannelBlockedSocket);
					} else if (ex.c() == 1133) {
						// Error 1133 from SendPacketInternal means a key exchange began, so it
						// becomes the rekey-blocked flag plus error 135.
						channel.K(channel.mb() | ChannelBlockedRekey);
						throw new SshException(135, "Operation would block");
					} else if (ex.c() == 1130) {
						// Error 1130 from FlushPendingSends means older bytes are still stuck, so
						// the channel is marked socket-blocked.
						channel.K(channel.mb() | ChannelBlockedSocket);
						throw new SshException(135, "Operation would block.");
					}
					// Rethrows the 135 case after its bookkeeping, and any other error unchanged.
					throw ex;
				}

				channel.j(bytesSent);
				channel.r(channel.mT() + bytesSent);
			}
		}

		/// <summary>
		/// Writes encrypted bytes with D; on error 135 every channel is marked socket-blocked and
		/// the bytes from qq() to the end are kept in pendingSendBuffer. The exception is always
		/// rethrown.
		/// </summary>
		protected internal void SendEncryptedBytes(byte[] data, int length) {
			try {
				D(data, 0, length);
			}
			catch (SshException ex) {
				if (ex.c() == 135) {
					IEnumerator e = ThreadHelper.r(channels);
					while (e.MoveNext()) {
						ISubsystemHandler tempChannel = (ISubsystemHandler)ThreadHelper.n(channels, e.Current);
						tempChannel.K(tempChannel.mb() | ChannelBlockedSocket);
					}
					
					// Only the part from offset qq() onward is kept, which FlushPendingSends later
					// sends first.
					pendingSendBuffer.r(data, qq(), length - qq());
				}

				throw ex;
			}
		}

		/// <summary>
		/// Waits for one message type; see WaitForPacketMatch.
		/// </summary>
		protected internal SftpPacket WaitForPacketType(byte type) {
			return WaitForPacketMatch(new byte[] {type});
		}

		/// <summary>
		/// Consumes queued packets until one has a type in types, hands that one to ProcessPacket
		/// and returns it. Packets of other types are taken off the queue and dropped, so only call
		/// this when nothing else needs them.
		/// </summary>
		protected internal SftpPacket WaitForPacketMatch(byte[] types) {
			// Set before taking zs, so ProcessRekey already sees a receive in progress while this
			// thread waits for the lock.
			waitingForPacket = true;
			SftpPacket m = null;
			lock (zs) {
				try {
					while (waitingForPacket) {
						m = ReceivePacket();
						if (m != null) {
							for (int i = 0; i < types.Length && waitingForPacket; i++) {
								// The loop stops at the first matching type, leaving
								// waitingForPacket false.
								waitingForPacket = GetMessageType(m) != types[i];
							}
		
							// An empty types array accepts the first packet of any type.
							if (types.Length == 0) {
								waitingForPacket = false;
							}
		
							if (!waitingForPacket) {
								// The matching packet is handed to ProcessPacket so its state
								// effects apply, and it is still returned for the caller to parse.
								ProcessPacket(m);
							}
						}
					}
				}
				finally {
					// Cleared on every exit, including exceptions from ReceivePacket, so
					// ProcessRekey is never left waiting.
					waitingForPacket = false;
					ThreadHelper.t(zs);
				}
			}
		
			return m;
		}

		protected internal SftpPacket SendAndWaitForReply(SftpPacket pkt, byte type) {
			return SendAndWait(pkt, new byte[] {type});
		}

		/// <summary>
		/// zs is held across both the send and the start of the wait, so no other caller taking the
		/// lock can consume the reply in between; C# locks are reentrant, so the nested locks
		/// inside are fine.
		/// </summary>
		protected internal SftpPacket SendAndWait(SftpPacket pkt, byte[] types) {
			lock (zs) {
				SendPacket(pkt);
				return WaitForPacketMatch(types);
			}
		}

		/// <summary>
		/// Returns the transport to a pre-handshake state on the same session and starts over: the
		/// algorithm lists are filtered again, counters, ciphers, MACs, compression, parser state,
		/// DH values and hashes are cleared, and all channels and queued packets are dropped. Uk,
		/// ExchangeVersions and StartKeyExchange then run in that order.
		/// </summary>
		protected internal virtual void ResetForReconnect() {
			acceptChannelOpen = false;
			// When IEngineBase.A is set the key-exchange list goes through KexAlgorithms.t instead
			// of KexAlgorithms.m.
			if (IEngineBase.A) keyExchangeAlgorithms = KexAlgorithms.t(keyExchangeAlgorithms); else keyExchangeAlgorithms = KexAlgorithms.m(keyExchangeAlgorithms);
			hostKeyAlgorithms = KexAlgorithms.v(hostKeyAlgorithms);
			encryptionAlgorithms = KexAlgorithms.X(encryptionAlgorithms);
			macAlgorithms = KexAlgorithms.E(macAlgorithms);
			compressionAlgorithms = KexAlgorithms.j(compressionAlgorithms);
	
			outSequence = 0;
			inSequence = 0;
			encryptor = null;
			decryptor = null;
			outMac = null;
			inMac = null;
			outMacLength = 0;
			inMacLength = 0;
			inMacIndex = 0;
			
			compressBuffer = IEngineBase.a;
			decompressBuffer = IEngineBase.a;
			inMacBuffer = IEngineBase.a;
			compressor = null;
			decompressor = null;
			
			compressorHeaderSent = false;
			decompressorHeaderChecked = false;
			
			processState = 0;
			inPacketLength = 0;
			inRead = 0;
			inDecrypted = 0;
			
			// Block size 8 with no decryptor means state 1 of OnDataReceived reads 8 clear bytes
			// before parsing a length; the parser needs a positive block size here before packets
			// arrive.
			encryptBlockSize = 8;
			decryptBlockSize = 8;
			
			dhPrime = null;
			dhGenerator = null;
			dhPrivate = null;
			dhRemoteValue = null;
			dhLocalValue = null;
			sharedSecret = null;
			
			exchangeHashAlgorithm = null;
			sessionHash = null;
			// Clearing sessionId makes the next ComputeExchangeHash define a new session id
			// instead of keeping the old one.
			sessionId = null;
			
			clientIdentification = "";
			serverIdentification = "";
			
			clientKexPayload = null;
			serverKexPayload = null;
			localHostKeyBlob = null;
			
			lastChannelId = 0;
			channels.Clear();
			packetQueue.Clear();

			// Order matters: the version exchange must finish before StartKeyExchange sends
			// KEXINIT.
			Uk();
			ExchangeVersions();
			StartKeyExchange();
		}

		/// <summary>
		/// Sends the local identification and collects the peer's, reading with mQ(1024) until a
		/// line starting with "SSH-" arrives or the collected text reaches 65536 characters. The
		/// peer's line must match versionPattern; banner lines before it are kept in what
		/// SetRemoteVersion receives.
		/// </summary>
		protected internal void ExchangeVersions() {
			// The string sent is remoteVersion, which SetRemoteVersionString and the SSHVersion
			// setting fill; it is also what SetLocalVersion is told was sent.
			SetLocalVersion(remoteVersion);
			LogInfo("Sending local version: \"" + remoteVersion + "\".");
			mJ(remoteVersion);
			mz(IEngineBase.F);
			mF(true);
			string sshVersion = null;
	
			// Get the remote SSH version. 
			string serverResponse = "";
			while (true) {
				sshVersion = mQ (1024);
				serverResponse = serverResponse + sshVersion;
				// Lines not starting with "SSH-" are treated as banner text and joined with CRLF.
				// Example: "Welcome" then "SSH-2.0-X" leaves serverResponse as
				// "Welcome\r\nSSH-2.0-X".
				if (!sshVersion.StartsWith("SSH-") && serverResponse.Length < 65536) {
					serverResponse = serverResponse + "\r\n";
				} else {
					// The pattern check runs on the last line read, so reaching the 65536 limit
					// checks a banner line, which normally fails the pattern.
					if (MatchesVersionPattern(sshVersion, versionPattern)) break;
					string msg = "Unrecognized remote SSH version string format: " + sshVersion;
					SshException ex = new SshException(1002, msg);
					// With failOnBadVersion off the mismatch is reported through w and the
					// handshake continues with whatever was read.
					if (failOnBadVersion) {
						throw ex;
					} else {
						w(ex);
						break;
					}
				}
			}
	
			LogInfo("Read remote version string: \"" + sshVersion + "\".");
			// The full text, banner included, is handed on; StripIdentificationPrefix removes the
			// part before "SSH-" when it is hashed.
			SetRemoteVersion(serverResponse);
			mF(false);
			mz(IEngineBase.a);
		}

		/// <summary>
		/// Builds and sends the local KEXINIT: cookie, then the name-lists in protocol order, two
		/// empty language lists, a false guessed-packet flag and a trailing reserved field. It
		/// resets keyExchangeState to 0, so it must not be called while an exchange is already past
		/// that point.
		/// </summary>
		protected internal void SendAlgorithmList() {
			LogInfo("Preparing algorithm negotiation.");
			SftpPacket buff = CreatePacket(SSH_MSG_KEXINIT);
			// Reserves the 16-byte cookie field that ReadAlgorithmList skips with vt(16) on the
			// receiving side.
			buff.vY(16);
			buff.vB(ByteBufferHelper.pd(keyExchangeAlgorithms, ","));
			buff.vB(ByteBufferHelper.pd(hostKeyAlgorithms, ","));
			// The same local list is offered for both directions, as with MAC and compression
			// below.
			buff.vB(ByteBufferHelper.pd(encryptionAlgorithms, ","));
			buff.vB(ByteBufferHelper.pd(encryptionAlgorithms, ","));
			buff.vB(ByteBufferHelper.pd(macAlgorithms, ","));
			buff.vB(ByteBufferHelper.pd(macAlgorithms, ","));
			buff.vB(ByteBufferHelper.pd(compressionAlgorithms, ","));
			buff.vB(ByteBufferHelper.pd(compressionAlgorithms, ","));
			// Two empty language name-lists.
			buff.vB("");
			buff.vB("");
			// No guessed key-exchange packet follows this KEXINIT.
			buff.x(false);
			buff.vi(IEngineBase.a);

			// The hook receives the packet from offset 5, past the five reserved header bytes, so
			// it sees the payload that is later hashed.
			this.SetEncryptionIv(buff.d(5));

			// Reset before sending so a KEXINIT received next is accepted by ProcessPacket's state
			// check.
			keyExchangeState = 0;
			LogInfo("Sending local enabled algorithm list.");

			LogAlgorithmLists(true, keyExchangeAlgorithms, hostKeyAlgorithms, encryptionAlgorithms, macAlgorithms, compressionAlgorithms);
			
			// Sent with reExchange true so it bypasses SendPacketInternal's wait for a completed
			// exchange, which would otherwise never end during a rekey.
			SendPacketWithFlag(buff, true);
		}

		public void SetLocalHostKeyBlob(byte[] hostKeysRemaining) {
			localHostKeyBlob = hostKeysRemaining;
		}

		public BigNumber GetDhRemoteValue() {
			return dhRemoteValue;
		}
		
		public BigNumber GetDhLocalValue() {
			return dhLocalValue;
		}

		/// <summary>
		/// Parses the hex string as the private value and sends the matching public value;
		/// dhGenerator and dhPrime must be set first.
		/// </summary>
		public void SetDhValueFromHex(string value) {
			SendDhValue(new BigNumber(value, 16));
		}

		/// <summary>
		/// Returns an empty string when no private value exists yet.
		/// </summary>
		public string GetDhValueHex() {
			return dhPrivate != null?dhPrivate.PU(16):"";
		}

		/// <summary>
		/// Picks the fixed prime, generator 2, prime size and exchange hash matching the negotiated
		/// keyExchangeAlgorithm, then sends a public value built from a private value of sizeofP/8
		/// bytes. Only the five listed algorithms are handled; for any other, sizeofP stays 0 and
		/// dhPrime and dhGenerator keep their previous values.
		/// </summary>
		public void GenerateDhParameters() {
			int sizeofP = 0;
			string msg;
	
			try {
				if (keyExchangeAlgorithm.Equals(KexAlgorithms.T)) {		
					dhPrime = new BigNumber(
						"FFFFFFFFFFFFFFFFC90FDAA22168C234C4C6628B80DC1CD129024E088A67CC74020BBEA63B139B22514A08798E3404DDEF9519B3CD3A431B302B0A6DF25F14374FE1356D6D51C245E485B576625E7EC6F44C42E9A637ED6B0BFF5CB6F406B7EDEE386BFB5A899FA5AE9F24117C4B1FE649286651ECE65381FFFFFFFFFFFFFFFF",
						16);
					dhGenerator = new BigNumber("2", 10);
					sizeofP = 1024;
					exchangeHashAlgorithm = CryptoProvider.E("SHA1");
				} else if (keyExchangeAlgorithm.Equals(KexAlgorithms.A)) {
					dhPrime = new BigNumber(
						"FFFFFFFFFFFFFFFFC90FDAA22168C234C4C6628B80DC1CD129024E088A67CC74020BBEA63B139B22514A08798E3404DDEF9519B3CD3A431B302B0A6DF25F14374FE1356D6D51C245E485B576625E7EC6F44C42E9A637ED6B0BFF5CB6F406B7EDEE386BFB5A899FA5AE9F24117C4B1FE649286651ECE45B3DC2007CB8A163BF0598DA48361C55D39A69163FA8FD24CF5F83655D23DCA3AD961C62F356208552BB9ED529077096966D670C354E4ABC9804F1746C08CA18217C32905E462E36CE3BE39E772C180E86039B2783A2EC07A28FB5C55DF06F4C52C9DE2BCBF6955817183995497CEA956AE515D2261898FA051015728E5A8AACAA68FFFFFFFFFFFFFFFF",
						16);
					dhGenerator = new BigNumber("2", 10);
					sizeofP = 2048;
					exchangeHashAlgorithm = CryptoProvider.E("SHA1");
				} else if (keyExchangeAlgorithm.Equals(KexAlgorithms.S)) {
					dhPrime = new BigNumber(
						"FFFFFFFFFFFFFFFFC90FDAA22168C234C4C6628B80DC1CD129024E088A67CC74020BBEA63B139B22514A08798E3404DDEF9519B3CD3A431B302B0A6DF25F14374FE1356D6D51C245E485B576625E7EC6F44C42E9A637ED6B0BFF5CB6F406B7EDEE386BFB5A899FA5AE9F24117C4B1FE649286651ECE45B3DC2007CB8A163BF0598DA48361C55D39A69163FA8FD24CF5F83655D23DCA3AD961C62F356208552BB9ED529077096966D670C354E4ABC9804F1746C08CA18217C32905E462E36CE3BE39E772C180E86039B2783A2EC07A28FB5C55DF06F4C52C9DE2BCBF6955817183995497CEA956AE515D2261898FA051015728E5A8AACAA68FFFFFFFFFFFFFFFF",
						16);
					dhGenerator = new BigNumber("2", 10);
					sizeofP = 2048;
					// Same prime as the previous branch; only the exchange hash differs.
					exchangeHashAlgorithm = CryptoProvider.E("SHA256");
				} else if (keyExchangeAlgorithm.Equals(KexAlgorithms.d)) {
					dhPrime = new BigNumber(
						"FFFFFFFFFFFFFFFFC90FDAA22168C234C4C6628B80DC1CD129024E088A67CC74020BBEA63B139B22514A08798E3404DDEF9519B3CD3A431B302B0A6DF25F14374FE1356D6D51C245E485B576625E7EC6F44C42E9A637ED6B0BFF5CB6F406B7EDEE386BFB5A899FA5AE9F24117C4B1FE649286651ECE45B3DC2007CB8A163BF0598DA48361C55D39A69163FA8FD24CF5F83655D23DCA3AD961C62F356208552BB9ED529077096966D670C354E4ABC9804F1746C08CA18217C32905E462E36CE3BE39E772C180E86039B2783A2EC07A28FB5C55DF06F4C52C9DE2BCBF6955817183995497CEA956AE515D2261898FA051015728E5A8AAAC42DAD33170D04507A33A85521ABDF1CBA64ECFB850458DBEF0A8AEA71575D060C7DB3970F85A6E1E4C7ABF5AE8CDB0933D71E8C94E04A25619DCEE3D2261AD2EE6BF12FFA06D98A0864D87602733EC86A64521F2B18177B200CBBE117577A615D6C770988C0BAD946E208E24FA074E5AB3143DB5BFCE0FD108E4B82D120A92108011A723C12A787E6D788719A10BDBA5B2699C327186AF4E23C1A946834B6150BDA2583E9CA2AD44CE8DBBBC2DB04DE8EF92E8EFC141FBECAA6287C59474E6BC05D99B2964FA090C3A2233BA186515BE7ED1F612970CEE2D7AFB81BDD762170481CD0069127D5B05AA993B4EA988D8FDDC186FFB7DC90A6C08F4DF435C934063199FFFFFFFFFFFFFFFF",
						16);
					dhGenerator = new BigNumber("2", 10);
					sizeofP = 4096;
					exchangeHashAlgorithm = CryptoProvider.E("SHA512");
				} else if (keyExchangeAlgorithm.Equals(KexAlgorithms.bcb)) {
					dhPrime = new BigNumber(
						"FFFFFFFFFFFFFFFFC90FDAA22168C234C4C6628B80DC1CD129024E088A67CC74020BBEA63B139B22514A08798E3404DDEF9519B3CD3A431B302B0A6DF25F14374FE1356D6D51C245E485B576625E7EC6F44C42E9A637ED6B0BFF5CB6F406B7EDEE386BFB5A899FA5AE9F24117C4B1FE649286651ECE45B3DC2007CB8A163BF0598DA48361C55D39A69163FA8FD24CF5F83655D23DCA3AD961C62F356208552BB9ED529077096966D670C354E4ABC9804F1746C08CA18217C32905E462E36CE3BE39E772C180E86039B2783A2EC07A28FB5C55DF06F4C52C9DE2BCBF6955817183995497CEA956AE515D2261898FA051015728E5A8AAAC42DAD33170D04507A33A85521ABDF1CBA64ECFB850458DBEF0A8AEA71575D060C7DB3970F85A6E1E4C7ABF5AE8CDB0933D71E8C94E04A25619DCEE3D2261AD2EE6BF12FFA06D98A0864D87602733EC86A64521F2B18177B200CBBE117577A615D6C770988C0BAD946E208E24FA074E5AB3143DB5BFCE0FD108E4B82D120A92108011A723C12A787E6D788719A10BDBA5B2699C327186AF4E23C1A946834B6150BDA2583E9CA2AD44CE8DBBBC2DB04DE8EF92E8EFC141FBECAA6287C59474E6BC05D99B2964FA090C3A2233BA186515BE7ED1F612970CEE2D7AFB81BDD762170481CD0069127D5B05AA993B4EA988D8FDDC186FFB7DC90A6C08F4DF435C93402849236C3FAB4D27C7026C1D4DCB2602646DEC9751E763DBA37BDF8FF9406AD9E530EE5DB382F413001AEB06A53ED9027D831179727B0865A8918DA3EDBEBCF9B14ED44CE6CBACED4BB1BDB7F1447E6CC254B332051512BD7AF426FB8F401378CD2BF5983CA01C64B92ECF032EA15D1721D03F482D7CE6E74FEF6D55E702F46980C82B5A84031900B1C9E59E7C97FBEC7E8F323A97A7E36CC88BE0F1D45B7FF585AC54BD407B22B4154AACC8F6D7EBF48E1D814CC5ED20F8037E0A79715EEF29BE32806A1D58BB7C5DA76F550AA3D8A1FBFF0EB19CCB1A313D55CDA56C9EC2EF29632387FE8D76E3C0468043E8F663F4860EE12BF2D5B0B7474D6E694F91E6DBE115974A3926F12FEE5E438777CB6A932DF8CD8BEC4D073B931BA3BC832B68D9DD300741FA7BF8AFC47ED2576F6936BA424663AAB639C5AE4F5683423B4742BF1C978238F16CBE39D652DE3FDB8BEFC848AD922222E04A4037C0713EB57A81A23F0C73473FC646CEA306B4BCBC8862F8385DDFA9D4B7FA2C087E879683303ED5BDD3A062B3CF5B3A278A66D2A13F83F44F82DDF310EE074AB6A364597E899A0255DC164F31CC50846851DF9AB48195DED7EA1B1D510BD7EE74D73FAF36BC31ECFA268359046F4EB879F924009438B481C6CD7889A002ED5EE382BC9190DA6FC026E479558E4475677E9AA9E3050E2765694DFC81F56E880B96E7160C980DD98EDD3DFFFFFFFFFFFFFFFFF",
						16);
					dhGenerator = new BigNumber("2", 10);
					sizeofP = 8192;
					exchangeHashAlgorithm = CryptoProvider.E("SHA512");
				}
			}
			catch (CryptographicException ex) {
				msg = "Cannot generate X: " + SshException.Q(ex);
				throw new SshException(1006, msg);
			}
	
			// Example: a 2048-bit prime gives CryptoProvider.D(256), the private value's source
			// bytes.
			SendDhValue(new BigNumber(CryptoProvider.D(sizeofP / 8)));
		}

		/// <summary>
		/// Stores the private value and passes dhGenerator.w(dhPrivate, dhPrime) to SendMpInt; the
		/// result depends on all three values being set.
		/// </summary>
		public void SendDhValue(BigNumber value) {
			dhPrivate = value;
			SendMpInt(dhGenerator.w(dhPrivate, dhPrime));
		}

		/// <summary>
		/// Parses the peer's KEXINIT in the same field order SendAlgorithmList writes and
		/// negotiates each category against the local lists, throwing 1003 on the first category
		/// with no match.
		/// </summary>
		protected internal virtual void ReadAlgorithmList(SftpPacket packet) {
			LogInfo("Reading remote enabled algorithm list.");
			SetCookie(packet.m());
			// Skips the peer's 16-byte cookie.
			packet.vt(16);
			
			// Despite the variable names, the lists come in wire order: key exchange, host key,
			// then encryption, MAC and compression, each first for client to server and then
			// server to client.
			string[] clientKEXAlgs = ByteBufferHelper.j(packet.Q(), ",");
			string[] serverKEXAlgs = ByteBufferHelper.j(packet.Q(), ",");
			string[] clientCryAlgs = ByteBufferHelper.j(packet.Q(), ",");
			string[] serverCryAlgs = ByteBufferHelper.j(packet.Q(), ",");
			string[] clientMACAlgs = ByteBufferHelper.j(packet.Q(), ",");
			string[] serverMACAlgs = ByteBufferHelper.j(packet.Q(), ",");
			string[] clientCompAlgs = ByteBufferHelper.j(packet.Q(), ",");
			string[] serverCompAlgs = ByteBufferHelper.j(packet.Q(), ",");
			// Logs the peer's key exchange, host key and the client-to-server encryption, MAC and
			// compression lists.
			LogAlgorithmLists(false, clientKEXAlgs, serverKEXAlgs, clientCryAlgs, clientMACAlgs, clientCompAlgs);
			// The local list is always the first argument, so NegotiateAlgorithm sees the same
			// order for every category.
			keyExchangeAlgorithm = NegotiateOrFail(keyExchangeAlgorithms, clientKEXAlgs, "key exchange");
			serverHostKeyAlgorithm = NegotiateOrFail(hostKeyAlgorithms, serverKEXAlgs, "server host key");
			clientCipherName = NegotiateOrFail(encryptionAlgorithms, clientCryAlgs, "client encryption");
			serverCipherName = NegotiateOrFail(encryptionAlgorithms, serverCryAlgs, "server encryption");
			// AEAD ciphers carry their own tag, so the MAC becomes "none" without negotiating; the
			// MAC lists were still read above, keeping the packet position right.
			if (IsAeadCipher(clientCipherName)) {
				clientMacName = "none";
			} else {
				clientMacName = NegotiateOrFail(macAlgorithms, clientMACAlgs, "client MAC");
			}
			if (IsAeadCipher(serverCipherName)) {
				serverMacName = "none";
			} else {
				serverMacName = NegotiateOrFail(macAlgorithms, serverMACAlgs, "server MAC");
			}
			clientCompressionName = NegotiateOrFail(compressionAlgorithms, clientCompAlgs, "client compression");
			serverCompressionName = NegotiateOrFail(compressionAlgorithms, serverCompAlgs, "server compression");
			// Ignore the language lists.
			packet.Q();
			packet.Q();
	
			// Only matters when the peer says a guessed key-exchange packet follows.
			algorithmMismatch = false;
			bool guessedPacketSent = packet.u();
			if (guessedPacketSent) {
				// The guess stands only if both the negotiated key exchange and host key are the
				// peer's first entries. Example: the peer lists "a,b", b is negotiated, so
				// algorithmMismatch is set.
				if (!ByteBufferHelper.R(keyExchangeAlgorithm, clientKEXAlgs[0]) 
						|| !ByteBufferHelper.R(serverHostKeyAlgorithm, serverKEXAlgs[0])) {
					algorithmMismatch = true;
				}
			}
	
			LogInfo("Algorithm negotiation complete.");
		}

		public void SetLocalKeysAfterRemote(bool val) {
			this.sendLocalKeysAfterRemote = val;
		}

		public bool IsLocalKeysAfterRemote() {
			return sendLocalKeysAfterRemote;
		}

		public void SetKeyRenegotiationThreshold(long val) {
			this.keyRenegotiationThreshold = val;
		}

		public long GetKeyRenegotiationThreshold() {
			return keyRenegotiationThreshold;
		}

		/// <summary>
		/// Throws 1001 when vh() is false. Otherwise it sends KEXINIT and, holding zs, loops on qD
		/// until keyExchangeState reaches 4, throwing 1001 if vh() turns false during the wait.
		/// </summary>
		protected internal void StartKeyExchange() {
			if (!vh()) throw new SshException(1001, "Action impossible while not connected.");
			lock (zs) {
				LogInfo("Beginning key exchange.");
				SendAlgorithmList();
				mP(true);
				while (keyExchangeState != 4) {
					if (!vh()) {
						string msg = "Other end disconnected during key negotiation.";
						throw new SshException(1001, msg);
					}
					qD();
				}
			}
		}

		/// <summary>
		/// When "SSH-" occurs (matched case-insensitively) after position 0, ByteBufferHelper.m is
		/// applied with that index; at position 0 or when absent, the string is returned unchanged.
		/// </summary>
		private string StripIdentificationPrefix(string original) {
			int index = original.ToUpper().IndexOf("SSH-");
			if (index > 0) return ByteBufferHelper.m(original, index); else return original;
		}
		
		/// <summary>
		/// Builds the exchange hash input and hashes it with exchangeHashAlgorithm, which must
		/// already be set, as GenerateDhParameters does. Both peers must concatenate exactly the
		/// same fields in the same order, or every derived key differs.
		/// </summary>
		protected internal void ComputeExchangeHash() {
			OnKeyExchangeStart();
			SftpPacket hashopi = new SftpPacket();
			// Identification strings, both KEXINIT payloads and the host key blob come first for
			// every key-exchange kind.
			hashopi.vB(StripIdentificationPrefix(clientIdentification));
			hashopi.vB(StripIdentificationPrefix(serverIdentification));
			hashopi.vi(clientKexPayload);
			hashopi.vi(serverKexPayload);
			hashopi.vi(localHostKeyBlob);
			// For these kinds the size fields, prime and generator are hashed before the two
			// public values and the shared secret.
			if (KexAlgorithms.u(keyExchangeAlgorithm)) {
				if (!omitWindowSizes) {
					hashopi.vq(initialWindowSize);
				}
				hashopi.vq(windowSizeField);
				if (!omitWindowSizes) {
					hashopi.vq(initialPacketSize);
				}
				hashopi.vi(dhPrime.f());
				hashopi.vi(dhGenerator.f());
				hashopi.vi(dhRemoteValue.f());
				hashopi.vi(dhLocalValue.f());
				hashopi.vi(sharedSecret.f());
			} else if (KexAlgorithms.y(keyExchangeAlgorithm)) {
				// For these kinds the two seeds replace the public values, server seed first.
				hashopi.vi(serverIvSeed);
				hashopi.vi(clientIvSeed);
				hashopi.vi(sharedSecret.f());
			} else {
				// Remote value before local value, then the shared secret.
				hashopi.vi(dhRemoteValue.f());
				hashopi.vi(dhLocalValue.f());
				hashopi.vi(sharedSecret.f());
			}
	
			try {
				// A hashing failure becomes error 1011, and sessionHash keeps its previous value.
				sessionHash = exchangeHashAlgorithm.ComputeHash(hashopi.m());
			}
			catch (CryptographicException ex) {
				string msg = "Failed to generate exchange hash: " + SshException.Q(ex);
				throw new SshException(1011, msg);
			}
	
			// Only the first exchange sets sessionId; later rekeys keep it, which DeriveKey relies
			// on.
			if (sessionId == null) {
				sessionId = sessionHash;
			}
		}

		/// <summary>
		/// Computes the hash lazily, which also calls the OnKeyExchangeStart hook.
		/// </summary>
		public byte[] GetExchangeHash() {
			if (sessionHash == null) {
				ComputeExchangeHash();
			}
			return sessionHash;
		}

		/// <summary>
		/// Computing on demand also fills sessionHash.
		/// </summary>
		public byte[] GetSessionId() {
			if (sessionId == null) {
				ComputeExchangeHash();
			}
			return sessionId;
		}

		/// <summary>
		/// Derives the six per-direction values with the letters A to F: IVs A and B, cipher keys C
		/// and D, integrity keys E and F. Lengths come from KeyDerivationHelper for the negotiated
		/// names.
		/// </summary>
		protected internal void DeriveKeys() {
			ivClientToServer = this.DeriveKey('A', KeyDerivationHelper.r(clientCipherName));
			encryptionKeyClientToServer = this.DeriveKey('C', KeyDerivationHelper.X(clientCipherName));
			
			// AEAD ciphers need no separate integrity key, so the E and F fields keep their
			// previous values.
			if (!IsAeadCipher(clientCipherName))
				integrityKeyClientToServer = this.DeriveKey('E', KeyDerivationHelper.X(clientMacName, useBugCompatibleHmac));
			
			ivServerToClient = this.DeriveKey('B', KeyDerivationHelper.r(serverCipherName));
			encryptionKeyServerToClient = this.DeriveKey('D', KeyDerivationHelper.X(serverCipherName));
	
			if (!IsAeadCipher(serverCipherName))
				integrityKeyServerToClient = this.DeriveKey('F', KeyDerivationHelper.X(serverMacName, useBugCompatibleHmac));
		}

		/// <summary>
		/// Expands the shared secret and exchange hash into length bytes: the first block hashes
		/// secret, exchange hash, the letter and sessionId, and each further block hashes secret,
		/// exchange hash and all key bytes produced so far. Failures become error 1012.
		/// </summary>
		public byte[] DeriveKey(char c, int length) {
			try {
				byte[] key = new byte[length];
				byte[] exchangeHash = GetExchangeHash();
				byte[] secretBytes = sharedSecret.f();
	
				SftpPacket buffer = new SftpPacket();
				// The secret is written with vi, while the hash and sessionId go in with W.
				buffer.vi(secretBytes);
				buffer.W(exchangeHash);
				buffer.k((byte)c);
				buffer.W(sessionId);
	
				byte[] A = exchangeHashAlgorithm.ComputeHash(buffer.m());
				// Example: with a 32-byte hash and length 20, only the first 20 bytes of the first
				// block are used and the loop never runs.
				int currentlength = Math.Min(A.Length, length);
	
				ArrayHelper.N(A, 0, key, 0, currentlength);
	
				// Example: with a 32-byte hash and length 64, the second hash covers secret,
				// exchange hash and key[0..31] and fills key[32..63].
				while (currentlength < key.Length) {
					buffer = new SftpPacket();
					buffer.vi(secretBytes);
					buffer.W(exchangeHash);
					buffer.v(key, 0, currentlength);
					A = exchangeHashAlgorithm.ComputeHash(buffer.m());
					ArrayHelper.N(A, 0, key, currentlength, Math.Min(length - currentlength, A.Length));
					// currentlength may pass length on the last block, which only ends the loop.
					currentlength += A.Length;
				}
	
				return key;
			}
			catch (CryptographicException ex) {
				string msg = "Failed to calculate key '" + c + "': " + SshException.Q(ex);
				throw new SshException(1012, msg);
			}
		}

		/// <summary>
		/// Sets up the outgoing cipher, MAC and compression for the negotiated names; a
		/// CryptographicException from any step becomes error 1006.
		/// </summary>
		protected internal void SetupEncryption(string cipherAlg, byte[] ivec, byte[] key, String macAlg, byte[] omed, String oc) {
			string err;
	
			try {
				// Cleared so CreateCipher alone decides whether the encrypt side gets a counter or
				// IV snapshot.
				encryptIvSnapshot = null;
				encryptor = this.CreateCipher(cipherAlg, /*Encryption*/1, key, ivec);
				encryptBlockSize = CryptoProvider.M(encryptor);
	
				// Exceptions from this priming step are ignored.
				if (cipherAlg.Equals("arcfour128") || cipherAlg.Equals("arcfour256")) {
					// These ciphers start out with a primed key.
					try {
						encryptor.TransformBlock(new byte[1536], 0, 1536, new byte[1536], 0);
					}
					catch (Exception) {
					}
				}
	
				// "none" disables the MAC; outEncryptThenMac keeps its previous value on this
				// path.
				if (macAlg.Equals("none")) {
					outMac = null;
					outMacLength = 0;
				} else {
					// The first two dash-separated parts, passed through ByteBufferHelper.M, form
					// the name compared with hmacsha2. Example: "hmac-sha2-512" has third part
					// "512", giving "hmacsha512"; a missing third part or "256" gives
					// "hmacsha256".
					string[] splitMacAlg = ByteBufferHelper.j(macAlg, "-");
					string realMacAlg = ByteBufferHelper.M("", splitMacAlg, 0, 2);
	
					if (realMacAlg.Equals("hmacsha2")) {
						if (splitMacAlg.Length >= 3 && !splitMacAlg[2].Equals("256")) realMacAlg = "hmacsha" + splitMacAlg[2]; else realMacAlg = "hmacsha256";
					}
	
					// Encrypt-then-MAC is chosen when the last dash-separated part is exactly the
					// etm suffix tested here.
					outEncryptThenMac = splitMacAlg[splitMacAlg.Length-1].Equals("etm@openssh.com");
	
					outMac = null;
					// With a FipsProvider active, CryptoProvider.h is tried first; any failure
					// falls back to CryptoProvider.A.
					if (global::CryptoProvider.o() is FipsProvider)
						try {
							outMac = CryptoProvider.h(realMacAlg, true);
						}
						catch (Exception) {}
					if (outMac == null) outMac = CryptoProvider.A(realMacAlg);
					CryptoProvider.j(outMac, omed);
					outMacLength = CryptoProvider.C(outMac);
	
					// Any name containing "-96" is forced to 96, so after the division below the
					// MAC is 12 bytes.
					int idx = macAlg.IndexOf("-96");
					if (idx > -1) {
						// Correct the HMAC size.
						outMacLength = 96;
					}
	
					// Divides by 8 to get bytes. Example: a value of 256 from CryptoProvider.C
					// gives 32 bytes, and a "-96" name gives 12.
					outMacLength = outMacLength /8;
				}
	
				// Only the exact name "zlib" enables compression, with a fixed 65536-byte output
				// buffer; any other name turns it off.
				if (oc.Equals("zlib")) {
					compressor = new ZlibCompressor();
					compressBuffer = new byte[65536];
				} else {
					compressor = null;
					compressBuffer = null;
				}
	
				// A new context must start with the header again.
				compressorHeaderSent = false;
			}
			catch (CryptographicException ex) {
				err = "Error calculating encryption keyset: " + SshException.Q(ex);
				throw new SshException(1006, err);
			}
		}

		/// <summary>
		/// Creates the transform for one direction: mode 0 is decryption, anything else encryption.
		/// Besides returning it, it sets decryptIvSnapshot or encryptIvSnapshot, which
		/// SendPacketInternal and AppendAndDecrypt later use as the counter or nonce state.
		/// </summary>
		protected internal ICryptoTransform CreateCipher(string alg, int mode, byte[] key, byte[] ivec) {
			SymmetricAlgorithm s = null;
			bool useCTRmode = false;
			byte[]  ivecOrNull = ivec;
	
			// AES-GCM names get an AeadCipherTransform with a cloned IV snapshot; with
			// IEngineBase.A set, error 702 is thrown as the message states.
			if (alg.EndsWith("-gcm@openssh.com") && alg.StartsWith("aes")) {
				if (IEngineBase.A) throw new SshException(702, "Could not create symmetric algorithm: " + alg + ". Not supported in FIPS mode.");
				if (mode == 0) decryptIvSnapshot = (byte[])ivec.Clone(); else encryptIvSnapshot = (byte[])ivec.Clone();
				return new AeadCipherTransform(key, ivecOrNull, 128, (mode != 0), false);
			}
			// The chacha cipher's snapshot comes from the current sequence number rather than the
			// derived IV.
			if (alg.ToLower().Equals("chacha20-poly1305@openssh.com")) {
				if (IEngineBase.A) throw new SshException(702, "Could not create symmetric algorithm: " + alg + ". Not supported in FIPS mode.");
				if (mode == 0) decryptIvSnapshot = ByteBufferHelper.EF(inSequence & 0xffffffff); else encryptIvSnapshot = ByteBufferHelper.EF(outSequence & 0xffffffff);
				return new AeadCipherTransform(key, ivecOrNull, 128, (mode != 0), true);
			}
			// "-ctr" is removed from the name so the base cipher can be looked up; counter mode is
			// then done by hand in TransformCtr.
			if (alg.EndsWith("-ctr")) {
				alg = ByteBufferHelper.C(alg, 0, alg.Length - 4);
				if (global::CryptoProvider.o() is FipsProvider)
					try {
						s = CryptoProvider.T(alg, 2);
					} catch (Exception) {}
				if (s == null) s = CryptoProvider.y(alg);
				// ECB is used because TransformCtr supplies the counter blocks itself.
				CryptoProvider.D(s, CipherMode.ECB);
				// No IV goes to the transform in counter mode; the derived IV becomes the counter
				// snapshot instead.
				ivecOrNull = null;
				useCTRmode = true;
			} else {
				if (global::CryptoProvider.o() is FipsProvider)
					try {
						s = CryptoProvider.T(alg, 2);
					} catch (Exception) {}
				if (s == null) s = CryptoProvider.y(alg);
				// CBC names use the IV directly and need no snapshot.
				CryptoProvider.D(s, CipherMode.CBC);
			}
			// No padding mode, because SendPacketInternal pads every packet itself and the receive
			// side decrypts only whole blocks.
			CryptoProvider.s(s, PaddingMode.None);

			// Counter-mode decryption also uses an encryptor, because the keystream is the
			// encrypted counter XORed with the data.
			if (mode == 0) {
				if (useCTRmode) {
					// The counter starts as a copy of the IV, so the caller's ivec array is never
					// advanced.
					decryptIvSnapshot = (byte[])ivec.Clone();
					return s.CreateEncryptor(key, ivecOrNull);
				} else {
					decryptIvSnapshot = null;
					return s.CreateDecryptor(key, ivecOrNull);
				}
			} else {
				// The encrypt side keeps a counter snapshot only in counter mode; CBC leaves it
				// null so TransformCtr passes through to TransformBlock.
				if (useCTRmode) {
					encryptIvSnapshot = (byte[])ivec.Clone();
				} else {
					encryptIvSnapshot = null;
				}
				return s.CreateEncryptor(key, ivecOrNull);
			}
		}

		/// <summary>
		/// Mirror of SetupEncryption for the incoming direction; failures become error 1006.
		/// </summary>
		protected internal void SetupDecryption(string cipherAlg, byte[] ivec, byte[] key, String macAlg, byte[] omec, String oc) {
			string err;
	
			try {
				decryptIvSnapshot = null;
				decryptor = this.CreateCipher(cipherAlg, /*Decryption*/0, key, ivec);
				decryptBlockSize = CryptoProvider.M(decryptor);
				
				if (cipherAlg.Equals("arcfour128") || cipherAlg.Equals("arcfour256")) {
					// These ciphers start out with a primed key.
					try {
						decryptor.TransformBlock(new byte[1536], 0, 1536, new byte[1536], 0);
					} catch (Exception) {
					}
				}
	
				if (macAlg.Equals("none")) {
					inMac = null;
					inMacLength = 0;
				} else {
					string[] splitMacAlg = ByteBufferHelper.j(macAlg, "-");
					string realMacAlg = ByteBufferHelper.M("", splitMacAlg, 0, 2);
	
					if (realMacAlg.Equals("hmacsha2")) {
						if (splitMacAlg.Length >= 3 && !splitMacAlg[2].Equals("256")) realMacAlg = "hmacsha" + splitMacAlg[2]; else realMacAlg = "hmacsha256";
					}
	
					inEncryptThenMac = splitMacAlg[splitMacAlg.Length-1].Equals("etm@openssh.com");
	
					inMac = null;
					if (global::CryptoProvider.o() is FipsProvider)
						try {
							inMac = CryptoProvider.h(realMacAlg, true);
						} catch (Exception) {}
					if (inMac == null) inMac = CryptoProvider.A(realMacAlg);
					CryptoProvider.j(inMac, omec);
					inMacLength = CryptoProvider.C(inMac);
	
					int idx = macAlg.IndexOf("-96");
					if (idx > -1) {
						// Correct the HMAC size.
						inMacLength = 96;
					}
	
					inMacLength = inMacLength / 8;
				}
				// Sized to the MAC length, which is 0 when no MAC is used, so the receive loop
				// reads no MAC bytes.
				inMacBuffer = new byte[inMacLength];
	
				if (oc.Equals("zlib")) {
					decompressor = new ZlibDecompressor();
					decompressBuffer = new byte[65536];
				} else {
					decompressor = null;
					decompressBuffer = null;
				}
	
				decompressorHeaderChecked = false;
			}
			catch (CryptographicException ex) {
				err = "Error calculating decryption keyset: " + SshException.Q(ex);
				throw new SshException(1006, err);
			}
		}

		/// <summary>
		/// With a counter, encrypts consecutive counter values and XORs them into the data; without
		/// one, calls TransformBlock directly. The counter array is advanced in place, so the next
		/// call continues the stream.
		/// </summary>
		protected internal int TransformCtr(ICryptoTransform t, byte[] ctr, byte[] inBuf,
		    int offset, int length, byte[] outBuf, int outOffset) {

		    if ((ctr != null)) { /* CTR mode */
		        // Rounds up to whole counter blocks. Example: length 40 with a 16-byte counter
		        // gives 3 blocks, a 48-byte keystream of which 40 bytes are used, and a counter
		        // advanced by 3.
		        int nBlocks = (length + ctr.Length - 1) / ctr.Length;
		        byte[] ectr = new byte[nBlocks * ctr.Length];
		        for (int x = 0; x < nBlocks; x++) {
		            ArrayHelper.N(ctr, 0, ectr, ctr.Length * x, ctr.Length);
		            IncrementCounter(ctr);
		        }

		        // All counter blocks go through one TransformBlock call; the ECB transform treats
		        // each block independently.
		        t.TransformBlock(ectr, 0, ectr.Length, ectr, 0);
		        for (int x = 0; x < length; x++)
		            outBuf[outOffset + x] = (byte)(ectr[x] ^ inBuf[offset + x]);

		        return length;
		    } else
		        return t.TransformBlock(inBuf, offset, length, outBuf, outOffset);
		}

		/// <summary>
		/// Big-endian increment with carry, in place. Example: {0x00, 0xFF} becomes {0x01, 0x00};
		/// all 0xFF bytes wrap to all zeros.
		/// </summary>
		public static void IncrementCounter(byte[] ctr) {
		    int i = ctr.Length - 1;

		    while (i >= 0) {
		        if ((ctr[i] & 255) == 255) {
		            ctr[i] = 0;
		            i--;
		            continue;
		        } else {
		            ctr[i] = (byte)(ctr[i] + 1);
		            break;
		        }
		    }
		}

		/// <summary>
		/// Returns 0 unless a local certificate exists and its vx() is true; callers compare the
		/// result with the vZ() codes 3 and 4 that GetKeyParameters uses.
		/// </summary>
		protected internal int GetCertificateKeyType() { // hostkey types
			if (localCertificate != null && localCertificate.vx()) {
				return localCertificate.vZ();
			} else {
				return (0);
			}
		}

		/// <summary>
		/// Encodes the certificate's public key as length-prefixed fields in an order that depends
		/// on the key form GetKeyParameters returns.
		/// </summary>
		protected internal byte[] GetPublicKeyBlob(CertificateData certK) {
			SftpPacket buff = new SftpPacket();

			object local_key = GetKeyParameters(certK, true); 
			if (local_key is RSAParameters) {
				RSAParameters k = (RSAParameters)local_key;
				buff.vB("ssh-rsa");
				// BigNumber(1, ...) treats the unsigned bytes as positive, undoing ToUnsignedBytes
				// before the values are written.
				buff.vi((new BigNumber(1, k.Exponent)).f());
				buff.vi((new BigNumber(1, k.Modulus)).f());
			} else if (local_key is CngKeyData) {
				CngKeyData k = (CngKeyData)local_key;
				// Keys where e() is true write their name chosen by B and the raw fi bytes.
				if (k.e()) {
					buff.vB(k.B == 3 ? "ssh-ed25519" : "ssh-ed448");
					buff.vi(k.fi);
				} else {
					// The curve name from CurveNameHelper.y appears twice: inside the key type
					// name and as its own field.
					string keyType = CurveNameHelper.y(k.B);
					buff.vB("ecdsa-sha2-" + keyType);
					buff.vB(keyType);
					buff.vi(k.d(false));
				}
			} else {
				DSAParameters k = (DSAParameters)local_key;
				buff.vB("");
				buff.vi((new BigNumber(1, k.P)).f());
				buff.vi((new BigNumber(1, k.Q)).f());
				buff.vi((new BigNumber(1, k.G)).f());
				buff.vi((new BigNumber(1, k.Y)).f());
			}

			return buff.m();
		}

		/// <summary>
		/// The plain key blob is used for the ssh-rsa and ssh-dss names and for key types 3 and 4;
		/// any other signature name uses the blob from localCertificate.vi().
		/// </summary>
		protected internal byte[] GetSignatureKeyBlob(string sig_name) {
			if (ByteBufferHelper.R("ssh-rsa", sig_name) || ByteBufferHelper.R("ssh-dss", sig_name) || GetCertificateKeyType() == 3  || GetCertificateKeyType() == 4) {
				return GetPublicKeyBlob(localCertificate);
			} else {
				return GetLocalCertificate().vi();
			}
		}

		/// <summary>
		/// Allocates a direct-tcpip channel and opens it with the four values; this blocks until
		/// the open is confirmed or refused.
		/// </summary>
		public ISubsystemHandler OpenChannel(string channelType, int oChannel, string host, int port) {
			ISubsystemHandler ch = CreateDirectChannel();
			InitializeChannelOpen(ch, channelType, oChannel, host, port);
			return ch;
		}

		public void InitializeChannelOpen(ISubsystemHandler channel, string channelType, int priority, string host, int port) {
			// The order must match what SendChannelOpen reads: string, int, string, int.
			object[] obj = { channelType, priority, host, port };

			SendChannelOpen(channel, obj);
		}

		/// <summary>
		/// With a null open array, SendChannelOpen's tcpip branch would fail on open[0], so this is
		/// only for other channel types.
		/// </summary>
		protected internal ISubsystemHandler CreateChannelAndOpen(string channelType) {
			return OpenChannelWithData(channelType, null);
		}

		protected internal ISubsystemHandler OpenChannelWithData(string channelType, object[] open) {
			ISubsystemHandler ch = AllocateChannel(channelType);
			SendChannelOpen(ch, open);
			return ch;
		}

		/// <summary>
		/// Sends CHANNEL_OPEN and waits for confirmation or failure. A confirmation fills the
		/// channel's remote values and fires OnChannelOpened then OnChannelReady; a failure removes
		/// the channel from the table and throws 1020.
		/// </summary>
		public void SendChannelOpen(ISubsystemHandler channel, object[] open) {
			if (!vh()) throw new SshException(1001, "Action impossible while not connected.");
			string channelType = channel.u();
			SftpPacket req = CreatePacket(SSH_MSG_CHANNEL_OPEN);
			req.vB(channelType);
			req.vq(channel.j());
			req.vq(channel.o());
			req.vq(channel.Z());

			// Only the two tcpip types carry the extra fields, so open must then hold string, int,
			// string, int.
			if (ByteBufferHelper.R(channelType, "direct-tcpip") || ByteBufferHelper.R(channelType, "forwarded-tcpip")) {
				req.vB((string)open[0]);
				req.vq((int)open[1]);
				req.vB((string)open[2]);
				req.vq((int)open[3]);
			}

			// Other packets arriving before the reply are consumed and dropped by
			// WaitForPacketMatch.
			SftpPacket resp = SendAndWait(req, new[] {SSH_MSG_CHANNEL_OPEN_CONFIRMATION, SSH_MSG_CHANNEL_OPEN_FAILURE});

			switch (GetMessageType(resp)) {
				case SSH_MSG_CHANNEL_OPEN_CONFIRMATION:
					// The channel is looked up again from the reply's first field; null is only
					// possible with ignoreInvalidPackets set.
					channel = GetChannelFromPacket(resp, false);
					if (channel == null) return;        // Got the packet, but channel has already closed.
					// The three values are read in wire order: an int, a 4-byte value read by
					// vE(4), then another int.
					channel.W(resp.E(), resp.vE(4), resp.E());
					LogInfo("Successfully opened \"" + channel.u() + "\" channel [" + channel.N() + "].");
					OnChannelOpened(channel);
					OnChannelReady(channel);
					break;
				case SSH_MSG_CHANNEL_OPEN_FAILURE:
					channel = GetChannelFromPacket(resp, false);
					if (channel == null) return;        // Got the packet, but channel has already closed
					// A refused channel must leave the table so its id can be reused.
					channels.Remove(channel.N());
					throw new SshException(1020, "Could not open channel.");
				default:
					break;
			}
		}

		public ISubsystemHandler CreateDirectChannel() {
			return AllocateChannel("direct-tcpip");
		}

		/// <summary>
		/// Finds a free id starting at lastChannelId and wrapping modulo GetMaxChannelCount(); the
		/// start itself is reused when free. Error 1020 is thrown after a full circle.
		/// </summary>
		public virtual ISubsystemHandler AllocateChannel(string channelType) {
			int start = lastChannelId;
			int num_channels = GetMaxChannelCount();

			// Find next available open channel ID.
			while (ThreadHelper.n(channels, start + "") != null) {
				// Example: with 1024 ids, lastChannelId 1023 and id 1023 taken, the next candidate
				// is 0.
				start = (start + 1) % num_channels;
				// Reaching the starting id again means every id is taken.
				if (start == lastChannelId) {
					throw new SshException(1020, "No channels available.");
				}
			}
			lastChannelId = start;

			object[] k = {"Attempting to open \"", channelType, "\" channel [", start, "]."};
			LogInfo(String.Concat(k));

			ISubsystemHandler ch = CreateChannelInstance(this, channelType, start + "");
			// The new channel gets the current maxWindowSize and maxPacketSize, so later changes
			// to those settings do not affect it.
			ch.K(start, maxWindowSize, maxPacketSize);
			ThreadHelper.t(channels, start + "", ch);

			return ch;
		}

		/// <summary>
		/// Answers a peer CHANNEL_OPEN: reserves the next free id, asks OnChannelOpenRequest, then
		/// sends a confirmation with the new channel's values or a failure with reason 2.
		/// </summary>
		protected internal virtual void HandleChannelOpen(SftpPacket input) {
			// Find next available open channel ID.
			int start = lastChannelId;
			int num_channels = GetMaxChannelCount();

			while (ThreadHelper.n(channels, start + "") != null) {
				start = (start + 1) % num_channels;
				if (start == lastChannelId) {
					throw new SshException(1020, "No channels available.");
				}
			}

			// lastChannelId is updated even when the open is refused; ProcessPacket relies on it
			// to find the new channel afterwards.
			lastChannelId = start;
			string channelType = input.Q();

			int oChannel = input.E();
			long lWindow = input.E();
			int iLength = input.E();
			// Everything after the three integers is passed on unparsed as the type-specific data.
			byte[] opening = input.v(input.p(), input.N() - input.p());

			// One-element array so the callback can report its decision.
			bool[] accept = new[] {false};
			OnChannelOpenRequest("" + start, channelType, opening, accept);

			SftpPacket resp;
			if (!accept[0]) {
				// deny
				resp = CreatePacket(SSH_MSG_CHANNEL_OPEN_FAILURE);
				resp.vq(oChannel);
				// Reason code 2, followed by the message and an empty language tag.
				resp.vq(2);
				resp.vB("Connection denied by software.");
				resp.vB("");
			} else {

				ISubsystemHandler ch = CreateChannelInstance(this, channelType, start + "");

				// Peer-opened channels get a fixed 1048576-byte window and 16384-byte packet size,
				// not maxWindowSize and maxPacketSize.
				ch.K(lastChannelId, 1048576, 16384);

				ch.W(oChannel, lWindow, iLength);


				// Added to the table before the confirmation goes out, so data arriving right
				// after it finds the channel.
				ThreadHelper.t(channels, start + "", ch);

				resp = CreatePacket(SSH_MSG_CHANNEL_OPEN_CONFIRMATION);
				resp.vq(ch.mm());
				resp.vq(ch.j());
				resp.vq(ch.o());
				resp.vq(ch.Z());
				// OnChannelOpened runs before the confirmation is sent.
				OnChannelOpened(ch);
			}

			SendPacket(resp);
		}

		/// <summary>
		/// A null channel id becomes an empty string.
		/// </summary>
		protected internal virtual ISubsystemHandler CreateChannelInstance(SshSessionBase ssh, string t_inargs, string c_inargs) {
			return new ISubsystemHandler(ssh, t_inargs, c_inargs ?? "");
		}

		/// <summary>
		/// Throws 1021 for ids not in the table rather than returning null.
		/// </summary>
		protected internal ISubsystemHandler GetChannel(string clientChannel) {
			if (!channels.ContainsKey(clientChannel)) {
				throw new SshException(1021, "Invalid channel id.");
			}
			return (ISubsystemHandler)ThreadHelper.n(channels, clientChannel);
		}

		/// <summary>
		/// Resolves the channel from the packet's first int. Unknown ids give null under
		/// ignoreInvalidPackets and error 1023 otherwise; with testAndUpdate the packet length is
		/// charged to the channel with channel.P.
		/// </summary>
		protected internal ISubsystemHandler GetChannelFromPacket(SftpPacket packet, bool testAndUpdate) {
			string s = string.Concat(packet.E());
			if (!channels.ContainsKey(s)) {
				if (ignoreInvalidPackets) return null;
				string msg = "Received channel message with an invalid channel id.";
				throw new SshException(1023, msg);
			}
			ISubsystemHandler channel = (ISubsystemHandler)ThreadHelper.n(channels, s);

			// Charges packet.N(), the whole packet length, not just the data bytes.
			if (testAndUpdate) {
				int r = packet.N();
				channel.P(r);
				if (channel.o() <= 0) {
					// The window is refilled only when no local rekey is pending, the exchange is
					// complete and the channel's AcceptData value (mv()) is true; exhausted
					// windows left during a rekey are refilled by the NEWKEYS handler.
					if (!keyReexchangeRequested && IsKeyExchangeComplete() && channel.mv()) {
						SendWindowAdjust(channel);
					}
				}
			}

			return channel;
		}

		/// <summary>
		/// Refills the peer's window to maxWindowSize and records the adjustment with
		/// channel.o(adjust). Example: with the default 1048576 and channel.o() at 0, the
		/// adjustment sent is 1048576.
		/// </summary>
		protected internal void SendWindowAdjust(ISubsystemHandler channel) {
			int adjust = maxWindowSize - channel.o();
			SftpPacket wire = CreatePacket(SSH_MSG_CHANNEL_WINDOW_ADJUST);
			wire.vq(channel.mm());
			wire.vq(adjust);
			SendPacket(wire);
			channel.o(adjust);
		}

		/// <summary>
		/// When sendEofBeforeClose is set, channel.mu() runs before channel.mD(); it does not
		/// remove the channel from the table.
		/// </summary>
		public void DisposeChannel(ISubsystemHandler channel) {
			if (sendEofBeforeClose) {
				channel.mu();
			}
			channel.mD();
		}

		/// <summary>
		/// Blocks until SERVICE_ACCEPT arrives; other packets received meanwhile are consumed by
		/// the wait.
		/// </summary>
		protected internal void RequestService(string idOfService) {
			LogInfo("Requesting service: \"" + idOfService + "\".");

			SftpPacket wire = CreatePacket(SSH_MSG_SERVICE_REQUEST);
			wire.vB(idOfService);

			SendAndWaitForReply(wire, SSH_MSG_SERVICE_ACCEPT);
			LogInfo("Service request \"" + idOfService + "\" accepted.");
		}

		/// <summary>
		/// Wraps NegotiateAlgorithm: no match throws 1003 listing the peer's algorithms, and a
		/// match is logged.
		/// </summary>
		private string NegotiateOrFail(string[] left, string[] right, string what) {
			string alg = NegotiateAlgorithm(left, right);

			if (alg == null) {
				string msg = "Could not negotiate " + what + " algorithm. Remote host supports the following algorithms: \"" + ByteBufferHelper.pd(right, ",") + "\".";
				throw new SshException(1003, msg);
			}

			LogInfo("Selected " + what + " algorithm: \"" + alg + "\".");

			return alg;
		}

		/// <summary>
		/// Client preference: the outer loop runs over the client list, so the first client entry
		/// found anywhere in the server list wins, regardless of the server's order; null when
		/// nothing matches.
		/// </summary>
		protected internal static string FindMatchingAlgorithm(string[] client, string[] server) {
			for (int i = 0; i < client.Length; i++) {
				for (int j = 0; j < server.Length; j++) {
					if (ByteBufferHelper.R(client[i], server[j])) {
						return client[i];
					}
				}
			}
			return null;
		}

		/// <summary>
		/// Received packets begin with the type byte, since OnDataReceived strips the length and
		/// padding fields.
		/// </summary>
		public static int GetMessageType(SftpPacket pkt) {
			return pkt.v(0);
		}

		/// <summary>
		/// Called for WINDOW_ADJUST with the value read from the packet: it records it with
		/// channel.u, sends any buffered channel data, and in non-blocking mode clears the
		/// window-blocked bit and signals readiness.
		/// </summary>
		protected internal virtual void OnChannelEof(ISubsystemHandler channel, int type) {
			channel.u(type);

			FlushChannelBuffer(channel);
			// Only non-blocking sessions (qa() is 0) use the blocked bits; blocking senders wait
			// in SendChannelWindowed instead.
			if (channel.my() > 0 && ((ITimeoutSettings)this).qa() == 0 ) {
				channel.K(channel.mb() & ~ChannelBlockedWindow);
				if (channel.ma()) OnChannelReady(channel);
			}
		}

		/// <summary>
		/// Sends the channel's buffered bytes from channel.v() in chunks sized by channel.I,
		/// stopping when it allows 0 so the rest stays buffered.
		/// </summary>
		private void FlushChannelBuffer(ISubsystemHandler channel) {
			int length = channel.v().Length;
			// Send data for channel in packet sized chunks.
			while (length > 0) {
				int send = channel.I(length, maxPacketSize);
				if (send > 0) {
					SendChannelDataChunk(channel, channel.v(), 0, send);
					if (length > send) {
						// The unsent remainder is stored back and the length re-read, so each pass
						// starts at offset 0 of the new buffer.
						channel.o(channel.v(), send, length - send);
						length = channel.v().Length;
					} else {
						channel.o(RuntimeConstants.EmptyBytes, 0, 0);
						length = 0;
					}
				} else {
					break;
				}
			}
		}

		/// <summary>
		/// Sends bytes left over from a stalled non-blocking send. The blocking path calls x and
		/// then clears the buffer; the non-blocking path clears it first and retries, and on error
		/// 135 SendEncryptedBytes re-adds only the unsent tail.
		/// </summary>
		private void FlushPendingSends(bool bLib) {
			if (pendingSendBuffer.t() > 0) {
				if (!bLib) {
					x(pendingSendBuffer.j(), 1);
					pendingSendBuffer.v();
				} else {
					try {
						byte[] br = pendingSendBuffer.j();
						// Clearing before the retry prevents the same bytes from being queued
						// twice when the retry stalls again.
						pendingSendBuffer.v();
	
						SendEncryptedBytes(br, br.Length);
					} catch (SshException ex) {
						if (ex.c() == 135) {
							// Reported as 1130 so SendChannelRange can tell a stalled flush apart
							// from its own packet stalling.
							throw new SshException(1130, "operation would block");
						}
						throw ex;
					}
				}
			}
		}

		/// <summary>
		/// Tries to flush pending bytes, then clears one blocked bit on every channel (1 for
		/// socket, 2 for rekey) and calls OnChannelReady for each channel whose ma() is true.
		/// </summary>
		internal void ApplyChannelFlush(int direction) {
			// First flush the buffers if we're in blocking mode.
			try {
				FlushPendingSends(true);
			} catch (SshException ex) {
				// Error 135 ends the call quietly, leaving every flag as it was; other errors
				// propagate.
				if (ex.c() == 135) return;
				throw ex;
			}
	
			IEnumerator e = ThreadHelper.r(channels);
			while (e.MoveNext()) {
				ISubsystemHandler tempChannel = (ISubsystemHandler)ThreadHelper.n(channels, e.Current);
				if (direction == 1) {
					tempChannel.K(tempChannel.mb() & ~ChannelBlockedSocket);
				} else if (direction == 2) {
					tempChannel.K(tempChannel.mb() & ~ChannelBlockedRekey);
				}
				if (tempChannel.ma()) OnChannelReady(tempChannel);
			}
		}

		/// <summary>
		/// Handles one received packet and returns true when done with it; false makes
		/// OnDataReceived queue it for ReceivePacket and WaitForPacketMatch. Any packet at all
		/// resets the keep-alive schedule and missed count.
		/// </summary>
		protected internal virtual bool ProcessPacket(SftpPacket packet) {
			ISubsystemHandler channel = null;
			nextKeepAliveTick = ArrayHelper.K() + (long)GetKeepAliveInterval() * 1000;
			keepAliveMissed = 0;

			// A KEXINIT after a locally requested renegotiation restarts the key exchange.
			if(keyReexchangeRequested && (GetMessageType(packet) == SSH_MSG_KEXINIT)) {
				// A KEXINIT after a local renegotiation request restarts at state 0, so the
				// KEXINIT case below does not send the local list a second time.
				keyExchangeState = 0;
				keyReexchangeRequested = false;
			}
			else if (keyReexchangeRequested) {
				// While a local renegotiation waits for the peer's KEXINIT, every other packet is
				// deferred; ProcessQueuedPackets handles them after NEWKEYS.
				return false;
			}

			string requestType;
			bool[] closeAfter;
			bool wantReply;
			switch (GetMessageType(packet)) {
				// Transport Generic messages
				case SSH_MSG_KEXINIT:
					// At state 4 the peer started the renegotiation, so the local list is sent
					// before the peer's list is read.
					if (keyExchangeState == 4) {
						LogInfo("Server requested renegotiation of SSH session keys. Beginning key exchange.");
						SendAlgorithmList();
					} else if (keyExchangeState != 0) {
						// Any state other than 0 or 4 means an exchange is already past its first
						// step.
						string msg = "Received unexpected message SSH_MSG_KEXINIT during kex exchange.";
						throw new SshException(13003, msg);
					}

					ReadAlgorithmList(packet);
					// State 1 records that both lists are known.
					keyExchangeState = 1;
					break;
				case SSH_MSG_NEWKEYS:
					// NEWKEYS outside state 3 ends processing with error 13003.
					if (keyExchangeState != 3) {
						string msg = "Received unexpected message SSH_MSG_NEWKEYS.";
						throw new SshException(13003, msg);
					}
					OnNewKeysSent();
					// OnNewKeysSent always runs; OnNewKeysReceived follows only when
					// sendLocalKeysAfterRemote is set.
					if (sendLocalKeysAfterRemote) {
						OnNewKeysReceived();
					}

					LogInfo("Key exchange complete.");
					keyExchangeState = 4;
					// The renegotiation count starts over with the new keys.
					bytesSinceKeyExchange = 0;
					// Clears rekey-blocked bits so stalled non-blocking senders may retry.
					ApplyChannelFlush(2);

					// Channels whose windows ran out during the exchange, when
					// GetChannelFromPacket skipped the refill, are refilled here.
					foreach (ISubsystemHandler pendingChannel in channels.Values) {
						if (pendingChannel.o() <= 0) {
							SendWindowAdjust(pendingChannel);
						}
					}

					// Packets deferred during the exchange are handled last, after the new keys
					// and windows are in place.
					ProcessQueuedPackets();

					break;
				case SSH_MSG_DISCONNECT:
					// Reads reason code, description and the unused language tag, logs them and
					// calls D(false, false).
					int reasonCode = packet.E();
					string desc = packet.Q();
					packet.Q();
					object[] k = {"Disconnected: [", reasonCode, "] ", desc};
					LogInfo(String.Concat(k));

					D(false, false);
					break;
				case SSH_MSG_IGNORE:
					break;

				// Connection protocol messages
				case SSH_MSG_CHANNEL_OPEN:
					// Refused opens are not answered here; they end up in packetQueue.
					if (!acceptChannelOpen)
						return false;
					HandleChannelOpen(packet);
					try {
						// Looks up the id HandleChannelOpen reserved; after a refused open that id
						// is not in the table, so GetChannel throws 1021, which goes to w and
						// leaves channel null.
						channel = GetChannel(lastChannelId + "");
						// A positive default idle timeout is stored with channel.m and the value
						// refreshed with channel.y, as the data paths do.
						if (GetDefaultChannelIdleTimeout() > 0)
						{
							channel.m(GetDefaultChannelIdleTimeout());
							channel.y(ArrayHelper.K() + channel.y() * ((ITimeoutSettings)this).a);
						}
					} catch (SshException ex) {
						w(ex);
					}
					if (channel != null) {
						OnChannelReady(channel);
					}
					break;
			
				case SSH_MSG_CHANNEL_WINDOW_ADJUST:
					// The adjustment value is the packet's second int, read after
					// GetChannelFromPacket consumed the channel id.
					channel = GetChannelFromPacket(packet, false);
					if (channel != null) {
						OnChannelEof(channel, packet.E());
					}
					break;
		
				case SSH_MSG_CHANNEL_DATA:
					// Data before the exchange completes is deferred to the queue instead of being
					// handled.
					if (keyExchangeState != 4) return false;
					// testAndUpdate charges the window and may trigger a window adjustment before
					// the data is delivered.
					channel = GetChannelFromPacket(packet, true);
					if (channel != null) {
						if (channel.y() > 0) {
							channel.y(ArrayHelper.K() + channel.y() * ((ITimeoutSettings)this).a);
						}
						// When channel.Q() is positive the data goes to channel.t; otherwise to
						// channel.LL when bbz is set, or else to the OnChannelData hook.
						if (channel.Q() > 0) channel.t(packet.W()); else {
							if (channel.bbz) channel.LL(packet); else OnChannelData(channel, packet);
						}
					}
					break;
				case SSH_MSG_CHANNEL_EXTENDED_DATA:
					// Extended data is handled in any key-exchange state, unlike plain data.
					channel = GetChannelFromPacket(packet, true);
					if (channel != null) {
						OnChannelExtendedData(channel, packet);
					}
					break;
				case SSH_MSG_CHANNEL_EOF:
					channel = GetChannelFromPacket(packet, false);
					if (channel == null) {
						break;
					}
					LogInfo("Reached end of data channel [" + channel.N() + "].");
					OnChannelEofReceived(channel);
					break;
				case SSH_MSG_CHANNEL_CLOSE:
					channel = GetChannelFromPacket(packet, false);
					if (channel == null) {
						break;
					}
					// The channel is disposed, taken out of the table by channel.j(), logged, and
					// only then passed to OnChannelClosed.
					DisposeChannel(channel);
					channels.Remove(channel.j() + "");
					LogInfo("SSH channel [" + channel.N() + "] closed.");
					OnChannelClosed(channel);

					break;
				case SSH_MSG_CHANNEL_REQUEST:
					channel = GetChannelFromPacket(packet, false);
					if (channel == null) {
						break;
					}

					// Reads the request type and want-reply flag; the packet position is left
					// after them for HandleChannelRequest.
					requestType = packet.Q();
					wantReply = packet.u();
					closeAfter = new[] {false};
					bool isKeepAlive = ByteBufferHelper.R(requestType, "keepalive@openssh.com");
					// The winadj request is answered with failure and, as a side effect, sets the
					// renegotiation threshold to 0, which turns off threshold-based renegotiation
					// for the rest of the session.
					if (puttyCompatible && ByteBufferHelper.R(requestType, "winadj@putty.projects.tartarus.org")) {
						keyRenegotiationThreshold = 0;
					} else if (isKeepAlive) {
						// Keep-alive requests are answered with success without involving any
						// hook.
						closeAfter[0] = true;
					}
					else
						HandleChannelRequest(channel, requestType, packet, closeAfter);

					// The reply is sent through channel.A with the value of channel.mm() written
					// first.
					if (wantReply) {
						// Need to send a reply, assuming response isn't already provided.
						SftpPacket resp = null;
						if (closeAfter[0]) {
							resp = CreatePacket(SSH_MSG_CHANNEL_SUCCESS);
						} else {
							resp = CreatePacket(SSH_MSG_CHANNEL_FAILURE);
						}

						resp.vq(channel.mm());
						channel.A(resp);
					}

					// OnChannelRequest runs only for accepted requests other than keep-alive.
					if (closeAfter[0] && !isKeepAlive) {
						OnChannelRequest(channel, requestType, packet);
					}

					break;
				case SSH_MSG_GLOBAL_REQUEST:
					// off is the position after the type byte, restored before returning false so
					// a later consumer reads the request from its start.
					int off = packet.p();
					string reqType = packet.Q();
					bool wantsReply = packet.u();
					if (!ByteBufferHelper.R(reqType, "keepalive@openssh.com")) {
						// Only the keepalive request is handled here; every other global request
						// is left for packetQueue.
						packet.E(off);
						return false;
					}
	
					// A wanted reply is answered with REQUEST_FAILURE, which carries no body.
					if (wantsReply) {
						SftpPacket resp = CreatePacket(SSH_MSG_REQUEST_FAILURE);
						SendPacket(resp);
					}
					break;
				default:
					// Unknown message types go to packetQueue.
					return false;
			}

			return true;
		}

		/// <summary>
		/// Handles queued packets oldest first under zs. Each pass removes the head in its finally
		/// block, and the loop ends at the first packet ProcessPacket rejects unless that packet is
		/// REQUEST_FAILURE.
		/// </summary>
		private void ProcessQueuedPackets() {
			lock (zs) {
				SftpPacket requestpkt;
				while (packetQueue.m() > 0) {
					try {
						requestpkt = (SftpPacket)packetQueue.A(0);
						if (!ProcessPacket(requestpkt) && GetMessageType(requestpkt) != SSH_MSG_REQUEST_FAILURE) {
							return;
						}
					} finally {
						packetQueue.t(0);
					}
				}
			}
		}

		/// <summary>
		/// Replaces both zlib contexts and their 64 KiB buffers and clears both header flags, so
		/// the header is written and checked again for the next packets.
		/// </summary>
		protected internal void ResetCompression() {
			decompressor = new ZlibDecompressor();
			decompressBuffer = new byte[65536];
			decompressorHeaderChecked = false;
	
			compressor = new ZlibCompressor();
			compressBuffer = new byte[65536];
			compressorHeaderSent = false;
		}

		/// <summary>
		/// Written once before the first compressed output of each compression context.
		/// </summary>
		private static byte[] zlibHeader = new byte[]{120, 156};

        /// <summary>
        /// Appends raw bytes to inBuffer and decrypts as much as possible in place: AEAD decrypts
        /// everything new, block ciphers only whole blocks past inDecrypted. A copy failure becomes
        /// error 1015.
        /// </summary>
        private void AppendAndDecrypt(byte[] b, int offset, int length) {
			try {
				ArrayHelper.N(b, offset, inBuffer, inRead, length);
			}
			catch (Exception ex) {
				string msg = "Packet processing failed: " + SshException.Q(ex);
				throw new SshException(ex, 1015, msg);
			}

			inRead += length;

			if (IsAeadDecryptor()) {
				inDecrypted += ((AeadCipherTransform)decryptor).r(decryptIvSnapshot, inBuffer, inDecrypted, inRead - inDecrypted, inBuffer, inDecrypted);
			} else if (decryptor != null) {
				// Example: block size 16, inDecrypted 16 and inRead 40 decrypt 16 bytes, making
				// inDecrypted 32; the last 8 bytes wait for more data.
				int decryptLength = (inRead - inDecrypted)/decryptBlockSize*decryptBlockSize;
				if(decryptLength > 0) {
					try {
						inDecrypted += TransformCtr(decryptor, decryptIvSnapshot, inBuffer,
								inDecrypted, decryptLength, inBuffer, inDecrypted);
					}
					catch (Exception ex) {
						string msg = "Packet decryption failed: " + SshException.Q(ex);
						throw new SshException(1015, msg);
					}
				}
			}
		}

		/// <summary>
		/// Parses any amount of incoming data, from part of a packet to several packets, by running
		/// the processState steps in order within one loop pass. Complete packets go to
		/// ProcessPacket or packetQueue. Any exception is passed to b instead of propagating.
		/// </summary>
		public override void OnDataReceived(byte[] data, bool resp) {
            try {
                int dataLength = data.Length;
                if (logDebug) LogDebugMessage("Received " +  data.Length + " bytes:\r\n" +  HexDump(data));
                if (logDebug) LogDebugMessage("Parameters:\r\n  SingleLineMode:  " + vv() + "\r\n  ProcessState:    " + processState + "\r\n  InRead:          " + inRead + "\r\n  InDecrypted:     " + inDecrypted + "\r\n  InPacketLength:  " + inPacketLength + "\r\n  BlockSize:       " + decryptBlockSize + "\r\n  InMacLength:     " + inMacLength + "\r\n  InMacIndex:      " + inMacIndex + "\r\n");

				// While vv() is true (logged as SingleLineMode above), the bytes are not parsed
				// here.
				if (vv()) {
					return;
				}

				// datastart and dataLength track the unread part of data; each step consumes some
				// and continues while any remain.
				int datastart = 0;
				while (dataLength > 0) {
					int readSize;

					if (processState == 0) { // Need to read first block.
						inRead = 0;
						inDecrypted = 0;
						inPacketLength = 0;
						inMacIndex = 0;
						// Encrypt-then-MAC packets start their MAC with the sequence number right
						// away, because the clear length bytes are part of the MAC input.
						if (inEncryptThenMac) {
							inMac.Initialize();
							byte[] startCount = ByteBufferHelper.En(inSequence);
							inMac.TransformBlock(startCount, 0, startCount.Length, startCount, 0);
							processState = 4;
						} else {
							processState = 1;
						}
					}

					// Reads up to four clear length bytes; inDecrypted advances too because these
					// bytes are never encrypted.
					if (processState == 4) { // Finish reading the unencrypted packet length.
						int finishLengthR = Math.Min(4-inRead, dataLength);
	
						// HashAlgorithm.TransformBlock also copies its input to the output array,
						// which is how these bytes reach inBuffer.
						inMac.TransformBlock(data, datastart, finishLengthR, inBuffer, inRead);
						inRead += finishLengthR;
						inDecrypted += finishLengthR;
						dataLength -= finishLengthR;
						datastart += finishLengthR;
	
						// Partial length bytes wait for the next call, staying in state 4.
						if (inRead < 4) continue;
			
						// The length field plus its own 4 bytes gives the total frame size before
						// the MAC.
						inPacketLength = ByteBufferHelper.pe(inBuffer, 0) + 4;
						if (logDebug) LogDebugMessage("ETM Header Read(" + inRead + ") bytes, Packet Length: " + inPacketLength);

						// inBuffer becomes an array of exactly inPacketLength bytes with the
						// length copied in; state 1 later grows it again when a longer packet
						// arrives.
						byte[] auxBuf = new byte[inPacketLength];
						ArrayHelper.N(inBuffer, 0, auxBuf, 0, 4);
						inBuffer = auxBuf;

						processState = 2;
					} else if (processState == 1) { // Read initial block.
						// Size of block to read.
						int blockSize;
						// AEAD packets expose their length after 4 bytes; block ciphers need a
						// full first block decrypted to read it.
						if(IsAeadDecryptor()) {
							blockSize = 4;
						} else {
							blockSize = decryptBlockSize;
						}
	
						// Reads only up to the end of the first block, so the rest of the data is
						// left for state 2.
						readSize = Math.Min(dataLength, blockSize - inRead);

						// Add data to buffer.
						AppendAndDecrypt(data, datastart, readSize);
	
						datastart += readSize;
						dataLength -= readSize;
	
						// Not enough for the first block yet; the partial block stays in inBuffer
						// for the next call.
						if (inRead < blockSize) {
							continue;
						}
	
						// Read the packet's length.
						if(IsAeadDecryptor()) {
							// Example for block ciphers: a length field of 44 gives inPacketLength
							// 48, so state 2 reads 48 - 16 = 32 more bytes after a 16-byte first
							// block.
							inPacketLength = ((AeadCipherTransform)decryptor).N();
						} else {
							inPacketLength = (ByteBufferHelper.pe(inBuffer, 0) + 4);
						}

						if (logDebug) LogDebugMessage("Header Read(" + inRead + ") bytes, Decrypted(" + inDecrypted + ") bytes:\r\n" + HexDumpRange(inBuffer, 0, inRead) + "\r\nPacket Length: " + inPacketLength);
	
						// Need to grow the buffer if packet is longer than buffer size.
						if (inPacketLength > inBuffer.Length) {
							// Only the inRead bytes received so far are copied into the larger
							// buffer.
							byte[] target = new byte[inPacketLength];
							ArrayHelper.N(inBuffer, 0, target, 0, inRead);
							inBuffer = target;
						}
						processState = 2;
					}

					if (processState == 2) { // Read rest of packet.
						// Never reads past the end of this packet, so bytes of the next packet
						// stay in data for the next loop pass.
						readSize = Math.Min(dataLength, inPacketLength - inRead);
						// With encrypt-then-MAC the MAC is updated with the ciphertext as it
						// arrives, before AppendAndDecrypt decrypts it in place.
						if (inEncryptThenMac) {
							inMac.TransformBlock(data, datastart, readSize, data, datastart);
						}
						AppendAndDecrypt(data, datastart, readSize);
	
						datastart += readSize;
						dataLength -= readSize;

						if (logDebug) LogDebugMessage("Body Read(" + inRead + ") bytes, Decrypted(" + inDecrypted + ") bytes:\r\n" + HexDumpRange(inBuffer, 0, inRead));
			
						// An incomplete body waits for more data in state 2.
						if (inRead < inPacketLength) {
							continue;
						}
						processState = 3;
					}
			
					// Read MAC if relevant.
					if(inMacLength > 0) {
						// MAC bytes may arrive across several calls; inMacIndex records how many
						// have been collected.
						readSize = Math.Min(dataLength, inMacLength - inMacIndex);
						ArrayHelper.N(data, datastart, inMacBuffer, inMacIndex, readSize);
			
						inMacIndex += readSize;
						datastart += readSize;
						dataLength -= readSize;
					}
			
					// When the MAC is split across reads, the next call skips the earlier states
					// and resumes here in state 3.
					if(inMacIndex < inMacLength) {
						continue;
					}

					if (inMac != null) {
						// Without encrypt-then-MAC the MAC covers the sequence number and the
						// decrypted frame, length field included.
						if (!inEncryptThenMac) {
							inMac.Initialize();
							byte[] startCount = ByteBufferHelper.En(inSequence);
							inMac.TransformBlock(startCount, 0, startCount.Length, startCount, 0);
							inMac.TransformBlock(inBuffer, 0, inPacketLength, inBuffer, 0);
						}
						inMac.TransformFinalBlock(IEngineBase.a, 0, 0);
						byte[] macBytes = CryptoProvider.s(inMac);
			
						// Compare the two.
						for (int i = 0; i < inMacLength; ++i) {
							// Any differing byte within the first inMacLength bytes rejects the
							// packet with error 1015 and its sequence number.
							if (macBytes[i] != inMacBuffer[i]) {
								string msg = "SSH packet verification failed: HMAC mismatch (sequence number " + inSequence + ").";
								throw new SshException(1015, msg);
							}
						}
					}

					// Incremented for every packet, MAC or not, to stay in step with the peer.
					inSequence++;
			
					// Strips the length and padding-count bytes, the padding and any AEAD tag.
					// Example: inPacketLength 48 with 10 padding bytes and no tag leaves 48 - 5 -
					// 10 = 33 payload bytes.
					byte[] packet = ByteBufferHelper.T(inBuffer, 5, inPacketLength - 5 - (inBuffer[4] & 0xff) - ((IsAeadDecryptor())?16:0));
					int iSent = 0;

					if (decompressor != null) { // decompress the packet
						// The first compressed payload starts with a two-byte header, checked once
						// and skipped before the stream reaches the decompressor.
						if (!decompressorHeaderChecked) {
							// The data has the typical ZLib2 header, which .NET doesn't understand.
							string exception = null;

							int cmf = packet[iSent++] & 0xff;
							int flg = packet[iSent++] & 0xff;

							// Checks in turn the compression method in the low nibble, the
							// window-size field, the preset-dictionary flag, and that the two
							// bytes as one big-endian number divide evenly by 31; any failure
							// gives error 1016.
							if ((cmf & 0x0F) != 8) {
								exception = "Unsupported compression algorithm, or stream is not in zlib format.";
							} else if (cmf > 0x7F) {
								exception = "Unsupported LZ77 window size.";
							} else if ((flg & 0x20) == 0x20) {
								exception = "Dictionaries are not supported.";
							} else if (((cmf << 8) + flg) % 31 != 0) {
								exception = "FCHECK value is incorrect.";
							}

							if (exception != null) {
								throw new SshException(1016, exception);
							}

							decompressorHeaderChecked = true;
						}

						// Inflates into the fixed 65536-byte decompressBuffer, looping while
						// decompressor.v() reports more.
						decompressor.o(packet, iSent, packet.Length - iSent);

						int readPos = 0;
						do {
							readPos += decompressor.P(decompressBuffer, readPos, decompressBuffer.Length - readPos);
						} while (decompressor.v() > 0);

						packet = ByteBufferHelper.T(decompressBuffer, 0, readPos);
					}
					// Reset before ProcessPacket runs, so the next data starts a fresh packet even
					// when handling throws.
					processState = 0;
					SftpPacket receipt = new SftpPacket(packet);
					receipt.o(); // Packet type
					LogPacket(receipt, false); // Print here because inflated data.

					// Declined packets are queued, and ThreadHelper.t(zs) follows for threads
					// waiting in ReceivePacket.
					if (!ProcessPacket(receipt)) {
						packetQueue.d(receipt);
					}
					ThreadHelper.t(zs);
					
					// Renegotiate keys if necessary.
					if(keyExchangeState == 4) {
						// Counts the received frame size, without MAC, toward the renegotiation
						// threshold.
						bytesSinceKeyExchange += inPacketLength;
						// Renegotiation starts only when the threshold is positive and reached, no
						// local request is pending and no send is in progress.
						if((bytesSinceKeyExchange >= keyRenegotiationThreshold) && (keyRenegotiationThreshold > 0) && !keyReexchangeRequested && !sendInProgress) {
							LogInfo("Key renegotiation threshold exceeded. Beginning key renegotiation.");
							SendAlgorithmList();
							keyReexchangeRequested = true;
							// SendAlgorithmList set state 0, so 4 is restored here; the peer's
							// KEXINIT then resets it to 0 through the keyReexchangeRequested
							// branch of ProcessPacket, while ordinary sends already wait on
							// keyReexchangeRequested.
							keyExchangeState = 4;
						}
					}
				}
            }
			catch (Exception ex) {
				// Non-SshException errors are wrapped so b always gets an SshException.
				b((ex is SshException)?(SshException)ex: new SshException(ex));
			}
		}

		private bool IsAeadEncryptor() { return (encryptor is AeadCipherTransform); }
		private bool IsAeadDecryptor() { return (decryptor is AeadCipherTransform); }
		/// <summary>
		/// The three AEAD names; DeriveKeys and ReadAlgorithmList skip MAC handling for them.
		/// </summary>
		private bool IsAeadCipher(string alg) { return ((alg.Equals("aes128-gcm@openssh.com")) || (alg.Equals("aes256-gcm@openssh.com")) || (alg.Equals("chacha20-poly1305@openssh.com")));}

		/// <summary>
		/// Returns a copy of an outgoing USERAUTH_REQUEST with the password bytes overwritten by
		/// '*' for logging; the original array is left unchanged. Any other form of request is
		/// returned as is.
		/// </summary>
		private byte[] MaskPassword(byte[] b, int offset) {
			byte[] newPacket = new byte[b.Length];
			ArrayHelper.N(b, 0, newPacket, 0, newPacket.Length);
			SftpPacket unwrap = new SftpPacket(newPacket);
			unwrap.vt(offset);

			unwrap.o(); unwrap.Q(); unwrap.Q();
			string auth_type;
			
			// The original is returned when the value read by D() is nonzero or the method name is
			// not "password".
			if (unwrap.D() != 0) return b;
			auth_type = unwrap.Q();
			if (!auth_type.Equals("password")) return b;
			unwrap.u();

			// Overwrites plength bytes starting at the current read position, which is where the
			// password text begins.
			int plength = unwrap.E();
			for (int i = 0; i < plength; i++) {
				newPacket[unwrap.p() + i] = (byte)42; // For password scrambling.
			}
			return newPacket;
		}

		/// <summary>
		/// Nothing is logged at level 1 or below; the bytes are dumped only at level 3.
		/// </summary>
		private void LogPacket(SftpPacket b, bool outbound) {
			if (logLevel > 1) {
				R(logLevel, DescribePacket(b, outbound, logLevel == 3), "Info");
			}
		}

		/// <summary>
		/// Logs the five lists at level 2 with one algorithm per line.
		/// </summary>
		private void LogAlgorithmLists(bool clientKeyList, string[] keyex, string[] server_host, string[] cipher, string[] macs, string[] comp) {
			string reason = (clientKeyList? "Local Key Exchange Algorithms: " : "Remote Key Exchange Algorithms: ");
			reason += "\r\n    Key exchange algorithms: \r\n        " + ByteBufferHelper.pd(keyex, ",\r\n        ");
			reason += "\r\n    Server host key algorithms: \r\n        " + ByteBufferHelper.pd(server_host, ",\r\n        ");
			reason += "\r\n    Encryption algorithms: \r\n        " + ByteBufferHelper.pd(cipher, ",\r\n        ");
			reason += "\r\n    MAC algorithms: \r\n        " + ByteBufferHelper.pd(macs, ",\r\n        ");
			reason += "\r\n    Compression algorithms: \r\n        " + ByteBufferHelper.pd(comp, ",\r\n        ");
			LogMessageAt(2, reason);
		}

		/// <summary>
		/// Formats one log line with direction, type number and name; when scrub is true, a byte
		/// dump follows.
		/// </summary>
		private string DescribePacket(SftpPacket b, bool outbound, bool scrub) {
			OptionWriter retVal = new OptionWriter();
			// Outgoing packets still carry the five reserved header bytes, so their type sits at
			// offset 5; incoming ones start with the type.
			int offset = outbound? 5 : 0;
			byte[] inputPacket = b.b();
			// For Security, if scrubbing is enabled - edit the outbound SSH_MSG_USERAUTH_REQUEST if this packet is a password.
			if (iV() && (inputPacket[offset] == SSH_MSG_USERAUTH_REQUEST))
				inputPacket = MaskPassword(inputPacket, offset);
			// Types not listed below are logged as "Unknown".
			string typeName = "Unknown";
			    switch (inputPacket[offset]) {
					case SSH_MSG_DISCONNECT:
					    typeName = "SSH_MSG_DISCONNECT";
					    break;
					case SSH_MSG_IGNORE:
					    typeName = "SSH_MSG_IGNORE";
					    break;
					case SSH_MSG_UNIMPLEMENTED:
					    typeName = "SSH_MSG_UNIMPLEMENTED";
					    break;
					case SSH_MSG_DEBUG:
					    typeName = "SSH_MSG_DEBUG";
					    break;
					case SSH_MSG_SERVICE_REQUEST:
					    typeName = "SSH_MSG_SERVICE_REQUEST";
					    break;
					case SSH_MSG_SERVICE_ACCEPT:
					    typeName = "SSH_MSG_SERVICE_ACCEPT";
					    break;
					case SSH_MSG_KEXINIT:
					    typeName = "SSH_MSG_KEXINIT";
					    break;
					case SSH_MSG_NEWKEYS:
					    typeName = "SSH_MSG_NEWKEYS";
					    break;
					case SSH_MSG_KEXDH_INIT:
					    typeName = "SSH_MSG_KEXDH_INIT";
					    break;
					case SSH_MSG_KEXDH_REPLY:
					    typeName = "SSH_MSG_KEXDH_REPLY";
					    break;
					case SSH_MSG_KEX_DH_GEX_REQUEST:
					    typeName = "SSH_MSG_KEX_DH_GEX_REQUEST";
					    break;
					case SSH_MSG_KEX_DH_GEX_INIT:
					    typeName = "SSH_MSG_KEX_DH_GEX_INIT";
					    break;
					case SSH_MSG_KEX_DH_GEX_REPLY:
					    typeName = "SSH_MSG_KEX_DH_GEX_REPLY";
					    break;
					case SSH_MSG_USERAUTH_REQUEST:
					    typeName = "SSH_MSG_USERAUTH_REQUEST";
					    break;
					case SSH_MSG_USERAUTH_FAILURE:
					    typeName = "SSH_MSG_USERAUTH_FAILURE";
					    break;
					case SSH_MSG_USERAUTH_SUCCESS:
					    typeName = "SSH_MSG_USERAUTH_SUCCESS";
					    break;
					case SSH_MSG_USERAUTH_BANNER:
					    typeName = "SSH_MSG_USERAUTH_BANNER";
					    break;
					case SSH_MSG_USERAUTH_PK_OK:
					    typeName = "SSH_MSG_USERAUTH_PK_OK (or SSH_MSG_USERAUTH_INFO_REQUEST)";
					    break;
					case SSH_MSG_USERAUTH_INFO_RESPONSE:
					    typeName = "SSH_MSG_USERAUTH_INFO_RESPONSE";
					    break;
					case SSH_MSG_USERAUTH_GSSAPI_COMPLETE:
					    typeName = "SSH_MSG_USERAUTH_GSSAPI_EXCHANGE_COMPLETE";
					    break;
					case SSH_MSG_USERAUTH_GSSAPI_ERROR:
					    typeName = "SSH_MSG_USERAUTH_GSSAPI_ERROR";
					    break;
					case SSH_MSG_USERAUTH_GSSAPI_ERRTOK:
					    typeName = "SSH_MSG_USERAUTH_GSSAPI_ERRTOK";
					    break;
					case SSH_MSG_USERAUTH_GSSAPI_MIC:
					    typeName = "SSH_MSG_USERAUTH_GSSAPI_MIC";
					    break;
					case SSH_MSG_GLOBAL_REQUEST:
					    typeName = "SSH_MSG_GLOBAL_REQUEST";
					    break;
					case SSH_MSG_REQUEST_SUCCESS:
					    typeName = "SSH_MSG_REQUEST_SUCCESS";
					    break;
					case SSH_MSG_REQUEST_FAILURE:
					    typeName = "SSH_MSG_REQUEST_FAILURE";
					    break;
					case SSH_MSG_CHANNEL_OPEN:
					    typeName = "SSH_MSG_CHANNEL_OPEN";
					    break;
					case SSH_MSG_CHANNEL_OPEN_CONFIRMATION:
					    typeName = "SSH_MSG_CHANNEL_OPEN_CONFIRMATION";
					    break;
					case SSH_MSG_CHANNEL_OPEN_FAILURE:
					    typeName = "SSH_MSG_CHANNEL_OPEN_FAILURE";
					    break;
					case SSH_MSG_CHANNEL_WINDOW_ADJUST:
					    typeName = "SSH_MSG_CHANNEL_WINDOW_ADJUST";
					    break;
					case SSH_MSG_CHANNEL_DATA:
					    typeName = "SSH_MSG_CHANNEL_DATA";
					    // With logChannelData off, CHANNEL_DATA packets are logged without their
					    // bytes.
					    if (!logChannelData) scrub = false;
					    break;
					case SSH_MSG_CHANNEL_EXTENDED_DATA:
					    typeName = "SSH_MSG_CHANNEL_EXTENDED_DATA";
					    break;
					case SSH_MSG_CHANNEL_EOF:
					    typeName = "SSH_MSG_CHANNEL_EOF";
					    break;
					case SSH_MSG_CHANNEL_CLOSE:
					    typeName = "SSH_MSG_CHANNEL_CLOSE";
					    break;
					case SSH_MSG_CHANNEL_REQUEST:
					    typeName = "SSH_MSG_CHANNEL_REQUEST";
					    break;
					case SSH_MSG_CHANNEL_SUCCESS:
					    typeName = "SSH_MSG_CHANNEL_SUCCESS";
					    break;
					case SSH_MSG_CHANNEL_FAILURE:
					    typeName = "SSH_MSG_CHANNEL_FAILURE";
					    break;
				}
			// Pads the type number to three columns. Example: 5 gets two spaces, 50 one, and 100
			// none.
			string padding = inputPacket[offset] >= 100 ? "" : inputPacket[offset] >= 10 ? " " : "  ";
			retVal.I("[SSH] %s packet type (%d)%s%s.", new object[] { (outbound? "Outgoing" : "Incoming"), inputPacket[offset], padding, typeName });

		    // The dump covers the packet from the type byte to the end, after any password
		    // masking.
		    if (scrub) {
		    	retVal.y("\r\n");
			    retVal.a(inputPacket, offset, inputPacket.Length - offset);
		    }
		    
		    return retVal.f();
		}

		/// <summary>
		/// Does nothing unless logDebug is set; otherwise adds CRLF when missing and a "[Debug] "
		/// prefix before passing the text to OnDebugMessage.
		/// </summary>
		private void LogDebugMessage(string s) {
			if (logDebug) { 
		    	if(!s.EndsWith("\r\n")) s += "\r\n";
		    	this.OnDebugMessage("[Debug] " + s);
			}
		}

		private string HexDump(byte[] data) {
			return HexDumpRange(data, 0, data.Length);
		}

		/// <summary>
		/// Formats the bytes 16 per line, each through ByteBufferHelper.m followed by a space, with
		/// a CRLF after each line.
		/// </summary>
		private string HexDumpRange(byte[] b, int start, int length) {
			AsnWriter out_str = new AsnWriter();
	
			for (int i = start; i < Math.Min(b.Length, start+length);) {
				for (int j = 0; j < 16 && i < b.Length; ++j) {
					out_str.z(ByteBufferHelper.m((long)b[i], 1, true));
					out_str.z(" ");
					
					++i;
				}
				out_str.z("\r\n");
			}
	
			return out_str.X();
		}

		/// <summary>
		/// Informational messages use level 1, which passes the default logLevel of 1.
		/// </summary>
		public void LogInfo(string s) {
			this.LogMessageAt(1, s);
		}

		/// <summary>
		/// s goes through LogLevelMessage with level 1 and title "Info", then to OnDebugMessage
		/// without filtering.
		/// </summary>
		public void LogMessageAt(int debugLevel, string s) {
			LogLevelMessage(1, s, "Info");
			this.OnDebugMessage(s);
		}

		/// <summary>
		/// Drops messages whose level is above logLevel. Example: at logLevel 1 a level-2 message
		/// is dropped.
		/// </summary>
		public void LogLevelMessage(int level, string value, string title) {
			if (level > logLevel) return;
	
			this.R(level, value, title);
		}

		/// <summary>
		/// True only for the two x509v3 signature names; false when ByteBufferHelper.EW(type) is
		/// true.
		/// </summary>
		protected internal static bool IsX509Algorithm(string type) {
			if (ByteBufferHelper.EW(type)) return false;
			return (ByteBufferHelper.R(type, "x509v3-sign-rsa") || ByteBufferHelper.R(type, "x509v3-sign-dss"));
		}

		/// <summary>
		/// After the base handler, the missed keep-alive count and keyExchangeState both return to
		/// 0, so IsKeyExchangeComplete reports false and OnTimerTick skips its work until a new
		/// exchange completes.
		/// </summary>
		public override void OnLogMessage(int debugLevel, string strLogMessage) {
			base.OnLogMessage(debugLevel, strLogMessage);
			keepAliveMissed = 0;
			keyExchangeState = 0;
		}

		/// <summary>
		/// Resets only the missed keep-alive count; key-exchange state is left as it is.
		/// </summary>
		public override void OnErrorMessage(int debugLevel, string value) {
			base.OnErrorMessage(debugLevel, value);
			keepAliveMissed = 0;
		}

		/// <summary>
		/// Clears socket-blocked bits on all channels through ApplyChannelFlush(1) and signals the
		/// channels that can send again.
		/// </summary>
		public override void OnReceiveEnd() {
			ApplyChannelFlush(1);
		}

		/// <summary>
		/// Empty hooks by default: EOF notice, extended data and readiness. OnChannelReady is what
		/// non-blocking callers rely on to know when to retry a send that got error 135.
		/// </summary>
		protected internal virtual void OnChannelEofReceived(ISubsystemHandler tParam1) {
		}

		protected internal virtual void OnChannelExtendedData(ISubsystemHandler channel, SftpPacket packet) {
		}

		protected internal virtual void OnChannelReady(ISubsystemHandler channel) {
		}
	}
}
