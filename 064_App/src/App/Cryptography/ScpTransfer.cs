using System;
using System.IO;

namespace App.Cryptography {
internal sealed class ScpTransfer : SshConnection
{
  private const int ActionIdle = 0;
  private const int ActionConnect = 1;
  private const int ActionInitialize = 2;
  private const int ActionDownload = 3;
  private const int ActionUpload = 4;

  private static byte[] OkPacket = new byte[] {0}; // a packet that tells the server that all is ok

  private static char PathSeparator = LocalFileInfo.Z();

  // state variables
  private int currentAction = 0;
  private ISubsystemHandler channel = null;
  private DataStream downloadStream = null, outputStream = null, uploadStream = null;
  private IComponentHost eventHost = null; // external event target
  private string remotePath = "", remoteFile = "", localFile = "";
  private bool interrupted = false;
  private long fileSize = -1;
  private string currentLocalPath = "", currentRemoteFile = "", currentRemotePath = "";
  private long bytesTransferred = 0;
  private string filePermissions = "0600";
  private string directoryPermissions = "0700";
  private bool overwrite = false; // whether existing local files may be overwritten
  private bool receivingFile = false;   // flag for when we are receiving file data
  private HashCalculator responseBuffer = new HashCalculator(); // data incoming from the server will be dumped here
  private bool recursive = false;
  private bool channelOpen = false;
  private bool ignoreWarning = true;
  private int serverResponseWindow = 20; // server response window
  private int lastModifiedTime = 0;
  private int lastAccessedTime = 0;
  private bool preserveFileTime = false;

  // Constructor
  public ScpTransfer(object component, object context)
      : base(component, context)
  {
      if (component is IComponentHost) {
          eventHost = (IComponentHost)component;
      }
      ResetState();
  }
  
  private void ResetState()
  {
    currentAction = 0;
    channel = null;
    remotePath = "";
    remoteFile = "";
    localFile = "";
    interrupted = false;
    fileSize = -1;
    currentLocalPath = "";
    currentRemoteFile = "";
    currentRemotePath = "";
    bytesTransferred = 0;
    filePermissions = "0600";
    directoryPermissions = "0700";
    overwrite = false;
    receivingFile = false;
    responseBuffer = new HashCalculator();
    recursive = false;
    channelOpen = false;
    ignoreWarning = true;
    serverResponseWindow = 20;
    lastModifiedTime = 0;
    lastAccessedTime = 0;
    preserveFileTime = false;

    // Each stream is closed separately so a failure on one still releases the others; close errors
    // are dropped.
    IOException ex;
    if (downloadStream != null)
    {
      try
      {
        downloadStream.k();
      }
      catch (IOException e)
      {
        ex = e;
      }
      downloadStream = null;
    }
    if (outputStream != null)
    {
      try
      {
        outputStream.k();
      }
      catch (IOException e)
      {
        ex = e;
      }
      outputStream = null;
    }
    if (uploadStream != null)
    {
      try
      {
        uploadStream.k();
      }
      catch (IOException e)
      {
        ex = e;
      }
      uploadStream = null;
    }
    // After clearing the fields, the base settings and text encoding are reset to UTF-8.
    base.o(true);
    ((ITimeoutSettings)this).N(true);
    ((IEngineBase)this).K("UTF-8");
  }

  public override void SetEventSinks(object sink)
  {
    if (sink is IComponentHost) {
        eventHost = (IComponentHost)sink; // external event target
    }
    base.SetEventSinks(sink);
  }
  
  public void RequestAction(int action)
  {
    StartAction(action);
  }

  public void SetFingerprintHashAlgorithm(string value)
  {
    localFile = value;
  }

  public string GetMacAlgorithms()
  {
    return localFile;
  }

  public string GetActiveChannelCount()
  {
    return remotePath;
  }

  public void SetRemotePath(string value)
  {
    remotePath = value;
  }

  public void SetKeyExchangeAlgorithms(string value)
  {
    remoteFile = value;
  }

  public string GetKeepAliveCountMax()
  {
    return remoteFile;
  }

  public bool IsAuthenticated()
  {
    return overwrite;
  }

  public void SetOverwrite(bool value)
  {
    overwrite = value;
  }

  public string GetLocalIdentification()
  {
    return filePermissions;
  }

  public void SetFileMode(string value)
  {
    filePermissions = value == null ? "" : value;
  }

  public override void ResetSession()
  {
    base.ResetSession();
    ResetState();
  }
  
  // normal methods
  public void GetCompressionAlgorithms()
  {
    StartAction(ActionDownload);
  }

  public void IsSftpFileLogging()
  {
    StartAction(ActionUpload);
  }

  public override void RunPump()
  {
    StartAction(ActionIdle);
  }

  protected internal override void ResetForReconnect()
  {
    StartAction(ActionConnect);
  }

  public void SetDownloadStream(DataStream stream)
  {
    downloadStream = stream;
  }

  public void SetUploadStream(DataStream stream)
  {
    uploadStream = stream;
  }
  
