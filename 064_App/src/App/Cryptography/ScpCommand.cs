/*
 * Runs one SCP transfer over an exec channel, either downloading or uploading, as a step machine
 * driven by repeated passes. BuildCommandLine composes the remote scp command from the settings,
 * and Attach opens the channel with it. ReceiveFiles and SendFiles then loop: StatusCode holds the
 * current step (0 to 5) between passes, and RetryCount holds the direction (1 receive, 2 send, 0
 * idle). Incoming packets reach OnFinishedWith, which writes file bytes straight to writeStream
 * while receivingData is set and otherwise appends protocol text to receiveBuffer for ReadResponse
 * and CheckServerStatus. Uploads are planned into sendQueue by ExpandDirectory and AddFile, and
 * then drained one entry at a time.
 */
using System;
using System.IO;
using App.Cryptography;

namespace App.Cryptography {
/// <summary>
/// The setters and getters are plain field accessors; per-file transfer state is reset by
/// ResetReceiveState, and OnOpen resets everything.
/// </summary>
internal sealed class ScpCommand : TransferSession {
  private bool overwrite = false;
  
  public void SetOverwrite(bool value) {
    overwrite = value;
  }

  private bool recursive = false;
  
  public void SetRecursive(bool value) {
    recursive = value;
  }

  /// <summary>
  /// Read only by ReceiveFiles: when several files are expected, a server reply mapped to code 1104
  /// is reported through RaiseError and the transfer goes on instead of throwing.
  /// </summary>
  private bool continueOnError = true;
  
  public void SetContinueOnError(bool value) {
    continueOnError = value;
  }

  private bool preserveTimestamps = false;
  
  public void SetPreserveTimestamps(bool value) {
    preserveTimestamps = value;
  }

  /// <summary>
  /// Set only after ReceiveFiles opens its own FileWriteStream, so the finish step closes that
  /// stream and leaves a caller's outputStream open.
  /// </summary>
  private bool closeLocalStream = false;
  
  /// <summary>
  /// While true during a download, OnFinishedWith treats incoming bytes as file content rather than
  /// protocol text; it clears once fileSize bytes have arrived or a write fails.
  /// </summary>
  private bool receivingData = false;
  
  /// <summary>
  /// SendFiles divides this by 20 to get the number of extra wait passes after a file header: the
  /// default 20 gives one, 60 gives three, and anything below 20 gives none.
  /// </summary>
  private int waitInterval = 20;
  
  public void SetWaitInterval(int value) {
    this.waitInterval = value;
  }

  /// <summary>
  /// Whole seconds, as FormatTime and UpdateFileTime show by converting with 1000; filled from a
  /// received T header, or from the local file before an upload.
  /// </summary>
  private int modTime = 0;
  
  private int accessTime = 0;
  
  /// <summary>
  /// Byte count of the current file; -1 means no file header has been taken yet.
  /// </summary>
  private long fileSize = -1;
  
  private long bytesTransferred = 0;
  
  private string commandLine = "";
  
  private string remoteDirectory = "";
  
  public void SetRemoteDirectory(string value) {
    remoteDirectory = value;
  }

  private string remoteFileName = "";
  
  public void SetRemoteFileName(string value) {
    remoteFileName = value;
  }

  private string localBasePath = "";
  
  public void SetLocalBasePath(string value) {
    localBasePath = value;
  }

  /// <summary>
  /// Permission text sent in each C header on upload; on download it is replaced by each received
  /// file's mode.
  /// </summary>
  private string fileMode = "0600";
  
  public void SetFileMode(string value) {
    fileMode = value;
  }

  /// <summary>
  /// Sent in each D header on upload; on download it is replaced by each received directory's mode.
  /// </summary>
  private string directoryMode = "0700";
  
  public void SetDirectoryMode(string value) {
    directoryMode = value;
  }

  private string localFile = "";
  
  private string currentFileName = "";
  
  private string currentRemotePath = "";
  
  private string response = "";
  
  private DataStream outputStream = null;
  
  public void SetOutputStream(DataStream value) {
    outputStream = value;
  }

  private DataStream inputStream = null;
  
  public void SetInputStream(DataStream value) {
    inputStream = value;
  }

  private DataStream writeStream = null;
  
  /// <summary>
  /// One zero byte, static and never written to, so every instance shares the same acknowledgement
  /// buffer.
  /// </summary>
  private static byte[] AckByte = new byte[1];
  
  /// <summary>
  /// Collects the non-file bytes from OnFinishedWith; ReadResponse and CheckServerStatus take
  /// replies from its front.
  /// </summary>
  private HashCalculator receiveBuffer = new HashCalculator();
  
  /// <summary>
  /// Names of the directories entered through received D headers; JoinPath appends them to the base
  /// paths to build the current local and remote locations.
  /// </summary>
  private ObjectList dirStack = new ObjectList();
  
  public ScpCommand(string name) : base(name) {
    // Do nothing
  }

  public bool IsOverwrite() {
    return overwrite;
  }

  public bool IsRecursive() {
    return recursive;
  }

  public bool IsContinueOnError() {
    return continueOnError;
  }

  public bool IsPreserveTimestamps() {
    return preserveTimestamps;
  }
  
  public int GetWaitInterval() {
    return waitInterval;
  }

  public string GetCommandLine() {
    return commandLine;
  }

