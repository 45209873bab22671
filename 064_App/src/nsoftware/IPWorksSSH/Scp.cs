/*
 * Wraps an ScpTransfer engine in a designer-friendly Component that handles SSH connections and
 * file transfers. Initialize creates the engine with a shared lock object, pushes the engine's
 * starting settings, and then runs one of three license-validation paths. Properties and methods
 * forward to the engine, and each SshException raised in those calls is rethrown as
 * IPWorksSSHScpException. The engine calls back into the public Fire* methods, which build
 * event-args objects and invoke the handlers either directly or on the InvokeThrough control's
 * thread. Most methods and the Connected setter call RTKCheck before doing any work, so the
 * runtime key is validated on first use.
 */
using System;
using System.ComponentModel;

namespace nsoftware.IPWorksSSH {
	using App.Cryptography;

  /// <summary>
  ///   The Scp component provides secure file transfer capability using SSH.
  /// </summary>
  /// <remarks>
  ///   <b>Connecting and Authenticating</b><br/><br/>
  /// 
  ///   To connect to an SSH server, set the SSHHost and SSHPort properties to the host and port respectively of the SSH server to connect to. Next, set the SSHUser and SSHPassword properties accordingly. The Connected property may then be set to true to connect to the server. To disconnect from the server, simply set the Connected property to false.<br/><br/>
  /// 
  ///   <b>Transferring Files</b>:<br/><br/>
  /// 
  ///   After connecting to the server, the client can then immediately begin transferring files. First, set the LocalFile property with the path to and the name of the file to be sent. To upload a file to the server, call the Upload method. To download a file set the RemoteFile property with the path to and the name of the file to download. Then call the Download method and the file will be transferred to the location on the file system specified by the LocalFile.
  /// </remarks>
  [DefaultEvent("OnTransfer")]
  [LicenseProvider(typeof(ScpExtraValues))]
  public class Scp : System.ComponentModel.Component, IComponentHost, IComponentSshHost {
    #region Inner classes for event args
    #region ConnectedEventArgs

    /// <summary>
    /// Each event has its own delegate type that takes the matching Scp*EventArgs, and the Fire*
    /// method of the same name invokes the delegate.
    /// </summary>
    public delegate void OnConnectedHandler(object sender, ScpConnectedEventArgs e);
    #endregion
    #region ConnectionStatusEventArgs

    public delegate void OnConnectionStatusHandler(object sender, ScpConnectionStatusEventArgs e);
    #endregion
    #region DisconnectedEventArgs

    public delegate void OnDisconnectedHandler(object sender, ScpDisconnectedEventArgs e);
    #endregion
    #region EndTransferEventArgs

    public delegate void OnEndTransferHandler(object sender, ScpEndTransferEventArgs e);
    #endregion
    #region ErrorEventArgs

    public delegate void OnErrorHandler(object sender, ScpErrorEventArgs e);
    #endregion
    #region LogEventArgs

    public delegate void OnLogHandler(object sender, ScpLogEventArgs e);
    #endregion
    #region SSHCustomAuthEventArgs

    public delegate void OnSSHCustomAuthHandler(object sender, ScpSSHCustomAuthEventArgs e);
    #endregion
    #region SSHKeyboardInteractiveEventArgs

    public delegate void OnSSHKeyboardInteractiveHandler(object sender, ScpSSHKeyboardInteractiveEventArgs e);
    #endregion
    #region SSHServerAuthenticationEventArgs

    public delegate void OnSSHServerAuthenticationHandler(object sender, ScpSSHServerAuthenticationEventArgs e);
    #endregion
    #region SSHStatusEventArgs

    public delegate void OnSSHStatusHandler(object sender, ScpSSHStatusEventArgs e);
    #endregion
    #region StartTransferEventArgs

    public delegate void OnStartTransferHandler(object sender, ScpStartTransferEventArgs e);
    #endregion
    #region TransferEventArgs

    public delegate void OnTransferHandler(object sender, ScpTransferEventArgs e);
    #endregion

    #endregion

    /// <summary>
    /// Returns httpCtx when it is non-null and otherwise returns GetHttpContextBase, which is null.
    /// Any exception becomes null, so the HTTP licensing branch in Initialize is taken only when
    /// httpCtx holds an object.
    /// </summary>
    private static object GetHttpContext() {
      try {
        return httpCtx ?? GetHttpContextBase();
      }
      catch {
        return null;
      }
    }
    /// <summary>
    /// Always null, so GetHttpContext depends entirely on httpCtx.
    /// </summary>
    private static object GetHttpContextBase() {
      return null;
    }

    #region Private fields

    /// <summary>
    /// The engine that every property, method and Fire* helper uses, under several interface or
    /// base-class casts. It is created in Initialize and disposed in MyDispose.
    /// </summary>
    private ScpTransfer obj;
    /// <summary>
    /// Lock object handed to the engine at construction and locked by InvokeEvent. It must exist
    /// before the engine is built, because the engine receives it.
    /// </summary>
    private Object syncObj;

    /// <summary>
    /// Runtime license key, taken from the constructor or the RuntimeLicense setter, or filled
    /// lazily by the RuntimeLicense getter. It is passed to the LicenseHelper calls in RTKCheck and
    /// Config.
    /// </summary>
    private string rtk;
    /// <summary>
    /// Once true, RTKCheck does nothing. It becomes true in Initialize when IEngineBase.p() holds,
    /// or after the first RTKCheck whose LicenseHelper.B call returns.
    /// </summary>
    private bool rtk_pass = false;
    #endregion