  protected internal override string GetConfigValue(SettingReader setting)
  {
    if ( setting.v("RecursiveMode") )
    {
      if ( setting.m() )
        return ""+recursive;
      recursive = setting.H();
    }
    else
    if ( setting.v("DirectoryPermissions") )
    {
      if ( setting.m() )
        return directoryPermissions;
      directoryPermissions = setting.p();
    }
    else
    if ( setting.v("IgnoreWarning") )
    {
      if ( setting.m() )
        return ""+ignoreWarning;
      ignoreWarning = setting.H();
    }
    else
    if ( setting.v("ServerResponseWindow") )
    {
      if ( setting.m() )
        return ""+serverResponseWindow;
      serverResponseWindow = setting.K();
    }
    else
    {
      // The time settings can only be read; setting them is ignored and returns an empty string.
      if ( setting.v("LastModifiedTime") && setting.m() )
        return FormatTime(lastModifiedTime);
      if ( setting.v("LastAccessedTime") && setting.m() )
        return FormatTime(lastAccessedTime);
      if ( setting.v("PreserveFileTime") )
      {
        if ( setting.m() )
          return ""+preserveFileTime;
        preserveFileTime = setting.H();
      }
      else
        return base.GetConfigValue(setting);
    }
    return "";
  }

  internal override void ProcessRekey()
  {
    // Marks the action interrupted once; a second call returns early.
    lock (zs)
    {
      if (interrupted)
        return;

      interrupted = true;
      // When called on the transfer thread itself, it returns without waiting, since it would wait
      // on itself.
      if (iz() == ThreadHelper.N())
        return;
      ThreadHelper.t(zs);
    }

    // Pumps until the running download or upload has finished unwinding.
    while (IsTransferring())
      qD();
  }

  private bool IsTransferring()
  {
    lock (zs)
    {
      return ( currentAction == ActionDownload || currentAction == ActionUpload );
    }
  }

  // throws if the current action has been interrupted
  private void CheckInterrupted()
  {
    lock (zs) {
      if (interrupted) {
        throw new SshException(301, "Interrupted.");
      }
    }
  }

  // this method gives the server time to respond before sending
  private void WaitForResponse()
  {
    // Pumps serverResponseWindow/20 times; the default of 20 gives one pass and values below 20
    // give none.
    for(int index = 0; index < serverResponseWindow/20; index++)
      qD();
  }

  // this method starts any action
  // the state variable will be set according to the action the developer wishes to execute
  private void StartAction(int action)
  {
    int previousAction = currentAction;

    lock (zs)
    {
      // Idle is not a real action: it interrupts the current one and waits for it to end.
      if (action == ActionIdle) {
        ProcessRekey();
        return;
      }

      // Only one action at a time; a new request during a transfer fails with 143.
      if (currentAction != ActionIdle) {
        throw new SshException(143, "Busy performing current action.");
      }

      switch (action) {
        case ActionConnect:
        case ActionInitialize:
          break;
        default:
          // Transfers connect first if no connection exists.
          if (!vh()) {
              RequestAction(ActionConnect);
          }
          break;
      }

      currentAction = action; //set the current action
      interrupted = false;
    }

    Uk();
    try {
      switch (action) {
        case ActionConnect:
          CleanupSubsystem();
          base.ResetForReconnect();
          Uk();
          break;
        case ActionDownload:
          this.DoDownload();
          break;
        case ActionUpload:
          DoUpload();
          break;
      }
    } catch (SshException e) {
      b(e);
    } finally {
      this.UB();
      lock (zs) {
        // Restores the earlier action rather than Idle, so the connect started inside a transfer
        // hands control back to it.
        currentAction = previousAction;
        B();
      }
    }
  }

  // This opens a session channel running the 'scp' command.
  private void OpenScpChannel(string arguments)
  {
    // cleanup needed for the session object
    // since the object already exists and is being reused
    CleanupSubsystem();

    // establish the working session
    channel = CreateChannelAndOpen("session");
    string command = "scp "+arguments;
    LogInfo("SCP command: "+command);
    this.StartChannelService(channel, "exec", command);
    channelOpen = true;
  }
  
  // performs all cleanup for the scp subsystem
  private void CleanupScp()
  {
    CleanupSubsystem();
  }