  public string GetModTime() {
    return FormatTime(modTime); // To string
  }

  public string GetStatus() {
    return FormatTime(accessTime); // To string
  }

  public string GetRemoteDirectory() {
    return remoteDirectory;
  }

  public string GetRemoteFileName() {
    return remoteFileName;
  }

  public string GetLocalBasePath() {
    return localBasePath;
  }

  public string GetFileMode() {
    return fileMode;
  }

  public string GetDirectoryMode() {
    return directoryMode;
  }

  public DataStream IsCancelRequested() {
    return outputStream;
  }

  public DataStream GetInputStream() {
    return inputStream;
  }
  
  /// <summary>
  /// Example: with receive, preserveTimestamps on and recursive off, options become "-fp " and the
  /// command reads "scp -fp" followed by the remote directory and file name; a recursive upload
  /// gives "-tr ".
  /// </summary>
  public void BuildCommandLine(bool receive) {  
    string remotePath = EnsureTrailingSeparator(remoteDirectory, '/') + remoteFileName;
    string options = (receive ? "-f" : "-t") + (preserveTimestamps ? "p" : "");
    options += (recursive ? "r " : " ");
  
    // An upload of a wildcard pattern, or of a localBasePath that passes the same LocalFileInfo
    // check SendFiles uses to expand, targets only the remote directory, because each file then
    // brings its own name in its C header.
    if (!receive && inputStream == null && (HasWildcards(localBasePath) || new LocalFileInfo(localBasePath).E())) {
      remotePath = EnsureTrailingSeparator(GetDirectoryPart(remotePath), '/');
    }
  
    // GetCommandLine returns this value, and it stays empty until this method runs, so the method
    // must be called before Attach.
    commandLine = "scp " + options + QuoteIfNeeded(remotePath);
  }

  // Clear state and properties
  public override void OnOpen() {
    overwrite = false;
    recursive = false;
    continueOnError = true;
    preserveTimestamps = false;
    closeLocalStream = false;
    receivingData = false;
    waitInterval = 20;
    modTime = 0;
    accessTime = 0;
    fileSize = -1;
    bytesTransferred = 0;
  
    commandLine = "";
    remoteDirectory = "";
    remoteFileName = "";
    localBasePath = "";
    localFile = "";
    currentFileName = "";
    currentRemotePath = "";
    response = "";
    fileMode = "0600";
    directoryMode = "0700";
    outputStream = null;
    inputStream = null;
    writeStream = null;
  
    // New instances rather than cleared ones, so no bytes or directory names from an earlier
    // transfer survive.
    receiveBuffer = new HashCalculator();
    dirStack = new ObjectList();
  }

  /// <summary>
  /// Copies the configuration and the three stream references from another ScpCommand; the cast
  /// throws if source is a different TransferSession type, and per-file counters, times,
  /// receiveBuffer and dirStack are not copied.
  /// </summary>
  public override void OnSessionChanged(TransferSession source) {
    overwrite = ((ScpCommand) source).overwrite;
    recursive = ((ScpCommand) source).recursive;
    continueOnError = ((ScpCommand) source).continueOnError;
    preserveTimestamps = ((ScpCommand) source).preserveTimestamps;
    waitInterval = ((ScpCommand) source).waitInterval;
    commandLine = ((ScpCommand) source).commandLine;
    remoteDirectory = ((ScpCommand) source).remoteDirectory;
    remoteFileName = ((ScpCommand) source).remoteFileName;
    localBasePath = ((ScpCommand) source).localBasePath;
    directoryMode = ((ScpCommand) source).directoryMode;
    fileMode = ((ScpCommand) source).fileMode;
    outputStream = ((ScpCommand) source).outputStream;
    inputStream = ((ScpCommand) source).inputStream;
    writeStream = ((ScpCommand) source).writeStream;
  }

  public override void OnClosing() {
    // Continues the transfer that RetryCount records (1 download, 2 upload); with RetryCount 0
    // nothing happens.
    if (CancelRequested) {
      if (RetryCount == 1) {  // receiving
        ReceiveFiles();
      } else if (RetryCount == 2) {  // sending
        SendFiles();
      }
    }
  }

  public override void Attach(SecureTransferSession session) {
    base.Attach(session);
    // GetCommandLine is empty unless BuildCommandLine has run, and the exec request then carries
    // an empty command.
    Connection.OnDebugMessage("SCP command: " + GetCommandLine());
    session.StartChannelService(this, "exec", GetCommandLine());
  }

  /// <summary>
  /// Clears the per-file fields and sets StatusCode to 1 so the next pass waits for a header;
  /// dirStack, modTime and accessTime are kept, which lets the times from a T header reach the file
  /// that follows.
  /// </summary>
  private void ResetReceiveState() {
    closeLocalStream = false;
    receivingData = false;
    fileSize = -1;
    bytesTransferred = 0;
    localFile = "";
    currentFileName = "";
    currentRemotePath = "";
    response = "";
    StatusCode = 1;
  }
  
