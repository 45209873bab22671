/*
 * Defines the exceptions the component throws: a base type, an extended type that carries an
 * integer code, and a client-specific type. The code stays zero unless the code-taking constructor
 * is used, and a client exception can be built straight from an engine SshException.
 */
using System;

using App.Cryptography;

namespace nsoftware.RaldaRix {
  public class RaldaRixException : Exception {
    public RaldaRixException() : base() {}
    
    public RaldaRixException(string message) : base(message) {
    }
  }
  
  public class RaldaRixExtendedException : RaldaRixException {
    /// <summary>
    /// Set only by the (int, string) constructor; the other constructors leave it at zero.
    /// </summary>
    private int code;
    public int Code { get { return code; } }

    public RaldaRixExtendedException() : base() {}

    public RaldaRixExtendedException(string message) : base(message) {}

    public RaldaRixExtendedException(int code, string message) : base(message) {
      this.code = code;
    }
  }

  public class RaldaRixSshclientException : RaldaRixExtendedException {
    public RaldaRixSshclientException() : base() {}

    public RaldaRixSshclientException(string message) : base(message) {}

    public RaldaRixSshclientException(int code, string message) : base(code, message) {}

    /// <summary>
    /// Copies the engine exception's code and message; the engine exception itself is not kept as
    /// an inner exception.
    /// </summary>
    public RaldaRixSshclientException(SshException wrapped) : this(wrapped.GetCode(), wrapped.GetMessage()) {}
  }
}
