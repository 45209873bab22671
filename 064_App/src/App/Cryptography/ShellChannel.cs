/*
 * Runs an interactive shell over a session channel, optionally with a pseudo-terminal, and scripts
 * it by matching received output against expected byte suffixes or a pattern and answering with
 * preset responses. The setters configure the channel before Attach; OnOpen restores the defaults,
 * and OnSessionChanged copies the settings from another ShellChannel. Attach opens the pty and the
 * shell service, then, when a final expect or pattern is set, pumps connection events until output
 * matching marks the channel closed. Incoming packets pass through OnFinishedWith or OnProgress,
 * are filtered by the optional input encoder, and reach ReceiveExtendedData, which does the
 * matching, or ReceiveData. RunExpectLoop drives a command through the StatusCode states 0, 2 and
 * 3.
 */
using System;

namespace App.Cryptography
{
  internal sealed class ShellChannel : SessionChannel
  {
    /// <summary>
    /// When true, Attach requests a pty before starting the shell; when false, no pty request is
    /// made.
    /// </summary>
    private bool echoInput = true;
    private bool crLfMode = false;
    private int terminalWidth = 80;
    private int terminalHeight = 24;

    private byte[] terminalModes = RuntimeConstants.EmptyBytes;
    /// <summary>
    /// Paired with firstResponse: when the buffered output ends with these bytes, firstResponse is
    /// sent.
    /// </summary>
    private byte[] firstExpect = RuntimeConstants.EmptyBytes;

    private byte[] firstResponse = RuntimeConstants.EmptyBytes;
    /// <summary>
    /// Paired with secondResponse; it is checked only when firstExpect did not match.
    /// </summary>
    private byte[] secondExpect = RuntimeConstants.EmptyBytes;

    private byte[] secondResponse = RuntimeConstants.EmptyBytes;
    /// <summary>
    /// Either a non-empty finalExpect or a non-empty expectPattern switches on expect handling in
    /// Attach, RunExpectLoop and ReceiveExtendedData.
    /// </summary>
    private byte[] finalExpect = RuntimeConstants.EmptyBytes;

    private string terminalType = "vt100";
    private string expectPattern = "";

    /// <summary>
    /// Accumulates received data so that expect checks can look at the output across several
    /// packets.
    /// </summary>
    private HashCalculator expectBuffer = new HashCalculator();

    private TerminalInputFilter inputEncoder = null;

    public ShellChannel(string name)
      : base(name) 
    {
    }

    public void SetEchoInput(bool value)
    {
      this.echoInput = value;
    }

    public void SetCrLfMode(bool value)
    {
      this.crLfMode = value;
    }

    public void SetTerminalWidth(int value)
    {
      this.terminalWidth = value;
    }

    public void SetTerminalHeight(int value)
    {
      this.terminalHeight = value;
    }

    public void SetTerminalModes(byte[] value)
    {
      this.terminalModes = value;
    }

    public void SetFirstExpect(byte[] value)
    {
      this.firstExpect = value;
    }

    public void SetFirstResponse(byte[] value)
    {
      this.firstResponse = value;
    }

    /// <summary>
    /// Stores the value as the second expect bytes.
    /// </summary>
    public void SetInputStream(byte[] value)
    {
      this.secondExpect = value;
    }

    public void SetSecondResponse(byte[] value)
    {
      this.secondResponse = value;
    }

    public void SetFinalExpect(byte[] value)
    {
      this.finalExpect = value;
    }

    public void SetTerminalType(string value)
    {
      this.terminalType = value;
    }

    public void SetExpectPattern(string value)
    {
      this.expectPattern = value;
    }

    public bool GetEchoInput()
    {
      return echoInput;
    }

    public bool GetCrLfMode()
    {
      return crLfMode;
    }

    public int GetTerminalWidth()
    {
      return terminalWidth;
    }

    public int GetTerminalHeight()
    {
      return terminalHeight;
    }

    /// <summary>
    /// Returns the terminal-modes bytes.
    /// </summary>
    public byte[] Detach()
    {
      return terminalModes;
    }

    public byte[] GetFirstExpect()
    {
      return firstExpect;
    }

    /// <summary>
    /// Returns the first response bytes.
    /// </summary>
    public byte[] GetExitStatus()
    {
      return firstResponse;
    }

    public byte[] GetSecondExpect()
    {
      return secondExpect;
    }

    public byte[] GetSecondResponse()
    {
      return secondResponse;
    }

    public byte[] GetFinalExpect()
    {
      return finalExpect;
    }

    /// <summary>
    /// Returns the terminal type string.
    /// </summary>
    public string GetStatus()
    {
      return terminalType;
    }

    public string GetExpectPattern()
    {
      return expectPattern;
    }

