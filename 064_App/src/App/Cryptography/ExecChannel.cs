/*
 * Runs one remote command over an "exec" channel and feeds it standard input. Attach starts the
 * service with the command text, then GetCommandText drives a StatusCode state machine: 0
 * prepares, 1 sends InputStream in chunks and opens the file named by InputText, 2 sends that
 * file, and 3 sends EOF and may wait for the remote side to close. When CancelRequested is set,
 * each call does one pass and returns, and OnClosing and OnFinished carry the run on and report
 * it. Otherwise one call runs to the end and throws any recorded error. WaitForExit and OnFinished
 * share the closed flag that ends the wait.
 */
using System;
using System.IO;

namespace App.Cryptography
{
  internal sealed class ExecChannel : SessionChannel
  {
    /// <summary>
    /// File named by InputText, open while state 2 streams it; null when no file is being sent.
    /// </summary>
    private FileReadStream inputFile = null;

    public ExecChannel(string name) : base(name)
    {
    }

    public override void OnOpen()
    {
      base.OnOpen();
    }

    /// <summary>
    /// base.GetCommandText() returns the stored command string, not this class's state machine of
    /// the same name. Closed is cleared and StatusCode set to 0 so WaitForExit waits for a fresh
    /// remote close and the next GetCommandText call starts at the first state.
    /// </summary>
    public override void Attach(SecureTransferSession session)
    {
      base.Attach(session);

      session.StartChannelService(this, "exec", base.GetCommandText());

      this.SetClosed(false);

      base.StatusCode = 0;
    }

    public override void OnSessionChanged(TransferSession other)
    {
      base.OnSessionChanged(other);
    }

    /// <summary>
    /// Continues a run already in progress (StatusCode not 0) one pass per call when
    /// CancelRequested is set.
    /// </summary>
    public override void OnClosing()
    {
      if (this.CancelRequested && base.StatusCode != 0)
        this.GetCommandText();
    }

