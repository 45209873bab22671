/*
 * Runs the SFTP protocol over an SSH channel, either as a client that issues requests or, when the
 * owning session is a FileOperationHandler, as a server that answers them. Channel data is rebuilt
 * into length-prefixed packets and queued. Server mode passes each packet to a handler at once;
 * client mode leaves packets for OnClosing to route by request id. Each client call builds a
 * SessionState through CreateOperation, which snapshots the current settings. WaitForOperation
 * then pumps OnClosing, which steps every pending operation's state machine until that operation
 * reaches step 99. Attach must run first, because it opens the subsystem and negotiates the
 * protocol version.
 */
using System;
using System.Collections;
using System.IO;
using System.Threading;

namespace App.Cryptography
{
  /// <summary>
  /// Each client operation is a SessionState that carries its kind in ReadCount and its current
  /// step in WriteCount. Step 0 sends the first request. Steps 1 to 10 alternate between sending
  /// and waiting for a reply. Step 11 means ready to report, and 99 means finished and removed from
  /// the list.
  /// </summary>
  internal sealed class SftpSession2 : TransferSession
  {
    /// <summary>
    /// Version agreed in server mode by HandleInit; client-side requests and parsing use
    /// protocolVersion instead.
    /// </summary>
    private int serverVersion;
    /// <summary>
    /// Cleared by the channel constructor when the owner is a FileOperationHandler; SendPacket
    /// assigns request ids only when it is true, and OnDataReceived dispatches requests only when
    /// it is false.
    /// </summary>
    private bool isClient = true;
    /// <summary>
    /// Written by SetReadOnlyMode and copied into operations as IsBusy; PrepareDownload refuses to
    /// replace an existing local file when it is false and no start byte is set.
    /// </summary>
    private bool overwrite = false;
    /// <summary>
    /// Passed to the FileHelpers path helpers and copied into operations as IsDisposed, which
    /// ResolvePath and CombineRelative use to choose the separator.
    /// </summary>
    private bool windowsPaths = false;
    /// <summary>
    /// Version agreed during InitializeSubsystem; several request builders add fields only when it
    /// is 4 or above.
    /// </summary>
    private int protocolVersion = 0;
    /// <summary>
    /// Highest version offered in the init request; both the client and the server side cap the
    /// agreed version at this value.
    /// </summary>
    private int maxVersion = 3;
    private int openFlags = 0;
    /// <summary>
    /// Chunk size for read and write requests; SetReadBufferSize keeps it within 4096..131072.
    /// </summary>
    private int readBufferSize = 0;
    /// <summary>
    /// Copied into operations as KeyMaterial and passed to the write-record builders.
    /// </summary>
    private byte[] pathEncoding = IEngineBase.DefaultPathEncoding;
    /// <summary>
    /// Copied into operations as Nonce; InitializeSubsystem replaces it with the value of the
    /// server's newline extension when one is announced.
    /// </summary>
    private byte[] contentEncoding = IEngineBase.DefaultContentEncoding;
    /// <summary>
    /// Stops OnClosing from running two passes at once; a caller that finds a pass already running
    /// waits on syncRoot instead of stepping.
    /// </summary>
    private bool isProcessing = false;
    /// <summary>
    /// Incremented before each use, so the first request id is 1 and ids never repeat within a
    /// session.
    /// </summary>
    private int lastRequestId = 0;
    /// <summary>
    /// Pending client operations, newest at index 0; every insert and removal happens under
    /// syncRoot.
    /// </summary>
    private ObjectList operations = new ObjectList();
    /// <summary>
    /// Complete packets from OnDataReceived with the read position past the type byte, kept in
    /// arrival order.
    /// </summary>
    private ObjectList incomingPackets = new ObjectList();
    /// <summary>
    /// Lock shared with the owning session, set by the channel constructor or by Attach; every
    /// method that locks it needs one of those to have run first.
    /// </summary>
    private object syncRoot = null;
    /// <summary>
    /// Milliseconds a cached handle stays valid after its last use.
    /// </summary>
    private int handleCacheTimeout = 5000;
    /// <summary>
    /// Earliest time in milliseconds at which CollectExpiredHandles sweeps again, unless the cache
    /// has grown to 500 entries.
    /// </summary>
    private long nextCacheSweep = 0L;
    /// <summary>
    /// Open remote handles keyed by path text followed by the read flag; each value is a
    /// PacketBuffer whose Offset holds the expiry time.
    /// </summary>
    private Hashtable handleCache = new Hashtable();
    /// <summary>
    /// 0 while the 4-byte length prefix is being collected, 1 while the packet body is being
    /// collected.
    /// </summary>
    private int readState = 0;
    private byte[] lengthBuffer = null;
    /// <summary>
    /// Count of prefix bytes already held; a prefix split across two channel chunks is completed by
    /// the next call.
    /// </summary>
    private int lengthBytesRead = 0;
    private int packetLength = 0;
    /// <summary>
    /// Reused across packets and replaced only when a longer packet arrives.
    /// </summary>
    private byte[] packetBuffer = null;
    private int packetBytesRead = 0;
    /// <summary>
    /// Keeps server-mode dispatch single-entry, so requests are answered in the order they arrived.
    /// </summary>
    private bool isDispatching = false;
    /// <summary>
    /// Language tag appended to every status reply this side sends.
    /// </summary>
    private string languageTag = "";
    /// <summary>
    /// Server-side callback target. When it is null, the server handlers reply with default values:
    /// status 0, an empty handle, or no data.
    /// </summary>
    private FileOperationHandler fileHandler = null;
    /// <summary>
    /// Receives progress, completion and error callbacks for client operations, and supplies the
    /// operation ids.
    /// </summary>
    private ISftpSession sessionEvents = null;
    private bool checksumEnabled = false;
    private bool preserveFileTimes = false;
    private bool legacyOpen = false;
    private bool canonicalizePaths = true;
    private bool caseSensitiveMatch = true;
    /// <summary>
    /// Copied into operations as Flags; ProcessCanonicalize sends it as an extra byte only when it
    /// is 2 or 3.
    /// </summary>
    private int canonicalizeFlags = 1;
    private int maxParallelRequests = 1;
    /// <summary>
    /// Largest number of read or write requests a download or upload keeps in flight.
    /// </summary>
    private int windowSize = 8;
    /// <summary>
    /// Resume offset copied into operations as Deadline; PrepareDownload and the upload open step
    /// set it back to 0 afterwards.
    /// </summary>
    private long startByte = 0L;
    /// <summary>
    /// Download byte cap copied into operations as Counter; 0 means no cap.
    /// </summary>
    private long maxBytes = 0L;
    /// <summary>
    /// Filled by ProcessVolumeStats, which sets it and availableSpace to 0 when a query is
    /// rejected.
    /// </summary>
    private long totalSpace = 0L;
    private long availableSpace = 0L;
    private string currentPath = "";
    private string remotePath = "";
    private string localFilePath = "";
    private string searchPattern = "";
    private string timeFormat = "";
    /// <summary>
    /// When set, GetAttributes returns it without a request; SetRemotePath clears it.
    /// </summary>
    private SftpFileAttributes cachedAttributes = null;
    private DataStream downloadTarget = null;
    private DataStream uploadSource = null;
    /// <summary>
    /// Holds the attributes of the directory entry that is being reported, and is null between
    /// entries.
    /// </summary>
    private SftpFileAttributes lastEntryAttributes = null;
    /// <summary>
    /// Handle returned by OpenDirectory, closed and cleared by CloseDirectoryHandle.
    /// </summary>
    private byte[] directoryHandle = null;
    /// <summary>
    /// Minimum milliseconds between two sweeps of handleCache.
    /// </summary>
    private int cacheSweepInterval = 2000;
    /// <summary>
    /// 256 KiB. It is the lower bound of the limit on incoming packet lengths, and the most a
    /// server-side read returns.
    /// </summary>
    private const int MaxPacketLength = 262144;

    /// <summary>
    /// Unattached session; syncRoot stays null until Attach supplies one, so nothing that locks may
    /// run before that.
    /// </summary>
    internal SftpSession2(string name)
      : base(name)
    {
      operations.Clear();
      incomingPackets.Clear();
      handleCache.Clear();
      BinaryMode = true;
      lengthBuffer = new byte[4];
      // Also allocates packetBuffer at 33024 bytes, the larger of 32768+256 and 32768.
      SetReadBufferSize(32768);
      isClient = true;
      // Relative paths resolve against the server's starting directory until Attach or
      // ChangeDirectory canonicalizes it.
      currentPath = ".";
    }

    /// <summary>
    /// Channel-side constructor; the owner's runtime type decides the role and which callback
    /// targets are set.
    /// </summary>
    internal SftpSession2(SshSessionBase session, string channelType, string subsystem)
      : base(session, channelType, subsystem)
    {
      operations.Clear();
      incomingPackets.Clear();
      handleCache.Clear();
      BinaryMode = true;
      lengthBuffer = new byte[4];
      syncRoot = session.SyncRoot;
      object owner = session;
      // A FileOperationHandler owner makes this the server side, whose requests go to fileHandler
      // instead of client state machines.
      isClient = !(owner is FileOperationHandler);
      if (owner is ISftpSession)
      {
        sessionEvents = (ISftpSession)owner;
      }
      if (owner is FileOperationHandler)
      {
        fileHandler = (FileOperationHandler)owner;
      }
    }

    public void SetReadOnlyMode(bool value)
    {
      overwrite = value;
    }

    public void SetWindowsPaths(bool value)
    {
      windowsPaths = value;
    }

    public void SetMaxVersion(int value)
    {
      maxVersion = value;
    }

    public void SetOpenFlags(int value)
    {
      openFlags = value;
    }

    public void SetReadBufferSize(int size)
    {
      // Clamped to 4096..131072; for example 1000 becomes 4096 and 200000 becomes 131072.
      readBufferSize = Math.Max(4096, Math.Min(size, 131072));
      // Leaves 256 bytes above one full chunk and never drops below 32768; for example 65536 gives
      // 65792.
      packetBuffer = new byte[Math.Max(readBufferSize + 256, 32768)];
    }

    public void SetPathEncodingBytes(byte[] value)
    {
      pathEncoding = value;
    }

    public void SetPathEncoding(string value)
    {
      pathEncoding = ByteBufferHelper.ToBytes(value);
    }

    public void SetContentEncodingBytes(byte[] value)
    {
      contentEncoding = value;
    }

    public void SetContentEncoding(string value)
    {
      contentEncoding = ByteBufferHelper.ToBytes(value);
    }

    public void SetStartByte(long value)
    {
      startByte = value;
    }

    public void SetCurrentPath(string value)
    {
      currentPath = value;
    }

    public void SetRemotePath(string value)
    {
      remotePath = value;
      // The cached attributes describe the previous remote path, so they are dropped.
      cachedAttributes = null;
    }

    public void SetLocalFilePath(string value)
    {
      localFilePath = value;
    }

    public void SetChecksumEnabled(bool value)
    {
      checksumEnabled = value;
    }

    public void SetPreserveFileTimes(bool value)
    {
      preserveFileTimes = value;
    }

    public void SetLegacyOpen(bool value)
    {
      legacyOpen = value;
    }

    public void SetCanonicalizePaths(bool value)
    {
      canonicalizePaths = value;
    }

    public void SetCaseSensitiveMatch(bool value)
    {
      caseSensitiveMatch = value;
    }

    public void SetSearchPattern(string value)
    {
      searchPattern = value;
    }

    public void SetTimeFormat(string value)
    {
      timeFormat = value;
    }

    public void SetDownloadTarget(DataStream value)
    {
      downloadTarget = value;
    }

    public void SetUploadSource(DataStream value)
    {
      uploadSource = value;
    }

    public void SetWindowSize(int value)
    {
      windowSize = value;
    }

    public void SetMaxBytes(long value)
    {
      maxBytes = value;
    }

    public void SetMaxParallelRequests(int value)
    {
      maxParallelRequests = value;
    }

    public void SetCacheSweepInterval(int value)
    {
      cacheSweepInterval = value;
    }

    public bool IsReadOnlyMode()
    {
      return overwrite;
    }

    public bool IsWindowsPaths()
    {
      return windowsPaths;
    }

    public long GetStartByte()
    {
      return startByte;
    }

    public string GetCurrentPath()
    {
      return currentPath;
    }

    public string GetRemotePath()
    {
      return remotePath;
    }

    public string GetLocalFilePath()
    {
      return localFilePath;
    }

    public bool IsChecksumEnabled()
    {
      return checksumEnabled;
    }

    public bool IsPreservingTimes()
    {
      return preserveFileTimes;
    }

    public bool IsLegacyOpen()
    {
      return legacyOpen;
    }

    public bool Detach()
    {
      return canonicalizePaths;
    }

    public bool IsCancelRequested()
    {
      return caseSensitiveMatch;
    }

    /// <summary>
    /// Returns the stored bytes decoded back to text by ByteBufferHelper.
    /// </summary>
    public string GetPathEncoding()
    {
      return ByteBufferHelper.DecodeBytes(pathEncoding);
    }

    public string GetContentEncoding()
    {
      return ByteBufferHelper.DecodeBytes(contentEncoding);
    }

    public string GetSearchPattern()
    {
      return searchPattern;
    }

    public string GetTimeFormat()
    {
      return timeFormat;
    }

    public int GetOpenFlags()
    {
      return openFlags;
    }

    public int GetWindowSize()
    {
      return windowSize;
    }

    public long GetMaxBytes()
    {
      return maxBytes;
    }

    public long GetTotalSpace()
    {
      return totalSpace;
    }

    public long GetAvailableSpace()
    {
      return availableSpace;
    }

    public int GetMaxParallelRequests()
    {
      return maxParallelRequests;
    }

    public int GetReadBufferSize()
    {
      return readBufferSize;
    }

    public int GetMaxVersion()
    {
      return maxVersion;
    }

    public int GetProtocolVersion()
    {
      return protocolVersion;
    }

    /// <summary>
    /// Discards any partly received packet, so the next channel data is read as a fresh length
    /// prefix.
    /// </summary>
    public void ResetReadState()
    {
      readState = 0;
      lengthBuffer = new byte[4];
      lengthBytesRead = 0;
      packetLength = 0;
      packetBuffer = null;
      // Reallocates packetBuffer and, as a side effect, resets readBufferSize to 32768.
      SetReadBufferSize(32768);
    }