    #region Public interface
    #region Constructors
    /// <summary>
    /// Every constructor funnels into Initialize. The overloads differ only in whether a container
    /// registers the component and whether an explicit runtime key is supplied.
    /// </summary>
    public Scp() {
      this.Initialize(null, null);
    }
    public Scp(string rtk) {
      this.Initialize(null, rtk);
    }
    
    public Scp(System.ComponentModel.IContainer container) {
      this.Initialize((System.ComponentModel.IContainer)container, null);
    }
    
    public Scp(System.ComponentModel.IContainer container, string rtk) {
      this.Initialize((System.ComponentModel.IContainer)container, rtk);
    }
    
    /// <summary>
    /// Runs in a fixed order: register with the container, build the lock and the engine, apply the
    /// starting settings, then validate the license. Registration comes first, so a component whose
    /// license check throws is already in the container.
    /// </summary>
    private void Initialize(System.ComponentModel.IContainer container, string rtk) {
    	if (container != null)
        container.Add(this);
    	// Any SshException raised while the starting settings are applied is swallowed.
    	// Construction then continues with whichever settings were applied before the failure.
    	try {
        syncObj = new Object();
        obj = new ScpTransfer(this, syncObj);
        // Each call below is the same engine setter that one of the public properties uses. As a
        // result, the values here are the initial property values, and all of them except
        // SetAuthMode(2) equal the literals in the properties' DefaultValue attributes, for
        // example "0600" for FilePermissions, 22 for SSHPort and 60 for Timeout.
        obj.SetFileMode("0600");
        obj.SetFingerprintHashAlgorithm("");
        obj.Ux(0);
        obj.SetOverwrite(false);
        obj.SetKeyExchangeAlgorithms("");
        obj.SetRemotePath("");
        obj.SetAuthMode(2);
        obj.SetCompressionAlgorithms("none,zlib");
        obj.SetEncryptionAlgorithms("aes256-ctr,aes192-ctr,aes128-ctr,aes256-cbc,aes192-cbc,aes128-cbc,3des-ctr,3des-cbc,blowfish-cbc,arcfour256,arcfour128,arcfour,cast128-cbc,aes256-gcm@openssh.com,aes128-gcm@openssh.com,chacha20-poly1305@openssh.com");
        obj.SetLocalKeyPassphrase("");
        obj.SetPassword("");
        obj.ApplyChannelWindowLimit(22);
        obj.SetUserName("");
        obj.UJ(60);
      }
      catch (SshException) { }
      // When IEngineBase.p() is true, no license validation runs, and marking rtk_pass makes every
      // later RTKCheck a no-op.
      if (IEngineBase.p()) {
        this.rtk_pass = true;
      } else {
        // An explicit key is stored and checked at once, so an invalid key fails in the
        // constructor rather than on first use.
        if (rtk != null) {
          this.rtk = rtk;
          this.RTKCheck();
        } else {
          // This is the HTTP-context path at runtime. The global LicenseManager.CurrentContext is
          // swapped for a RuntimeLicenseContext while a lock is held on the LicenseManager type,
          // so that concurrent constructors do not interleave their swaps.
          if ((GetHttpContext() != null) && (System.ComponentModel.LicenseManager.CurrentContext.UsageMode == System.ComponentModel.LicenseUsageMode.Runtime)) {
            lock (typeof(System.ComponentModel.LicenseManager)) {
              System.ComponentModel.LicenseContext prevCtx = System.ComponentModel.LicenseManager.CurrentContext;
              try {
              	System.ComponentModel.LicenseManager.CurrentContext = new RuntimeLicenseContext();
              	// LockContext and UnlockContext must receive the same object, which is why
              	// licenseManagerLock is a single static instance.
              	System.ComponentModel.LicenseManager.LockContext(licenseManagerLock);
              	// Any validation failure on this path is swallowed, and the returned License is
              	// not kept, so lob stays null here.
              	System.ComponentModel.LicenseManager.Validate(typeof(Scp), this);
              }
              catch (Exception) {
              }
              finally {
              	// Runs in finally so that the context is unlocked and the previous CurrentContext
              	// is restored even when Validate throws.
              	System.ComponentModel.LicenseManager.UnlockContext(licenseManagerLock);
              	System.ComponentModel.LicenseManager.CurrentContext = prevCtx;
              }
            }
          } else {
            // This is the default path. LicenseManager.Validate throws LicenseException when no
            // valid license is granted, so construction fails. On success, the License is kept in
            // lob so that MyDispose can release it.
            lob = System.ComponentModel.LicenseManager.Validate(typeof(Scp), this);
        		}
        }
      }
    }
  		/// <summary>
  		/// One shared key for every instance, so LockContext and UnlockContext calls from different
  		/// constructors match.
  		/// </summary>
  		private static readonly Object licenseManagerLock = new Object();
    #endregion

