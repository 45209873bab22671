/*
 * Event-argument types that Sshclient fills before it raises each event. Inputs sit in internal
 * fields that only this assembly can write and are shown through read-only properties. Where a
 * handler must answer, through Accept, Success, Response or Packet, the property is writable, and
 * Sshclient copies the field back into the engine's one-element array afterwards. Byte payloads
 * appear twice: as the raw array and as a Base64 string built on each read. Charset, set by the
 * Fire methods, lives on the base types.
 */
using System;

using nsoftware.IPWorksSSH;
using App.Cryptography;

namespace nsoftware.IPWorksSSH {
  /// <summary>
  /// StatusCode and Description are filled once by FireConnected before any handler runs.
  /// </summary>
  public class SshclientConnectedEventArgs : ConnectedEventArgs {
    internal int _StatusCode;
    public int StatusCode { get { return _StatusCode; } }
    internal string _Description;
    public string Description { get { return _Description; } }
  }

  public class SshclientConnectionStatusEventArgs : ConnectionStatusEventArgs {
    /// <summary>
    /// Connection event text set by FireConnectionStatus next to the status pair.
    /// </summary>
    internal string _ConnectionEvent;
    public string ConnectionEvent { get { return _ConnectionEvent; } }
    internal int _StatusCode;
    public int StatusCode { get { return _StatusCode; } }
    internal string _Description;
    public string Description { get { return _Description; } }
  }

  public class SshclientDisconnectedEventArgs : DisconnectedEventArgs {
    internal int _StatusCode;
    public int StatusCode { get { return _StatusCode; } }
    internal string _Description;
    public string Description { get { return _Description; } }
  }

  /// <summary>
  /// Filled both by FireError and by ReportEventError. The latter copies the wrapped exception's
  /// code and message.
  /// </summary>
  public class SshclientErrorEventArgs : ErrorEventArgs {
    internal int _ErrorCode;
    public int ErrorCode { get { return _ErrorCode; } }
    internal string _Description;
    public string Description { get { return _Description; } }
  }

  public class SshclientLogEventArgs : LogEventArgs {
    internal int _LogLevel;
    public int LogLevel { get { return _LogLevel; } }
    internal string _Message;
    public string Message { get { return _Message; } }
    internal string _LogType;
    public string LogType { get { return _LogType; } }
  }

  public class SshclientSSHChannelClosedEventArgs : SSHChannelClosedEventArgs {
    internal string _ChannelId;
    public string ChannelId { get { return _ChannelId; } }
  }

  /// <summary>
  /// The raw array and its Base64 form share one field.
  /// </summary>
  public class SshclientSSHChannelDataEventArgs : SSHChannelDataEventArgs {
    internal string _ChannelId;
    public string ChannelId { get { return _ChannelId; } }
    internal byte[] _ChannelDataB;
    public byte[] ChannelData { get { return _ChannelDataB; } }
    /// <summary>
    /// Converts on every read, so repeated reads build new strings. Convert.ToBase64String throws
    /// ArgumentNullException if the engine passed a null array.
    /// </summary>
    public string ChannelDataB { get { return Convert.ToBase64String(_ChannelDataB); } }
  }

  public class SshclientSSHChannelEOFEventArgs : SSHChannelEOFEventArgs {
    internal string _ChannelId;
    public string ChannelId { get { return _ChannelId; } }
  }

  public class SshclientSSHChannelOpenRequestEventArgs : SSHChannelOpenRequestEventArgs {
    internal string _ChannelId;
    public string ChannelId { get { return _ChannelId; } }
    internal string _Service;
    public string Service { get { return _Service; } }
    internal byte[] _ParametersB;
    public byte[] Parameters { get { return _ParametersB; } }
    public string ParametersB { get { return Convert.ToBase64String(_ParametersB); } }
    internal bool _Accept;
    /// <summary>
    /// Write-only: a handler cannot see the engine's default, it can only replace it. The field
    /// starts from accept[0].
    /// </summary>
    public bool Accept { set { _Accept = value; } }
  }