    public void ClearCachedAttributes()
    {
      cachedAttributes = null;
    }

    public void EnqueueIncomingPacket(SftpPacket packet)
    {
      // Uses the same lock as RemoveFirstIncoming, so an append and a removal never interleave.
      lock (syncRoot)
      {
        incomingPackets.AddItem(packet);
      }
    }

    /// <summary>
    /// Looks for a read handle for the path first, then a write handle, and closes only the first
    /// one found. The close is sent without waiting for the reply.
    /// </summary>
    public void InvalidateCacheEntry(string path)
    {
      // Empty cache: nothing to look up, and no request is sent.
      if (handleCache.Count == 0) return;
      bool forRead = true;
      byte[] handle = GetCachedHandle(path, forRead);
      if (handle == null)
      {
        forRead = false;
        handle = GetCachedHandle(path, forRead);
      }
      if (handle == null) return;
      // Key text matches CacheHandle's format, the path followed by the bool's text form.
      handleCache.Remove(path + forRead);
      lock (syncRoot)
      {
        SendCloseHandle(handle);
      }
    }

    public void InvalidateCachePath(string directory, string path)
    {
      string fullPath = path;
      // A path that starts with the separator is absolute and used as given; any other is joined
      // onto directory first.
      if (!fullPath.StartsWith(FileHelpers.NormalizeSeparator(windowsPaths, "\\")))
      {
        fullPath = FileHelpers.CombineRelative(windowsPaths, directory, path);
      }
      InvalidateCacheEntry(fullPath);
    }

    private void RemoveFirstIncoming()
    {
      lock (syncRoot)
      {
        incomingPackets.RemoveItemAt(0);
      }
    }

    /// <summary>
    /// Reads without the lock; callers check GetIncomingCount first and then remove the same packet
    /// with RemoveFirstIncoming.
    /// </summary>
    private SftpPacket PeekIncoming()
    {
      return (SftpPacket)incomingPackets.GetItem(0);
    }

    private int GetIncomingCount()
    {
      return incomingPackets.GetCount();
    }

    private void CacheHandle(string path, bool forRead, byte[] handle)
    {
      PacketBuffer entry = new PacketBuffer(handle);
      // Expiry is the current time plus handleCacheTimeout, for example 5000 ms after caching.
      entry.Offset = ArrayHelper.CurrentMillis() + handleCacheTimeout;
      ThreadHelper.Put(handleCache, path + forRead, entry);
    }

    private byte[] GetCachedHandle(string path, bool forRead)
    {
      PacketBuffer entry = (PacketBuffer)ThreadHelper.Get(handleCache, path + forRead);
      if (entry == null) return null;
      // A hit pushes the expiry forward, so a handle that keeps being used does not age out.
      entry.Offset = ArrayHelper.CurrentMillis() + handleCacheTimeout;
      return entry.Data;
    }

    private ObjectList CollectExpiredHandles()
    {
      // Returns null without sweeping until the interval has passed, unless the cache has reached
      // 500 entries.
      if (ArrayHelper.CurrentMillis() < nextCacheSweep && handleCache.Count < 500) return null;
      // Each extra pass treats every entry as due 500 ms sooner. An oversized cache therefore
      // loses its youngest entries, pass by pass, until 500 or fewer remain.
      long grace = 0L;
      ObjectList expired = new ObjectList();
      do
      {
        IEnumerator keys = ThreadHelper.GetKeys(handleCache);
        while (keys.MoveNext())
        {
          string key = (string)keys.Current;
          PacketBuffer entry = (PacketBuffer)ThreadHelper.Get(handleCache, key);
          // Entry has expired, or will expire within the current grace period.
          if (ArrayHelper.CurrentMillis() + grace > entry.Offset)
          {
            handleCache.Remove(key);
            expired.Add(entry.Data);
          }
        }
        grace += 500L;
      } while (handleCache.Count > 500);
      // Schedules the next regular sweep cacheSweepInterval milliseconds from now.
      nextCacheSweep = ArrayHelper.CurrentMillis() + cacheSweepInterval;
      return expired;
    }

    private void AddOperation(SessionState operation)
    {
      lock (syncRoot)
      {
        // Newest first. OnClosing steps the list from the end, so older operations advance before
        // newer ones in each pass.
        operations.InsertItem(0, operation);
      }
    }

    private SessionState GetOperation(int index)
    {
      return (SessionState)operations.GetItem(index);
    }

    private void RemoveOperation(SessionState operation)
    {
      lock (syncRoot)
      {
        operations.RemoveItem(operation);
      }
    }

    private int GetOperationCount()
    {
      return operations.GetCount();
    }

    private void CloseExpiredHandles()
    {
      ObjectList expired = CollectExpiredHandles();
      // The null check covers a sweep that was skipped; every evicted handle gets its own close
      // request.
      for (int i = 0; expired != null && i < expired.GetCount(); i++)
      {
        SendCloseHandle((byte[])expired.ItemAt(i));
      }
    }

    private void SendCloseHandle(byte[] handle)
    {
      SessionState operation = new SessionState();
      // Kind 19 has no case in OnClosing's stepping switch; the routing loop finishes it through
      // ProcessPendingClose once its reply arrives.
      operation.ReadCount = 19;
      SftpPacket packet = FileHelpers.CreateHeader((byte)4);
      packet.WriteBinaryString(handle);
      operation.AddPendingId(SendPacket(packet));
      // Step 2 is the only step ProcessPendingClose acts on.
      operation.WriteCount = 2;
      AddOperation(operation);
    }

    /// <summary>
    /// Rebuilds SFTP packets from channel data that may split or join them. Each packet is a 4-byte
    /// big-endian length followed by that many bytes. readState and the counters carry a partial
    /// packet across calls.
    /// </summary>
    protected internal override void OnDataReceived(SftpPacket data)
    {
      // Leading count of the bytes in this chunk; the loop consumes exactly that many.
      int remaining = data.ReadInt32();
      while (remaining > 0)
      {
        int count;
        if (readState == 0)
        {
          // Takes only what the prefix still needs; for example, with 1 byte held and 10
          // available, 3 are taken.
          count = Math.Min(remaining, 4 - lengthBytesRead);
          data.ReadBytes(lengthBuffer, lengthBytesRead, count);
          lengthBytesRead += count;
          remaining -= count;
          if (lengthBytesRead >= 4)
          {
            packetLength = ByteBufferHelper.ReadInt32BigEndian(lengthBuffer, 0);
            // Lengths below 1 or above the larger of 262144 and readBufferSize+256 end the session
            // with code 1105.
            if (packetLength < 1 || packetLength > Math.Max(MaxPacketLength, readBufferSize + 256))
            {
              throw new SshException(1105, "Received invalid SFTP packet length: " + packetLength + ".");
            }
            // The buffer only grows, so a short packet reuses a larger earlier buffer.
            if (packetBuffer == null || packetLength > packetBuffer.Length)
            {
              packetBuffer = new byte[packetLength];
            }
            packetBytesRead = 0;
            readState = 1;
          }
        }
        else
        {
          // Never reads past the current packet, so the bytes that follow stay for the next length
          // prefix.
          count = Math.Min(remaining, packetLength - packetBytesRead);
          data.ReadBytes(packetBuffer, packetBytesRead, count);
          packetBytesRead += count;
          remaining -= count;
          if (packetBytesRead == packetLength)
          {
            SftpPacket packet = new SftpPacket(packetBuffer, 0, packetLength);
            // Moves past the type byte, so readers start at the request id; GetPacketType and
            // ReadInt32At read by position and are unaffected.
            packet.ReadByte();
            EnqueueIncomingPacket(packet);
            // Only server mode dispatches here; client responses wait in the queue for OnClosing
            // to route them.
            if (!isClient) ProcessIncomingRequests();
            lengthBytesRead = 0;
            readState = 0;
          }
        }
      }
    }

    private void ProcessIncomingRequests()
    {
      lock (syncRoot)
      {
        // A nested or concurrent call returns at once; the running loop re-checks the queue count
        // and picks up the new packet.
        if (isDispatching) return;
        isDispatching = true;
      }
      try
      {
        while (GetIncomingCount() > 0)
        {
          SftpPacket packet = PeekIncoming();
          RemoveFirstIncoming();
          if (fileHandler != null) fileHandler.OnPacketLog(packet, false);
          // Type codes follow the SFTP protocol, for example 3 open, 5 read, 6 write, 11 opendir,
          // 17 stat and 200 extended.
          switch (GetPacketType(packet))
          {
            case 1:
              HandleInit(packet);
              break;
            case 16:
              HandleRealPath(packet);
              break;
            case 11:
              HandleOpenDirectory(packet);
              break;
            case 12:
              HandleReadDirectory(packet);
              break;
            case 4:
              HandleClose(packet);
              break;
            case 7:
            case 8:
            case 17:
              HandleStat(packet);
              break;
            case 13:
              HandleRemove(packet);
              break;
            case 18:
              HandleRename(packet);
              break;
            case 15:
              HandleRemoveDirectory(packet);
              break;
            case 14:
              HandleMakeDirectory(packet);
              break;
            case 9:
            case 10:
              HandleSetStat(packet);
              break;
            case 3:
              HandleOpen(packet);
              break;
            case 5:
              HandleRead(packet);
              break;
            case 6:
              HandleWrite(packet);
              break;
            case 200:
              HandleExtended(packet);
              break;
            default:
              // Unknown types are logged and answered with status 8, echoing the request id.
              GetSession().LogInfo("Received unsupported SFTP packet type: " + GetPacketType(packet) + ".");
              // The read position is already past the type byte, so this reads the request id.
              SendStatus(packet.ReadInt32(), 8);
              break;
          }
        }
      }
      finally
      {
        // Cleared in finally, so a handler exception does not leave later packets undispatched.
        lock (syncRoot)
        {
          isDispatching = false;
        }
      }
    }

    /// <summary>
    /// Client-side pump: routes queued responses to their operations, advances every pending
    /// operation by one pass, then sweeps the handle cache. Returns at once when no session is
    /// attached.
    /// </summary>
    public override void OnClosing()
    {
      if (GetSession() == null) return;
      lock (syncRoot)
      {
        // A second caller waits on syncRoot with a 20 ms limit and returns without stepping,
        // letting the active pass finish.
        if (isProcessing)
        {
          ThreadHelper.Wait(syncRoot, 20);
          return;
        }
        isProcessing = true;
      }
      bool allReady = true;
      try
      {
        // Each response goes to the operation that holds its request id; a response whose id
        // matches no operation is dropped.
        while (GetIncomingCount() > 0)
        {
          SftpPacket response = PeekIncoming();
          RemoveFirstIncoming();
          // The request id sits right after the type byte, at position 1.
          int requestId = response.ReadInt32At(1);
          for (int i = 0; i < GetOperationCount(); i++)
          {
            SessionState operation = GetOperation(i);
            if (operation.HasPendingId(requestId))
            {
              // Hands the response to the operation; its step method later reads it through
              // ReadPacket.
              operation.SendPacket(response);
              // Cache-close operations have no stepping case, so their status reply is checked and
              // the operation removed here.
              if (operation.ReadCount == 19) ProcessPendingClose(operation);
              break;
            }
          }
        }
        lock (syncRoot)
        {
          // Walks from the end, oldest first; an operation that finishes and removes itself only
          // shifts entries this loop has already visited.
          for (int i = GetOperationCount() - 1; i >= 0; i--)
          {
            SessionState operation = GetOperation(i);
            // A session-level error is copied into every pending operation; those whose step
            // checks LastError then fail and report it.
            if (Error != null) operation.LastError = Error;
            switch (operation.ReadCount)
            {
              case 18:
                // Buffered transfers return false while they wait for replies; this makes the pass
                // pause briefly at the end.
                if (!ProcessBufferedWrite(operation)) allReady = false;
                break;
              case 17:
                if (!ProcessBufferedRead(operation)) allReady = false;
                break;
              case 4:
              case 5:
                ProcessUpload(operation);
                break;
              case 3:
                ProcessDownload(operation);
                break;
              case 14:
                ProcessCreateFile(operation);
                break;
              case 6:
                ProcessDeleteFile(operation);
                break;
              case 8:
                ProcessListDirectory(operation);
                break;
              case 9:
                ProcessCreateDirectory(operation);
                break;
              case 10:
                ProcessRemoveDirectory(operation);
                break;
              case 7:
                ProcessRenameFile(operation);
                break;
              case 12:
                ProcessSetAttributes(operation);
                break;
              case 20:
                ProcessFileExists(operation);
                break;
              case 13:
                ProcessGetAttributes(operation);
                break;
              case 21:
                ProcessReadLink(operation);
                break;
              case 22:
                ProcessCanonicalize(operation);
                break;
              case 16:
                ProcessVolumeStats(operation);
                break;
              case 23:
                ProcessOpenDirectory(operation);
                break;
              case 24:
                ProcessOpenFile(operation);
                break;
              case 25:
                ProcessCloseHandle(operation);
                break;
            }
          }
          // Cleared once it has been copied, so one session error fails the current operations
          // only.
          Error = null;
          // Expired cached handles are closed only after every operation has had its step.
          CloseExpiredHandles();
        }
      }
      finally
      {
        isProcessing = false;
      }
      // At least one buffered transfer is still waiting, so this pass waits up to 20 ms before
      // returning, which keeps the caller's loop from spinning.
      if (!allReady)
      {
        lock (syncRoot)
        {
          ThreadHelper.Wait(syncRoot, 20);
        }
      }
    }

    public void ChangeDirectory(string path)
    {
      // A null or empty argument means the current directory.
      if (path == null || path.Length == 0)
      {
        path = ".";
      }
      if (!ByteBufferHelper.IsNullOrEmpty(currentPath))
      {
        // Relative and absolute handling is left to CombineRelative with the current path
        // separator style.
        path = FileHelpers.CombineRelative(windowsPaths, currentPath, path);
      }
      // Canonicalizes only over a live connection with canonicalizePaths on; otherwise the joined
      // path is stored as it is.
      if (GetSession() != null && GetSession().IsConnected() && canonicalizePaths)
      {
        path = CanonicalizePath(EnsureTrailingSlash(path));
      }
      SetCurrentPath(path);
    }