    #region IDisposable
    /// <summary>
    /// License object from the default validation path. It is null on the other paths and after
    /// MyDispose.
    /// </summary>
    private System.ComponentModel.License lob = null;
    /// <summary>
    /// Disposes the license and then sets it to null, so a second call skips it. The engine is
    /// disposed whenever the reference is non-null.
    /// </summary>
    private void MyDispose() {
      if (lob != null) {
        lob.Dispose();
        lob = null;
      }
      if (obj != null) obj.Dispose();
    }
    /// <summary>
    /// The finally block ensures that base.Dispose runs even when releasing the license or the
    /// engine throws.
    /// </summary>
    protected override void Dispose(bool disposing) {
    	try{ MyDispose(); } finally { base.Dispose(disposing); }
    }
    #endregion
    #region Events
		#region Events (Raising)
		[Description("Fired immediately after a connection completes (or fails).")]
		public event OnConnectedHandler OnConnected;

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireConnected(int statusCode, string description) {
			if (OnConnected == null) return;
			ScpConnectedEventArgs e = new ScpConnectedEventArgs();
			e.Charset = ((IEngineBase)obj).E();
			e._StatusCode = statusCode;
			e._Description = description;
			try {
				if (invoker == null || !invoker.InvokeRequired) OnConnected(this, e); else InvokeEvent(OnConnected, e);
			}
			catch (Exception ex) {
				SshException iphe = new SshException(ex, -1, "An unhandled error occurred in the Connected event handler: " + ex.Message);
				ReportEventError(iphe);
				obj.b(iphe);
			};
		}
		[Description("Fired to indicate changes in connection state.")]
		public event OnConnectionStatusHandler OnConnectionStatus;

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireConnectionStatus(string connectionEvent, int statusCode, string description) {
			if (OnConnectionStatus == null) return;
			ScpConnectionStatusEventArgs e = new ScpConnectionStatusEventArgs();
			e.Charset = ((IEngineBase)obj).E();
			e._ConnectionEvent = connectionEvent;
			e._StatusCode = statusCode;
			e._Description = description;
			try {
				if (invoker == null || !invoker.InvokeRequired) OnConnectionStatus(this, e); else InvokeEvent(OnConnectionStatus, e);
			}
			catch (Exception ex) {
				SshException iphe = new SshException(ex, -1, "An unhandled error occurred in the ConnectionStatus event handler: " + ex.Message);
				ReportEventError(iphe);
				obj.b(iphe);
			};
		}
		[Description("Fired when a connection is closed.")]
		public event OnDisconnectedHandler OnDisconnected;

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireDisconnected(int statusCode, string description) {
			if (OnDisconnected == null) return;
			ScpDisconnectedEventArgs e = new ScpDisconnectedEventArgs();
			e.Charset = ((IEngineBase)obj).E();
			e._StatusCode = statusCode;
			e._Description = description;
			try {
				if (invoker == null || !invoker.InvokeRequired) OnDisconnected(this, e); else InvokeEvent(OnDisconnected, e);
			}
			catch (Exception ex) {
				SshException iphe = new SshException(ex, -1, "An unhandled error occurred in the Disconnected event handler: " + ex.Message);
				ReportEventError(iphe);
				obj.b(iphe);
			};
		}
		[Description("Fired when a file completes downloading/uploading.")]
		public event OnEndTransferHandler OnEndTransfer;

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireEndTransfer(int direction, string localFile, string remoteFile, string remotePath) {
			if (OnEndTransfer == null) return;
			ScpEndTransferEventArgs e = new ScpEndTransferEventArgs();
			e.Charset = ((IEngineBase)obj).E();
			e._Direction = direction;
			e._LocalFile = localFile;
			e._RemoteFile = remoteFile;
			e._RemotePath = remotePath;
			try {
				if (invoker == null || !invoker.InvokeRequired) OnEndTransfer(this, e); else InvokeEvent(OnEndTransfer, e);
			}
			catch (Exception ex) {
				SshException iphe = new SshException(ex, -1, "An unhandled error occurred in the EndTransfer event handler: " + ex.Message);
				ReportEventError(iphe);
				obj.b(iphe);
			};
		}
		[Description("Information about errors during data delivery.")]
		public event OnErrorHandler OnError;

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireError(int errorCode, string description, string localFile, string remoteFile, string remotePath) {
			if (OnError == null) return;
			ScpErrorEventArgs e = new ScpErrorEventArgs();
			e.Charset = ((IEngineBase)obj).E();
			e._ErrorCode = errorCode;
			e._Description = description;
			e._LocalFile = localFile;
			e._RemoteFile = remoteFile;
			e._RemotePath = remotePath;
			try {
				if (invoker == null || !invoker.InvokeRequired) OnError(this, e); else InvokeEvent(OnError, e);
			}
			catch (Exception ex) {
				SshException iphe = new SshException(ex, -1, "An unhandled error occurred in the Error event handler: " + ex.Message);
				obj.b(iphe);
			};
		}
		[Description("Fires once for each log message.")]
		public event OnLogHandler OnLog;

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireLog(int logLevel, string message, string logType) {
			if (OnLog == null) return;
			ScpLogEventArgs e = new ScpLogEventArgs();
			e.Charset = ((IEngineBase)obj).E();
			e._LogLevel = logLevel;
			e._Message = message;
			e._LogType = logType;
			try {
				if (invoker == null || !invoker.InvokeRequired) OnLog(this, e); else InvokeEvent(OnLog, e);
			}
			catch (Exception ex) {
				SshException iphe = new SshException(ex, -1, "An unhandled error occurred in the Log event handler: " + ex.Message);
				ReportEventError(iphe);
				obj.b(iphe);
			};
		}
		[Description("Fired when the component is doing custom authentication.")]
		public event OnSSHCustomAuthHandler OnSSHCustomAuth;

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireSSHCustomAuth(string[] packet) {
			if (OnSSHCustomAuth == null) return;
			ScpSSHCustomAuthEventArgs e = new ScpSSHCustomAuthEventArgs();
			e.Charset = ((IEngineBase)obj).E();
			e._Packet = packet[0];
			try {
				if (invoker == null || !invoker.InvokeRequired) OnSSHCustomAuth(this, e); else InvokeEvent(OnSSHCustomAuth, e);
			}
			catch (Exception ex) {
				SshException iphe = new SshException(ex, -1, "An unhandled error occurred in the SSHCustomAuth event handler: " + ex.Message);
				ReportEventError(iphe);
				obj.b(iphe);
			};
			packet[0] = e._Packet;
		}
		[Description("Fired when the component receives a request for user input from the server.")]
		public event OnSSHKeyboardInteractiveHandler OnSSHKeyboardInteractive;

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireSSHKeyboardInteractive(string name, string instructions, string prompt, string[] response, bool echoResponse) {
			if (OnSSHKeyboardInteractive == null) return;
			ScpSSHKeyboardInteractiveEventArgs e = new ScpSSHKeyboardInteractiveEventArgs();
			e.Charset = ((IEngineBase)obj).E();
			e._Name = name;
			e._Instructions = instructions;
			e._Prompt = prompt;
			e._Response = response[0];
			e._EchoResponse = echoResponse;
			try {
				if (invoker == null || !invoker.InvokeRequired) OnSSHKeyboardInteractive(this, e); else InvokeEvent(OnSSHKeyboardInteractive, e);
			}
			catch (Exception ex) {
				SshException iphe = new SshException(ex, -1, "An unhandled error occurred in the SSHKeyboardInteractive event handler: " + ex.Message);
				ReportEventError(iphe);
				obj.b(iphe);
			};
			response[0] = e._Response;
		}
		[Description("Fired after the server presents its public key to the client.")]
		public event OnSSHServerAuthenticationHandler OnSSHServerAuthentication;

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireSSHServerAuthentication(byte[] hostKey, string fingerprint, string keyAlgorithm, string certSubject, string certIssuer, string status, bool[] accept) {
			if (OnSSHServerAuthentication == null) return;
			ScpSSHServerAuthenticationEventArgs e = new ScpSSHServerAuthenticationEventArgs();
			e.Charset = ((IEngineBase)obj).E();
			e._HostKeyB = hostKey;
			e._Fingerprint = fingerprint;
			e._KeyAlgorithm = keyAlgorithm;
			e._CertSubject = certSubject;
			e._CertIssuer = certIssuer;
			e._Status = status;
			e._Accept = accept[0];
			try {
				if (invoker == null || !invoker.InvokeRequired) OnSSHServerAuthentication(this, e); else InvokeEvent(OnSSHServerAuthentication, e);
			}
			catch (Exception ex) {
				SshException iphe = new SshException(ex, -1, "An unhandled error occurred in the SSHServerAuthentication event handler: " + ex.Message);
				ReportEventError(iphe);
				obj.b(iphe);
			};
			accept[0] = e._Accept;
		}
		[Description("Shows the progress of the secure connection.")]
		public event OnSSHStatusHandler OnSSHStatus;

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireSSHStatus(string message) {
			if (OnSSHStatus == null) return;
			ScpSSHStatusEventArgs e = new ScpSSHStatusEventArgs();
			e.Charset = ((IEngineBase)obj).E();
			e._Message = message;
			try {
				if (invoker == null || !invoker.InvokeRequired) OnSSHStatus(this, e); else InvokeEvent(OnSSHStatus, e);
			}
			catch (Exception ex) {
				SshException iphe = new SshException(ex, -1, "An unhandled error occurred in the SSHStatus event handler: " + ex.Message);
				ReportEventError(iphe);
				obj.b(iphe);
			};
		}
		[Description("Fired when a file starts downloading/uploading.")]
		public event OnStartTransferHandler OnStartTransfer;

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireStartTransfer(int direction, string localFile, string remoteFile, string remotePath, string[] filePermissions) {
			if (OnStartTransfer == null) return;
			ScpStartTransferEventArgs e = new ScpStartTransferEventArgs();
			e.Charset = ((IEngineBase)obj).E();
			e._Direction = direction;
			e._LocalFile = localFile;
			e._RemoteFile = remoteFile;
			e._RemotePath = remotePath;
			e._FilePermissions = filePermissions[0];
			try {
				if (invoker == null || !invoker.InvokeRequired) OnStartTransfer(this, e); else InvokeEvent(OnStartTransfer, e);
			}
			catch (Exception ex) {
				SshException iphe = new SshException(ex, -1, "An unhandled error occurred in the StartTransfer event handler: " + ex.Message);
				ReportEventError(iphe);
				obj.b(iphe);
			};
			filePermissions[0] = e._FilePermissions;
		}
		[Description("Fired during file download/upload.")]
		public event OnTransferHandler OnTransfer;

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireTransfer(int direction, string localFile, string remoteFile, string remotePath, long bytesTransferred, int percentDone, byte[] text) {
			if (OnTransfer == null) return;
			ScpTransferEventArgs e = new ScpTransferEventArgs();
			e.Charset = ((IEngineBase)obj).E();
			e._Direction = direction;
			e._LocalFile = localFile;
			e._RemoteFile = remoteFile;
			e._RemotePath = remotePath;
			e._BytesTransferred = bytesTransferred;
			e._PercentDone = percentDone;
			e._TextB = text;
			try {
				if (invoker == null || !invoker.InvokeRequired) OnTransfer(this, e); else InvokeEvent(OnTransfer, e);
			}
			catch (Exception ex) {
				SshException iphe = new SshException(ex, -1, "An unhandled error occurred in the Transfer event handler: " + ex.Message);
				ReportEventError(iphe);
				obj.b(iphe);
			};
		}
		#endregion
		#endregion
		#region Properties
			#region About