  // can be called recursively or from DoUpload
  private void UploadDirectory(string pattern, string localDir, string remoteDir)
  {
    // open the file(just does a check if the 'file' is a directory)
    if (localDir.Equals(""))
      localDir = ".";
    LocalFileInfo directory = null;
    try {
      directory = new LocalFileInfo(localDir).G();
    } catch (IOException e) {
      string message = "Cannot open LocalFile: " + SshException.Q(e);
      RaiseError(303, message, localDir, "", remoteDir);
      return;
    }
    string[] entries = directory.u();
    if (entries == null)
      return;

    // loop through all the files in the directory
    for (int index = 0; index < entries.Length; index++) {
      string name = entries[index];

      // Checked once per entry so an interrupt stops a long directory walk.
      CheckInterrupted();
      OnTimerTick(1);

      // set up the 'real' local and remote paths
      string localPath = AppendDelimiter(localDir, PathSeparator) + name;
      string remoteItemPath = AppendDelimiter(remoteDir, '/') + name;
      
      try {
        LocalFileInfo item = new LocalFileInfo(localPath);
        if (item.E()) {
          if (recursive) { // we have to copy the remote directory also
            string[] permissions;
            string[] parts = new string[] {directoryPermissions};
            permissions = parts;
            RaiseStartTransfer(0, localPath, "", remoteItemPath, permissions);
            // D line opens a remote directory with the configured directory mode and a zero size;
            // the matching E line closes it after the recursive call.
            parts = new string[] {"D", permissions[0], " 0 ", name, "\n"};
            string line = String.Concat(parts);
            SendChannelBuffer(channel, ByteBufferHelper.EQ(line));
            this.UploadDirectory(pattern, localPath, remoteItemPath);
            line = "E\n";
            SendChannelBuffer(channel, ByteBufferHelper.EQ(line));
            RaiseEndTransfer(0, localPath, "", remoteItemPath);
          }
        } else {
          // Wildcard matching is case-insensitive only when the local separator is not '/'.
          if (PatternMatcher.w(name, pattern, !('/' == PathSeparator))) {
            UploadFile(localPath, remoteItemPath);
          }
        }
      } catch (SshException e) {
        // Network errors (1001) abort the whole upload; other failures are reported and the loop
        // moves on to the next entry.
        if (e.c() == 1001) {
          throw e; // re-throw network errors
        }
        RaiseError(e.c(), e.G(), localPath, name, remoteDir);
      }
    }
  }

  // performs a single file upload using the 'scp' command
  private void UploadFile(string localPath, string remoteFilePath)
  {
    // see if the file exists, and try to open it
    LocalFileInfo file = new LocalFileInfo(localPath);
    if ( !file.s() ) {
      throw new SshException(305, "Could not open file \"" + localPath + "\".");
    }

    DataStream input = null;
    try {
      input = new FileReadStream(localPath);
    } catch (IOException e) {
      string message = "Cannot open LocalFile: " + SshException.Q(e);
      throw new SshException(303, message);
    }

    try {
      this.UpdateFileTimes(localPath, true);
      SendFile(input, localPath, GetFileName(remoteFilePath), GetDirectory(remoteFilePath), file.j());
    }
    finally {
      try {
        input.k();
      } catch (IOException) { }
    }
  }

  /**
   * Performs a single file upload using the 'scp' command.
   * <p>
   *
   * @param input The stream being uploaded
   * @param localPath The local file name being uploaded from (if applicable)
   * @param remoteName The remote file name being uploaded to
   * @param remoteDir The remote directory path being uploaded to
   * @param length The length of the file being uploaded, in bytes
   */
  private void SendFile(DataStream input, string localPath, string remoteName, string remoteDir, long length)
  {
    string[] permissions;
    string[] parts = new string[] {filePermissions};
    permissions = parts;
    RaiseStartTransfer(0, localPath, remoteName, remoteDir, permissions);

    // send modification time and access time information to the server
    if (preserveFileTime) {
      string timeLine;
      // T line: seconds since the epoch for modification then access, each followed by a zero
      // microseconds field.
      object[] timeParts = new object[] {"T", lastModifiedTime, " 0 ", lastAccessedTime, " 0", '\n'};
      timeLine = String.Concat(timeParts);
      SendChannelBuffer(channel, ByteBufferHelper.EQ(timeLine));
      // Any text returned instead of a bare acknowledgement means the server rejected the line.
      string timeResponse = ReadResponse();
      if (!IsEmpty(timeResponse)) {
        throw new SshException(1103, "SCP protocol error. " + timeResponse + ".");
      }
    }

    // send the C packet
    string fileLine;
    // C line: mode, byte length, then the name, for example "C0600 1234 a.txt" followed by a line
    // feed.
    object[] fileParts = new object[] {"C", permissions[0], " ", length, " ", remoteName, "\n"};
    fileLine = String.Concat(fileParts);
    SendChannelBuffer(channel, ByteBufferHelper.EQ(fileLine));

    // wait for OK-response from server.
    string response = ReadResponse();
    if (!IsEmpty(response)) {
      throw new SshException(1103, "SCP protocol error. " + response + ".");
    }

    try {
      long sent = 0;
      
      WaitForResponse(); // we would prefer to have a response before sending
      G(0);

      // The loop stops when the declared length is sent or the stream reports end of data,
      // whichever comes first.
      while (sent < length) {
        if ( !vh() ) {
          string message = "Encountered error while waiting for packet: server disconnected.";
          throw new SshException(1001, message);
        }

        CheckPendingResponse();
        this.CheckInterrupted();
        B();
        
        // Data goes out in 1024-byte chunks; the progress event receives a copy trimmed to the
        // bytes actually read.
        byte[] buffer = new byte[1024];
        int read = input.h(buffer, 0, buffer.Length);
        if (read < 0) { // end of file
          break;
        }
        SendChannelWindowed(channel, buffer, 0, read);
        G(0);
        sent += read;
        // Every 256 KiB sent (262144 bytes, a multiple of the chunk size) the pump runs to process
        // incoming packets such as window adjustments.
        if ( (sent % 262144) == 0) // make sure the library checks for incoming packets
          qD();
        byte[] chunk = ByteBufferHelper.T(buffer, 0, read);
        // Percent is -1 for a zero-length file. Example: 512 of 2048 bytes gives 25.
        int percent = (length != 0) ? (int)(((double)sent / (double)length) * 100) : -1;
        RaiseTransferProgress(0, localPath, remoteName, remoteDir, sent, percent, chunk);
      }

      RaiseEndTransfer(0, localPath, remoteName, remoteDir);
      // A single 0 byte after the data ends the file, and the server's reply to it is awaited
      // before the next file.
      SendChannelBuffer(channel, OkPacket); // tell the server that all is okay
      ReadResponse(); // wait for server's acknowledgement
    }
    catch (IOException e) {
      string message = "Cannot read file: " + SshException.Q(e);
      throw new SshException(305, message);
    }
    catch (SshException e) {
      // Drains any pending server text before rethrowing, so the error message is consumed along
      // with the exception.
      ReadResponseLine(true);
      throw e;
    }
  }