    /// <summary>
    /// Marks the oldest pending operation whose id matches, and only that one. The operation is not
    /// removed here: its own step fails it with code 1040 and reports through the normal completion
    /// path.
    /// </summary>
    public void CancelPendingOperations(string operationId)
    {
      lock (syncRoot)
      {
        for (int i = GetOperationCount() - 1; i >= 0; i--)
        {
          SessionState operation = GetOperation(i);
          if (operationId.Equals(operation.Description))
          {
            operation.LastError = new SshException(1040, "Operation has been canceled.");
            break;
          }
        }
      }
    }

    public string CreateFile(bool async)
    {
      // The operation is registered at once; an async call leaves all stepping to later OnClosing
      // passes.
      SessionState operation = CreateOperation(14);
      if (async) return operation.Description;
      WaitForOperation(operation);
      // A synchronous call returns an empty string; failures surface as exceptions from
      // WaitForOperation.
      return "";
    }

    /// <summary>
    /// Opens the resolved remote path with an open request built for kind 14, then closes the
    /// returned handle. Steps go 0, 2, 7, 8, 11, and each waiting step advances only once a reply
    /// is queued.
    /// </summary>
    private void ProcessCreateFile(SessionState operation)
    {
      try
      {
        // A cancel or session error set before this pass jumps to FailOperation, which moves the
        // operation to step 11.
        if (operation.LastError != null) throw operation.LastError;
        if (operation.WriteCount == 0)
        {
          string path = ResolvePath(operation, operation.RemoteHost);
          SftpPacket packet = FileHelpers.CreateFileRecord(operation.LocalHost, path, operation.ReadCount, 0L, protocolVersion, operation.State, operation.IsBusy, operation.IsDisposed, "\\", SessionEncoding());
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 2;
        }
        if (operation.WriteCount == 2 && HasResponse(operation))
        {
          SftpPacket response = ReceiveResponse(operation, 102, 0, "Open remote file");
          // Keeps the returned handle, which step 7 closes.
          operation.ReadBuffer = response.ReadBinaryString();
          ReleaseResponse(operation);
          operation.WriteCount = 7;
        }
        if (operation.WriteCount == 7)
        {
          SftpPacket packet = FileHelpers.CreateHeader((byte)4);
          packet.WriteBinaryString(operation.ReadBuffer);
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 8;
        }
        if (operation.WriteCount == 8 && HasResponse(operation))
        {
          ReceiveResponse(operation, 101, 0, "Close file handle");
          ReleaseResponse(operation);
          operation.WriteCount = 11;
        }
      }
      catch (Exception ex)
      {
        FailOperation(operation, ex);
      }
      // Step 11 is reached on success and through FailOperation, so completion and cleanup run on
      // both paths.
      if (operation.WriteCount == 11)
      {
        // Only async operations keep a non-empty id, so only they raise the completion event.
        if (!ByteBufferHelper.IsNullOrEmpty(operation.Description))
        {
          sessionEvents.OnCreateFileComplete(operation.Description, ErrorCodeOf(operation), ErrorTextOf(operation), operation.RemoteHost, operation.LocalHost);
        }
        FinishOperation(operation);
      }
    }

    public string DeleteFile(bool async)
    {
      SessionState operation = CreateOperation(6);
      if (async) return operation.Description;
      WaitForOperation(operation);
      return "";
    }

    /// <summary>
    /// Sends a remove request (type 13) for the resolved path and finishes on its status reply. A
    /// non-zero status becomes an SshException through CheckResponse.
    /// </summary>
    private void ProcessDeleteFile(SessionState operation)
    {
      try
      {
        if (operation.LastError != null) throw operation.LastError;
        if (operation.WriteCount == 0)
        {
          string path = ResolvePath(operation, operation.RemoteHost);
          SftpPacket packet = FileHelpers.CreateHeader((byte)13);
          packet.WriteEncodedString(path, SessionEncoding());
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 2;
        }
        if (operation.WriteCount == 2 && HasResponse(operation))
        {
          ReceiveResponse(operation, 101, 0, "File delete");
          ReleaseResponse(operation);
          operation.WriteCount = 11;
        }
      }
      catch (Exception ex)
      {
        FailOperation(operation, ex);
      }
      if (operation.WriteCount == 11)
      {
        if (!ByteBufferHelper.IsNullOrEmpty(operation.Description))
        {
          sessionEvents.OnDeleteFileComplete(operation.Description, ErrorCodeOf(operation), ErrorTextOf(operation), operation.RemoteHost, operation.LocalHost);
        }
        FinishOperation(operation);
      }
    }

    public string RenameFile(string newName, bool async)
    {
      // The new name travels in Label; the old name comes from the remote path snapshot.
      SessionState operation = CreateOperation(7);
      operation.Label = newName;
      if (async) return operation.Description;
      WaitForOperation(operation);
      return "";
    }

    private void ProcessRenameFile(SessionState operation)
    {
      try
      {
        if (operation.LastError != null) throw operation.LastError;
        if (operation.WriteCount == 0)
        {
          // The new name goes through ResolvePath's absolute check; the old name is always passed
          // to CombineRelative with the current directory.
          string newPath = ResolvePath(operation, operation.Label);
          string oldPath = FileHelpers.CombineRelative(operation.IsDisposed, operation.LocalHost, operation.RemoteHost);
          SftpPacket packet = FileHelpers.CreateHeader((byte)18);
          packet.WriteEncodedString(oldPath, SessionEncoding());
          packet.WriteEncodedString(newPath, SessionEncoding());
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 2;
        }
        if (operation.WriteCount == 2 && HasResponse(operation))
        {
          ReceiveResponse(operation, 101, 0, "File rename");
          ReleaseResponse(operation);
          operation.WriteCount = 11;
        }
      }
      catch (Exception ex)
      {
        FailOperation(operation, ex);
      }
      if (operation.WriteCount == 11)
      {
        if (!ByteBufferHelper.IsNullOrEmpty(operation.Description))
        {
          sessionEvents.OnRenameFileComplete(operation.Description, ErrorCodeOf(operation), ErrorTextOf(operation), operation.RemoteHost, operation.LocalHost, operation.Label);
        }
        FinishOperation(operation);
      }
    }

    /// <summary>
    /// An async call returns false at once, because the answer exists only after the reply; a
    /// synchronous call returns the flag set by the probe.
    /// </summary>
    public bool FileExists(bool async)
    {
      SessionState operation = CreateOperation(20);
      if (async) return false;
      WaitForOperation(operation);
      return operation.IsAuthenticated;
    }

    /// <summary>
    /// Probes the resolved path with stat (17); the answer lands in IsAuthenticated.
    /// </summary>
    private void ProcessFileExists(SessionState operation)
    {
      try
      {
        if (operation.WriteCount == 0)
        {
          string path = ResolvePath(operation, operation.RemoteHost);
          SftpPacket packet = FileHelpers.CreateHeader((byte)17);
          packet.WriteEncodedString(path, SessionEncoding());
          // Version 4 and later expect an attribute-flags word after the path.
          if (protocolVersion >= 4)
          {
            packet.WriteInt32(0);
          }
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 2;
        }
        if (operation.WriteCount == 2 && HasResponse(operation))
        {
          // Status 2 (no such file) is let through CheckResponse, so a missing file gives false
          // instead of an exception.
          SftpPacket response = ReceiveResponse(operation, 105, 2, "Get file properties");
          if (GetPacketType(response) == 101)
          {
            // Status code sits at position 5, after the type byte and id; any status other than 2
            // counts as existing.
            operation.IsAuthenticated = response.ReadInt32At(5) != 2;
          }
          else
          {
            // An attributes reply means the path exists.
            operation.IsAuthenticated = GetPacketType(response) == 105;
          }
          ReleaseResponse(operation);
          operation.WriteCount = 11;
        }
      }
      catch (Exception ex)
      {
        FailOperation(operation, ex);
      }
      if (operation.WriteCount == 11)
      {
        FinishOperation(operation);
      }
    }

    public SftpFileAttributes GetAttributes(bool async)
    {
      // Returns cachedAttributes without a request when they are present.
      if (cachedAttributes != null) return cachedAttributes;
      SessionState operation = CreateOperation(13);
      // An async call returns null, and the result is not stored in cachedAttributes.
      if (async) return null;
      WaitForOperation(operation);
      return operation.CurrentAttributes;
    }

    private void ProcessGetAttributes(SessionState operation)
    {
      try
      {
        if (operation.WriteCount == 0)
        {
          string path = ResolvePath(operation, operation.RemoteHost);
          // UseCompression, copied from legacyOpen, selects lstat (7) over stat (17).
          SftpPacket packet = FileHelpers.CreateHeader(operation.UseCompression ? (byte)7 : (byte)17);
          packet.WriteEncodedString(path, SessionEncoding());
          if (protocolVersion >= 4)
          {
            // Attribute-flags word required from version 4 on.
            packet.WriteInt32(65535);
          }
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 2;
        }
        if (operation.WriteCount == 2 && HasResponse(operation))
        {
          SftpPacket response = ReceiveResponse(operation, 105, 0, "Get file properties");
          // Parses the attributes with the negotiated version, since their layout differs by
          // version.
          operation.CurrentAttributes = new SftpFileAttributes(response, protocolVersion);
          ReleaseResponse(operation);
          operation.WriteCount = 11;
        }
      }
      catch (Exception ex)
      {
        FailOperation(operation, ex);
      }
      if (operation.WriteCount == 11)
      {
        FinishOperation(operation);
      }
    }

    public string SetAttributes(SftpFileAttributes attributes, bool async)
    {
      SessionState operation = CreateOperation(12);
      operation.CurrentAttributes = attributes;
      if (async) return operation.Description;
      WaitForOperation(operation);
      return "";
    }

    /// <summary>
    /// Sets attributes on the remote file. Below version 4 it uses setstat by path; from 4 on it
    /// opens the file, uses fsetstat on the handle, and then closes it. For example, version 3 goes
    /// through steps 0, 9, 10, 11, and version 6 through 0, 3, 4, 9, 10, 7, 8, 11.
    /// </summary>
    private void ProcessSetAttributes(SessionState operation)
    {
      try
      {
        if (operation.LastError != null) throw operation.LastError;
        if (operation.WriteCount == 0)
        {
          operation.WriteCount = protocolVersion < 4 ? 9 : 3;
        }
        if (operation.WriteCount == 3)
        {
          // Builds the open request from the session's current fields, not from the operation's
          // snapshot.
          SftpPacket packet = FileHelpers.CreateFileRecord(currentPath, remotePath, 14, startByte, protocolVersion, openFlags, overwrite, windowsPaths, "\\", SessionEncoding());
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 4;
        }
        if (operation.WriteCount == 4 && HasResponse(operation))
        {
          SftpPacket response = ReceiveResponse(operation, 102, 0, "Open remote file");
          operation.ReadBuffer = response.ReadBinaryString();
          ReleaseResponse(operation);
          operation.WriteCount = 9;
        }
        if (operation.WriteCount == 9)
        {
          SftpPacket packet;
          // A handle exists only on the version 4 path, where it selects fsetstat (10).
          if (operation.ReadBuffer != null)
          {
            packet = FileHelpers.CreateHeader((byte)10);
            packet.WriteBinaryString(operation.ReadBuffer);
          }
          else
          {
            // Path form: setstat (9) on currentPath joined with remotePath.
            string path = FileHelpers.CombineRelative(windowsPaths, currentPath, remotePath);
            packet = FileHelpers.CreateHeader((byte)9);
            packet.WriteEncodedString(path, ((CloneableBase)this).GetDisplayName());
          }
          operation.CurrentAttributes.WriteAttributes(packet, protocolVersion);
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 10;
        }
        if (operation.WriteCount == 10 && HasResponse(operation))
        {
          ReceiveResponse(operation, 101, 0, "Set file properties");
          ReleaseResponse(operation);
          // Only the handle path has something to close before finishing.
          operation.WriteCount = operation.ReadBuffer != null ? 7 : 11;
        }
        if (operation.WriteCount == 7)
        {
          SftpPacket packet = FileHelpers.CreateHeader((byte)4);
          packet.WriteBinaryString(operation.ReadBuffer);
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 8;
        }
        if (operation.WriteCount == 8 && HasResponse(operation))
        {
          ReceiveResponse(operation, 101, 0, "Close file handle");
          ReleaseResponse(operation);
          operation.WriteCount = 11;
        }
      }
      catch (Exception ex)
      {
        FailOperation(operation, ex);
      }
      if (operation.WriteCount == 11)
      {
        if (!ByteBufferHelper.IsNullOrEmpty(operation.Description))
        {
          sessionEvents.OnUpdateFileAttributesComplete(operation.Description, ErrorCodeOf(operation), ErrorTextOf(operation), operation.RemoteHost, operation.LocalHost);
        }
        FinishOperation(operation);
      }
    }

    /// <summary>
    /// Creates the path one component at a time, skipping components that already exist.
    /// </summary>
    public string CreateDirectory(string path, bool async)
    {
      SessionState operation = CreateOperation(9);
      operation.Alias = path;
      if (async) return operation.Description;
      WaitForOperation(operation);
      return "";
    }