  /** <summary> Receives files from the server
      <returns> String</returns>
      </summary> */
  public string ReceiveFiles() {
    // Built the same way as in BuildCommandLine, so its directory part matches the path the server
    // was given.
    string remotePath = EnsureTrailingSeparator(remoteDirectory, '/') + remoteFileName;
    // Decides both error handling (report and skip instead of throw) and naming: with several
    // files each local target gets the received name appended.
    bool multiple = recursive || HasWildcards(remotePath);

    // RetryCount 0 marks a fresh start; a call that resumes an earlier transfer skips this setup
    // and continues from the saved StatusCode.
    if (RetryCount == 0) {
      dirStack.Clear();
      RetryCount = 1;
      Error = null;
      
      if (CancelRequested) {
        Tag = Connection.NextOperationId();
      }
  
      I(AckByte);  // send acknowledgement
    }
  
    while ((Connection == null || Connection.vh()) && !mK() && !Connection.GetLocalIdentification()) {
      // An Error stored by OnFinishedWith or by an earlier pass's catch ends the loop here, on the
      // pass after the failure.
      if (Error != null) {
        mu();
        while (!mK()) {
          Connection.qD();
        }
        break;
      }

      try {
        // A local copy lets one pass run several steps in a row: a header read at 1 can be decoded
        // at 2, the target opened at 3 and data awaited at 4, while setting step to -1 stops the
        // chain.
        int step = StatusCode;

        // Only the field moves to 1; the local step stays 0, so header reading begins on the next
        // pass.
        if (step == 0) {
          ResetReceiveState();
        }

        if (step == 1) {  // waiting for a header from the server
          try {
            response = ReadResponse(false);
          } catch (SshException ex) {
            // ReadResponse maps a status value of 1 to code 1104, so only that kind of reply is
            // skipped, and only when several files are expected.
            if (continueOnError && multiple && ex.c() == 1104) {
              if (Connection != null) Connection.RaiseError(Tag, ex.c(), ex.G());
            } else {
              throw new SshException(ex.c(), ex.G());
            }
          }

          if (ByteBufferHelper.EW(response)) {
            step = -1;
          } else if (mK()) {
            try {
              ReadResponse(true);
            } catch (SshException ex) {
              if (continueOnError && multiple && ex.c() == 1104) {
                Connection.RaiseError(Tag, ex.c(), ex.G());
              } else {
                throw new SshException(ex.c(), ex.G());
              }
            }
            step = -1;
          } else {
            // Both the field and the local step advance, so decoding runs in this same pass.
            StatusCode = 2;
            step = 2;
          }
        }

        if (step == 2) {  // decode the header
          step = -1;
          if (response.StartsWith("T")) {
            // Numeric tokens fill modTime and then accessTime; a token of 0 leaves a field at
            // zero, so the zero sub-second fields are passed over: "T100 0 200 0" gives modTime
            // 100 and accessTime 200, and tokens that do not parse are ignored.
            StringTokenizer tokens = new StringTokenizer(ByteBufferHelper.m(response, 1), " ", false);
            modTime = 0;
            accessTime = 0;
            while (tokens.K()) {
              string token = tokens.s();
              if (token.Trim().Length == 0) continue;
              try {
                if (modTime == 0) {
                  modTime = int.Parse(token);
                } else if (accessTime == 0) {
                  accessTime = int.Parse(token);
                } else {
                  break;
                }
              } catch (Exception) {}
            }
            I(AckByte);
            // The reset keeps modTime and accessTime for the C header that follows.
            ResetReceiveState();
          } else if (response.StartsWith("E")) {  // end of directory
            // Both paths are built from dirStack as it stands when the E header arrives, so the
            // end event names the directory being closed.
            currentRemotePath = JoinPath(GetDirectoryPart(remotePath), dirStack, '/');
            localFile = JoinPath(localBasePath, dirStack, LocalSeparator);
            Connection.OnEndTransfer(Tag, 1, localFile, "", currentRemotePath);
            dirStack.t(dirStack.m() - 1);
            I(AckByte);
            ResetReceiveState();
          } else {
            // SCP C and D headers carry a mode, a size and a name after the type letter, and each
            // IndexOf(' ') marks one boundary between them.
            string header = response.Trim();
            int space = header.IndexOf(' ');
            string mode = ByteBufferHelper.C(header, 1, space);
            header = ByteBufferHelper.m(header, space + 1);
            space = header.IndexOf(' ');
            long size = ByteBufferHelper.b(ByteBufferHelper.C(header, 0, space), 10);
            string name = ByteBufferHelper.m(header, space + 1);

            // Rejects empty, dot and dot-dot names and any name with a separator, so a received
            // name cannot add path levels to the local target; code 1103.
            if ((response.StartsWith("D") || response.StartsWith("C")) && !IsPlainEntryName(name)) {
              throw new SshException(1103, "SCP protocol error. Invalid file name: " + name);
            }

            if (response.StartsWith("D")) {  // beginning of directory
              dirStack.Add(name);
              currentRemotePath = JoinPath(GetDirectoryPart(remotePath), dirStack, '/');
              localFile = JoinPath(localBasePath, dirStack, LocalSeparator);
              // The received mode replaces directoryMode for the rest of the transfer.
              directoryMode = mode;
              Connection.OnStartTransfer(Tag, 1, localFile, "", currentRemotePath, new string[] {mode});
              new LocalFileInfo(localFile).Q();
              I(AckByte);
              ResetReceiveState();
            } else if (response.StartsWith("C")) {  // file
              currentRemotePath = JoinPath(GetDirectoryPart(remotePath), dirStack, '/');
              currentFileName = name;
              bool isDirectory = false;
              // For a single file the target is localBasePath itself, unless it passes the
              // LocalFileInfo check; then the name is appended. Example: base C:\dl, an empty
              // dirStack and a.txt give C:\dl\a.txt on a backslash system.
              if (!multiple) {
                localFile = localBasePath;
                isDirectory = new LocalFileInfo(localFile).E();
              }
              if (multiple || isDirectory) {
                localFile = JoinPath(localBasePath, dirStack, LocalSeparator) + currentFileName;
              }
              Connection.OnStartTransfer(Tag, 1, localFile, currentFileName, currentRemotePath, new string[] {mode});
              fileSize = size;
              fileMode = mode;

              if (!Connection.GetLocalIdentification()) {
                StatusCode = 3;
                step = 3;
              }
            } else {
              throw new SshException(1103, "SCP protocol error. " + ByteBufferHelper.m(response, 1));
            }
          }
        }

        if (step == 3) {  // open the local target
          step = -1;
          bool opened = true;
          // A caller-supplied outputStream takes precedence; received bytes then go to it and no
          // local file is opened.
          writeStream = outputStream;
          if (writeStream == null) {
            LocalFileInfo target = new LocalFileInfo(localFile);
            // Without overwrite, an existing target is refused: with several files the refusal is
            // reported and the file skipped, otherwise the exception ends this pass before the
            // lines below run.
            if (!overwrite && target.s()) {
              string message = "Cannot download file: LocalFile exists and Overwrite is set to false.";
              if (multiple) Connection.RaiseError(Tag, 1102, message);
              else throw new SshException(1102, message);
              // The server's C header is answered with an error line instead of the ready
              // acknowledgement, and the state returns to waiting for the next header.
              SendError(message);
              ResetReceiveState();
              opened = false;
            } else {
              try {
                writeStream = new FileWriteStream(localFile, !overwrite);
                closeLocalStream = true;
              } catch (IOException ex) {
                string message = "Cannot create file: " + SshException.Q(ex);
                if (multiple) Connection.RaiseError(Tag, 306, message);
                else throw new SshException(306, message);
                SendError(message);
                ResetReceiveState();
                opened = false;
              }
            }
          }

          if (opened) {
            // Set before the acknowledgement, so the packets the server sends in answer are
            // already taken as file data.
            receivingData = true;
            I(AckByte);  // ready for data
            StatusCode = 4;
            step = 4;
          }
        }

        // Each pass waits for packets while OnFinishedWith writes them; when receivingData clears
        // or an Error is stored, the file is acknowledged, the end event fires and the finish step
        // follows.
        if (step == 4) {  // data is being received
          Connection.qD();
          if (!Connection.vh()) {
            throw new SshException(1001, "Encountered error while waiting for packet: server disconnected.");
          }
          if (!receivingData || Error != null) {
            I(AckByte);
            Connection.OnEndTransfer(Tag, 1, localFile, currentFileName, currentRemotePath);
            StatusCode = 5;
          }
        }
      } catch (Exception ex) {
        // Every failure is turned into an SshException, reported, and sent to the finish step so
        // the stream is still flushed and closed; the stored Error then stops the loop on the next
        // pass.
        if (ex is SshException) Error = (SshException) ex;
        else Error = new SshException(ex);
        Connection.RaiseError(Tag, Error.c(), Error.G());
        StatusCode = 5;
      }
  
      if (StatusCode == 5) {
        // Taken under the same lock as the writes in OnFinishedWith, so a packet cannot be written
        // to a stream while it is being closed.
        lock (Context) {
          if (writeStream != null) {
            try {
              writeStream.w();
            } catch (IOException) {}
            if (closeLocalStream) {
              try {
                writeStream.k();
              } catch (IOException) {}
            }
            writeStream = null;
          }
        }
        // Writes modTime to the finished target; UpdateFileTime does this only when
        // preserveTimestamps is on.
        UpdateFileTime(localFile, false);
        StatusCode = 0;
      }

      // With CancelRequested each call runs one pass and returns, and later calls resume from
      // StatusCode; otherwise the loop runs until the transfer ends.
      if (CancelRequested) break;
    }
  
    bool async = CancelRequested;
    SshException error = Error;
  
    if (mK()) {
      if (outputStream != null && Connection != null && Connection.iY()) {
        try {
          outputStream.k();
        } catch (IOException) {}
      }
      // Back to 0 so the next call starts a fresh download.
      RetryCount = 0;
      if (async) {
        int code = (error != null ? error.c() : 0);
        string description = (error != null ? error.G() : "");
        Connection.OnDownloadComplete(Tag, code, description, localBasePath, remoteFileName, remoteDirectory);
      }
  
      Detach();
    }
  
    // When CancelRequested, errors are passed back through OnDownloadComplete; a plain call throws
    // them instead. Tag is assigned only on an async start, so a plain call returns its earlier
    // value.
    if (!async && error != null) throw error;
    return Tag;
  }
  