    public HashCalculator GetExpectBuffer()
    {
      return expectBuffer;
    }

    public void SetInputEncoder(TerminalInputFilter value)
    {
      inputEncoder = value;
    }

    public TerminalInputFilter GetInputEncoder()
    {
      return inputEncoder;
    }

    /// <summary>
    /// Puts every setting back to the same defaults as the field initializers and empties the
    /// expect buffer before the base open runs, so no script from an earlier use carries over.
    /// </summary>
    public override void OnOpen()
    {
      echoInput = true;
      crLfMode = false;
      terminalWidth = 80;
      terminalHeight = 24;

      terminalModes = RuntimeConstants.EmptyBytes;
      firstExpect = RuntimeConstants.EmptyBytes;

      firstResponse = RuntimeConstants.EmptyBytes;
      secondExpect = RuntimeConstants.EmptyBytes;

      secondResponse = RuntimeConstants.EmptyBytes;
      finalExpect = RuntimeConstants.EmptyBytes;

      terminalType = "vt100";
      expectPattern = "";

      expectBuffer.Reset();

      base.OnOpen();
    }

    public override void Attach(SecureTransferSession session)
    {
      base.Attach(session);

      // The terminal modes are passed as text converted from the stored bytes.
      if (echoInput)
        session.OpenPtyChannel(this, terminalType, terminalWidth, terminalHeight, crLfMode, ByteBufferHelper.ToText(terminalModes));

      session.StartChannelService(this, "shell", null);

      // Blocks the caller until ReceiveExtendedData sees the final expect or pattern and marks the
      // channel closed.
      if (finalExpect.Length > 0 || (expectPattern != null && expectPattern.Length > 0))
        while (!IsClosed())
          this.Connection.ProcessEvents();

      // Clears the closed flag set by the matching, so the channel stays usable, and leaves
      // StatusCode at 0 for the next RunExpectLoop.
      this.SetClosed(false);
      this.GetExpectBuffer().Reset();

      this.StatusCode = 0;
    }

    public override void OnSessionChanged(TransferSession other)
    {
      // The cast throws if the other session is not a ShellChannel. The array fields below are
      // shared by reference, not copied.
      ShellChannel source = (ShellChannel)other;

      echoInput = source.echoInput;
      crLfMode = source.crLfMode;
      terminalWidth = source.terminalWidth;
      terminalHeight = source.terminalHeight;

      terminalModes = source.terminalModes;
      firstExpect = source.firstExpect;

      firstResponse = source.firstResponse;
      secondExpect = source.secondExpect;

      secondResponse = source.secondResponse;
      finalExpect = source.finalExpect;

      terminalType = source.terminalType;
      expectPattern = source.expectPattern;

      expectBuffer = source.expectBuffer;
      inputEncoder = source.inputEncoder;

      base.OnSessionChanged(other);
    }

    public override void OnClosing()
    {
      // Only a cancelled run finishes its state machine here, for example by reporting completion
      // through OnExecuteComplete.
      if (this.CancelRequested)
        this.RunExpectLoop();
    }

    /// <summary>
    /// Trace without cancellation for command "ls" and no expect: state 0 sends the bytes and moves
    /// to 2, state 2 moves to 3, state 3 resets to 0 and the loop ends, returning Tag. Under
    /// cancellation the loop exits after each step and keeps StatusCode, so a later call resumes at
    /// the same state.
    /// </summary>
    public string RunExpectLoop()
    {
      while (true)
      {
        try
        {
          switch (this.StatusCode)
          {
            case 0:
              {
                // An empty command leaves the state at 0 under cancellation; without cancellation
                // the run ends with nothing sent.
                if (ByteBufferHelper.IsNullOrEmpty(this.GetCommandText()))
                {
                  if (!this.CancelRequested)
                    this.StatusCode = 3;
                  break;
                }

                // A cancelled run gets a fresh operation id, which is later passed to
                // OnExecuteComplete and RaiseError.
                if (this.CancelRequested)
                  base.Tag = this.Connection.NextOperationId();

                byte[] command = ByteBufferHelper.ToBytes(this.GetCommandText());

                this.SendData(command, 0, command.Length);

                this.StatusCode = 2;
                break;
              }

            case 2:
              {
                // Under cancellation only one batch of events is processed per call; the state
                // stays 2 until the channel is seen as closed.
                if (this.finalExpect.Length > 0 || (expectPattern != null && expectPattern.Length > 0))
                {
                  do
                  {
                    this.Connection.ProcessEvents();
                  } while (!this.CancelRequested && !this.IsClosed());

                  if (this.IsClosed())
                    this.StatusCode = 3;
                }
                else
                {
                  this.StatusCode = 3;
                }
                
                break;
              }
          }
        }
        catch (Exception e)
        {
          // Any failure is wrapped as an SshException, reported and moved to the final state, so
          // the loop still ends.
          Error = (e is SshException) ? ((SshException)e) : new SshException(e);

          this.Connection.RaiseError(base.Tag, Error.GetCode(), Error.GetDescription());

          this.StatusCode = 3;
        }

        if (3 == this.StatusCode)
        {
          if (this.CancelRequested)
          {
            // Completion is reported with the stored error's code and description, or 0 and an
            // empty message when there is no error.
            int code = (Error != null) ? Error.GetCode() : 0;
            string message = (Error != null) ? Error.GetDescription() : "";
            
            this.Connection.OnExecuteComplete(base.Tag, code, message, base.GetExitStatus());
            base.SetCommandText("");
          }

          this.StatusCode = 0;
          break;
        }

        if (this.CancelRequested)
          break;
      }

      // Only a run that is not cancelled rethrows the stored error to its caller.
      if (!this.CancelRequested && Error != null)
        throw Error;

      return base.Tag;
    }