  // actual function that uploads
  private void DoUpload()
  {
    lock (zs) {
      if (IsEmpty(remoteFile) && IsEmpty(remotePath)) {
        string message = "You must set RemoteFile or RemotePath before attempting a download or upload.";
        throw new SshException(1101, message);
      }

      if (uploadStream == null && IsEmpty(localFile)) {
        string message = "You must set LocalFile or UploadStream before attempting to upload.";
        throw new SshException(1101, message);
      }
      
      string remoteFilePath = AppendDelimiter(remotePath, '/') + remoteFile;
      bool isDirectory = false;
      // -t puts the remote scp in sink mode; p adds times and r adds recursion. For example
      // recursive with preserve gives "-tpr ".
      string arguments = "-t" + (preserveFileTime ? "p" : "") + (recursive ? "r " : " ");

      try {
        // Uploading from UploadStream
        if (uploadStream != null) {
          OpenScpChannel(arguments + QuoteIfNeeded(remoteFilePath));
          try {
            long length = 0;
            try { 
              length = uploadStream.x();
            }
            catch (IOException) { }
            this.UpdateFileTimes("", true);
            SendFile(uploadStream, "", GetFileName(remoteFilePath), GetDirectory(remoteFilePath), length);
          }
          finally {
            // The upload stream is closed only when adc is set; otherwise it is left open for the
            // caller.
            if ( adc )
            {
              try { 
                uploadStream.k();
              }
              catch (IOException) { }
            }
          }

        // Uploading from LocalFile
        } else {

          string localDir = "";
          string pattern = "*";

          // see if needs to create directory
          if (ContainsWildcard(localFile)) {
            isDirectory = true;

            // verify the path
            localDir = GetDirectory(localFile);
            pattern = GetFileName(localFile);
          } else {
            LocalFileInfo local = new LocalFileInfo(localFile);

            // see if specified LocalFile is a directory
            if ( local.E() ) {
              isDirectory = true;
              localDir = localFile;
            }
          }

          if (isDirectory) {
            // In directory mode only the directory part of the remote path is used as the target.
            remoteFilePath = GetDirectory(remoteFilePath);
            OpenScpChannel(arguments + QuoteIfNeeded(AppendDelimiter(remoteFilePath, '/')));
            this.UploadDirectory(pattern, localDir, remoteFilePath);
          } else {
            OpenScpChannel(arguments + QuoteIfNeeded(remoteFilePath));
            UploadFile(localFile, remoteFilePath);
          }
        }
      }
      finally {
        this.CleanupScp();
      }
    }
  }