  /** <summary> Sends files to the server
      <returns> String</returns>
      </summary> */
  public string SendFiles() {
    // A null queue marks a fresh call; a call that resumes an earlier transfer skips planning and
    // keeps draining the existing queue.
    if (sendQueue == null) {
      string remotePath = EnsureTrailingSeparator(remoteDirectory, '/') + remoteFileName;
  
      bool expand = false;
      RetryCount = 2;
      Error = null;
  
      if (CancelRequested) {
        Tag = Connection.NextOperationId();
      }
  
      sendQueue = new ObjectList();
      // A stream upload is a single entry named after the file part of the remote path, with an
      // empty Label.
      if (inputStream != null) {  // upload from a stream
        ChannelSettings entry = new ChannelSettings();
        entry.Owner = inputStream;
        try {
          entry.MaxBytes = inputStream.x();
        } catch (IOException) {}
  
        UpdateFileTime("", true);
        entry.Label = "";
        entry.Description = GetFileNamePart(remotePath);
        entry.Path = GetDirectoryPart(remotePath);
        entry.IsReadOnly = Connection.iY();
        sendQueue.Add(entry);
  
      } else {
        // A wildcard localBasePath splits into the directory to list and the pattern to match; a
        // base that passes the LocalFileInfo check is listed with the default pattern *.
        string localDir = "";
        string pattern = "*";
        if (HasWildcards(localBasePath)) {
          expand = true;
          localDir = GetDirectoryPart(localBasePath);
          pattern = GetFileNamePart(localBasePath);
        } else {
          LocalFileInfo info = new LocalFileInfo(localBasePath);
          if (info.E()) {
            expand = true;
            localDir = localBasePath;
          }
        }
        if (expand) {
          // Each queued file brings its own name, so only the remote directory is kept.
          remotePath = GetDirectoryPart(remotePath); // remove file spec
          ExpandDirectory(pattern, localDir, remotePath);
        } else {
          AddFile(localBasePath, remotePath);
        }
      }
    }
  
    // An empty queue (nothing matched, or every file failed to open) goes straight to the shutdown
    // calls used after the last entry.
    if (sendQueue.m() == 0) {
      mu();
      while (!mK()) {
        Connection.qD();
      }
    }

    while (sendQueue.m() != 0 && !Connection.GetLocalIdentification()) {
      // Label - the local path of the file, empty when uploading from a stream
      // Description - the remote file name
      // Path - the remote directory
      ChannelSettings entry = (ChannelSettings) sendQueue.c(0);
  
      try {
        // Once any entry fails, each later entry rethrows the stored Error, so the rest of the
        // queue is reported and dropped one entry per pass.
        if (Error != null) throw Error;
  
        // As in ReceiveFiles, step 0 only moves the field to 1; the header goes out on the next
        // pass.
        int step = StatusCode;

        if (step == 0) {  // start of a new entry
          fileSize = entry.MaxBytes;
          bytesTransferred = 0;
          StatusCode = 1;
        }

        if (step == 1) {  // send the header
          step = -1;
          // Directory entries carry no data: a D header with size 0 opens the directory and an E
          // header closes it, and both go straight to the finish step.
          if (entry.EncodingName.Length > 0) {  // this is a directory event
            string header = "";
            if (entry.IsEnabled) {  // beginning of dir event
              string[] modes;
              modes = new string[] {directoryMode};
              Connection.OnStartTransfer(Tag, 0, entry.Label, "", entry.Description, modes);
  
              // Example: the default mode and a directory named logs give "D0700 0 logs" followed
              // by a line feed.
              header = "D" + modes[0] + " 0 " + entry.EncodingName + RuntimeConstants.LineFeed;
              I(ByteBufferHelper.EQ(header));
            } else {  // end of dir event
              header = "E" + RuntimeConstants.LineFeed;
              I(ByteBufferHelper.EQ(header));
              Connection.OnEndTransfer(Tag, 0, entry.Label, "", entry.Description);
            }
            StatusCode = 5;
          } else {
            // Loads modTime and accessTime from the local file before the T header uses them.
            UpdateFileTime(entry.Label, true);
            string[] modes = new string[] {fileMode};
            Connection.OnStartTransfer(Tag, 0, entry.Label, entry.Description, entry.Path, modes);
            if (preserveTimestamps) {
              // The sub-second fields are always sent as 0, matching how ReceiveFiles skips zero
              // tokens.
              string timeHeader = "T" + modTime + " 0 " + accessTime + " 0" + '\n';
              I(ByteBufferHelper.EQ(timeHeader));
              string timeReply = ReadResponse(false);
              if (!ByteBufferHelper.EW(timeReply)) throw new SshException(1103, "SCP protocol error. " + timeReply + ".");
            }
  
            // Example: fileMode 0600, 12 bytes and name a.txt give "C0600 12 a.txt" followed by a
            // line feed.
            string fileHeader = "C" + modes[0] + " " + entry.MaxBytes + " " + entry.Description + RuntimeConstants.LineFeed;
            I(ByteBufferHelper.EQ(fileHeader));
            string fileReply = ReadResponse(false);
            if (!ByteBufferHelper.EW(fileReply)) {
              throw new SshException(1103, "SCP protocol error. " + fileReply + ".");
            }
  
            // Wait flush
            for (int i = 0; i < waitInterval / 20; i++) {
              Connection.qD();
            }
            Connection.G(0);
  
            // Counting starts over for this file, and the data step runs in this same pass.
            bytesTransferred = 0;
            StatusCode = 4;
            step = 4;
          }
        }

        if (step == 4) {  // send the data
          if (!Connection.vh()) {
            string message = "Encountered error while waiting for packet: server disconnected.";
            throw new SshException(1001, message);
          }
  
          try {
            CheckServerStatus(); // this will throw if the server reported an error
          } catch (SshException ex) {
            throw new SshException(ex.c(), ex.G());
          }
  
          if (!Connection.GetLocalIdentification()) {
            // One read of up to 1024 bytes per pass, so each pass sends one chunk and fires one
            // progress event.
            byte[] buffer = new byte[1024];
            int read = 0;
            try {
              read = entry.Owner.h(buffer, 0, buffer.Length);
            } catch (Exception ex) {
              throw new SshException(ex);
            }

            if (read >= 0) {
              c(buffer, 0, read);
              Connection.G(0);
  
              bytesTransferred += read;
              if (bytesTransferred % 0x40000 == 0) {
                OnClosing();
              }
  
              // send it, fire progress...
              byte[] chunk = ByteBufferHelper.T(buffer, 0, read);
              // Percent is truncated: 512 of 2048 bytes gives 25; a zero fileSize gives -1 instead
              // of dividing by zero.
              int percent = (fileSize != 0 ? (int) ((double) bytesTransferred / (double) fileSize * 100) : -1);
                  
              Connection.OnTransferProgress(Tag, 0, entry.Label, entry.Description, entry.Path, bytesTransferred, percent, chunk);

              // When the total reaches the header's size, the data is acknowledged and the
              // server's reply is read before the entry is finished.
              if (bytesTransferred >= fileSize) {
                Connection.OnEndTransfer(Tag, 0, entry.Label, entry.Description, entry.Path);
                I(AckByte);  // Acknowledge
  
                ReadResponse(false); // Read Ack packet from server
                StatusCode = 5;
              }
            }
          }
        }
      } catch (Exception ex) {
        // Like the receive loop, every failure becomes an SshException, is reported, and sends the
        // entry to the finish step so its stream can still be closed.
        if (ex is SshException) Error = (SshException) ex;
        else Error = new SshException(ex);
        Connection.RaiseError(Tag, Error.c(), Error.G());
        StatusCode = 5;
      }
  
      if (StatusCode == 5) {
        // close stream
        if (entry.IsReadOnly) {
          try {
            entry.Owner.k();
          } catch (IOException) {}
        }
  
        // clean up
        sendQueue.t(0);
  
        if (sendQueue.m() == 0) {
          mu();
          while (!mK()) {
            Connection.qD();
          }
        }
  
        // ready for next file
        StatusCode = 0;
      }

      if (CancelRequested) break;
    }
  
    bool async = CancelRequested;
    SshException error = Error;
  
    if (mK()) {
      RetryCount = 0;
      // Null so the next call plans a fresh queue.
      sendQueue = null;
      if (async) {
        int code = (error != null ? error.c() : 0);
        string description = (error != null ? error.G() : "");
        Connection.OnUploadComplete(Tag, code, description, localBasePath, remoteFileName, remoteDirectory);
      }
  
      Detach();
    }
  
    if (!async && error != null) throw error;
    return Tag;
  }

