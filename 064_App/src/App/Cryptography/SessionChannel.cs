/*
 * Base for session channels that carry a command, its line terminator and standard input, either
 * as text naming a file or as an in-memory stream. It also tracks the remote exit status and a
 * closed flag. OnOpen resets this state, and OnSessionChanged copies the command, terminator and
 * input text from another channel. The packet handlers pass incoming data to the connection's
 * output callbacks and record exit-status and exit-signal requests.
 */
using System;

namespace App.Cryptography
{
  internal class SessionChannel : TransferSession
  {
    private bool closed = false;
    private int exitStatus = 0;

    /// <summary>
    /// Running count of bytes sent from the input file, used by subclasses for progress logging.
    /// </summary>
    protected internal long BytesSent = 0L;

    private string commandText = "";
    private string lineTerminator = RuntimeConstants.LineFeed;

    /// <summary>
    /// Holds the error text from the last exit-signal request.
    /// </summary>
    private string errorMessage = "";
    protected internal string InputText = ""; 

    protected internal DataStream InputStream = null;

    public SessionChannel(string name) : base(name)
    {
    }

    // Resets the state of the Channel.
    public override void OnOpen()
    {
      closed = false;
      exitStatus = 0;
      this.BytesSent = 0L;
      StatusCode = 0;
      commandText = "";
      lineTerminator = RuntimeConstants.LineFeed;
      InputText = "";

      this.InputStream = null;
    }

    // Copies the state from another Channel to this one.
    public override void OnSessionChanged(TransferSession other)
    {
      // InputStream, the exit status and the closed flag are not copied.
      commandText = ((SessionChannel)other).commandText;
      lineTerminator = ((SessionChannel)other).lineTerminator;
      InputText = ((SessionChannel)other).InputText;
    }

    // Indicates that the channel received a close command from the remote side.
    public void SetClosed(bool value)
    {
      closed = value;
    }

    // LineSeparator
    public void SetLineTerminator(string value)
    {
      this.lineTerminator = value;
    }

    public void SetInputText(string value)
    {
      InputText = value;
    }

    public bool IsClosed()
    {
      return closed;
    }

    // The exit status as set by the remote host.
    public int GetExitStatus()
    {
      return exitStatus;
    }

    public string GetCommandText()
    {
      return this.commandText;
    }

    // LineSeparator
    public string GetLineTerminator()
    {
      return lineTerminator;
    }

    public string GetInputText()
    {
      return InputText;
    }

    public void SetCommandText(string command)
    {
      // Appends the current terminator unless the command is empty or already ends with it, so
      // SetLineTerminator must come first to take effect. Example: with terminator "\n", "ls"
      // becomes "ls\n" and "ls\n" stays unchanged.
      if (ByteBufferHelper.IsNullOrEmpty(command) || command.EndsWith(this.lineTerminator))
        this.commandText = command;
      else
        this.commandText = command + this.lineTerminator;
    }

    public void SetInputStream(byte[] data)
    {
      // Null clears the stream; otherwise the bytes are wrapped in a stream that ExecChannel reads
      // in chunks.
      if (null == data)
        this.InputStream = null;
      else
        this.InputStream = new MemoryInputStream(data);
    }

    public virtual void ReceiveData(byte[] data)
    {
      // Nothing is delivered while the channel has no connection.
      if (this.Connection != null)
        this.Connection.OnStderr(this.Tag, (ISubsystemHandler)this, data);
    }

    public virtual void ReceiveExtendedData(byte[] data)
    {
      if (this.Connection != null)
        this.Connection.OnStdout(this.Tag, (ISubsystemHandler)this, data);
    }

    public override void OnFinished()
    {
      this.closed = true;
      ThreadHelper.Notify(this.Context);
      this.Detach();
    }

    public override void OnFinishedWith(SftpPacket packet)
    {
      byte[] data = packet.ReadBytes();

      ReceiveExtendedData(data);
    }

    /// <summary>
    /// Only extended data type 1 is accepted. Any other type raises error 304 and its payload is
    /// left unread.
    /// </summary>
    public override void OnProgress(SftpPacket packet)
    {
      int dataType = packet.ReadInt32();

      if (1 == dataType)
      {
        byte[] data = packet.ReadBytes();

        this.ReceiveData(data);
      }
      else
      {
        this.Connection.RaiseError(this.Tag, 304, "Unexpected channel extended data type: " + dataType + ".");
      }
    }

    public override void OnResume(string request, SftpPacket packet, bool[] result)
    {
      // exit-status stores the remote exit code that GetExitStatus returns.
      if (request.Equals("exit-status"))
      {
        this.exitStatus = packet.ReadInt32();
      }
      else if (request.Equals("exit-signal"))
      {
        // The exit-signal fields are read in wire order, and only the error text is kept.
        packet.ReadString();   // signal
        packet.ReadBoolean();   // core
        this.errorMessage = packet.ReadText("UTF-8");   // error text
        packet.ReadString();   // language tag
      }
      else if (this.Connection.IsOpenSshCompatible() && request.Equals("keepalive@openssh.com"))
      {
        result[0] = false;
        return;
      }

      result[0] = true;
    }
  }
}