  // actual function that downloads
  private void DoDownload()
  {
    lock (zs) {
      if (downloadStream == null && IsEmpty(localFile)) {
        string message = "You must set LocalFile or DownloadStream before attempting to download.";
        throw new SshException(1101, message);
      }

      if (IsEmpty(remoteFile) && IsEmpty(remotePath)) {
        string message = "You must set RemoteFile or RemotePath before attempting a download or upload.";
        throw new SshException(1101, message);
      }
      
      string remoteFilePath = AppendDelimiter(remotePath, '/') + remoteFile;
      // -f puts the remote scp in source mode; flags are built the same way as for upload.
      string arguments = "-f" + (preserveFileTime ? "p" : "") + (recursive ? "r " : " ");
      // With recursion or a remote wildcard, several files may arrive, so local names are built
      // from LocalFile plus the remote names.
      bool multiple = recursive || ContainsWildcard(remoteFilePath);

      // send the SCP "pull" command
      OpenScpChannel(arguments + QuoteIfNeeded(remoteFilePath));
      // Raises any error left over from opening the channel before the first OK is sent.
      HandleError(zq, "", "", "", false);
      // The remote source waits for this initial 0 byte before sending its first header.
      SendChannelBuffer(channel, OkPacket); // send OK packet

      // loop thru all the files we got
      try {
        ObjectList directories = new ObjectList();
        while (vh() && channelOpen) {
          currentLocalPath = "";
          currentRemoteFile = "";
          currentRemotePath = "";
          fileSize = -1;
          receivingFile = false;
          bytesTransferred = 0;
          // Per-item state is cleared on every pass so an error from the previous file does not
          // carry over.
          zq = null;

          // get a line from the input stream
          string line = "";
          while (IsEmpty(line) && channelOpen) {
            try {
              line = ReadResponse();
            } catch (SshException e) {
              // A warning (1104) is only reported, not thrown, when IgnoreWarning is set and
              // several files are expected.
              HandleError(e, "", "", "", ignoreWarning && multiple != false && e.c() == 1104);
            }
          }

          // Once the channel closes, any remaining error text is drained and the loop ends.
          if (!channelOpen)
          {
            try {
                ReadResponseLine(true);
            } catch (SshException e) {
              HandleError(e, "", "", "", ignoreWarning && multiple != false && e.c() == 1104);
            }
            break;
          }

          HandleError(zq, "", "", "", false);
          if (line.StartsWith("T")) {
            // time information is being sent back
            StringTokenizer tokens = new StringTokenizer(ByteBufferHelper.m(line, 1), " ", false);
            // Both times are reset to 0 first, because 0 marks a field that has not been parsed
            // yet.
            lastModifiedTime = 0;
            lastAccessedTime = 0;

            // parse it out, 1.they should come in order and
            // 2.it should be 2 numbers
            while (tokens.K()) {
              string token = tokens.s();
              if (token.Trim().Length == 0) {
                continue;
              }
              
              try {
                // The first number becomes the modification time and the next nonzero number the
                // access time; a value that fails to parse is skipped.
                if (lastModifiedTime == 0) {
                  lastModifiedTime = Int32.Parse(token);
                } else if (lastAccessedTime == 0) {
                  lastAccessedTime = Int32.Parse(token);
                } else {
                  break; // give up, we parsed it all
                }
              } catch (Exception) { }
            }
            
            SendChannelBuffer(channel, OkPacket); // send OK
            continue;

          } else if (line.StartsWith("E")) {
            // remote directory is complete
            currentRemotePath = JoinPath(GetDirectory(remoteFilePath), directories, '/');
            currentLocalPath = JoinPath(localFile, directories, PathSeparator);

            RaiseEndTransfer(1, currentLocalPath, "", currentRemotePath);
            // Pops the directory closed by this E line so later paths rise one level.
            directories.t(directories.m() - 1);
            SendChannelBuffer(channel, OkPacket); // send OK
            continue;

          } else {
            string header = line.Trim();
            int space = header.IndexOf(' ');
            // Header layout is a type letter, mode, size and name separated by single spaces; the
            // name may itself contain spaces.
            string mode = ByteBufferHelper.C(header, 1, space); // permissions
            header = ByteBufferHelper.m(header, space + 1);
            space = header.IndexOf(' ');
            long size = ByteBufferHelper.b(ByteBufferHelper.C(header, 0, space), 10);
            string name = ByteBufferHelper.m(header, space + 1); // name of file

            // Names with a separator, or "." or "..", would leave the target directory, so they
            // are rejected before any local path is built.
            if ((line.StartsWith("D") || line.StartsWith("C")) && !IsValidEntryName(name)) {
              string message = "SCP protocol error. Invalid file name: " + name;
              HandleError(new SshException(1103, message), "", "", "", false);
              continue;
            }

            if (line.StartsWith("D")) {
              // remote directory being downloaded
              directories.Add(name);
              currentRemotePath = JoinPath(GetDirectory(remoteFilePath), directories, '/');
              currentLocalPath = JoinPath(localFile, directories, PathSeparator);
              // The received mode overwrites the directoryPermissions setting.
              directoryPermissions = mode;

              RaiseStartTransfer(1, currentLocalPath, "", currentRemotePath, new string[] {mode});

              // make sure the directory exists
              LocalFileInfo directory = new LocalFileInfo(currentLocalPath);
              directory.Q();

              SendChannelBuffer(channel, OkPacket);
              continue;
            } else if (line.StartsWith("C")) {
              // incoming file
              currentRemotePath = JoinPath(GetDirectory(remoteFilePath), directories, '/');
              currentRemoteFile = name;
              
              // need to create new file name
              bool isDirectory = false;
              // For a single file, LocalFile is the target unless it is an existing directory, in
              // which case the remote name is appended.
              if (!multiple) {
                currentLocalPath = localFile;
                isDirectory = new LocalFileInfo(currentLocalPath).E();
              }
              if (multiple || isDirectory) {
                currentLocalPath = JoinPath(localFile, directories, PathSeparator) + currentRemoteFile;
              }

              RaiseStartTransfer(1, currentLocalPath, currentRemoteFile, currentRemotePath, new string[] {mode});

              fileSize = size;
              filePermissions = mode;
            } else {
              string message = "SCP protocol error. " + ByteBufferHelper.m(line, 1);
              HandleError(new SshException(1103, message), "", "", "", false);
              continue;
            }
          }

          this.CheckInterrupted();
          bool ownsStream = false;
          
          // open the local file for writing
          outputStream = downloadStream;
            
          if (outputStream == null) // means that we werent passed a DownloadStream
          {
            LocalFileInfo target = new LocalFileInfo(currentLocalPath);
            // An existing file blocks the download when Overwrite is off; the error goes back to
            // the server so it skips the file's data.
            if (!overwrite && target.s()) {
              string message = "Cannot download file: LocalFile exists and Overwrite is set to false.";
              HandleError(new SshException(1102, message), currentLocalPath, currentRemoteFile, currentRemotePath, multiple);
              this.SendScpError(message);
              continue;
            }
            try {
              // The second argument is !overwrite, so the stream is opened without overwrite when
              // Overwrite is false.
              outputStream = new FileWriteStream(currentLocalPath, !overwrite);
            } catch (IOException e) {
              string message = "Cannot create file: " + SshException.Q(e);
              HandleError(new SshException(306, message), "", "", "", multiple);
              this.SendScpError(message);
              continue;
            }
            // Only streams opened here are closed here; a caller's DownloadStream is only flushed.
            ownsStream = true;
          }

          try {
            receivingFile = true;
            // This OK asks the server to start sending the file data, which OnChannelData then
            // writes.
            SendChannelBuffer(channel, OkPacket); // send OK packet
            
            // OnChannelData clears receivingFile once the declared size has arrived, or sets zq on
            // a write error.
            while (receivingFile && zq == null) {
              qD();
              if ( !vh() ) {
                string message = "Encountered error while waiting for packet: server disconnected.";
                throw new SshException(1001, message);
              }
              this.CheckInterrupted();
              
              // abort if HandleError returns true signifying
              // that transfer is completed
              if (HandleError(zq, currentLocalPath, currentRemoteFile, currentRemotePath, multiple)) {
                break;
              }
            }
            SendChannelBuffer(channel, OkPacket); // send OK packet
            
            // download is complete
            
            RaiseEndTransfer(1, currentLocalPath, currentRemoteFile, currentRemotePath);
          }
          catch (SshException e) {
            // The failure is kept in zq so the file times are still updated; only code 201, or any
            // failure of a single-file download, is rethrown below.
            zq = e;
          } finally {
            receivingFile = false;
            if (outputStream != null) {
              try {
                outputStream.w();
              } catch (IOException) {
              }
              if (ownsStream) {
                try {
                  outputStream.k();
                } catch (IOException) {
                }
              }
              outputStream = null;
            }
          }

          // Times are applied after the stream closes, since closing could otherwise change the
          // modification time again.
          this.UpdateFileTimes(currentLocalPath, false);
          if (zq != null && (zq.c() == 201 || !multiple)) {
            throw zq;
          }
        }

        // cleanup DotNet InputStream
        if (downloadStream != null && adc) {
          try { 
            downloadStream.k();
          }
          catch (IOException) {} 
        }
      }
      finally {
        this.CleanupScp();
      }
    }
  }