  /// <summary>
  /// Upload plan in send order, one ChannelSettings per file or directory event; null between
  /// transfers.
  /// </summary>
  private ObjectList sendQueue = null;
  
  /** <summary>
       Recursively expands a local directory, queuing the files that match
       the pattern and, when recursive, the directory events. </summary> */
  private void ExpandDirectory(string pattern, string localDir, string remoteDir) {
    // An empty directory part stands for the current directory.
    bool isCurrent = (localDir.Equals(""));
    if (isCurrent) {
      localDir = ".";
    }
  
    LocalFileInfo directory = null;
    try {
      directory = new LocalFileInfo(localDir).G();
    } catch (IOException ex) {
      string message = "Cannot open LocalFile: " + SshException.Q(ex);
      Connection.RaiseError(Tag, 303, message);
    }

    // An open failure has already been reported as code 303, so the directory is skipped.
    if (directory == null) {
      return;
    }
  
    string[] names = directory.u();
    
    if (names == null) {
      return;
    }
    
    // Example: a directory a holding file x is queued as begin-a, x, end-a, so the server sees x
    // inside a; without recursive, subdirectories are passed over silently.
    for (int index = 0; index < names.Length; ++index) {
  
      string name = names[index];
      string localPath = EnsureTrailingSeparator(localDir, LocalSeparator) + name;
      string remotePath = EnsureTrailingSeparator(remoteDir, '/') + name;
  
      try {
        LocalFileInfo file = new LocalFileInfo(localPath);
        if (file.E()) {
          // recurse
          if (recursive) {
            // beginning dir event
            ChannelSettings entry = new ChannelSettings();
            entry.Label = localPath;
            entry.Description = remotePath;
            entry.EncodingName = name;
            entry.IsEnabled = true;
            sendQueue.Add(entry);
           
            ExpandDirectory(pattern, localPath, remotePath);
  
            // ending dir event
            entry = new ChannelSettings();
            entry.Label = localPath;
            entry.Description = remotePath;
            entry.EncodingName = name;
            entry.IsEnabled = false;
            sendQueue.Add(entry);            
          }
        } else {  // regular file
          // The third argument is true when the local separator is not '/'.
          if (PatternMatcher.w(name, pattern, LocalSeparator != '/')) {  // file name matches fileSpec
            AddFile(localPath, remotePath);
          }
        }
      } catch (SshException ex) {
        // A server disconnect (1001) ends the whole expansion; any other error is reported and
        // only that name is skipped.
        if (ex.c() == 1001) {  // server disconnect!
          throw ex;
        }
        Connection.RaiseError(Tag, ex.c(), ex.G());
      }
    }
  }