    private void ProcessCreateDirectory(SessionState operation)
    {
      try
      {
        if (operation.LastError != null) throw operation.LastError;
        if (operation.WriteCount == 0)
        {
          // An absolute path starts from the root; a relative one starts from the operation's
          // current directory.
          string basePath = operation.Alias.StartsWith(KexAlgorithms.Separator) ? "/" : operation.LocalHost;
          string[] parts = ByteBufferHelper.Split(operation.Alias, KexAlgorithms.Separator);
          // Alias now holds the path built so far, and each pass appends the next queued
          // component.
          operation.Alias = basePath;
          foreach (string part in parts)
          {
            operation.Queue.Add(part);
          }
          operation.WriteCount = 1;
        }
        // Each component is probed with stat. If it exists, the loop moves on; if not, mkdir (14)
        // creates it first. Whenever a reply is outstanding the loop exits, and the next pass
        // resumes from the stored step.
        while (true)
        {
          if (operation.WriteCount == 1)
          {
            // All components handled; the whole path now exists.
            if (operation.Queue.GetCount() == 0)
            {
              operation.WriteCount = 11;
              break;
            }
            operation.Alias = FileHelpers.CombineRelative(operation.IsDisposed, operation.Alias, (string)operation.Queue.ItemAt(0));
            operation.Queue.RemoveItemAt(0);
            operation.Alias = ResolvePath(operation, operation.Alias);
            SftpPacket packet = FileHelpers.CreateHeader((byte)17);
            packet.WriteEncodedString(operation.Alias, SessionEncoding());
            if (protocolVersion >= 4)
            {
              packet.WriteInt32(0);
            }
            operation.AddPendingId(SendPacket(packet));
            operation.WriteCount = 2;
          }
          if (operation.WriteCount == 2)
          {
            if (!HasResponse(operation)) break;
            SftpPacket response = ReceiveResponse(operation, 105, 2, "Get file properties");
            ReleaseResponse(operation);
            // Missing means a status reply with code 2, or any reply other than attributes.
            bool missing = GetPacketType(response) == 101 ? response.ReadInt32At(5) == 2 : GetPacketType(response) != 105;
            if (!missing)
            {
              operation.WriteCount = 1;
              continue;
            }
            operation.WriteCount = 5;
          }
          if (operation.WriteCount == 5)
          {
            SftpPacket packet = FileHelpers.CreateHeader((byte)14);
            packet.WriteEncodedString(operation.Alias, SessionEncoding());
            // Attribute flags of 0, so no attributes are sent with the mkdir.
            packet.WriteInt32(0);
            // The attribute type byte is added when maxVersion, rather than the negotiated
            // version, is 4 or more.
            if (maxVersion >= 4)
            {
              packet.WriteUInt8(2);
            }
            operation.AddPendingId(SendPacket(packet));
            operation.WriteCount = 6;
          }
          if (operation.WriteCount == 6)
          {
            if (!HasResponse(operation)) break;
            ReceiveResponse(operation, 101, 0, "Make directory");
            ReleaseResponse(operation);
            // Created; step 1 moves on to the next component.
            operation.WriteCount = 1;
            continue;
          }
          break;
        }
      }
      catch (Exception ex)
      {
        FailOperation(operation, ex);
      }
      if (operation.WriteCount == 11)
      {
        if (!ByteBufferHelper.IsNullOrEmpty(operation.Description))
        {
          // The event reports the operation's current directory, not the created path.
          sessionEvents.OnMakeDirectoryComplete(operation.Description, ErrorCodeOf(operation), ErrorTextOf(operation), operation.LocalHost);
        }
        FinishOperation(operation);
      }
    }

    public string RemoveDirectory(string path, bool async)
    {
      SessionState operation = CreateOperation(10);
      operation.Alias = path;
      if (async) return operation.Description;
      WaitForOperation(operation);
      return "";
    }

    private void ProcessRemoveDirectory(SessionState operation)
    {
      try
      {
        if (operation.LastError != null) throw operation.LastError;
        if (operation.WriteCount == 0)
        {
          // A path starting with the separator is used as given; otherwise it is joined onto the
          // operation's current directory.
          string path = operation.Alias.StartsWith(KexAlgorithms.Separator)
            ? operation.Alias
            : FileHelpers.CombineRelative(operation.IsDisposed, operation.LocalHost, operation.Alias);
          SftpPacket packet = FileHelpers.CreateHeader((byte)15);
          packet.WriteEncodedString(path, SessionEncoding());
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 2;
        }
        if (operation.WriteCount == 2 && HasResponse(operation))
        {
          ReceiveResponse(operation, 101, 0, "Remove directory");
          ReleaseResponse(operation);
          operation.WriteCount = 11;
        }
      }
      catch (Exception ex)
      {
        FailOperation(operation, ex);
      }
      if (operation.WriteCount == 11)
      {
        if (!ByteBufferHelper.IsNullOrEmpty(operation.Description))
        {
          sessionEvents.OnRemoveDirectoryComplete(operation.Description, ErrorCodeOf(operation), ErrorTextOf(operation), operation.Alias, operation.LocalHost);
        }
        FinishOperation(operation);
      }
    }

    public string ListDirectory(bool async)
    {
      SessionState operation = CreateOperation(8);
      if (async) return operation.Description;
      WaitForOperation(operation);
      return "";
    }

    /// <summary>
    /// Lists a directory. It opens the directory (11), repeats readdir (12) until a status reply
    /// ends the listing, then closes the handle. The entries from every name reply are filtered and
    /// reported one by one.
    /// </summary>
    private void ProcessListDirectory(SessionState operation)
    {
      try
      {
        if (operation.LastError != null) throw operation.LastError;
        if (operation.WriteCount == 0)
        {
          operation.WriteCount = 3;
        }
        if (operation.WriteCount == 3)
        {
          SftpPacket packet = FileHelpers.CreateHeader((byte)11);
          // The directory opened is the operation's current directory; the remote path is used
          // only as the name filter.
          packet.WriteEncodedString(operation.LocalHost, SessionEncoding());
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 4;
        }
        if (operation.WriteCount == 4 && HasResponse(operation))
        {
          SftpPacket response = ReceiveResponse(operation, 102, 0, "Open remote directory");
          operation.ReadBuffer = response.ReadBinaryString();
          ReleaseResponse(operation);
          // Direction 1 marks a transfer toward the local side, the same value downloads use.
          sessionEvents.OnStartTransfer(operation.Description, 1, "", operation.RemoteHost, operation.LocalHost, new string[] { "" });
          operation.WriteCount = 1;
        }
        // Keeps one readdir outstanding at a time and exits to wait whenever no reply has arrived.
        while (operation.WriteCount == 1 || operation.WriteCount == 2)
        {
          if (operation.WriteCount == 1)
          {
            SftpPacket packet = FileHelpers.CreateHeader((byte)12);
            packet.WriteBinaryString(operation.ReadBuffer);
            operation.AddPendingId(SendPacket(packet));
            operation.WriteCount = 2;
          }
          if (!HasResponse(operation)) break;
          // Status 1 (end of file) is let through, because it ends the listing.
          SftpPacket response = ReceiveResponse(operation, 104, 1, "Read remote directory");
          ReleaseResponse(operation);
          if (GetPacketType(response) == 104)
          {
            ReportDirectoryEntries(operation, response);
            operation.WriteCount = 1;
          }
          else if (GetPacketType(response) == 101)
          {
            // A status reply here can only be end of file; the handle is closed next.
            operation.WriteCount = 7;
          }
          else
          {
            operation.WriteCount = 1;
          }
        }
        if (operation.WriteCount == 7)
        {
          SftpPacket packet = FileHelpers.CreateHeader((byte)4);
          packet.WriteBinaryString(operation.ReadBuffer);
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 8;
        }
        if (operation.WriteCount == 8 && HasResponse(operation))
        {
          ReceiveResponse(operation, 101, 0, "Close file handle");
          ReleaseResponse(operation);
          operation.WriteCount = 11;
        }
      }
      catch (Exception ex)
      {
        FailOperation(operation, ex);
      }
      if (operation.WriteCount == 11)
      {
        // The end-of-transfer event fires for synchronous calls too; only the completion event
        // needs an id.
        sessionEvents.OnEndTransfer(operation.Description, 1, "", operation.RemoteHost, operation.LocalHost);
        if (!ByteBufferHelper.IsNullOrEmpty(operation.Description))
        {
          sessionEvents.OnListDirectoryComplete(operation.Description, ErrorCodeOf(operation), ErrorTextOf(operation), operation.LocalHost);
        }
        FinishOperation(operation);
      }
    }

    /// <summary>
    /// Reads count entries from one name reply. Version 3 and below send a long name after each
    /// file name; later versions send only the file name, which then serves as both.
    /// </summary>
    private void ReportDirectoryEntries(SessionState operation, SftpPacket response)
    {
      int count = response.ReadInt32();
      for (int n = 0; n < count; n++)
      {
        string fileName = response.ReadEncodedString(SessionEncoding());
        string longName = fileName;
        if (protocolVersion <= 3)
        {
          longName = response.ReadEncodedString(SessionEncoding());
        }
        SftpFileAttributes attributes = new SftpFileAttributes(response, protocolVersion);
        // Kept set only while this entry is being reported.
        lastEntryAttributes = attributes;
        DirectoryEntry entry = new DirectoryEntry(longName, fileName, attributes.IsDirectory, attributes.IsSymbolicLink, attributes.AccessTime,
          FileHelpers.FormatDate(attributes.AllocatedSize, operation.UserName, "MM/dd/yyyy HH:mm:ss"));
        // With no remote path set, every entry matches.
        bool matches = operation.RemoteHost == null || operation.RemoteHost.Length == 0;
        if (!matches)
        {
          // With a search pattern set, the remote path is split into masks by SplitMask, and an
          // entry matching any one mask passes.
          if (!ByteBufferHelper.IsNullOrEmpty(operation.Tag))
          {
            string[] masks = ByteBufferHelper.SplitMask(operation.RemoteHost, operation.Tag, true);
            for (int m = 0; m < masks.Length && !matches; m++)
            {
              // ReuseConnection holds the caseSensitiveMatch setting and is passed to the matcher.
              matches = PatternMatcher.Matches(fileName, masks[m], operation.ReuseConnection);
            }
          }
          else
          {
            matches = PatternMatcher.Matches(fileName, operation.RemoteHost, operation.ReuseConnection);
          }
        }
        if (matches) sessionEvents.OnDirectoryEntry(operation.Description, entry);
        lastEntryAttributes = null;
      }
    }

    /// <summary>
    /// The target comes back in Alias; an async call returns an empty string without it.
    /// </summary>
    public string ReadLink(string path, bool async)
    {
      SessionState operation = CreateOperation(21);
      operation.LocalHost = path;
      if (async) return "";
      WaitForOperation(operation);
      return operation.Alias;
    }

    private void ProcessReadLink(SessionState operation)
    {
      try
      {
        if (operation.WriteCount == 0)
        {
          // Readlink (19) requires version 3 or later.
          if (protocolVersion < 3)
          {
            throw new SshException(1103, "Not supported for SFTP version " + protocolVersion);
          }
          SftpPacket packet = FileHelpers.CreateHeader((byte)19);
          packet.WriteEncodedString(operation.LocalHost, ((CloneableBase)this).GetDisplayName());
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 2;
        }
        if (operation.WriteCount == 2 && HasResponse(operation))
        {
          SftpPacket response = ReceiveResponse(operation, 104, 5, "Read link.");
          // Status 5 is let through CheckResponse only to be turned into this more specific error.
          if (response.ReadInt32At(5) == 5)
          {
            throw new SshException(1106, "Cannot resolve symbol link \"" + operation.LocalHost + "\": link target does not exist.");
          }
          // Skips the name count; only the first name is read.
          response.ReadInt32();
          operation.Alias = response.ReadEncodedString(((CloneableBase)this).GetDisplayName());
          ReleaseResponse(operation);
          operation.WriteCount = 11;
        }
      }
      catch (Exception ex)
      {
        FailOperation(operation, ex);
      }
      if (operation.WriteCount == 11)
      {
        FinishOperation(operation);
      }
    }

    /// <summary>
    /// Blocks until the directory is opened; the handle is kept in directoryHandle for
    /// CloseDirectoryHandle.
    /// </summary>
    public void OpenDirectory(string path)
    {
      SessionState operation = CreateOperation(23);
      operation.LocalHost = path;
      WaitForOperation(operation);
    }

    private void ProcessOpenDirectory(SessionState operation)
    {
      try
      {
        if (operation.WriteCount == 0)
        {
          SftpPacket packet = FileHelpers.CreateHeader((byte)11);
          packet.WriteEncodedString(operation.LocalHost, ((CloneableBase)this).GetDisplayName());
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 2;
        }
        if (operation.WriteCount == 2 && HasResponse(operation))
        {
          SftpPacket response = ReceiveResponse(operation, 102, 0, "Open remote directory");
          directoryHandle = response.ReadBinaryString();
          ReleaseResponse(operation);
          operation.WriteCount = 11;
        }
      }
      catch (Exception ex)
      {
        FailOperation(operation, ex);
      }
      if (operation.WriteCount == 11)
      {
        FinishOperation(operation);
      }
    }

    /// <summary>
    /// Opens the remote file with open kind 4 when Verbose is set and 3 otherwise, and keeps the
    /// returned handle in Payload.
    /// </summary>
    private void ProcessOpenFile(SessionState operation)
    {
      try
      {
        if (operation.WriteCount == 0)
        {
          SftpPacket packet = FileHelpers.CreateFileRecord(operation.LocalHost, operation.RemoteHost, operation.Verbose ? 4 : 3, 0L, protocolVersion, operation.State, operation.IsBusy, operation.IsDisposed, "\\", SessionEncoding());
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 2;
        }
        if (operation.WriteCount == 2 && HasResponse(operation))
        {
          SftpPacket response = ReceiveResponse(operation, 102, 0, "Open remote file");
          operation.Payload = response.ReadBinaryString();
          ReleaseResponse(operation);
          operation.WriteCount = 11;
        }
      }
      catch (Exception ex)
      {
        FailOperation(operation, ex);
      }
      if (operation.WriteCount == 11)
      {
        FinishOperation(operation);
      }
    }

    /// <summary>
    /// directoryHandle is cleared only after a successful close; a failed close throws from
    /// WaitForOperation first and leaves it set.
    /// </summary>
    public void CloseDirectoryHandle()
    {
      SessionState operation = CreateOperation(25);
      operation.Payload = directoryHandle;
      WaitForOperation(operation);
      directoryHandle = null;
    }

    public void CloseHandle(byte[] handle)
    {
      SessionState operation = CreateOperation(25);
      operation.Payload = handle;
      WaitForOperation(operation);
    }

