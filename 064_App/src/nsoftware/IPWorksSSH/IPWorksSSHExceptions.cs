using System;

using App.Cryptography;

namespace nsoftware.IPWorksSSH {
  /// <summary>
  /// Base exception for the component; it carries no code.
  /// </summary>
  public class IPWorksSSHException : Exception {
    public IPWorksSSHException() : base() {}
    
    public IPWorksSSHException(string message) : base(message) {
    }

    public IPWorksSSHException(string message, Exception inner) : base(message, inner) {}

    protected IPWorksSSHException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) {}

    /// <summary>
    /// Takes the message of an engine SshException, so callers never see the engine type.
    /// </summary>
    internal IPWorksSSHException(SshException wrapped) : this(wrapped.GetMessage()) {}
  }
  
  /// <summary>
  /// Adds a numeric code. Constructors that take no code leave it at 0.
  /// </summary>
  public class IPWorksSSHExtendedException : IPWorksSSHException {
    private int code;
    public int Code { get { return code; } }

    public IPWorksSSHExtendedException() : base() {}

    public IPWorksSSHExtendedException(string message) : base(message) {}

    public IPWorksSSHExtendedException(int code, string message) : base(message) {
      this.code = code;
    }
  }

  public class IPWorksSSHSshclientException : IPWorksSSHExtendedException {
    public IPWorksSSHSshclientException() : base() {}

    public IPWorksSSHSshclientException(string message) : base(message) {}

    public IPWorksSSHSshclientException(int code, string message) : base(code, message) {}

    /// <summary>
    /// Copies the code and message from an engine SshException so callers never see the engine
    /// type. Throws NullReferenceException if wrapped is null.
    /// </summary>
    public IPWorksSSHSshclientException(SshException wrapped) : this(wrapped.GetCode(), wrapped.GetMessage()) {}
  }
}