  /// <summary>
  /// A missing file (305) or one that cannot be opened (303) is reported and left out of the queue
  /// without stopping the upload.
  /// </summary>
  private void AddFile(string localPath, string remotePath) {
    LocalFileInfo info = new LocalFileInfo(localPath);
    if (!info.s()) {  // Ensure file exists
      Connection.RaiseError(Tag, 305, "Could not open file \"" + localPath + "\".");
      return;
    }
  
    DataStream stream = null;
    try {
      stream = new FileReadStream(localPath);
    } catch (IOException ex) {
      string message = "Cannot open LocalFile: " + SshException.Q(ex);
      Connection.RaiseError(Tag, 303, message);
      return;
    }
  
    ChannelSettings entry = new ChannelSettings();
    entry.Owner = stream;
    entry.Label = localPath;
    entry.Description = GetFileNamePart(remotePath);
    entry.Path = GetDirectoryPart(remotePath);
    entry.MaxBytes = info.j();
    // Marks the stream as owned, so SendFiles closes it when this entry finishes.
    entry.IsReadOnly = true;
  
    sendQueue.Add(entry);
  }

  // File Upload/Download utilities
  private void SendError(string message) {
    HashCalculator buffer = new HashCalculator();
    buffer.y(1);
    buffer.W(message);
    buffer.H(RuntimeConstants.LineFeedBytes);
    I(buffer.j());
  }