    /// <summary>
    /// Sends a close for the handle in Payload and finishes on a status 0 reply.
    /// </summary>
    private void ProcessCloseHandle(SessionState operation)
    {
      try
      {
        if (operation.WriteCount == 0)
        {
          SftpPacket packet = FileHelpers.CreateHeader((byte)4);
          packet.WriteBinaryString(operation.Payload);
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 2;
        }
        if (operation.WriteCount == 2 && HasResponse(operation))
        {
          ReceiveResponse(operation, 101, 0, "Close Handle");
          ReleaseResponse(operation);
          operation.WriteCount = 11;
        }
      }
      catch (Exception ex)
      {
        FailOperation(operation, ex);
      }
      if (operation.WriteCount == 11)
      {
        FinishOperation(operation);
      }
    }

    public string GetVolumeStats(bool async)
    {
      SessionState operation = CreateOperation(16);
      // Space is queried for the current directory at the time of the call.
      operation.LocalHost = currentPath;
      if (async) return operation.Description;
      WaitForOperation(operation);
      return "";
    }

    private void ProcessVolumeStats(SessionState operation)
    {
      try
      {
        if (operation.WriteCount == 0)
        {
          SftpPacket packet = FileHelpers.CreateHeader((byte)200);
          packet.WriteString("statvfs@openssh.com");
          packet.WriteEncodedString(operation.LocalHost, ((CloneableBase)this).GetDisplayName());
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 2;
        }
        if (operation.WriteCount == 2 && HasResponse(operation))
        {
          int requestId = operation.GetFirstId();
          SftpPacket response = operation.ReadPacket();
          try
          {
            // Expects an extended reply (201); a status reply or mismatch throws into the catch
            // below.
            CheckResponse(response, 201, 0, requestId, "Statvfs");
            long blockSize = response.ReadInt64();
            // Skips the second size field; both totals use the first one.
            response.ReadInt64();
            long blocks = response.ReadInt64();
            long freeBlocks = response.ReadInt64();
            // Reads the seven remaining 64-bit fields, so all eleven are consumed.
            for (int n = 0; n < 7; n++)
            {
              response.ReadInt64();
            }
            totalSpace = blocks * blockSize;
            availableSpace = freeBlocks * blockSize;
            operation.WriteCount = 11;
          }
          catch (SshException ex)
          {
            availableSpace = totalSpace = 0L;
            sessionEvents.OnError(ex.GetCode(), ex.GetMessageText());
          }
          // Reached only after a failed statvfs reply: that reply is released and step 3 sends the
          // fallback query.
          if (operation.WriteCount != 11)
          {
            ReleaseResponse(operation);
            operation.WriteCount = 3;
          }
        }
        if (operation.WriteCount == 3)
        {
          SftpPacket packet = FileHelpers.CreateHeader((byte)200);
          packet.WriteString("space-available");
          packet.WriteEncodedString(operation.LocalHost, ((CloneableBase)this).GetDisplayName());
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 4;
        }
        if (operation.WriteCount == 4 && HasResponse(operation))
        {
          int requestId = operation.GetFirstId();
          SftpPacket response = operation.ReadPacket();
          try
          {
            CheckResponse(response, 201, 0, requestId, "Query avaliable space");
            // Bytes on the device and unused bytes are taken directly; the remaining fields are
            // read and discarded.
            long bytesOnDevice = response.ReadInt64();
            long unusedBytes = response.ReadInt64();
            response.ReadInt64();
            response.ReadInt64();
            response.ReadInt32();
            totalSpace = bytesOnDevice;
            availableSpace = unusedBytes;
          }
          catch (SshException ex)
          {
            availableSpace = totalSpace = 0L;
            // The fallback error is kept and then thrown at step 11, failing the operation with
            // it.
            operation.LastError = ex;
          }
          ReleaseResponse(operation);
          operation.WriteCount = 11;
        }
        if (operation.WriteCount == 11 && operation.LastError != null) throw operation.LastError;
      }
      catch (Exception ex)
      {
        FailOperation(operation, ex);
      }
      if (operation.WriteCount == 11)
      {
        FinishOperation(operation);
      }
    }

    public string DownloadFile(bool async)
    {
      SessionState operation = CreateOperation(3);
      if (async) return operation.Description;
      WaitForOperation(operation);
      return "";
    }

    public string UploadFile(bool resume, bool async)
    {
      // true creates kind 4, which ends with OnUploadComplete; false creates kind 5, which starts
      // with a stat and ends with OnAppendComplete.
      SessionState operation = CreateOperation(resume ? 4 : 5);
      if (async) return operation.Description;
      WaitForOperation(operation);
      return "";
    }

    /// <summary>
    /// Chooses the local target. A supplied stream is used as it is; otherwise the local file path
    /// is checked and opened through FileWriteStream. Deadline holds the start byte copied from
    /// startByte.
    /// </summary>
    private void PrepareDownload(SessionState operation)
    {
      try
      {
        // The first read request starts at the start byte.
        operation.BytesReceived = operation.Deadline;
        if (operation.InputStream != null)
        {
          operation.IsOpen = sessionEvents.AutoCloseStreams();
        }
        else if (operation.Password.Length > 0)
        {
          LocalFileInfo localFile = new LocalFileInfo(operation.Password);
          // An existing file without overwrite fails unless a start byte is set.
          if (!operation.IsBusy && localFile.Exists() && operation.Deadline == 0L)
          {
            throw new SshException(1108, "Cannot download file: LocalFile exists and Overwrite is set to false.");
          }
          // Resuming at a start byte requires the local file to exist already.
          if (operation.Deadline > 0L && !localFile.Exists())
          {
            throw new SshException(1107, "Cannot download file: LocalFile does not exist and StartByte > 0");
          }
          try
          {
            operation.InputStream = new FileWriteStream(operation.Password, !operation.IsBusy || operation.Deadline > 0L);
          }
          catch (IOException ex)
          {
            throw new SshException(306, "Cannot create file: " + SshException.Describe(ex));
          }
        }
      }
      catch (SshException)
      {
        // The stream is closed before the error is rethrown; errors from the close are swallowed
        // so the original error surfaces.
        try
        {
          operation.CloseStreams();
        }
        catch (SshException)
        {
        }
        throw;
      }
      sessionEvents.OnStartTransfer(operation.Description, 1, operation.Password, operation.RemoteHost, operation.LocalHost, new string[] { "" });
      // Resets the session's start byte, so the next operation starts at 0 unless it is set again.
      startByte = 0L;
      operation.WriteCount = 1;
    }

    /// <summary>
    /// Downloads in steps: 1 stats the file, 3 opens it at the start byte, 5 and 6 run pipelined
    /// reads, 7 and 8 close, and 11 reports. LastActivityTicks serves as the expected total,
    /// BytesReceived as the next offset to request, and RetryCount as the bytes delivered so far.
    /// </summary>
    private void ProcessDownload(SessionState operation)
    {
      try
      {
        if (operation.LastError != null)
        {
          throw operation.LastError;
        }
        if (operation.WriteCount == 0)
        {
          PrepareDownload(operation);
        }
        if (operation.WriteCount == 1)
        {
          string path = ResolvePath(operation, operation.RemoteHost);
          SftpPacket packet = FileHelpers.CreateHeader(operation.UseCompression ? (byte)7 : (byte)17);
          packet.WriteEncodedString(path, SessionEncoding());
          if (protocolVersion >= 4)
          {
            packet.WriteInt32(65535);
          }
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 2;
        }
        if (operation.WriteCount == 2 && HasResponse(operation))
        {
          SftpPacket response = ReceiveResponse(operation, 105, 0, "Get file properties");
          operation.CurrentAttributes = new SftpFileAttributes(response, protocolVersion);
          if (operation.CurrentAttributes != null)
          {
            // The attributes' AccessTime field becomes the expected total used for chunking and
            // progress.
            operation.LastActivityTicks = operation.CurrentAttributes.AccessTime;
          }
          ReleaseResponse(operation);
          operation.WriteCount = 3;
        }
        if (operation.WriteCount == 3)
        {
          SftpPacket packet = FileHelpers.CreateFileRecord(operation.LocalHost, operation.RemoteHost, 3, operation.Deadline, protocolVersion, operation.State, operation.IsBusy, operation.IsDisposed, "\\", SessionEncoding());
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 4;
        }
        if (operation.WriteCount == 4 && HasResponse(operation))
        {
          SftpPacket response = ReceiveResponse(operation, 102, 0, "Open remote file");
          operation.ReadBuffer = response.ReadBinaryString();
          ReleaseResponse(operation);
          operation.WriteCount = 5;
        }
        while (operation.WriteCount == 5 || operation.WriteCount == 6)
        {
          if (operation.WriteCount == 5)
          {
            // Keeps up to WindowBits reads in flight, each of Attempts bytes or the remainder. For
            // example, a total of 100000 with 32768-byte chunks sends 32768, 32768, 32768 and
            // 1696. With a total of 0, one read goes out per round.
            while ((operation.GetIdCount() < operation.WindowBits && operation.BytesReceived < operation.LastActivityTicks) || operation.LastActivityTicks == 0L)
            {
              long remaining = operation.LastActivityTicks - operation.BytesReceived;
              int length = (int)(operation.Attempts >= remaining ? remaining : operation.Attempts);
              SftpPacket request = FileHelpers.CreateReadRecord(operation.ReadBuffer, operation.BytesReceived, length);
              int requestId = SendPacket(request);
              operation.BytesReceived = operation.BytesReceived + length;
              operation.AddPendingId(requestId);
              if (operation.LastActivityTicks == 0L) break;
            }
            operation.WriteCount = 6;
          }
          if (!HasResponse(operation)) break;
          // Status 1 (end of file) is let through, so the loop can stop on it.
          SftpPacket response = ReceiveResponse(operation, 103, 1, "Read remote file");
          ReleaseResponse(operation);
          bool[] cancel = null;
          if (response.GetByteAt(0) == 103)
          {
            bool limitReached = false;
            int length = response.ReadInt32();
            byte[] data = response.ReadByteArray(length);
            // With a cap, the chunk that crosses it is cut short and marks the limit as reached.
            // For example, a cap of 50000 after 32768 delivered keeps 17232 bytes of the next
            // chunk.
            if (operation.Counter > 0L && data.Length + operation.RetryCount > operation.Counter)
            {
              data = ByteBufferHelper.SubArray(data, 0, (int)(operation.Counter - operation.RetryCount));
              limitReached = true;
            }
            operation.RetryCount = operation.RetryCount + data.Length;
            DataStream target = operation.InputStream;
            if (target != null)
            {
              try
              {
                // With open flags equal to 1 and differing KeyMaterial and Nonce, the data goes
                // through FileHelpers.ReplaceAllBytes instead of being written directly.
                if (operation.State == 1 && FileHelpers.HasDifferentBytes(operation.KeyMaterial, operation.Nonce))
                {
                  FileHelpers.ReplaceAllBytes(target, data, operation.Nonce, operation.KeyMaterial);
                }
                else
                {
                  target.Write(data);
                }
              }
              catch (IOException ex)
              {
                throw new SshException(ex);
              }
            }
            // Percent is delivered bytes over the total, and -1 when the total is 0; for example
            // 16384 of 65536 gives 25.
            int percent = operation.LastActivityTicks == 0L ? -1 : (int)((double)operation.RetryCount / (double)operation.LastActivityTicks * 100d);
            // cancel[0] starts true when the cap was reached, and it is checked once the callback
            // returns.
            cancel = new bool[] { limitReached };
            sessionEvents.OnTransferData(operation.Description, 1, operation.Password, operation.RemoteHost, operation.LocalHost, operation.RetryCount, percent, data, cancel);
          }
          else if (GetPacketType(response) == 101 && response.ReadInt32At(5) == 1)
          {
            // End of file closes the handle without waiting for other outstanding reads.
            operation.WriteCount = 7;
            break;
          }
          // Waits until every read in flight has been answered before deciding whether to continue
          // or close.
          if (operation.GetIdCount() != 0) break;
          // Stops on cancel or once every byte up to the total has been requested; otherwise it
          // refills the window.
          if (cancel[0] || operation.BytesReceived == operation.LastActivityTicks)
          {
            operation.WriteCount = 7;
            break;
          }
          operation.WriteCount = 5;
        }
        if (operation.WriteCount == 7)
        {
          SftpPacket packet = FileHelpers.CreateHeader((byte)4);
          packet.WriteBinaryString(operation.ReadBuffer);
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 8;
        }
        if (operation.WriteCount == 8 && HasResponse(operation))
        {
          ReceiveResponse(operation, 101, 0, "Close file handle");
          ReleaseResponse(operation);
          operation.WriteCount = 11;
        }
      }
      catch (Exception ex)
      {
        FailOperation(operation, ex);
      }
      if (operation.WriteCount == 11)
      {
        operation.CloseStreams();
        // A status failure (code 1103) deletes the local file at the local path; other errors keep
        // it.
        if (operation.LastError != null && operation.LastError.GetCode() == 1103)
        {
          LocalFileInfo localFile = new LocalFileInfo(operation.Password);
          localFile.Delete();
        }
        sessionEvents.OnEndTransfer(operation.Description, 1, operation.Password, operation.RemoteHost, operation.LocalHost);
        // Copies the remote times onto the local file only when preserveFileTimes was set at
        // creation.
        if (operation.IsReady && operation.CurrentAttributes != null)
        {
          SetLocalFileTimes(operation.Password, operation.CurrentAttributes.AllocatedSize, operation.CurrentAttributes.Size, operation.CurrentAttributes.ChangeTime);
        }
        if (!ByteBufferHelper.IsNullOrEmpty(operation.Description))
        {
          sessionEvents.OnDownloadComplete(operation.Description, ErrorCodeOf(operation), ErrorTextOf(operation), operation.Password, operation.RemoteHost, operation.LocalHost);
        }
        FinishOperation(operation);
      }
    }