    /// <summary>
    /// Returns base.Tag, which is assigned a new operation id only when CancelRequested is set.
    /// </summary>
    public string GetCommandText()
    {
      while (true)
      {
        try
        {
          // On re-entry after a failure, the stored error is rethrown so the catch below reports
          // it and moves to state 3.
          if (base.StatusCode != 0 && base.Error != null)
            throw base.Error;

          switch (base.StatusCode)
          {
            case 0:
              {
                base.Error = null;

                if (this.CancelRequested)
                  base.Tag = this.Connection.NextOperationId();

                base.StatusCode = 1;
                // goto default only leaves the switch. The outer loop then enters state 1 on the
                // next pass, or returns first when CancelRequested is set.
                goto default;
              }

            case 1:
              {
                if (this.InputStream != null)
                {
                  try
                  {
                    int count = 0;
                    byte[] buffer = new byte[16384];

                    // Sends one chunk of at most 16384 bytes per pass, and the state stays 1 until
                    // Read returns 0. Example: a 40000-byte stream goes out as 16384, 16384 and
                    // 7232 bytes over three passes, and the fourth pass moves on.
                    if ((count = this.InputStream.Read(buffer, 0, buffer.Length)) > 0)
                    {
                      this.SendData(buffer, 0, count);
                      break;
                    }
                  }
                  catch (IOException e)
                  {
                    throw new SshException(305, "Could not send std in to executing command: " + SshException.FormatMessage(e));
                  }
                }

                // Once the stream is exhausted or absent, a non-empty InputText is opened as a
                // file and BytesSent restarts at 0 for its progress log.
                if (!ByteBufferHelper.IsNullOrEmpty(this.GetInputText()))
                {
                  try
                  {
                    this.inputFile = new FileReadStream(this.GetInputText());
                    this.Connection.LogInfo("[StdInFile] Start sending \"" + base.InputText + "\".");

                    this.BytesSent = 0L;
                  }
                  catch (Exception e)
                  {
                    throw new SshException(305, "An I/O exception has occurred: " + SshException.FormatMessage(e));
                  }
                }

                base.StatusCode = 2;
                goto case 2;
              }

            case 2:
              {
                if (this.inputFile != null)
                {
                  try
                  {
                    int count = 0;
                    byte[] buffer = new byte[16384];
                    
                    // Uses the same chunking as state 1, and BytesSent accumulates so each log
                    // line shows the running total.
                    if ((count = this.inputFile.Read(buffer, 0, buffer.Length)) > 0)
                    {
                      this.SendData(buffer, 0, count);

                      this.BytesSent += count;
                      this.Connection.LogInfo("[StdInFile] " + this.BytesSent + " bytes sent for \"" + base.InputText + "\".");
                      break;
                    }
                    else
                    {
                      this.Connection.LogInfo("[StdInFile] Finish sending \"" + base.InputText + "\".");
                    }
                  }
                  catch (IOException e)
                  {
                    throw new SshException(305, "An I/O exception has occurred: " + SshException.FormatMessage(e));
                  }

                  // Reached only at end of file; close failures are discarded because all data was
                  // already sent.
                  try {
                    this.inputFile.Close();
                  } catch (Exception) {
                      // discard
                  }

                  this.inputFile = null;
                }

                // Clearing InputText stops a later run from sending the same file again.
                base.InputText = "";

                base.StatusCode = 3;

                goto default;
              }

            default:
              break;
          }

        } catch (Exception e)
        {
          // Any exception from closing, including when no file is open, is discarded, so the
          // original error is the one recorded and raised.
          try {
            this.inputFile.Close();
          } catch (Exception) {
              // discard
          }

          this.inputFile = null;
          // Errors that are not SshException are wrapped, so Error always holds an SshException
          // with a code for RaiseError.
          base.Error = (e is SshException) ? ((SshException)e) : new SshException(e);

          this.Connection.RaiseError(base.Tag, base.Error.GetCode(), base.Error.GetDescription());

          base.StatusCode = 3;
        }

        // State 3 is reached after success or after an error. EOF tells the remote command that
        // input is complete, and the wait for exit runs only when a positive timeout is
        // configured.
        if (3 == base.StatusCode)
        {
          this.SendEof();

          if (((ITimeoutSettings)this.GetTimeoutSettings()).GetTimeout() > 0)
            this.WaitForExit();

          base.StatusCode = 0;
          break;
        }

        // In step mode the method returns after each pass and keeps StatusCode for the next call.
        if (this.CancelRequested)
          break;
      }

      // Only blocking mode throws. In CancelRequested mode the error was already raised through
      // the connection and is reported again by OnFinished.
      if (!this.CancelRequested && base.Error != null)
        throw base.Error;

      return base.Tag;
    }

    /// <summary>
    /// Pumps connection events until the closed flag is set, and a lost connection aborts with code
    /// 1001. Errors from CloseChannel are raised as connection events, not thrown.
    /// </summary>
    public void WaitForExit()
    {
      while (!this.IsClosed())
      {
        this.Connection.ProcessEvents();

        if (this.IsClosed())
          break;

        if (!this.Connection.IsConnected())
        {
          throw new SshException(1001, "Command execution failed: server disconnected before the process exited.");
        }
      }

      try
      {
        this.CloseChannel();
      }
      catch (SshException e)
      {
        this.Connection.RaiseError(this.Tag, e.GetCode(), e.GetDescription());
      }
    }

    /// <summary>
    /// Marks the channel closed. In CancelRequested mode it reports completion with the remote exit
    /// status, using code 0 and an empty message when no error occurred. Waiters on Context are
    /// then notified before the channel detaches.
    /// </summary>
    public override void OnFinished()
    {
      this.SetClosed(true);

      if (this.CancelRequested)
      {
        int code = (base.Error != null) ? base.Error.GetCode() : 0;
        string message = (base.Error != null) ? base.Error.GetDescription() : "";
        
        this.Connection.OnExecuteComplete(this.Tag, code, message, this.GetExitStatus());
      }

      ThreadHelper.Notify(this.Context);
      this.Detach();
    }
  }
}