  /** <summary> Reads a reply line from the server, without the line mark
       <returns> String</returns>
      </summary> */
  private string ReadResponse(bool once) {

    // Replies are classified by the value at index 0 of receiveBuffer: 0 is consumed alone and
    // returns an empty line; 1 or 2 with a full line throws that text as 1104 or 1103; anything
    // else returns the line without its line feed.
    string line = "";
    // With once set, the body runs a single time and returns whatever was found, possibly empty,
    // instead of waiting.
    while (!mK() || once) {
      lock (Context) {
        Connection.qD();
        if (receiveBuffer.t() > 0) {
          int end = -1;
          if (receiveBuffer.N(0) == 0) {
            receiveBuffer.L(0, 1);
            break;
          } else if (receiveBuffer.N(0) == 1 || receiveBuffer.N(0) == 2) {
            end = receiveBuffer.b(RuntimeConstants.LineFeedBytes);
            // An incomplete error line stays in the buffer until its line feed arrives on a later
            // pass.
            if (end > 0) {
              string message = ByteBufferHelper.EV(receiveBuffer.S(1, end));
              int code = (receiveBuffer.N(0) == 1 ? 1104 : 1103);
              receiveBuffer.L(0, end + 1);
              throw new SshException(code, message);
            }
          } else {
            end = receiveBuffer.b(RuntimeConstants.LineFeedBytes);
            if (end > 0) {
              line = ByteBufferHelper.EV(receiveBuffer.S(0, end));
              receiveBuffer.L(0, end + 1);
              break;
            }
          }
        }
      }
  
      if (once) return line;
  
      // Checked after each wait, so a lost connection ends the wait with code 1001 rather than
      // looping forever.
      if (Connection != null && !Connection.vh()) {
        throw new SshException(1001, "Encountered error while waiting for packet: server disconnected.");
      }
    }
  
    return line;
  }

  private void CheckServerStatus() {
    // A non-waiting form of ReadResponse used during upload: error replies still throw, but other
    // complete lines are discarded, and an incomplete line is left for a later call.
    if (receiveBuffer.t() > 0) {
      int end = -1;
      if (receiveBuffer.N(0) == 0) {
        receiveBuffer.L(0, 1);
      } else if (receiveBuffer.N(0) == 1 || receiveBuffer.N(0) == 2) {
        end = receiveBuffer.b(RuntimeConstants.LineFeedBytes);
        if (end > 0) {
          string message = ByteBufferHelper.EV(receiveBuffer.S(1, end));
          int code = (receiveBuffer.N(0) == 1 ? 1104 : 1103);
          receiveBuffer.L(0, end + 1);
          throw new SshException(code, message);
        }
      } else {
        end = receiveBuffer.b(RuntimeConstants.LineFeedBytes);
        if (end > 0) {
          receiveBuffer.L(0, end + 1);
        }
      }
    }
  }

  private void UpdateFileTime(string path, bool read) {
    // With read, the times are zeroed and, only when preserveTimestamps is on, set in seconds from
    // the local file or from DateFormatter when the check on path fails; accessTime is always set
    // equal to modTime.
    if (read) {
      modTime = 0;
      accessTime = 0;
      // retrieve file last modified date
      if (preserveTimestamps) {
        if (new LocalFileInfo(path).s()) {
          LocalFileInfo info = new LocalFileInfo(path);
          modTime = (int) (info.N() / 1000);
          accessTime = modTime;
        } else {
          modTime = (int) (new DateFormatter().Uk() / 1000);
          accessTime = modTime;
        }
      }
    } else {
      try {
        if (preserveTimestamps) {
          // The long literal keeps the product from overflowing: 2,000,000,000 seconds times 1000
          // exceeds int.MaxValue.
          long time = modTime * 1000L;
          new LocalFileInfo(path).F(time);
        }
      } catch (Exception) {
        Connection.RaiseError(Tag, 1105, "Failed to set the file time.(file:" + path + ")");
        // Does not throw an exception, since the destination file is already correctly open.
      }
    }
  }