    /// <summary>
    /// Opens the local file unless a source stream was supplied, picks the first step by kind, and
    /// works out the total length for progress.
    /// </summary>
    private void PrepareUpload(SessionState operation)
    {
      long[] fileSize = new long[1];
      DataStream source = null;
      try
      {
        if (operation.OutputStream == null)
        {
          // TransferState fills fileSize[0] with the local file's length.
          source = TransferState.OpenForUpload(operation.Password, fileSize, operation.Deadline);
        }
      }
      catch (SshException)
      {
        // Closes any opened source before rethrowing.
        if (source != null)
        {
          try
          {
            source.Close();
          }
          catch (IOException)
          {
          }
        }
        throw;
      }
      // Remote writes start at the start byte.
      operation.BytesReceived = operation.Deadline;
      if (operation.ReadCount == 4)
      {
        // Kind 4 skips the stat and opens at once; kind 5 stats the remote file first.
        operation.WriteCount = 3;
      }
      else if (operation.ReadCount == 5)
      {
        operation.WriteCount = 1;
      }
      try
      {
        if (operation.OutputStream != null)
        {
          try
          {
            // Moves a supplied stream past the start byte; a failed skip is reported and the
            // upload carries on.
            if (operation.Deadline > 0L) operation.OutputStream.Skip(operation.Deadline);
          }
          catch (IOException)
          {
            sessionEvents.OnError(305, "Failed to skip '" + operation.Deadline + "' bytes for upload stream.");
          }
          operation.IsOpen = sessionEvents.AutoCloseStreams();
          try
          {
            // For kind 4 the total adds the start byte, because progress also starts there; a
            // failure to read the length is ignored.
            operation.LastActivityTicks = operation.OutputStream.GetLength() + (operation.ReadCount == 4 ? operation.Deadline : 0L);
          }
          catch (Exception)
          {
          }
        }
        else
        {
          operation.OutputStream = source;
          operation.IsOpen = true;
          // For a local file, kind 5 subtracts the start byte; for example, a 10000-byte file with
          // start byte 4000 gives 6000.
          operation.LastActivityTicks = fileSize[0] - (operation.ReadCount == 4 ? 0L : operation.Deadline);
        }
        // Kind 4 progress starts at the start byte; for example, with 4000 and a 10000-byte file
        // it runs from 4000 to 10000.
        if (operation.ReadCount == 4) operation.StartTicks = operation.Deadline;
      }
      catch (SshException)
      {
        try
        {
          operation.CloseStreams();
        }
        catch (SshException)
        {
        }
        throw;
      }
      sessionEvents.OnStartTransfer(operation.Description, 0, operation.Password, operation.RemoteHost, operation.LocalHost, new string[] { "" });
    }

    private void ProcessUpload(SessionState operation)
    {
      try
      {
        if (operation.LastError != null) throw operation.LastError;
        if (operation.WriteCount == 0)
        {
          // Preparation runs alone in its pass; the first request goes out on the next pass.
          PrepareUpload(operation);
        }
        else
        {
          if (operation.WriteCount == 1)
          {
            string path = ResolvePath(operation, operation.RemoteHost);
            SftpPacket packet = FileHelpers.CreateHeader((byte)17);
            packet.WriteEncodedString(path, SessionEncoding());
            if (protocolVersion >= 4)
            {
              packet.WriteInt32(65535);
            }
            operation.AddPendingId(SendPacket(packet));
            operation.WriteCount = 2;
          }
          if (operation.WriteCount == 2 && HasResponse(operation))
          {
            // A failed stat is ignored and leaves CurrentAttributes null, so the open still goes
            // ahead.
            int requestId = operation.GetFirstId();
            SftpPacket response = operation.ReadPacket();
            try
            {
              CheckResponse(response, 105, 0, requestId, "Get file properties");
              operation.CurrentAttributes = new SftpFileAttributes(response, protocolVersion);
            }
            catch (SshException)
            {
            }
            ReleaseResponse(operation);
            operation.WriteCount = 3;
          }
          if (operation.WriteCount == 3)
          {
            SftpPacket packet = FileHelpers.CreateFileRecord(operation.LocalHost, operation.RemoteHost, operation.ReadCount, operation.Deadline, protocolVersion, operation.State, operation.IsBusy, operation.IsDisposed, "\\", SessionEncoding());
            operation.AddPendingId(SendPacket(packet));
            operation.WriteCount = 4;
          }
          if (operation.WriteCount == 4 && HasResponse(operation))
          {
            SftpPacket response = ReceiveResponse(operation, 102, 0, "Open remote file");
            operation.ReadBuffer = response.ReadBinaryString();
            // For kind 5 with known attributes, writing starts at the attributes' AccessTime field
            // instead of the start byte.
            if (operation.ReadCount == 5 && operation.CurrentAttributes != null)
            {
              operation.BytesReceived = operation.CurrentAttributes.AccessTime;
            }
            // Resets the session's start byte once it has been used.
            startByte = 0L;
            ReleaseResponse(operation);
            operation.WriteCount = 5;
          }
          while (operation.WriteCount == 5 || operation.WriteCount == 6)
          {
            // Fills the window with writes of up to Attempts bytes each, read from the source
            // stream.
            while (operation.WriteCount == 5 && operation.GetIdCount() < operation.WindowBits)
            {
              // With IsClosing set, an empty read does not end the upload until the interval from
              // StartInterval(ErrorCode) runs out.
              if (operation.IsClosing && operation.Cipher == null)
              {
                operation.Cipher = new DateFormatter().StartInterval(operation.ErrorCode);
              }
              operation.WriteBuffer = new byte[operation.Attempts];
              try
              {
                int read = operation.OutputStream.Read(operation.WriteBuffer, 0, operation.WriteBuffer.Length);
                if (read > 0)
                {
                  // CreateWriteRecord also receives the open flags and both encodings from the
                  // snapshot.
                  SftpPacket packet = FileHelpers.CreateWriteRecord(operation.ReadBuffer, operation.BytesReceived, operation.WriteBuffer, 0, read, operation.State, operation.KeyMaterial, operation.Nonce);
                  operation.AddPendingId(SendPacket(packet));
                  operation.BytesReceived += read;
                  operation.StartTicks += read;
                }
                else if (!operation.IsClosing || operation.Cipher.Remaining(DateFormatter.CurrentTime()) <= 0)
                {
                  // Source exhausted: close at once if nothing is in flight, otherwise collect the
                  // outstanding acknowledgements at step 6.
                  operation.WriteCount = operation.GetIdCount() == 0 ? 7 : 6;
                }
              }
              catch (IOException ex)
              {
                throw new SshException(ex);
              }
            }
            if (operation.WriteCount == 5) operation.WriteCount = 6;
            if (operation.WriteCount == 7) break;
            if (!HasResponse(operation)) break;
            ReceiveResponse(operation, 101, 0, "Write remote file");
            ReleaseResponse(operation);
            // Percent is StartTicks over the total, and -1 when the total is 0 or IsClosing is
            // set.
            int percent = !(operation.LastActivityTicks == 0L || operation.IsClosing)
              ? (int)((double)operation.StartTicks / (double)operation.LastActivityTicks * 100d)
              : -1;
            bool[] cancel = new bool[1];
            sessionEvents.OnTransferData(operation.Description, 0, operation.Password, operation.RemoteHost, operation.LocalHost, operation.StartTicks, percent, operation.WriteBuffer, cancel);
            if (operation.IsClosing)
            {
              // Each acknowledged write restarts the IsClosing interval.
              operation.Cipher = new DateFormatter().StartInterval(operation.ErrorCode);
            }
            // Waits until every write in flight has been acknowledged before refilling the window
            // or closing.
            if (operation.GetIdCount() != 0) break;
            // Closes on cancel, or when progress has reached the total and IsClosing is not set.
            if (cancel[0] || (operation.StartTicks == operation.LastActivityTicks && !operation.IsClosing))
            {
              operation.WriteCount = 7;
              break;
            }
            operation.WriteCount = 5;
          }
          if (operation.WriteCount == 7)
          {
            SftpPacket packet = FileHelpers.CreateHeader((byte)4);
            packet.WriteBinaryString(operation.ReadBuffer);
            operation.AddPendingId(SendPacket(packet));
            operation.WriteCount = 8;
          }
          if (operation.WriteCount == 8 && HasResponse(operation))
          {
            SftpPacket response = ReceiveResponse(operation, 101, 0, "Close file handle");
            ReleaseResponse(operation);
            if (GetPacketType(response) == 101)
            {
              // After a successful close, IsReady (preserveFileTimes) adds a setstat of the local
              // times at steps 9 and 10.
              operation.WriteCount = operation.IsReady ? 9 : 11;
            }
          }
          if (operation.WriteCount == 9)
          {
            SftpPacket packet = BuildSetTimesPacket(operation);
            operation.AddPendingId(SendPacket(packet));
            operation.WriteCount = 10;
          }
          if (operation.WriteCount == 10 && HasResponse(operation))
          {
            ReceiveResponse(operation, 101, 0, "Set file properties");
            ReleaseResponse(operation);
            operation.WriteCount = 11;
          }
        }
      }
      catch (Exception ex)
      {
        FailOperation(operation, ex);
      }
      if (operation.WriteCount == 11)
      {
        operation.CloseStreams();
        sessionEvents.OnEndTransfer(operation.Description, 0, operation.Password, operation.RemoteHost, operation.LocalHost);
        if (!ByteBufferHelper.IsNullOrEmpty(operation.Description))
        {
          int code = ErrorCodeOf(operation);
          string text = ErrorTextOf(operation);
          if (operation.ReadCount == 5) sessionEvents.OnAppendComplete(operation.Description, code, text, operation.Password, operation.RemoteHost, operation.LocalHost);
          if (operation.ReadCount == 4) sessionEvents.OnUploadComplete(operation.Description, code, text, operation.Password, operation.RemoteHost, operation.LocalHost);
        }
        FinishOperation(operation);
      }
    }

    protected internal byte GetPacketType(SftpPacket packet)
    {
      // Reads by position, independent of the packet's read position.
      return packet.GetByteAt(0);
    }

    /// <summary>
    /// Server-side status reply: request id, code, a message from FileHelpers and the language tag.
    /// </summary>
    private void SendStatus(int requestId, int status)
    {
      string message = FileHelpers.GetErrorMessage(status);
      SftpPacket packet = FileHelpers.CreateHeader((byte)101);
      // Id at position 5, after the length and type; SendPacket leaves it untouched in server
      // mode.
      packet.WriteInt32At(5, (long)requestId);
      packet.WriteInt32(status);
      packet.WriteEncodedString(message, "UTF-8");
      packet.WriteString(languageTag);
      SendPacket(packet);
    }

    /// <summary>
    /// Server side of version negotiation. A client version of 0 or below is treated as 1, and the
    /// reply carries the lower of it and maxVersion; for example, client 6 and maxVersion 3 give 3.
    /// Above version 3 the newline extension announces the content encoding.
    /// </summary>
    private void HandleInit(SftpPacket packet)
    {
      int version = packet.ReadInt32();
      if (version <= 0)
      {
        version = 1;
      }
      serverVersion = Math.Min(version, maxVersion);
      GetSession().LogInfo("Negotiated SFTP protocol draft version: " + serverVersion);
      SftpPacket reply = FileHelpers.CreateHeader((byte)2);
      reply.WriteInt32(serverVersion);
      if (serverVersion > 3)
      {
        reply.WriteString("newline");
        reply.WriteString(ByteBufferHelper.BytesToString(contentEncoding));
      }
      SendPacket(reply);
    }

    private void HandleRealPath(SftpPacket packet)
    {
    }

    /// <summary>
    /// The handler fills handle[0] and status[0]; status 0 sends a handle reply (102) and any other
    /// value a status reply.
    /// </summary>
    private void HandleOpenDirectory(SftpPacket packet)
    {
      int requestId = packet.ReadInt32();
      // Request paths are always decoded as UTF-8, whatever the session encoding is.
      string path = packet.ReadEncodedString("UTF-8");
      string[] handle = new string[] { "" };
      int[] status = new int[1];
      if (fileHandler != null) fileHandler.OnOpenDirectory(path, handle, status);
      if (status[0] == 0)
      {
        SftpPacket reply = FileHelpers.CreateHeader((byte)102);
        reply.WriteInt32At(5, (long)requestId);
        reply.WriteString(handle[0]);
        SendPacket(reply);
      }
      else
      {
        SendStatus(requestId, status[0]);
      }
    }

    private void HandleReadDirectory(SftpPacket packet)
    {
    }

    /// <summary>
    /// Always answers with a status; without a handler that status is 0.
    /// </summary>
    private void HandleClose(SftpPacket packet)
    {
      int requestId = packet.ReadInt32();
      string handle = packet.ReadString();
      int[] status = new int[1];
      if (fileHandler != null) fileHandler.OnCloseHandle(handle, status);
      SendStatus(requestId, status[0]);
    }

    /// <summary>
    /// Serves stat (17), lstat (7) and fstat (8). Flags are read only above version 3 and default
    /// to 65535. isHandle marks fstat, where the path string is the handle.
    /// </summary>
    private void HandleStat(SftpPacket packet)
    {
      int requestId = packet.ReadInt32();
      string path = packet.ReadEncodedString("UTF-8");
      int flags = 65535;
      if (serverVersion > 3)
      {
        flags = packet.ReadInt32();
      }
      bool isHandle = GetPacketType(packet) == 8;
      int[] status = new int[1];
      SftpFileAttributes attributes = new SftpFileAttributes();
      if (fileHandler != null) fileHandler.OnGetAttributes(path, isHandle, flags, attributes, status);
      if (status[0] == 0)
      {
        SftpPacket reply = FileHelpers.CreateHeader((byte)105);
        reply.WriteInt32At(5, (long)requestId);
        attributes.WriteAttributes(reply, serverVersion);
        SendPacket(reply);
      }
      else
      {
        SendStatus(requestId, status[0]);
      }
    }

    private void HandleRemove(SftpPacket packet)
    {
      int requestId = packet.ReadInt32();
      string path = packet.ReadEncodedString("UTF-8");
      int[] status = new int[1];
      if (fileHandler != null) fileHandler.OnRemoveFile(path, status);
      SendStatus(requestId, status[0]);
    }

    /// <summary>
    /// The rename flags word is present only above version 3.
    /// </summary>
    private void HandleRename(SftpPacket packet)
    {
      int requestId = packet.ReadInt32();
      string oldPath = packet.ReadEncodedString("UTF-8");
      string newPath = packet.ReadEncodedString("UTF-8");
      int flags = 0;
      if (serverVersion > 3)
      {
        flags = packet.ReadInt32();
      }
      int[] status = new int[1];
      if (fileHandler != null) fileHandler.OnRename(oldPath, newPath, flags, status);
      SendStatus(requestId, status[0]);
    }