  // perform subsystem specific closing actions
  private void CleanupSubsystem()
  {
    try {
      if (channel != null) {
        DisposeChannel(channel);
      }
    }
    catch (Exception) {}
    finally {
      channel = null;
    }
  }

  private void SendScpError(string message)
  {
    HashCalculator packet = new HashCalculator();
    // Status 1 followed by text and a line feed is the SCP warning form, which tells the peer this
    // item failed.
    packet.y(0x01); // status code of text message
    packet.W(message);
    packet.H(IEngineBase.T); // line feed
    SendChannelBuffer(channel, packet.j());
  }

  private string ReadResponse()
  {
    return ReadResponseLine(false);
  }

  // Reads the next response line from the server.
  private string ReadResponseLine(bool drain)
  {
    string line = "";
    // Loops until a complete response is read; it throws 1001 if the connection drops while
    // waiting.
    while ( (channelOpen || drain) ) {
      lock (zs) {
        qD();

        // there are some server responses that are terminated by a line feed
        if (responseBuffer.t() > 0) {
          int end = -1;
          // A leading 0 byte is a bare acknowledgement with no text after it, so only that one
          // byte is consumed.
          if (responseBuffer.N(0) == 0) { // there is a valid non-error response
            responseBuffer.L(0, 1); // advance the data pointer past the 0
            break;

            // error response
          } else if (responseBuffer.N(0) == 1 || responseBuffer.N(0) == 2) {
            end = responseBuffer.b(IEngineBase.T);
            // The message is only taken once its terminating line feed has arrived; otherwise the
            // loop pumps again.
            if (end > 0) {
              string message = ByteBufferHelper.EV(responseBuffer.S(1, end));
              int code = responseBuffer.N(0) == 1 ? 1104 : 1103;
              responseBuffer.L(0, end+1);
              throw new SshException(code, message);
            }
          } else { // assumed that no status code is sent(they are optional)
            end = responseBuffer.b(IEngineBase.T);
            if (end > 0) {
              line = ByteBufferHelper.EV(responseBuffer.S(0, end));
              responseBuffer.L(0, end+1);
              break;
            }
          }
        }
      }

      // In drain mode one pass is made even after the channel closed, so a pending error message
      // can still surface.
      if (drain) {
        return line;
      }

      if ( !vh() ) {
        string message = "Encountered error while waiting for packet: server disconnected.";
        throw new SshException(1001, message);
      }
    }
    return line;
  }