  // Event handlers
  public override void OnFinishedWith(SftpPacket packet) {
    byte[] data = packet.W();
    // During a download with a file open, the bytes are file content; everything else is protocol
    // text for ReadResponse.
    if (RetryCount == 1 && receivingData) {
  
      try {
        // Clipped to the bytes still expected: with fileSize 1000, 900 done and a 300-byte packet,
        // count is 100. The long result never exceeds data.Length, so the int cast is lossless.
        int count = (int) Math.Min(fileSize - bytesTransferred, data.Length);
        bytesTransferred += count;
        
        // Shares the lock that the finish step in ReceiveFiles uses to close writeStream.
        lock (Context) {
          if (writeStream != null) writeStream.J(data, 0, count);
        }
  
        data = ByteBufferHelper.T(data, 0, count);
        int percent = (fileSize != 0 ? (int) ((double) bytesTransferred / (double) fileSize * 100) : -1);
        Connection.OnTransferProgress(Tag, 1, localFile, currentFileName, currentRemotePath, bytesTransferred, percent, data);
        // Clearing receivingData is the signal that the data step in ReceiveFiles waits for.
        if (!(bytesTransferred < fileSize)) {
          receivingData = false;
        }
      } catch (IOException ex) {
        string message = "Cannot write LocalFile: " + SshException.Q(ex);
        // Reported and also stored as Error, which ends the data step and then the receive loop.
        Connection.RaiseError(Tag, 304, message);
        Error = new SshException(304, message);
        receivingData = false;
      }
    } else {
      if (data.Length > 0) {
        receiveBuffer.H(data);
      }
    }
  }

  private string FormatTime(int seconds) {  // To string
    // Seconds are widened to long before the multiply, so large values do not overflow int.
    return (new DateFormatter((long) seconds * 1000L)).c("MM/dd/yyyy HH:mm:ss");
  }

  // Path separator methods
  private static string JoinPath(string path, ObjectList parts, char separator) {
    // Example: C:\dl with parts a and b and a backslash gives C:\dl\a\b\, always ending in the
    // separator.
    path = EnsureTrailingSeparator(path, separator);
    for (int i = 0; i < parts.m(); i++) {
      path += (string) parts.c(i) + separator;
    }
    return path;
  }

  private static string EnsureTrailingSeparator(string path, char separator) {
    if (ByteBufferHelper.EW(path)) return "";
    char last = path[path.Length - 1];
    // Either separator counts as an existing end, so a local path already ending in '/' is left
    // unchanged on a backslash system.
    if (last == LocalSeparator || last == '/') return path;
    return path + separator;
  }

  // A received entry name must be a single path component
  private static bool IsPlainEntryName(string name) {
    if (ByteBufferHelper.EW(name) || name == "." || name == "..") return false;
    return name.IndexOf('/') < 0 && name.IndexOf('\\') < 0 && name.IndexOf(LocalSeparator) < 0;
  }

  // Wrap a string with double-quotes, if necessary
  private static string QuoteIfNeeded(string value) {
    if (ByteBufferHelper.EW(value)) return value;
    if (value[0] == '"' && value[value.Length - 1] == '"') return value;
    // Example: /my files/a becomes "/my files/a", and a value already wrapped in quotes is
    // returned as it is.
    if (!(value.IndexOf(' ') < 0) || !(value.IndexOf('\\') < 0)) {
      return "\"" + value + "\"";
    }
    return value;
  }

  // Checks for wildcards
  private static bool HasWildcards(string path) {
    for (int i = 0; i < path.Length; i++) {
      switch (path[i]) {
      case '?':
      case '*':
      // '<' counts as a wildcard here, alongside '?' and '*'.
      case '<':
        return true;
      }
    }
    return false;
  }

  private static int LastSeparatorIndex(string path) {
    // The later of the two separators wins: for a/b\c the index is 3, and -1 means neither is
    // present.
    int backslash = path.LastIndexOf('\\');
    int slash = path.LastIndexOf('/');
    if (backslash > slash) slash = backslash;
    return slash;
  }

  private static string GetDirectoryPart(string path) {
    int index = LastSeparatorIndex(path);
    // Keeps the separator for a root such as /x and after a drive colon such as C:\x, and drops it
    // otherwise; a path with no separator has an empty directory part.
    if (index == 0) return ByteBufferHelper.C(path, 0, 1);
    if (index == -1) return "";
    if (index > 1 && path[index - 1] == ':') return ByteBufferHelper.C(path, 0, index + 1);
    return ByteBufferHelper.C(path, 0, index);
  }

  private static string GetFileNamePart(string path) {
    int index = LastSeparatorIndex(path);
    // A path with no separator is all file name.
    if (index == -1) {
      return path;
    }
    return ByteBufferHelper.m(path, index + 1);
  }

  /// <summary>
  /// Static, so it is read once when the class is initialised.
  /// </summary>
  private static char LocalSeparator = LocalFileInfo.Z();
}

}