				/// <summary>
				/// Validates the runtime key at most once after a success. rtk_pass is set only
				/// after LicenseHelper.B returns, so if B throws, the flag stays false and the next
				/// call tries again. The argument 18 is the same value used in RuntimeLicense and
				/// Config.
				/// </summary>
				private void RTKCheck()
		{
			if (!rtk_pass)
			{
				LicenseHelper.B(18, typeof(Scp), rtk);
				rtk_pass = true;
			}
		}
    [Editor(typeof(AboutScpTypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
    [Description("Information about the component. Click to visit the product web page.")]
    [ParenthesizePropertyName(true)]
    [DefaultValue("IPWorks SSH 2020 - www.sshvendor.example")]
		public string About { 
      // The getter always returns the fixed build string, and the setter discards any value
      // assigned.
      get {	return "IPWorks SSH 2020 [Build 7529]"; }
      set {}
    }
			#endregion
			#region RuntimeLicense

    [Browsable(false)]
    [DefaultValue("")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [Description("Runtime license key (derived automatically from the development license).")]
    [Category("SCP")]

		public string RuntimeLicense { 
      // Returns the stored key when it is non-empty. Otherwise it asks LicenseHelper.h for one and
      // caches the result in rtk. Exceptions are swallowed, and a null result is returned as "".
      get {
      	if (rtk != null && rtk.Length > 0) return rtk; else {
        	try {
          	int i = 0;
          	rtk = LicenseHelper.h(18, typeof(Scp), ref i);
        	} catch (Exception) { }
  				return (rtk == null) ? "" : rtk;
      	}
      }
      // A null or empty value leaves the current key unchanged. Assigning "-" first stores "-" and
      // then clears rtk to null, so the next get tries LicenseHelper.h again.
      set { 
        if (value != null && value.Length > 0) rtk = value;
        if (value == "-") rtk = null;
      }
    }
			#endregion

    #region Implementation
    /// <summary>
    /// Raises OnError only when a handler is attached, filling only the code and description from
    /// the exception's c() and G(). It calls the handler directly on the current thread rather than
    /// through InvokeEvent, and it sets no charset or file fields.
    /// </summary>
    private void ReportEventError(SshException ce) {
      if (OnError != null) {
        ScpErrorEventArgs e = new ScpErrorEventArgs();
        e._ErrorCode = ce.c();
        e._Description = ce.G();
        OnError(this, e);
      }
    }
    #endregion

    #region InvokeThrough

    /// <summary>
    ///   Specifies a control through which events should be invoked.
    /// </summary>
    /// <remarks>
    ///   If this property is set to a valid <i>ISynchronizeInvoke</i> object, all events this component fires are marshalled through the <i>ISynchronizeInvoke</i>.
    ///
    ///   To avoid race conditions, this property should be set before invoking any component methods, and before setting any component property.
    ///</remarks>
    [Browsable(true)]
    [DefaultValue(null)]
    [Description("If set to a valid Control, all event calls are synchronized through it.")]
    public System.Windows.Forms.Control InvokeThrough {
      // A null value, the default, makes every Fire* method call its handler directly on the
      // engine's thread.
      get {return invoker;} 
      set {invoker = value;}
    }
    private System.Windows.Forms.Control invoker;
    /// <summary>
    /// Holds syncObj for the whole round trip. BeginInvoke posts the handler to the control's
    /// thread, the loop calls ThreadHelper.t(syncObj, 10) until the call completes, and EndInvoke
    /// then finishes it. The caller therefore blocks until the handler has run, which in-out fields
    /// such as accept[0] depend on.
    /// </summary>
    private void InvokeEvent(System.Delegate onEventDelegate, object onEventArgs) {
      lock(syncObj) {
        IAsyncResult async = invoker.BeginInvoke(onEventDelegate, new object[] {this, onEventArgs});
        while (!async.IsCompleted) ThreadHelper.t(syncObj, 10);
        invoker.EndInvoke(async); 
      }
    }
    #endregion

    #region SyncRoot
    /// <summary>
    ///   Cross-thread serialization object.
    /// </summary>
    /// <remarks>
    ///   This property should be used if there is a need to serialize calls to the control across multiple threads.
    /// </remarks>
    [Browsable(false)]
    [Description("Gets or sets an object that can be used to synchronize access to this component.")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]

    public object SyncRoot {
      // Unlike the other properties, neither accessor catches SshException, so any exception
      // reaches the caller unconverted.
      get {
        // Direct access to object; avoid reporting errors
        return ((IEngineBase)obj).l();
      }
      set {
        // Direct access to object; avoid reporting errors
        obj.x(value);
      }
    }
    #endregion

		#region Connected

		/// <summary>
		/// Triggers a connection or disconnection.
		/// </summary>
		[DefaultValue(false)]
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Description("Triggers a connection or disconnection.")]
    [Category("SCP")]
		public bool Connected {
		  get {
	      try {
	        // Reads the state from the engine's vh() on every get, so no cached value exists in
	        // this class.
	        return obj.vh();
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
		  }
			// The license check runs for both connect and disconnect, before ConnectOrDisconnect
			// receives the requested state.
			set {
				RTKCheck();
	      try {
	        obj.ConnectOrDisconnect(value);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
			}
		}

		#endregion

		#region FilePermissions

		/// <summary>
		/// The file permissions for the RemoteFile .
		/// </summary>
		[Browsable(true)]
    [DefaultValue("0600")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Description("The file permissions for the RemoteFile .")]
    [Category("SCP")]
		public string FilePermissions {
		  // Every property from here on follows the same wrapping. An SshException from the engine
		  // becomes an IPWorksSSHScpException that carries the original, and other exception types
		  // pass through unchanged.
		  get {
	      try {
	        return obj.GetLocalIdentification();
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
		  }
			set {
	      try {
	        obj.SetFileMode(value);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
			}
		}

		#endregion

		#region Firewall

		/// <summary>
		/// A set of properties related to firewall access.
		/// </summary>
    [Browsable(true)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [Description("A set of properties related to firewall access.")]
    [Category("SCP")]
		public Firewall Firewall {
		  get {
	      try {
	        // Each read builds a new Firewall around the engine's handle, so two reads return
	        // different wrapper objects. A null handle is returned as null.
	        FirewallHandle ciphe = obj.iD();
	        return ciphe == null ? null : new Firewall(ciphe);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
		  }
			set {
	      try {
	        // The wrapper is unwrapped back to the engine's handle, and null is passed through as
	        // null.
	        obj.Un((value != null) ? value.Unwrap() : null);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
			}
		}

    /// <summary>
    /// Follows the designer's ShouldSerialize naming convention, so the Firewall settings are
    /// written out only when the getter returns non-null. The call goes through the getter and can
    /// therefore throw IPWorksSSHScpException.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    private bool ShouldSerializeFirewall() {
      return !(this.Firewall == null);
    }

		#endregion

		#region LocalFile

		/// <summary>
		/// The path to a local file for upload/download.
		/// </summary>
		[Browsable(true)]
    [DefaultValue("")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Description("The path to a local file for upload/download.")]
    [Category("SCP")]
		public string LocalFile {
		  get {
	      try {
	        return obj.GetMacAlgorithms();
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
		  }
			set {
	      try {
	        obj.SetFingerprintHashAlgorithm(value);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
			}
		}

		#endregion

		#region LocalHost

		/// <summary>
		/// The name of the local host or user-assigned IP interface through which connections are initiated or accepted.
		/// </summary>
		[Browsable(true)]
    [DefaultValue("")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Description("The name of the local host or user-assigned IP interface through which connections are initiated or accepted.")]
    [Category("SCP")]
		public string LocalHost {
		  get {
	      try {
	        return obj.ip();
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
		  }
			set {
	      try {
	        obj.Ue(value);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
			}
		}

		#endregion

		#region LocalPort

		/// <summary>
		/// The TCP port in the local host where the component binds.
		/// </summary>
    [Browsable(true)]
    [DefaultValue(0)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Description("The TCP port in the local host where the component binds.")]
    [Category("SCP")]
		public int LocalPort {
		  // The value comes from the engine's iO(). The setter's Ux is the same call Initialize
		  // makes with 0, so the initial value is 0.
		  get {
	      try {
	        return obj.iO();
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
		  }
			set {
	      try {
	        obj.Ux(value);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
			}
		}

		#endregion

		#region Overwrite

		/// <summary>
		/// Whether or not the component should overwrite files during transfer.
		/// </summary>
		[Browsable(true)]
    [DefaultValue(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Description("Whether or not the component should overwrite files during transfer.")]
    [Category("SCP")]
		public bool Overwrite {
		  get {
	      try {
	        return obj.IsAuthenticated();
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
		  }
			set {
	      try {
	        obj.SetOverwrite(value);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
			}
		}

		#endregion

		#region RemoteFile

		/// <summary>
		/// The name of the remote file for uploading, downloading, etc.
		/// </summary>
		[Browsable(true)]
    [DefaultValue("")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Description("The name of the remote file for uploading, downloading, etc.")]
    [Category("SCP")]
		public string RemoteFile {
		  get {
	      try {
	        return obj.GetKeepAliveCountMax();
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
		  }
			set {
	      try {
	        obj.SetKeyExchangeAlgorithms(value);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
			}
		}

		#endregion

		#region RemotePath

		/// <summary>
		/// The remote path on the server.
		/// </summary>
		[Browsable(true)]
    [DefaultValue("")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Description("The remote path on the server.")]
    [Category("SCP")]
		public string RemotePath {
		  get {
	      try {
	        return obj.GetActiveChannelCount();
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
		  }
			set {
	      try {
	        obj.SetRemotePath(value);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
			}
		}

		#endregion

		#region SSHAcceptServerHostKey

		/// <summary>
		/// Instructs the component to accept the server host key that matches the supplied key.
		/// </summary>
		[Browsable(true)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [Editor(typeof(CertificateUITypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
    [Description("Instructs the component to accept the server host key that matches the supplied key.")]
    [Category("SCP")]
		public Certificate SSHAcceptServerHostKey {
		  get {
	      try {
	        // The engine is cast to SshConnection to read the host key, and each read wraps the
	        // CertificateData in a new Certificate, or returns null.
	        CertificateData ciphe = ((SshConnection)obj).GetHostKey();
	        return ciphe == null ? null : new Certificate(ciphe);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
		  }
			set {
	      try {
	        // Passes the unwrapped certificate data, or null, to the engine.
	        obj.SetHostKey((value != null) ? value.Unwrap() : null);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
			}
		}

    /// <summary>
    /// Designer convention: the host key is serialized only when the getter returns a certificate.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    private bool ShouldSerializeSSHAcceptServerHostKey() {
      return !(SSHAcceptServerHostKey == null);
    }

		#endregion

		#region SSHAuthMode

		/// <summary>
		/// The authentication method to be used the component when calling SSHLogon .
		/// </summary>
		[Browsable(true)]
    [DefaultValue(ScpSSHAuthModes.amPassword)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Description("The authentication method to be used the component when calling SSHLogon .")]
    [Category("SCP")]
		public ScpSSHAuthModes SSHAuthMode {
		  get {
	      try {
	        // The engine's int is cast to the enum without a range check, so a value the enum does
	        // not name is still returned as that enum type.
	        return (ScpSSHAuthModes)(obj.GetAuthMode());
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
		  }
			set {
	      try {
	        // The enum's underlying int goes straight to the same SetAuthMode that Initialize
	        // calls with 2.
	        obj.SetAuthMode((int)value);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
			}
		}

		#endregion

		#region SSHCert

		/// <summary>
		/// A certificate to be used for authenticating the SSHUser .
		/// </summary>
		[Browsable(true)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [Editor(typeof(CertificateUITypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
    [Description("A certificate to be used for authenticating the SSHUser .")]
    [Category("SCP")]
		public Certificate SSHCert {
		  get {
	      try {
	        // Each read wraps the engine's local CertificateData in a new Certificate, or returns
	        // null when there is none.
	        CertificateData ciphe = this.obj.GetLocalCertificate();
	        return ciphe == null ? null : new Certificate(ciphe);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
		  }
			set {
	      try {
	        this.obj.SetLocalCertificate((value != null) ? value.Unwrap() : null);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
			}
		}

    /// <summary>
    /// Designer convention: SSHCert is serialized only when a certificate is set.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    private bool ShouldSerializeSSHCert() {
      return !(SSHCert == null);
    }

		#endregion

		#region SSHCompressionAlgorithms

		/// <summary>
		/// A comma-separated list containing all allowable compression algorithms.
		/// </summary>
		[Browsable(true)]
    [DefaultValue("none,zlib")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Description("A comma-separated list containing all allowable compression algorithms.")]
    [Category("SCP")]
		public string SSHCompressionAlgorithms {
		  get {
	      try {
	        // Read through the SshSessionBase view of the engine. The setter's
	        // SetCompressionAlgorithms is the call Initialize makes with "none,zlib".
	        return ((SshSessionBase)obj).GetCompressionAlgorithms();
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
		  }
			set {
	      try {
	        obj.SetCompressionAlgorithms(value);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
			}
		}

		#endregion

		#region SSHEncryptionAlgorithms

		/// <summary>
		/// A comma-separated list containing all allowable encryption algorithms.
		/// </summary>
		[Browsable(true)]
    [DefaultValue("aes256-ctr,aes192-ctr,aes128-ctr,aes256-cbc,aes192-cbc,aes128-cbc,3des-ctr,3des-cbc,blowfish-cbc,arcfour256,arcfour128,arcfour,cast128-cbc,aes256-gcm@openssh.com,aes128-gcm@openssh.com,chacha20-poly1305@openssh.com")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Description("A comma-separated list containing all allowable compression algorithms.")]
    [Category("SCP")]
		public string SSHEncryptionAlgorithms {
		  get {
	      try {
	        // Read through the SshSessionBase view. The starting list is the one Initialize passes
	        // to SetEncryptionAlgorithms.
	        return ((SshSessionBase)obj).GetEncryptionAlgorithms();
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
		  }
			set {
	      try {
	        obj.SetEncryptionAlgorithms(value);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
			}
		}

		#endregion

		#region SSHHost

		/// <summary>
		/// The address of the SSH host.
		/// </summary>
		[Browsable(true)]
    [DefaultValue("")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Description("The address of the SSH host.")]
    [Category("SCP")]
		public string SSHHost {
		  get {
	      try {
	        return ((SshSessionBase)obj).GetLocalIdentification();
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
		  }
			set {
	      try {
	        obj.SetLocalKeyPassphrase(value);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
			}
		}

		#endregion

		#region SSHPassword

		/// <summary>
		/// The password for SSH password-based authentication.
		/// </summary>
		[Browsable(true)]
    [DefaultValue("")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Description("The password for SSH password-based authentication.")]
    [Category("SCP")]
		public string SSHPassword {
		  get {
	      try {
	        return ((SshConnection)obj).GetMacAlgorithms();
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
		  }
			set {
	      try {
	        obj.SetPassword(value);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
			}
		}

		#endregion

		#region SSHPort

		/// <summary>
		/// The port on the SSH server where the SSH service is running; by default, 22.
		/// </summary>
		[Browsable(true)]
    [DefaultValue(22)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Description("The port on the SSH server where the SSH service is running; by default, 22.")]
    [Category("SCP")]
		public int SSHPort {
		  get {
	      try {
	        // Read through the SshSessionBase view. The setter's ApplyChannelWindowLimit is the
	        // call Initialize makes with 22, so the initial value is 22.
	        return ((SshSessionBase)obj).GetActiveChannelCount();
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
		  }
			set {
	      try {
	        obj.ApplyChannelWindowLimit(value);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
			}
		}

		#endregion

		#region SSHUser

		/// <summary>
		/// The username for SSH authentication.
		/// </summary>
		[Browsable(true)]
    [DefaultValue("")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Description("The username for SSH authentication.")]
    [Category("SCP")]
		public string SSHUser {
		  get {
	      try {
	        // Read through the SshConnection view. The setter's SetUserName is the call Initialize
	        // makes with "".
	        return ((SshConnection)obj).GetUserName();
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
		  }
			set {
	      try {
	        obj.SetUserName(value);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
			}
		}

		#endregion

		#region Timeout

		/// <summary>
		/// A timeout for the component.
		/// </summary>
		[Browsable(true)]
    [DefaultValue(60)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Description("A timeout for the component.")]
    [Category("SCP")]
		public int Timeout {
		  get {
	      try {
	        // Read through the ITimeoutSettings view as qa(). The setter's UJ is the call
	        // Initialize makes with 60, so the initial value is 60.
	        return ((ITimeoutSettings)obj).qa();
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
		  }
			set {
	      try {
	        obj.UJ(value);
	      } catch (SshException iphe) {
	        throw new IPWorksSSHScpException(iphe);
	      }
			}
		}
		#endregion
		#endregion
		#region Methods
		public string Config(string configurationString) {
			if (configurationString == "NodeID") return SystemInfo.Y();
			if (configurationString == "BuildInfo") return "20.0.7529";
			// rtk may still be null here, because this branch runs before RTKCheck and does not
			// read RuntimeLicense.
			if (configurationString == "LicenseInfo") return LicenseHelper.O(18, typeof(Scp), rtk, "");
      RTKCheck();
      try {
        return ((IEngineBase)obj).I(configurationString);
      }
      catch (SshException iphe) {
        throw new IPWorksSSHScpException(iphe);
      }
		}


		/// <summary>
		/// Decodes a string into the corresponding SSH packet.
		/// </summary>
		public byte[] DecodePacket(string encodedPacket) {
      // Every method from here on follows one order: RTKCheck first, then a single engine call,
      // with an SshException converted to IPWorksSSHScpException. A failing license check
      // therefore stops the method before the engine is touched.
      this.RTKCheck();
      try {
        return obj.DecodeFromBase64(encodedPacket);
      }
      catch (SshException iphe) {
        throw new IPWorksSSHScpException(iphe);
      }
		}

		/// <summary>
		/// Processes events from the internal message queue.
		/// </summary>
		public void DoEvents() {
      this.RTKCheck();
      try {
        // Forwards to the engine's ig() after the license check. No arguments or state from this
        // class are involved.
        obj.ig();
      }
      catch (SshException iphe) {
        throw new IPWorksSSHScpException(iphe);
      }
		}

		/// <summary>
		/// Downloads the specified file (synchronous).
		/// </summary>
		public void Download() {
      this.RTKCheck();
      try {
        obj.GetCompressionAlgorithms();
      }
      catch (SshException iphe) {
        throw new IPWorksSSHScpException(iphe);
      }
		}
		/// <summary>
		/// Encodes an SSH packet into a string that can be logged for debugging purposes.
		/// </summary>
		public string EncodePacket(byte[] packet) {
      this.RTKCheck();
      try {
        return obj.EncodeBase64(packet);
      }
      catch (SshException iphe) {
        throw new IPWorksSSHScpException(iphe);
      }
		}

		/// <summary>
		/// Returns the requested SSH component as a string.
		/// </summary>
		public string GetSSHParam(byte[] payload, string field) {
      this.RTKCheck();
      try {
        return obj.DecodeBytes(payload, field);
      }
      catch (SshException iphe) {
        throw new IPWorksSSHScpException(iphe);
      }
		}

		/// <summary>
		/// Returns the requested SSH component as a byte array.
		/// </summary>
		public byte[] GetSSHParamBytes(byte[] payload, string field) {
      this.RTKCheck();
      try {
        return obj.EncodeBytes(payload, field);
      }
      catch (SshException iphe) {
        throw new IPWorksSSHScpException(iphe);
      }
		}

		/// <summary>
		/// Interrupt the current method.
		/// </summary>
		public void Interrupt() {
      this.RTKCheck();
      try {
        obj.RunPump();
      }
      catch (SshException iphe) {
        throw new IPWorksSSHScpException(iphe);
      }
		}

		/// <summary>
		/// Resets the Scp component.
		/// </summary>
		public void Reset() {
      this.RTKCheck();
      try {
        obj.ResetSession();
      }
      catch (SshException iphe) {
        throw new IPWorksSSHScpException(iphe);
      }
		}

		/// <summary>
		/// Supply a stream that the component will write the download to.
		/// </summary>
		public void SetDownloadStream(System.IO.Stream downloadStream) {
      this.RTKCheck();
      try {
        // The Stream is cast to DataStream outside any SshException handling, so an exception from
        // the cast reaches the caller unwrapped.
        obj.SetDownloadStream((DataStream)downloadStream);
      }
      catch (SshException iphe) {
        throw new IPWorksSSHScpException(iphe);
      }
		}

		/// <summary>
		/// Sets an SSH component value and then returns a byte array with the packet.
		/// </summary>
		public byte[] SetSSHParam(byte[] payload, string fieldType, string fieldValue) {
      this.RTKCheck();
      try {
        // Payload, field type and value are passed to the engine unchanged, and the engine's byte
        // array is returned as is.
        return obj.EncryptBytesWithKey(payload, fieldType, fieldValue);
      }
      catch (SshException iphe) {
        throw new IPWorksSSHScpException(iphe);
      }
		}

		/// <summary>
		/// Supply a stream that the component will read the upload from.
		/// </summary>
		public void SetUploadStream(System.IO.Stream uploadStream) {
      this.RTKCheck();
      try {
        // Same explicit DataStream cast as SetDownloadStream, so an exception from the cast is not
        // wrapped either.
        obj.SetUploadStream((DataStream)uploadStream);
      }
      catch (SshException iphe) {
        throw new IPWorksSSHScpException(iphe);
      }
		}

		/// <summary>
		/// Logs off of the SSH server.
		/// </summary>
		public void SSHLogoff() {
      this.RTKCheck();
      try {
        // Forwards to the engine's Disconnect after the license check.
        obj.Disconnect();
      }
      catch (SshException iphe) {
        throw new IPWorksSSHScpException(iphe);
      }
		}

		/// <summary>
		/// Logs on to an SSH server.
		/// </summary>
		public void SSHLogon(string SSHHost, int SSHPort) {
      this.RTKCheck();
      try {
        // The parameters shadow the SSHHost and SSHPort properties. ConnectToHost therefore
        // receives the values passed in, not the property values.
        obj.ConnectToHost(SSHHost, SSHPort);
      }
      catch (SshException iphe) {
        throw new IPWorksSSHScpException(iphe);
      }
		}

		/// <summary>
		/// Uploads LocalFile .
		/// </summary>
		public void Upload() {
      this.RTKCheck();
      try {
        obj.IsSftpFileLogging();
      }
      catch (SshException iphe) {
        throw new IPWorksSSHScpException(iphe);
      }
		}

		#endregion

    #region HTTP Hook
    /// <summary>
    /// Static and shared by every instance. GetHttpContext reads it, so while it is null the HTTP
    /// licensing branch in Initialize is never taken.
    /// </summary>
    private static object httpCtx = null;
    #endregion

    #endregion




  }




}