  // Reads the next response line from the server without waiting for the next packet.
  private void CheckPendingResponse()
  {
    if (responseBuffer.t() > 0) {
      int end = -1;
      if (responseBuffer.N(0) == 0) { // there is a valid non-error response
        responseBuffer.L(0, 1); // advance the data pointer past the 0

        // error response
      } else if (responseBuffer.N(0) == 1 || responseBuffer.N(0) == 2) {
        end = responseBuffer.b(IEngineBase.T);
        if (end > 0) {
          string message = ByteBufferHelper.EV(responseBuffer.S(1, end));
          int code = responseBuffer.N(0) == 1 ? 1104 : 1103;
          responseBuffer.L(0, end+1);
          throw new SshException(code, message);
        }
      } else { // assumed that no status code is sent(they are optional)
        end = responseBuffer.b(IEngineBase.T);
        if (end > 0) {
          // Plain text lines are discarded here rather than returned.
          responseBuffer.L(0, end+1);
        }
      }
    }
  }

  // returns true to indicate that this item finished downloading fully
  // returns false to indicate that there are still more bytes to download
  private bool HandleError(SshException error, string localPath, string remoteName, string remoteDir, bool report)
  {
    // With report set, the error is raised as an event and true tells the caller to skip the item;
    // otherwise it is thrown.
    if (error != null) {
      if (report) {
        RaiseError(error.c(), error.G(), localPath, remoteName, remoteDir);
      } else {
        throw error;
      }
      return true;
    }
    return false;
  }

  // returns String representation of the date based on time
  private string FormatTime(int seconds)
  {
    // The argument is in seconds and is scaled to milliseconds for the formatter.
    return (new DateFormatter(seconds * 1000L)).c("MM/dd/yyyy HH:mm:ss");
  }

  // private method to set the modification time of 
  // files being received
  // true to get local file vars, false to set local file vars
  private void UpdateFileTimes(string path, bool read)
  {
    if (read) {
      // set time to none
      lastModifiedTime = lastAccessedTime = 0;

      // Without PreserveFileTime both times stay 0; with it and no local file (a stream upload),
      // the current time is sent.
      if (preserveFileTime) {
        // set the times to current local file time
        if (new LocalFileInfo(path).s()) {
          LocalFileInfo file = new LocalFileInfo(path);
          // times are in milliseconds, set in seconds
          lastModifiedTime = (int)(file.N() / 1000);
          // for our purposes, the modification and access times will be the same
          lastAccessedTime = lastModifiedTime;
        } else {
          // set time to the current time
          lastModifiedTime = (int)(new DateFormatter().Uk() / 1000);
          // for our purposes, the modification and access times will be the same
          lastAccessedTime = lastModifiedTime;
        }
      }
    } else {
      try {
        // Only the modification time is applied locally; the access time is parsed but not used
        // here.
        if (preserveFileTime) {
          // set the last modified time
          long modified = lastModifiedTime * 1000L;
          new LocalFileInfo(path).F(modified);
        }
      } catch(Exception) {
        // Failing to set the time is reported as error 1105 and does not stop the transfer.
        OnError(1105, "Failed to set the file time.(file:" + path + ")");
      }
    }
  }

  protected internal override void OnChannelData(ISubsystemHandler source, SftpPacket packet)
  {
    byte[] data = packet.W(); // get the packet data

    // if busy downloading a file
    if (currentAction == ActionDownload && receivingFile) {
      try {
        // Clamps each write to the bytes still owed for this file, so a packet that also carries
        // the next status byte never spills into the file. Example: fileSize 1000,
        // bytesTransferred 900, a packet of 300 bytes writes only 100.
        int count = (int)System.Math.Min(fileSize - bytesTransferred, data.Length);
        bytesTransferred += count;
        if (outputStream != null) {
          outputStream.J(data, 0, count);
        }

        data = ByteBufferHelper.T(data, 0, count);
        int percent = fileSize != 0 ? (int)(((double)bytesTransferred / (double)fileSize) * 100) : -1;

        RaiseTransferProgress(1, currentLocalPath, currentRemoteFile, currentRemotePath, bytesTransferred, percent, data);

        // Reaching the declared size ends file mode, and later bytes go back to the response
        // buffer for the next header.
        if (bytesTransferred >= fileSize) {
          receivingFile = false;
        }

        // unable to actually write to the stream, or something bad happened
      } catch (IOException e) {
        string message = "Cannot write LocalFile: " + SshException.Q(e);
        // The write failure is only recorded here; the download loop sees it on its next check and
        // reports or rethrows it.
        zq = new SshException(304, message);
        receivingFile = false;
      }
    } else {

      // otherwise just store the data that we have received on the
      // response stream
      if (data.Length > 0) {
        // Outside file mode every byte is a protocol line or status byte, which ReadResponseLine
        // consumes.
        responseBuffer.H(data);
      }
    }
  }
  
  // helper, checks for null or zero length strings
  private static bool IsEmpty(string value)
  {
    return value == null || !(value.Length > 0);
  }