  public class SshclientSSHChannelOpenedEventArgs : SSHChannelOpenedEventArgs {
    internal string _ChannelId;
    public string ChannelId { get { return _ChannelId; } }
  }

  public class SshclientSSHChannelReadyToSendEventArgs : SSHChannelReadyToSendEventArgs {
    internal string _ChannelId;
    public string ChannelId { get { return _ChannelId; } }
  }

  public class SshclientSSHChannelRequestEventArgs : SSHChannelRequestEventArgs {
    internal string _ChannelId;
    public string ChannelId { get { return _ChannelId; } }
    internal string _RequestType;
    public string RequestType { get { return _RequestType; } }
    internal byte[] _PacketB;
    public byte[] Packet { get { return _PacketB; } }
    public string PacketB { get { return Convert.ToBase64String(_PacketB); } }
    internal bool _Success;
    /// <summary>
    /// Readable and writable, unlike Accept, so a handler can check the engine's default before
    /// changing it.
    /// </summary>
    public bool Success { get { return _Success; } set { _Success = value; } }
  }

  public class SshclientSSHChannelRequestedEventArgs : SSHChannelRequestedEventArgs {
    internal string _ChannelId;
    public string ChannelId { get { return _ChannelId; } }
    internal string _RequestType;
    public string RequestType { get { return _RequestType; } }
    internal byte[] _PacketB;
    public byte[] Packet { get { return _PacketB; } }
    public string PacketB { get { return Convert.ToBase64String(_PacketB); } }
  }

  public class SshclientSSHCustomAuthEventArgs : SSHCustomAuthEventArgs {
    internal string _Packet;
    /// <summary>
    /// Starts as packet[0], and whatever the handler leaves here is returned to the engine.
    /// </summary>
    public string Packet { get { return _Packet; } set { _Packet = value; } }
  }

  public class SshclientSSHKeyboardInteractiveEventArgs : SSHKeyboardInteractiveEventArgs {
    internal string _Name;
    public string Name { get { return _Name; } }
    internal string _Instructions;
    public string Instructions { get { return _Instructions; } }
    internal string _Prompt;
    public string Prompt { get { return _Prompt; } }
    internal string _Response;
    /// <summary>
    /// Starts as response[0]. The handler's final value is written back even if the handler throws.
    /// </summary>
    public string Response { get { return _Response; } set { _Response = value; } }
    internal bool _EchoResponse;
    public bool EchoResponse { get { return _EchoResponse; } }
  }

  public class SshclientSSHServerAuthenticationEventArgs : SSHServerAuthenticationEventArgs {
    internal byte[] _HostKeyB;
    public byte[] HostKey { get { return _HostKeyB; } }
    /// <summary>
    /// Base64 of the host key, built on each read. It throws ArgumentNullException if the key array
    /// is null.
    /// </summary>
    public string HostKeyB { get { return Convert.ToBase64String(_HostKeyB); } }
    internal string _Fingerprint;
    public string Fingerprint { get { return _Fingerprint; } }
    internal string _KeyAlgorithm;
    public string KeyAlgorithm { get { return _KeyAlgorithm; } }
    internal string _CertSubject;
    public string CertSubject { get { return _CertSubject; } }
    internal string _CertIssuer;
    public string CertIssuer { get { return _CertIssuer; } }
    internal string _Status;
    public string Status { get { return _Status; } }
    internal bool _Accept;
    /// <summary>
    /// Like the channel open request flag, this can only be set. Its final value becomes accept[0]
    /// for the engine.
    /// </summary>
    public bool Accept { set { _Accept = value; } }
  }

  public class SshclientSSHStatusEventArgs : SSHStatusEventArgs {
    internal string _Message;
    public string Message { get { return _Message; } }
  }
}