    private void HandleRemoveDirectory(SftpPacket packet)
    {
      int requestId = packet.ReadInt32();
      string path = packet.ReadEncodedString("UTF-8");
      int[] status = new int[1];
      if (fileHandler != null) fileHandler.OnRemoveDirectory(path, status);
      SendStatus(requestId, status[0]);
    }

    /// <summary>
    /// Attributes follow the path and are parsed with the server-side version.
    /// </summary>
    private void HandleMakeDirectory(SftpPacket packet)
    {
      int requestId = packet.ReadInt32();
      string path = packet.ReadEncodedString("UTF-8");
      SftpFileAttributes attributes = new SftpFileAttributes(packet, serverVersion);
      int[] status = new int[1];
      if (fileHandler != null) fileHandler.OnMakeDirectory(path, attributes, status);
      SendStatus(requestId, status[0]);
    }

    private void HandleSetStat(SftpPacket packet)
    {
      int requestId = packet.ReadInt32();
      string path = packet.ReadEncodedString("UTF-8");
      // fsetstat (10) carries a handle in place of the path.
      bool isHandle = GetPacketType(packet) == 10;
      SftpFileAttributes attributes = new SftpFileAttributes(packet, serverVersion);
      int[] status = new int[1];
      if (fileHandler != null) fileHandler.OnSetAttributes(path, isHandle, attributes, status);
      SendStatus(requestId, status[0]);
    }

    /// <summary>
    /// From version 5 a desired-access word comes before the open flags.
    /// </summary>
    private void HandleOpen(SftpPacket packet)
    {
      int requestId = packet.ReadInt32();
      string path = packet.ReadEncodedString("UTF-8");
      int desiredAccess = 0;
      if (serverVersion >= 5)
      {
        desiredAccess = packet.ReadInt32();
      }
      int flags = packet.ReadInt32();
      SftpFileAttributes attributes = new SftpFileAttributes(packet, serverVersion);
      int[] status = new int[1];
      string[] handle = new string[] { "" };
      if (fileHandler != null) fileHandler.OnOpenFile(path, desiredAccess, flags, attributes, handle, status);
      if (status[0] == 0)
      {
        SftpPacket reply = FileHelpers.CreateHeader((byte)102);
        reply.WriteInt32At(5, (long)requestId);
        reply.WriteString(handle[0]);
        SendPacket(reply);
      }
      else
      {
        SendStatus(requestId, status[0]);
      }
    }

    private void HandleRead(SftpPacket packet)
    {
      int requestId = packet.ReadInt32();
      string handle = packet.ReadString();
      long offset = packet.ReadInt64();
      int length = packet.ReadInt32();
      // A negative or oversized length becomes 262144, so a single read allocates at most 256 KiB.
      if (length < 0 || length > MaxPacketLength) length = MaxPacketLength;
      int[] status = new int[1];
      byte[] buffer = new byte[length];
      int read = fileHandler == null ? 0 : fileHandler.OnReadFile(handle, offset, length, buffer, status);
      if (status[0] == 0)
      {
        SftpPacket reply = FileHelpers.CreateHeader((byte)103);
        reply.WriteInt32At(5, (long)requestId);
        // Only the bytes the handler reports are sent; without a handler that is 0 bytes with
        // status 0.
        reply.WriteBytes(buffer, 0, read);
        SendPacket(reply);
      }
      else
      {
        SendStatus(requestId, status[0]);
      }
    }

    private void HandleWrite(SftpPacket packet)
    {
      int requestId = packet.ReadInt32();
      string handle = packet.ReadString();
      long offset = packet.ReadInt64();
      byte[] data = packet.ReadBinaryString();
      int[] status = new int[1];
      if (fileHandler != null) fileHandler.OnWriteFile(handle, data, offset, status);
      SendStatus(requestId, status[0]);
    }

    private void HandleExtended(SftpPacket packet)
    {
    }

    /// <summary>
    /// Writes the first Timeout bytes of WriteBuffer in readBufferSize chunks, with up to five
    /// writes in flight; a handle already in ReadBuffer skips the open. It returns false while
    /// waiting, so OnClosing pauses before its next pass.
    /// </summary>
    private bool ProcessBufferedWrite(SessionState operation)
    {
      bool ready = true;
      if (operation.WriteCount == 0)
      {
        operation.WriteCount = operation.ReadBuffer == null ? 1 : 3;
      }
      switch (operation.WriteCount)
      {
        case 1:
          {
            // The open uses the session's current open flags, overwrite and path settings.
            SftpPacket packet = FileHelpers.CreateFileRecord(operation.LocalHost, operation.RemoteHost, operation.ReadCount, operation.BytesReceived, protocolVersion, openFlags, overwrite, windowsPaths, "\\", SessionEncoding());
            operation.AddPendingId(SendPacket(packet));
            operation.WriteCount = 2;
            break;
          }
        case 2:
          {
            if (operation.GetPendingCount() == 0)
            {
              ready = false;
              break;
            }
            int requestId = operation.GetFirstId();
            bool opened = true;
            SftpPacket response = operation.ReadPacket();
            try
            {
              CheckResponse(response, 102, 0, requestId, "Open remote file");
            }
            catch (SshException)
            {
              // A failed open closes any cached handle for the path and retries. Five failures are
              // retried, and the sixth is thrown.
              opened = false;
              operation.Port++;
              InvalidateCachePath(operation.LocalHost, operation.RemoteHost);
              if (operation.Port > 5) throw;
            }
            if (opened)
            {
              operation.Port = 0;
              operation.ReadBuffer = response.ReadBinaryString();
            }
            ReleaseResponse(operation);
            operation.WriteCount = opened ? 3 : 1;
            // The new handle is cached as a write handle under LocalHost followed by RemoteHost.
            if (opened) CacheHandle(operation.LocalHost + operation.RemoteHost, false, operation.ReadBuffer);
            break;
          }
        case 3:
          {
            while (operation.GetIdCount() < 5 && operation.StartTicks < operation.Timeout)
            {
              try
              {
                // For example, Timeout 70000 with readBufferSize 32768 sends 32768, 32768 and
                // 4464.
                int length = operation.Timeout - (int)operation.StartTicks > readBufferSize ? readBufferSize : operation.Timeout - (int)operation.StartTicks;
                SftpPacket packet = FileHelpers.CreateWriteRecord(operation.ReadBuffer, operation.BytesReceived, operation.WriteBuffer, (int)operation.StartTicks, length, openFlags, pathEncoding, contentEncoding);
                int requestId = SendPacket(packet);
                operation.BytesReceived += length;
                operation.StartTicks += length;
                operation.AddPendingId(requestId);
              }
              catch (IOException)
              {
              }
            }
            operation.WriteCount = 4;
            break;
          }
        case 4:
          {
            int requestId = operation.GetFirstId();
            // Waits while nothing is queued, or while the queued reply belongs to a later request
            // than the oldest id.
            if (operation.GetPendingCount() == 0 || requestId < operation.ReadPacket().ReadInt32At(1))
            {
              ready = false;
              break;
            }
            SftpPacket response = operation.ReadPacket();
            CheckResponse(response, 101, 0, requestId, "Write remote file");
            ReleaseResponse(operation);
            if (operation.GetIdCount() == 0)
            {
              // Once every write is acknowledged, it finishes if all bytes went out and otherwise
              // sends the next batch.
              if (operation.StartTicks == operation.Timeout)
              {
                FinishOperation(operation);
              }
              else
              {
                operation.WriteCount = 3;
              }
            }
            break;
          }
      }
      return ready;
    }

    /// <summary>
    /// Reads Timeout bytes starting at offset BytesSent into WriteBuffer, with up to five reads in
    /// flight. A handle already in ReadBuffer skips the open. It returns false while waiting.
    /// </summary>
    private bool ProcessBufferedRead(SessionState operation)
    {
      bool ready = true;
      if (operation.WriteCount == 0)
      {
        operation.WriteCount = operation.ReadBuffer == null ? 1 : 3;
      }
      switch (operation.WriteCount)
      {
        case 1:
          {
            SftpPacket packet = FileHelpers.CreateFileRecord(operation.LocalHost, operation.RemoteHost, operation.ReadCount, operation.BytesReceived, protocolVersion, openFlags, overwrite, windowsPaths, "\\", SessionEncoding());
            operation.AddPendingId(SendPacket(packet));
            operation.WriteCount = 2;
            break;
          }
        case 2:
          {
            if (operation.GetPendingCount() == 0)
            {
              ready = false;
              break;
            }
            int requestId = operation.GetFirstId();
            bool opened = true;
            SftpPacket response = operation.ReadPacket();
            try
            {
              CheckResponse(response, 102, 0, requestId, "Open remote file");
            }
            catch (SshException)
            {
              opened = false;
              // A failed open follows the same retry rule as the buffered write: five retries,
              // then the error is thrown.
              InvalidateCachePath(operation.LocalHost, operation.RemoteHost);
              operation.Port++;
              if (operation.Port > 5) throw;
            }
            if (opened)
            {
              operation.Port = 0;
              operation.ReadBuffer = response.ReadBinaryString();
            }
            ReleaseResponse(operation);
            operation.WriteCount = opened ? 3 : 1;
            // The new handle is cached as a read handle.
            if (opened) CacheHandle(operation.LocalHost + operation.RemoteHost, true, operation.ReadBuffer);
            break;
          }
        case 3:
          {
            while (operation.GetIdCount() < 5 && operation.BytesReceived - operation.BytesSent < operation.Timeout)
            {
              long remaining = operation.Timeout + operation.BytesSent - operation.BytesReceived;
              // For example, with BytesReceived equal to BytesSent, Timeout 40000 and 32768-byte
              // chunks, reads of 32768 and 7232 bytes go out.
              int length = (int)(readBufferSize < remaining ? readBufferSize : remaining);
              SftpPacket packet = FileHelpers.CreateReadRecord(operation.ReadBuffer, operation.BytesReceived, length);
              int requestId = SendPacket(packet);
              operation.BytesReceived += length;
              operation.AddPendingId(requestId);
            }
            operation.WriteCount = 4;
            break;
          }
        case 4:
          {
            int requestId = operation.GetFirstId();
            if (operation.GetPendingCount() == 0 || requestId < operation.ReadPacket().ReadInt32At(1))
            {
              ready = false;
              break;
            }
            SftpPacket response = operation.ReadPacket();
            // Status 1 (end of file) passes, and contributes no data.
            CheckResponse(response, 103, 1, requestId, "Read remote file");
            if (response.GetByteAt(0) == 103)
            {
              int length = response.ReadInt32();
              // Data is copied to WriteBuffer at RetryCount, the count of bytes delivered so far.
              response.ReadBytes(operation.WriteBuffer, operation.RetryCount, length);
              operation.RetryCount += length;
            }
            // The same two removals that ReleaseResponse makes.
            operation.RemoveFirstPending();
            operation.RemoveFirstId();
            if (operation.GetIdCount() == 0)
            {
              // Finishes when the buffer is full or every requested range has been answered, even
              // if end of file gave fewer bytes.
              if (operation.RetryCount == operation.Timeout || operation.BytesReceived - operation.BytesSent == operation.Timeout)
              {
                FinishOperation(operation);
              }
              else
              {
                operation.WriteCount = 3;
              }
            }
            break;
          }
      }
      return ready;
    }

    private string EnsureTrailingSlash(string path)
    {
      // Null or empty is returned unchanged; for example "a/b" becomes "a/b/".
      if (ByteBufferHelper.IsNullOrEmpty(path) || path.EndsWith("/")) return path;
      return path + "/";
    }

    /// <summary>
    /// Blocks on a realpath operation and returns the resolved path, to which ProcessCanonicalize
    /// appends the separator when it is missing.
    /// </summary>
    private string CanonicalizePath(string path)
    {
      SessionState operation = CreateOperation(22);
      operation.LocalHost = path;
      WaitForOperation(operation);
      return operation.LocalHost;
    }

    private void ProcessCanonicalize(SessionState operation)
    {
      try
      {
        if (operation.WriteCount == 0)
        {
          SftpPacket packet = FileHelpers.CreateHeader((byte)16);
          packet.WriteEncodedString(operation.LocalHost, SessionEncoding());
          // Flags 2 or 3 add a control byte after the path; other values send a plain realpath.
          if (operation.Flags == 2 || operation.Flags == 3)
          {
            packet.WriteByte((byte)operation.Flags);
          }
          operation.AddPendingId(SendPacket(packet));
          operation.WriteCount = 2;
        }
        if (operation.WriteCount == 2 && HasResponse(operation))
        {
          SftpPacket response = ReceiveResponse(operation, 104, 2, "Canonicalize path");
          ReleaseResponse(operation);
          // Status 2 passes CheckResponse only to be turned into this clearer error.
          if (response.ReadInt32At(5) == 2)
          {
            throw new SshException(1106, "Cannot resolve path \"" + operation.LocalHost + "\": path does not exist.");
          }
          // Skips the name count; only the first name is used.
          response.ReadInt32();
          operation.LocalHost = response.ReadEncodedString(SessionEncoding());
          if (!operation.LocalHost.EndsWith(KexAlgorithms.Separator))
          {
            operation.LocalHost += KexAlgorithms.Separator;
          }
          operation.WriteCount = 11;
        }
      }
      catch (Exception ex)
      {
        FailOperation(operation, ex);
      }
      if (operation.WriteCount == 11)
      {
        FinishOperation(operation);
      }
    }

    /// <summary>
    /// Finishes a cache-close operation. Only step 2 with a reply queued is acted on; a failing
    /// status throws out of OnClosing.
    /// </summary>
    private void ProcessPendingClose(SessionState operation)
    {
      if (operation.WriteCount != 2) return;
      if (operation.GetPendingCount() == 0) return;
      SftpPacket response = operation.ReadPacket();
      CheckResponse(response, 101, 0, operation.GetFirstId(), "Close file handle");
      ReleaseResponse(operation);
      RemoveOperation(operation);
    }