  // helper, checks that a name sent by the server is a single path component
  private static bool IsValidEntryName(string name)
  {
    if (IsEmpty(name) || name.Equals(".") || name.Equals("..")) {
      return false;
    }
    // Checks '/' and '\\' as well as the local separator, since either one would split the name.
    return name.IndexOf('/') < 0 && name.IndexOf('\\') < 0 && name.IndexOf(PathSeparator) < 0;
  }

  // helper, used only for appending directories together
  private static string JoinPath(string basePath, ObjectList directories, char delimiter)
  {
    basePath = AppendDelimiter(basePath, delimiter);
    for (int index = 0; index < directories.m(); index++) {
      basePath = basePath + (string)directories.c(index) + delimiter;
    }
    return basePath;
  }

  // helper method that appends a trailing delimiter if necessary(for DIR uploads)
  private static string AppendDelimiter(string path, char delimiter)
  {
    if (IsEmpty(path)) {
      return "";
    }

    char last = path[path.Length-1];
    // Either separator counts as already present, whatever delimiter was asked for.
    if (last == PathSeparator || last == '/') {
      return path;
    }
    return path + delimiter;
  }

  // helper method that adds quotes around a string if it needs them
  private static string QuoteIfNeeded(string value)
  {
    if (IsEmpty(value)) {
      return value;
    }

    // A value already wrapped in quotes is left as it is.
    if (value[0] == '"' && value[value.Length-1] == '"') {
      return value;
    }

    // if it has neither spaces nor backslashes, then no quotes needed
    if (value.IndexOf(' ') < 0 && value.IndexOf('\\') < 0) {
      return value;
    }
    return "\"" + value + "\"";
  }

  // check a string to see if it is wildcard
  public static bool ContainsWildcard(string value)
  {
    for (int index = 0; index < value.Length; index++) {
      // Besides ? and *, '<' also counts as a wildcard character here.
      if (value[index] == '?' || value[index] == '*' || value[index] == '<') {
        return true;
      }
    }
    return false;
  }

  // helper method that returns the index of the last '/' or '\\' in a path(-1 if not found)
  private static int LastSeparatorIndex(string path)
  {
    int backslash = path.LastIndexOf('\\');
    int slash = path.LastIndexOf('/');
    if (backslash > slash) {
      slash = backslash;
    }
    return slash;
  }

  private static string GetDirectory(string path)
  {
    int index = LastSeparatorIndex(path);

    // A separator at index 0 keeps the root, for example "/x" gives "/".
    if (index == 0) {
      return ByteBufferHelper.C(path, 0, 1); // return back a lone slash

    } else if (index == -1) {
      return ""; // no slashes

      // reject the colon ':' after 'c' and the likes

    } else if (index > 1 && path[index-1] == ':') {
      return ByteBufferHelper.C(path, 0, index+1); // since upload expects a trailing '\\'

    }
    return ByteBufferHelper.C(path, 0, index);
  }

  /**
   * Returns the LocalFile name from a path
   */
  private static string GetFileName(string path)
  {
    int index = LastSeparatorIndex(path);

    if (index == -1) {
      return path; // just return the whole path
    }

    return ByteBufferHelper.m(path, index+1); // everything trailing the index(remove the delimiter)
  }
  
  protected internal override void OnChannelEofReceived(ISubsystemHandler source)
  {
    // EOF and close both end channelOpen, which stops the read and download loops.
    channelOpen = false;
  }

  protected internal override void OnChannelClosed(ISubsystemHandler source)
  {
    channelOpen = false;
  }

  public override void OnErrorMessage(int code, string description) {
    if (eventHost != null) {
      // This event is sent to FireConnected.
      eventHost.FireConnected(code, description);
    }
  }
  public override void OnConnectionStatus(string connectionEvent, int statusCode, string description, string extra) {
    if (eventHost != null) {
      eventHost.FireConnectionStatus(connectionEvent, statusCode, description);
    }
  }
  public override void OnLogMessage(int code, string description) {
    if (eventHost != null) {
      // This event is sent to FireDisconnected.
      eventHost.FireDisconnected(code, description);
    }
  }
  public void RaiseEndTransfer(int direction, string localPath, string remoteName, string remoteDir) {
    if (eventHost != null) {
      eventHost.FireEndTransfer(direction, localPath, remoteName, remoteDir);
    }
  }
  public override void OnError(int code, string description) {
    RaiseError(code, description, "", "", "");
  }
  public void RaiseError(int code, string description, string localPath, string remoteName, string remoteDir) {
    if (eventHost != null) {
      eventHost.FireError(code, description, localPath, remoteName, remoteDir);
    }
  }
  public void RaiseStartTransfer(int direction, string localPath, string remoteName, string remoteDir, string[] permissions) {
    if (eventHost != null) {
      eventHost.FireStartTransfer(direction, localPath, remoteName, remoteDir, permissions);
    }
  }
  public void RaiseTransferProgress(int direction, string localPath, string remoteName, string remoteDir, long bytes, int percent, byte[] text) {
    if (eventHost != null) {
      eventHost.FireTransfer(direction, localPath, remoteName, remoteDir, bytes, percent, text);
    }
  }
}
} // namespace