    public override void ReceiveData(byte[] data)
    {
      // Plain data is handed to the connection's OnStderr callback, tagged with this run's id.
      if (this.Connection != null)
        this.Connection.OnStderr(base.Tag, (ISubsystemHandler)this, data);
    }

    public override void ReceiveExtendedData(byte[] data)
    {
      base.ReceiveExtendedData(data);

      if (this.finalExpect.Length > 0 || (expectPattern != null && expectPattern.Length > 0))
      {
        expectBuffer.Append(data);

        // The first pair wins when both expects match, and at most one response is sent per
        // packet.
        if (this.EndsWithExpect(expectBuffer.GetBuffer(), this.firstExpect))
        {
          this.SendBytes(this.AppendLineTerminator(firstResponse));
        }
        else if (this.EndsWithExpect(expectBuffer.GetBuffer(), secondExpect))
        {
          this.SendBytes(this.AppendLineTerminator(secondResponse));
        }
        else
        {
          // The closed flag is set to false as well as true here, so a match is only kept until
          // the next packet that does not match.
          this.SetClosed(this.EndsWithExpect(expectBuffer.GetBuffer(), finalExpect) || this.MatchesPattern(expectBuffer.GetBuffer(), expectPattern));
        }

        expectBuffer.Consume(data);
      }
    }

    public override void OnFinishedWith(SftpPacket packet)
    {
      byte[] data = packet.ReadBytes();

      if (inputEncoder != null)
        data = inputEncoder.Filter(data);

      ReceiveExtendedData(data);
    }

    public override void OnProgress(SftpPacket packet)
    {
      int dataType = packet.ReadInt32();

      if (1 == dataType)
      {
        byte[] data = packet.ReadBytes();
        
        if (inputEncoder != null)
          data = inputEncoder.Filter(data);

        this.ReceiveData(data);
      }
      else
      {
        // Any data type other than 1 is reported as error 304 and its payload is not read.
        this.Connection.RaiseError(base.Tag, 304, "Unexpected channel extended data type: " + dataType + ".");
      }
    }

    /// <summary>
    /// Adds the line terminator only when it is missing, e.g. "yes" gets it appended, while "yes"
    /// followed by the terminator is sent unchanged.
    /// </summary>
    private byte[] AppendLineTerminator(byte[] response)
    {
      string text = ByteBufferHelper.ToText(response);

      if (!text.EndsWith(GetLineTerminator()))
        text += GetLineTerminator();

      return ByteBufferHelper.ToBytes(text);
    }

    private bool EndsWithExpect(byte[] buffer, byte[] expect)
    {
      // An empty expect never matches, so unset expects cannot fire.
      if (expect.Length <= 0)
        return false;

      bool result = HashCalculator.EndsWith(buffer, expect);

      if (!result)
      {    
        int length = buffer.Length;

        while (length > 0 && 0x20 == buffer[length - 1])
          length--;

        // Retries only if trailing space bytes were stripped and something is left, e.g. a 7-byte
        // buffer ending in two 0x20 bytes is checked again on its first 5 bytes; a buffer of only
        // spaces is not retried.
        if (length > 0 && length < buffer.Length)
        {
          byte[] trimmed = new byte[length];

          ArrayHelper.Copy(buffer, 0, trimmed, 0, length);

          result = HashCalculator.EndsWith(trimmed, expect);
        }
      }

      return result;
    }

    private bool MatchesPattern(byte[] buffer, string pattern)
    {
      if (pattern != null && pattern.Length > 0)
      {
        // A new matcher is built on every call, using the received buffer converted to text.
        PatternMatcher matcher = new PatternMatcher(pattern, 2);

        return matcher.IsMatch(ByteBufferHelper.ToText(buffer));
      }

      return false;
    }
  }
}