    /// <summary>
    /// Builds a setstat for the uploaded remote file from the local file's times. A failure is
    /// reported through OnError with code 1100.
    /// </summary>
    private SftpPacket BuildSetTimesPacket(SessionState operation)
    {
      SftpPacket packet = null;
      try
      {
        string path = FileHelpers.CombineRelative(windowsPaths, currentPath, operation.RemoteHost);
        packet = FileHelpers.CreateHeader((byte)9);
        packet.WriteEncodedString(path, SessionEncoding());
        SftpFileAttributes attributes = new SftpFileAttributes();
        LocalFileInfo localFile = new LocalFileInfo(operation.Password);
        // Last write, last access and creation times go into AllocatedSize, Size and ChangeTime,
        // the same fields ProcessDownload passes to SetLocalFileTimes.
        attributes.SetFlags(56);
        attributes.SetAllocatedSize(localFile.GetLastWriteTime());
        attributes.SetSize(localFile.GetLastAccessTime());
        attributes.SetChangeTime(localFile.GetCreationTime());
        attributes.WriteAttributes(packet, protocolVersion);
      }
      catch (Exception ex)
      {
        sessionEvents.OnError(1100, "Failed to set remote file times. (" + SshException.Describe(ex) + ")");
      }
      return packet;
    }

    /// <summary>
    /// Times of 0 or below are skipped; each failure is reported separately and does not stop the
    /// others.
    /// </summary>
    private void SetLocalFileTimes(string path, long modified, long accessed, long created)
    {
      LocalFileInfo localFile = new LocalFileInfo(path);
      if (modified > 0L)
      {
        try
        {
          localFile.SetLastWriteTime(modified);
        }
        catch (Exception)
        {
          sessionEvents.OnError(1100, "Failed to set last modified time. (file: " + path + ")");
        }
      }
      if (accessed > 0L)
      {
        try
        {
          localFile.SetLastAccessTime(accessed);
        }
        catch (Exception)
        {
          sessionEvents.OnError(1100, "Failed to set last accessed time. (file: " + path + ")");
        }
      }
      if (created > 0L)
      {
        try
        {
          localFile.SetCreationTime(created);
        }
        catch (Exception)
        {
          sessionEvents.OnError(1100, "Failed to set creation time. (file: " + path + ")");
        }
      }
    }

    /// <summary>
    /// Sends one packet: it waits for key exchange, fills in the length and, for client requests
    /// other than init, a fresh request id. It returns that id, or 0 for init and server replies.
    /// </summary>
    private int SendPacket(SftpPacket packet)
    {
      lock (syncRoot)
      {
        // Pumps session events under the lock until key exchange has finished, so no SFTP data
        // goes out before it.
        while (!GetSession().IsKeyExchangeComplete())
        {
          if (GetSession() != null) GetSession().DoEvents();
        }
      }
      int requestId = 0;
      try
      {
        // Length excludes the 4-byte length field itself; for example, a 13-byte buffer gets
        // length 9.
        packet.WriteInt32At(0, (long)(packet.GetLength() - 4));
        // Byte 4 is the type; init (1) carries no request id.
        if (isClient && packet.GetByteAt(4) != 1)
        {
          requestId = ++lastRequestId;
          packet.WriteInt32At(5, (long)requestId);
        }
        SendData(packet.GetBuffer(), 0, packet.GetLength());
        return requestId;
      }
      finally
      {
        // Tracing and waking waiters happen even when sending throws.
        TracePacket(packet, true);
        lock (syncRoot)
        {
          // Wakes any OnClosing caller waiting on syncRoot.
          ThreadHelper.PulseAll(syncRoot);
        }
      }
    }

    private void TracePacket(SftpPacket packet, bool outgoing)
    {
      // A client sends the trace to its owning session's logger, and a server to its handler.
      if (isClient)
      {
        object owner = GetSession();
        if (owner is SecureTransferSession)
        {
          ((SecureTransferSession)owner).LogTerminalModes(packet, outgoing);
        }
        else
        {
          ((SftpClient)owner).LogPacket(packet, outgoing);
        }
      }
      else if (fileHandler != null)
      {
        fileHandler.OnPacketLog(packet, outgoing);
      }
    }

    /// <summary>
    /// Validates a reply. The id is checked except on version replies (type 2). A status reply
    /// passes when its code is 0 or allowedStatus, so callers name the one code they handle
    /// themselves. Any other type must equal expectedType, and allowedStatus -1 skips both the
    /// status and type checks.
    /// </summary>
    private void CheckResponse(SftpPacket response, int expectedType, int allowedStatus, int expectedId, string context)
    {
      // Re-reads the header from the start, because ReceiveResponse hands over packets that are
      // still positioned after the type byte.
      response.Rewind();
      int type = response.ReadByte();
      try
      {
        if (type != 2)
        {
          int responseId = response.ReadInt32();
          if (responseId != expectedId)
          {
            throw new SshException(1105, context + " failed: received invalid response from server (expected response id " + expectedId + "; received " + responseId + ").");
          }
        }
        if (allowedStatus != -1)
        {
          if (type == 101)
          {
            int status = response.ReadInt32();
            if (status != 0 && status != allowedStatus)
            {
              // From version 3 the status reply carries its own message; older versions use
              // FileHelpers' table.
              string message = protocolVersion > 2 ? response.ReadEncodedString(SessionEncoding()) : FileHelpers.GetErrorMessage(status);
              string text = context + " failed [" + status + "]";
              if (message != null && message.Length > 0)
              {
                text = text + ": " + message;
              }
              if (!text.EndsWith("."))
              {
                text += ".";
              }
              // Code 1103 marks server status failures; ProcessDownload deletes the local file on
              // this code.
              throw new SshException(1103, text);
            }
          }
          else if (type != expectedType)
          {
            throw new SshException(1105, context + " failed: received invalid response from server (expected response type " + expectedType + "; received " + type + ").");
          }
        }
        // Before returning, pumps events while the remote window is 0 or below, so the caller does
        // not outrun channel flow control.
        while (GetRemoteWindow() <= 0L)
        {
          if (GetSession() != null) GetSession().DoEvents();
        }
      }
      finally
      {
        // Every checked reply is traced, even when the check throws.
        TracePacket(response, false);
      }
    }

    /// <summary>
    /// Binds to a session: it takes its lock and event sink, sets UTF-8 as the session encoding,
    /// clears stale queues and cache, then opens and negotiates the subsystem. Canonicalization
    /// runs only after negotiation, since it needs a working channel.
    /// </summary>
    public override void Attach(SecureTransferSession session)
    {
      base.Attach(session);
      sessionEvents = session;
      syncRoot = session.SyncRoot;
      ((IEngineBase)session).SetEncoding("UTF-8");
      operations.Clear();
      incomingPackets.Clear();
      handleCache.Clear();
      InitializeSubsystem(session);
      if (canonicalizePaths)
      {
        try
        {
          currentPath = CanonicalizePath(EnsureTrailingSlash(currentPath));
        }
        catch (SshException ex)
        {
          // Rethrown with the starting path added to the message, keeping the original code.
          throw new SshException(ex.GetCode(), "Could not resolve initial remote path \"" + currentPath + "\": " + ex.GetMessageText());
        }
      }
    }

    /// <summary>
    /// Registers the operation at once, so later OnClosing passes step it whether or not anyone
    /// waits on it.
    /// </summary>
    public SessionState CreateOperation(int type)
    {
      SessionState operation = new SessionState();
      operation.ReadCount = type;
      CopyOperationOptions(operation);
      AddOperation(operation);
      return operation;
    }

    public void WaitForOperation(SessionState operation)
    {
      // Clearing the id means a synchronous call raises no completion events, which need a
      // non-empty id, and CancelPendingOperations cannot match it.
      operation.Description = "";
      try
      {
        // 99 is set only by FinishOperation.
        while (operation.WriteCount != 99)
        {
          if (!IsChannelOpen()) throw new SshException("Channel is closed.");
          if (!GetSession().IsConnected()) throw new SshException("Connection disconnected.");
          // Each pass routes replies and steps every pending operation, not just this one.
          OnClosing();
        }
      }
      catch (SshException)
      {
        // A closed channel or lost connection removes the operation before the error propagates.
        RemoveOperation(operation);
        throw;
      }
      // The operation has finished but failed; its error is rethrown to the caller.
      if (operation.LastError != null)
      {
        RemoveOperation(operation);
        throw operation.LastError;
      }
    }

    /// <summary>
    /// Snapshots the current settings into the operation, so later setter calls do not reach an
    /// operation already created. Step methods read Password as the local file path, LocalHost as
    /// the current directory, RemoteHost as the remote path, Deadline as the start byte, Attempts
    /// as the chunk size and WindowBits as the request window.
    /// </summary>
    public void CopyOperationOptions(SessionState operation)
    {
      operation.IsClosing = checksumEnabled;
      operation.ReuseConnection = caseSensitiveMatch;
      operation.IsBusy = overwrite;
      operation.IsReady = preserveFileTimes;
      operation.IsDisposed = windowsPaths;
      operation.UseCompression = legacyOpen;
      operation.MaxRetries = maxVersion;
      operation.Attempts = readBufferSize;
      operation.WindowBits = windowSize;
      operation.ErrorCode = maxParallelRequests;
      operation.State = openFlags;
      operation.Counter = maxBytes;
      operation.Tag = searchPattern;
      operation.UserName = timeFormat;
      operation.Password = localFilePath;
      operation.Deadline = startByte;
      operation.Flags = canonicalizeFlags;
      operation.LocalHost = currentPath;
      operation.RemoteHost = remotePath;
      operation.InputStream = downloadTarget;
      operation.OutputStream = uploadSource;
      operation.KeyMaterial = pathEncoding;
      operation.Nonce = contentEncoding;
      // Step 0 makes the first pass send the initial request.
      operation.WriteCount = 0;
      // Id from the event sink; async calls return it, and cancels match on it.
      operation.Description = sessionEvents.NextOperationId();
    }

    /// <summary>
    /// Opens the channel and requests the sftp subsystem, falling back to a shell channel if that
    /// is refused. It then sends init with maxVersion and pumps events until the first packet
    /// arrives.
    /// </summary>
    protected internal void InitializeSubsystem(SshConnection connection)
    {
      connection.SendChannelOpen((ISubsystemHandler)this, null);
      try
      {
        connection.StartChannelService(this, "subsystem", "sftp");
      }
      catch (SshException)
      {
        connection.LogInfo("Request for sftp subsystem failed; attempting fallback.");
        connection.StartChannelService(this, "shell", null);
      }
      SftpPacket request = FileHelpers.CreateHeader((byte)1);
      request.WriteInt32(maxVersion);
      int requestId = SendPacket(request);
      while (GetIncomingCount() == 0)
      {
        connection.DoEvents();
      }
      SftpPacket reply = PeekIncoming();
      RemoveFirstIncoming();
      // The version reply carries no id, and CheckResponse skips the id check for type 2.
      CheckResponse(reply, 2, 0, requestId, "FXP initialization");
      protocolVersion = reply.ReadInt32();
      // Capped at maxVersion; for example, a server offering 6 with maxVersion 3 gives 3.
      protocolVersion = Math.Min(maxVersion, protocolVersion);
      // Above version 3, extension name and value pairs are scanned until newline is found; its
      // value replaces contentEncoding.
      if (protocolVersion > 3)
      {
        while (reply.GetPosition() < reply.GetLength())
        {
          string extensionName = reply.ReadString();
          string extensionValue = reply.ReadString();
          if (extensionName.Equals("newline"))
          {
            contentEncoding = ByteBufferHelper.ToBytes(extensionValue);
            break;
          }
        }
      }
      connection.LogInfo("Negotiated SFTP protocol draft version: " + protocolVersion);
      Active = true;
    }

    /// <summary>
    /// Non-blocking: with nothing queued it pumps the session once and returns false, so the step
    /// waits for a later pass.
    /// </summary>
    private bool HasResponse(SessionState operation)
    {
      if (operation.GetPendingCount() != 0) return true;
      GetSession().DoEvents();
      return false;
    }

    /// <summary>
    /// Checks the oldest queued reply against the oldest request id; both stay queued until
    /// ReleaseResponse.
    /// </summary>
    private SftpPacket ReceiveResponse(SessionState operation, int expectedType, int allowedStatus, string context)
    {
      int requestId = operation.GetFirstId();
      SftpPacket response = operation.ReadPacket();
      CheckResponse(response, expectedType, allowedStatus, requestId, context);
      return response;
    }

    private static void ReleaseResponse(SessionState operation)
    {
      // Drops the oldest id and reply together, keeping the two lists paired.
      operation.RemoveFirstId();
      operation.RemoveFirstPending();
    }

    private static string ResolvePath(SessionState operation, string path)
    {
      // A path that starts with the separator for the operation's path style is used as given; any
      // other is joined onto the operation's current directory.
      if (path.StartsWith(FileHelpers.NormalizeSeparator(operation.IsDisposed, "\\"))) return path;
      return FileHelpers.CombineRelative(operation.IsDisposed, operation.LocalHost, path);
    }

    private string SessionEncoding()
    {
      // Session's text encoding, used for paths and names in client requests and replies.
      return ((IEngineBase)GetSession()).GetEncoding();
    }

    /// <summary>
    /// Wraps other exceptions as SshException and raises the error event even for synchronous
    /// calls. It then jumps to step 11, so the step method's reporting and cleanup still run.
    /// </summary>
    private void FailOperation(SessionState operation, Exception error)
    {
      if (error is SshException)
      {
        operation.LastError = (SshException)error;
      }
      else
      {
        operation.LastError = new SshException(error);
      }
      sessionEvents.RaiseErrorDetails(operation.Description, operation.LastError.GetCode(), operation.LastError.GetMessageText(), operation.Password, operation.RemoteHost);
      operation.WriteCount = 11;
    }

    private void FinishOperation(SessionState operation)
    {
      // Step 99 ends WaitForOperation's loop.
      operation.WriteCount = 99;
      RemoveOperation(operation);
    }

    private static int ErrorCodeOf(SessionState operation)
    {
      // 0 when the operation has no error.
      return operation.LastError == null ? 0 : operation.LastError.GetCode();
    }

    private static string ErrorTextOf(SessionState operation)
    {
      // Empty text when the operation has no error.
      return operation.LastError == null ? "" : operation.LastError.GetMessageText();
    }
  }
}
