/*
 * Wraps an SSH server engine as a designer-friendly component. The constructor builds the engine
 * with default algorithms, port and timeout, then settles licensing. Most public properties and
 * methods forward to the engine and turn its SshException into IPWorksSSHSshdaemonException. The
 * engine calls back through the Fire methods, which copy their arguments into an event-args object
 * and run the subscribed handler, either directly or marshalled onto the InvokeThrough control.
 * Reply fields travel back to the engine in single-element arrays, and a handler that throws is
 * wrapped with code -1 and reported rather than let out. Operational members first pass RTKCheck,
 * which validates the runtime key once and then lets later calls straight through.
 */
using System;
using System.ComponentModel;
using System.Drawing.Design;

using nsoftware.IPWorksSSH;

namespace nsoftware.IPWorksSSH {
	/// <summary>
	///   The Sshdaemon component is an SSH daemon (server).
	/// </summary>
	[DefaultEvent("OnSSHUserAuthRequest")]
	[LicenseProvider(typeof(SshdaemonExtraValues))]
	public class Sshdaemon : System.ComponentModel.Component, App.Cryptography.ISshComponent
	{
		/// <summary>
		/// Key passed to LicenseManager.LockContext and UnlockContext while the constructor swaps
		/// in a runtime license context. It is static, so all instances use the same key.
		/// </summary>
		static readonly object licenseManagerLock = new object();
		/// <summary>
		/// The server engine that holds all connection and configuration state. Properties and
		/// methods forward here, and each Fire method reads its charset. It is created in the
		/// constructor and released in MyDispose.
		/// </summary>
		private App.Cryptography.SshServer obj;
		/// <summary>
		/// Lock object handed to the engine's constructor and taken by InvokeEvent for as long as a
		/// handler runs on the UI thread, so both sides synchronize on the same monitor.
		/// </summary>
		private object syncObj;
    /// <summary>
    /// Runtime license key. It comes from the constructor argument or the RuntimeLicense setter, or
    /// is filled lazily by the RuntimeLicense getter; null means no key is held.
    /// </summary>
    private string rtk;
		/// <summary>
		/// License returned by LicenseManager.Validate in the constructor's last branch. It is kept
		/// only so MyDispose can dispose it.
		/// </summary>
		System.ComponentModel.License lob;

		public Sshdaemon() : this(null, (string)null){}

    public Sshdaemon(string rtk) : this(null, rtk){}
    
    public Sshdaemon(System.ComponentModel.IContainer container) : this(container, (string)null) { }
    
    /// <summary>
    /// Set once licensing is confirmed; RTKCheck does nothing while it is true. The two
    /// LicenseManager branches of the constructor leave it false, so the first guarded call after
    /// them still validates rtk.
    /// </summary>
    bool rtk_pass = false;
    public Sshdaemon(System.ComponentModel.IContainer container, string rtk)
		{
      // Registering with the container lets the container dispose this component together with its
      // other members.
      if (container != null) container.Add(this);

      // A SshException during engine setup is swallowed, so construction still reaches the
      // licensing checks. If the engine constructor itself throws, obj stays null and later
      // members that use it fail.
      try {
        syncObj = new object();

      	obj = new App.Cryptography.SshServer(this, syncObj);
        // These values match the DefaultValue attributes on DefaultAuthMethods, DefaultTimeout,
        // LocalPort, SSHCompressionAlgorithms and SSHEncryptionAlgorithms, so the designer treats
        // them as unchanged defaults; change both places together.
        obj.SetAuthenticationMethods("password,publickey");
        obj.SetDefaultTimeout(60);
        obj.SetServerBanner("");
        obj.SetLocalPort(22);
        obj.SetCompressionAlgorithms("none,zlib");
        obj.SetEncryptionAlgorithms("aes256-ctr,aes192-ctr,aes128-ctr,aes256-cbc,aes192-cbc,aes128-cbc,3des-ctr,3des-cbc,blowfish-cbc,arcfour256,arcfour128,arcfour,cast128-cbc,aes256-gcm@openssh.com,aes128-gcm@openssh.com,chacha20-poly1305@openssh.com");
      } catch(App.Cryptography.SshException ) {
      } 

      // Licensing is chosen in order. A licensed engine passes at once. An explicit key is
      // validated immediately. When GetHttpContext is non-null at run time, LicenseManager
      // validation runs under a temporary runtime context and its errors are ignored. Otherwise
      // plain LicenseManager.Validate runs, which throws LicenseException when no valid license is
      // found.
      if (App.Cryptography.IEngineBase.IsLicensed()) {
          rtk_pass = true;
      }
      else if (rtk != null) {
        // Stored before RTKCheck because the validation reads this.rtk; RuntimeLicense then
        // returns it without deriving a new one.
        this.rtk = rtk;
        RTKCheck();
      }
  		else if ((GetHttpContext() != null) && (System.ComponentModel.LicenseManager.CurrentContext.UsageMode == System.ComponentModel.LicenseUsageMode.Runtime))
		  {
			  // Locking on the LicenseManager type plus LockContext keeps other callers from
			  // replacing CurrentContext while it is swapped. The finally block unlocks and
			  // restores the saved context even when Validate throws.
			  lock (typeof(System.ComponentModel.LicenseManager))
			  {
				  System.ComponentModel.LicenseContext currentContext = System.ComponentModel.LicenseManager.CurrentContext;

			  	try  {
			  		// CurrentContext is replaced before LockContext, because once the context is
			  		// locked it can no longer be set.
			  		System.ComponentModel.LicenseManager.CurrentContext = new App.Cryptography.RuntimeLicenseContext();
            System.ComponentModel.LicenseManager.LockContext(licenseManagerLock);
            System.ComponentModel.LicenseManager.Validate(typeof(Sshdaemon), this);
			    } catch(Exception ) {
          
			    } finally 			  {
            // Unlocking has to come before restoring CurrentContext, since assigning it while
            // locked is rejected and the saved context would stay replaced.
            System.ComponentModel.LicenseManager.UnlockContext(licenseManagerLock);
            System.ComponentModel.LicenseManager.CurrentContext = currentContext;
          }

        }      
		  }
      else
      {
		    // The returned License is kept in lob so it can be disposed with the component.
		    lob = System.ComponentModel.LicenseManager.Validate(typeof(Sshdaemon), this);
      }
    }

		[Browsable(false)]
    [DefaultValue("")]
		[DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Content)]
		[Category("SSHDaemon")]
		[Description("Runtime license key (derived automatically from the development license).")]
    public string RuntimeLicense{
      get { 
        // A non-empty stored key is returned as is, so a key passed in or set earlier takes
        // precedence over a derived one.
        if(rtk!=null && rtk.Length>0) return rtk; 
        // The derived key is cached in rtk for later reads and for RTKCheck. The local a exists
        // only as the ref argument the helper requires and is not read afterwards. Any failure is
        // swallowed, and the getter then returns an empty string rather than null.
        try { int a = 0;
          rtk = App.Cryptography.LicenseHelper.GetRuntimeKey(73, typeof(Sshdaemon), ref a);
        } catch(Exception){}
        return rtk != null ? rtk : "";
      }
      // Null and empty values are ignored and keep the current key. "-" is first stored and then
      // cleared to null, so the next read derives a key again; for example, setting "-" and then
      // reading calls GetRuntimeKey afresh.
      set { if (value != null && value.Length > 0) rtk = value; if (value=="-") rtk = null; }
    }

		[ParenthesizePropertyName(true)]
		[Description("Information about the component. Click to visit the product web page.")]
		[Editor(typeof(AboutSshdaemonTypeEditor), typeof(UITypeEditor))]
    [DefaultValue("IPWorks SSH 2020 - www.nsoftware.com")]
		public string About
		{
			// Fixed text; the setter below discards whatever is assigned, so the value never
			// changes.
			get { return "IPWorks SSH 2020 [Build 7529]"; }
			set {}
		}

    /// <summary>
    /// Validates rtk at most until it first succeeds. When ValidateRuntimeKey returns normally,
    /// rtk_pass is set and every later call returns immediately. If it throws, the flag stays false
    /// and the exception reaches the caller of the guarded member, so the next guarded call tries
    /// again.
    /// </summary>
    private void RTKCheck()
    {
      if(!rtk_pass) {
        App.Cryptography.LicenseHelper.ValidateRuntimeKey(73, typeof(Sshdaemon), rtk);
        rtk_pass = true;
      }
    }

    /// <summary>
    /// Releases the license and then the engine. lob is cleared after disposal so a repeated call
    /// skips it.
    /// </summary>
    void MyDispose()
    {
      if (lob != null) {
        lob.Dispose();
        lob = null;
      }
      if (obj != null) obj.Dispose();
    }

		protected override void Dispose(bool disposing)
		{
			// The try/finally ensures Component.Dispose still runs, removing the component from
			// its site's container and raising Disposed, even when releasing the engine throws.
			try{ MyDispose();}
			finally{ base.Dispose(disposing); }
		}

    // event infrastructure

#region Connected

			public delegate void OnConnectedHandler(object sender, SshdaemonConnectedEventArgs e);
			[Description("Fired immediately after a connection completes (or fails).")]
			public event OnConnectedHandler OnConnected;

			/// <summary>
			/// Called by the engine when a connection attempt finishes. With no subscriber it
			/// returns before allocating event args.
			/// </summary>
			[EditorBrowsable(EditorBrowsableState.Never)]
			public void FireConnected(string connectionId, int statusCode, string description)
			{
			  
				if (OnConnected == null) return;

        SshdaemonConnectedEventArgs e = new SshdaemonConnectedEventArgs();
				// Every Fire method gives its args the engine's current charset.
				e.Charset = ((App.Cryptography.IEngineBase) obj).GetCharset();
				e._ConnectionId = connectionId;
				e._StatusCode = statusCode;
				e._Description = description;
        try
        {
          // When InvokeThrough is set and the caller is not on that control's thread, the handler
          // runs there through InvokeEvent. Otherwise it runs synchronously on the calling thread.
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnConnected, e); else OnConnected(this, e);
        } catch (Exception ex)
        {
          // A throwing handler never escapes to the engine. It is wrapped with code -1 and the
          // handler's message, sent to OnError subscribers, and then passed to the engine's error
          // reporting.
          App.Cryptography.SshException ce = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the Connected event handler: " + ex.Message);
          ReportEventError(ce);
          obj.ReportError(ce);
        }
			}
#endregion

#region ConnectionRequest

			public delegate void OnConnectionRequestHandler(object sender, SshdaemonConnectionRequestEventArgs e);
			[Description("Fired when a request for connection comes from a remote host.")]
			public event OnConnectionRequestHandler OnConnectionRequest;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public void FireConnectionRequest(string address, int port, bool[] accept)
			{
			  
				// accept is not read when nobody subscribes, so accept[0] keeps whatever value the
				// engine passed in.
				if (OnConnectionRequest == null) return;

        SshdaemonConnectionRequestEventArgs e = new SshdaemonConnectionRequestEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase) obj).GetCharset();
				e._Address = address;
				e._Port = port;
				// accept is a one-element array that the engine uses as an in/out flag. Its
				// current value seeds e.Accept, and the handler's decision is written back after
				// the call. For example, if the engine passes false and the handler sets Accept to
				// true, accept[0] becomes true.
				e._Accept = accept[0];
        try
        {
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnConnectionRequest, e); else OnConnectionRequest(this, e);
        } catch (Exception ex)
        {
          App.Cryptography.SshException ce = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the ConnectionRequest event handler: " + ex.Message);
          ReportEventError(ce);
          obj.ReportError(ce);
        }
				// Written back even after a handler exception, so a value the handler set before
				// throwing still reaches the engine.
				accept[0] = e._Accept;
			}
#endregion

#region Disconnected

			public delegate void OnDisconnectedHandler(object sender, SshdaemonDisconnectedEventArgs e);
			[Description("Fired when a connection is closed.")]
			public event OnDisconnectedHandler OnDisconnected;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public void FireDisconnected(string connectionId, int statusCode, string description)
			{
			  
				// Same dispatch as FireConnected, raised when a connection closes; there is no
				// reply field, so nothing flows back to the engine.
				if (OnDisconnected == null) return;

        SshdaemonDisconnectedEventArgs e = new SshdaemonDisconnectedEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase) obj).GetCharset();
				e._ConnectionId = connectionId;
				e._StatusCode = statusCode;
				e._Description = description;
        try
        {
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnDisconnected, e); else OnDisconnected(this, e);
        } catch (Exception ex)
        {
          App.Cryptography.SshException ce = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the Disconnected event handler: " + ex.Message);
          ReportEventError(ce);
          obj.ReportError(ce);
        }
			}
#endregion

#region Error

			public delegate void OnErrorHandler(object sender, SshdaemonErrorEventArgs e);
			[Description("Information about errors during data delivery.")]
			public event OnErrorHandler OnError;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public void FireError(string connectionId, int errorCode, string description)
			{
			  
				// Nothing is allocated when no Error handler is attached, so engine errors are
				// then dropped here.
				if (OnError == null) return;

        SshdaemonErrorEventArgs e = new SshdaemonErrorEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase) obj).GetCharset();
				e._ConnectionId = connectionId;
				e._ErrorCode = errorCode;
				e._Description = description;
        try
        {
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnError, e); else OnError(this, e);
        } catch (Exception ex)
        {
          // Unlike the other Fire methods, a throwing Error handler goes only to the engine and
          // not through ReportEventError, which would call the same OnError handler again.
          App.Cryptography.SshException ce = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the Error event handler: " + ex.Message);
          obj.ReportError(ce);
        }
			}
#endregion

#region Log

			public delegate void OnLogHandler(object sender, SshdaemonLogEventArgs e);
			[Description("Fires once for each log message.")]
			public event OnLogHandler OnLog;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public void FireLog(string connectionId, int logLevel, string message, string logType)
			{
			  
				// With no Log subscriber the message is discarded here, and the level and type are
				// not inspected at all.
				if (OnLog == null) return;

        SshdaemonLogEventArgs e = new SshdaemonLogEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase) obj).GetCharset();
				e._ConnectionId = connectionId;
				e._LogLevel = logLevel;
				e._Message = message;
				// Level and type are copied unchanged; no filtering by level happens in this
				// method.
				e._LogType = logType;
        try
        {
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnLog, e); else OnLog(this, e);
        } catch (Exception ex)
        {
          App.Cryptography.SshException ce = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the Log event handler: " + ex.Message);
          ReportEventError(ce);
          obj.ReportError(ce);
        }
			}
#endregion

#region SSHChannelClosed

			public delegate void OnSSHChannelClosedHandler(object sender, SshdaemonSSHChannelClosedEventArgs e);
			[Description("Fired when a channel is closed.")]
			public event OnSSHChannelClosedHandler OnSSHChannelClosed;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public void FireSSHChannelClosed(string connectionId, string channelId)
			{
			  
				// Raised per channel; the connection id and channel id together identify which
				// channel closed.
				if (OnSSHChannelClosed == null) return;

        SshdaemonSSHChannelClosedEventArgs e = new SshdaemonSSHChannelClosedEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase) obj).GetCharset();
				e._ConnectionId = connectionId;
				e._ChannelId = channelId;
        try
        {
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnSSHChannelClosed, e); else OnSSHChannelClosed(this, e);
        } catch (Exception ex)
        {
          App.Cryptography.SshException ce = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the SSHChannelClosed event handler: " + ex.Message);
          ReportEventError(ce);
          obj.ReportError(ce);
        }
			}
#endregion

#region SSHChannelDataIn

			public delegate void OnSSHChannelDataInHandler(object sender, SshdaemonSSHChannelDataInEventArgs e);
			[Description("Fired when data is received on an SSH channel.")]
			public event OnSSHChannelDataInHandler OnSSHChannelDataIn;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public void FireSSHChannelDataIn(string connectionId, string channelId, byte[] data)
			{
			  
				// Incoming channel data reaches the application only through this event; with no
				// subscriber, the bytes are not surfaced anywhere in this class.
				if (OnSSHChannelDataIn == null) return;

        SshdaemonSSHChannelDataInEventArgs e = new SshdaemonSSHChannelDataInEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase) obj).GetCharset();
				e._ConnectionId = connectionId;
				e._ChannelId = channelId;
				e._DataB = data;
        try
        {
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnSSHChannelDataIn, e); else OnSSHChannelDataIn(this, e);
        } catch (Exception ex)
        {
          App.Cryptography.SshException ce = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the SSHChannelDataIn event handler: " + ex.Message);
          ReportEventError(ce);
          obj.ReportError(ce);
        }
			}
#endregion

#region SSHChannelEOF

			public delegate void OnSSHChannelEOFHandler(object sender, SshdaemonSSHChannelEOFEventArgs e);
			[Description("Fired when the remote peer signals the end of the data stream for the channel.")]
			public event OnSSHChannelEOFHandler OnSSHChannelEOF;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public void FireSSHChannelEOF(string connectionId, string channelId)
			{
			  
				// Signals end of data from the peer for one channel; no reply flows back to the
				// engine.
				if (OnSSHChannelEOF == null) return;

        SshdaemonSSHChannelEOFEventArgs e = new SshdaemonSSHChannelEOFEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase) obj).GetCharset();
				e._ConnectionId = connectionId;
				e._ChannelId = channelId;
        try
        {
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnSSHChannelEOF, e); else OnSSHChannelEOF(this, e);
        } catch (Exception ex)
        {
          App.Cryptography.SshException ce = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the SSHChannelEOF event handler: " + ex.Message);
          ReportEventError(ce);
          obj.ReportError(ce);
        }
			}
#endregion

#region SSHChannelOpened

			public delegate void OnSSHChannelOpenedHandler(object sender, SshdaemonSSHChannelOpenedEventArgs e);
			[Description("Fired when a channel is successfully opened.")]
			public event OnSSHChannelOpenedHandler OnSSHChannelOpened;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public void FireSSHChannelOpened(string connectionId, string channelId)
			{
			  
				// Raised once a channel is open; no reply field exists, so the engine's behaviour
				// is not affected by the handler.
				if (OnSSHChannelOpened == null) return;

        SshdaemonSSHChannelOpenedEventArgs e = new SshdaemonSSHChannelOpenedEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase) obj).GetCharset();
				e._ConnectionId = connectionId;
				e._ChannelId = channelId;
        try
        {
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnSSHChannelOpened, e); else OnSSHChannelOpened(this, e);
        } catch (Exception ex)
        {
          App.Cryptography.SshException ce = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the SSHChannelOpened event handler: " + ex.Message);
          ReportEventError(ce);
          obj.ReportError(ce);
        }
			}
#endregion

#region SSHChannelOpenRequest

			public delegate void OnSSHChannelOpenRequestHandler(object sender, SshdaemonSSHChannelOpenRequestEventArgs e);
			[Description("Fired when a client attempts to open a new channel.")]
			public event OnSSHChannelOpenRequestHandler OnSSHChannelOpenRequest;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public void FireSSHChannelOpenRequest(string connectionId, string channelId, string service, byte[] parameters, bool[] accept)
			{
			  
				// With no subscriber the early return leaves accept[0] as the engine set it, so
				// the engine's own default decides whether the channel opens.
				if (OnSSHChannelOpenRequest == null) return;

        SshdaemonSSHChannelOpenRequestEventArgs e = new SshdaemonSSHChannelOpenRequestEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase) obj).GetCharset();
				e._ConnectionId = connectionId;
				e._ChannelId = channelId;
				e._Service = service;
				e._ParametersB = parameters;
				// Same in/out pattern as FireConnectionRequest: accept[0] seeds e.Accept, and the
				// handler's answer is copied back below.
				e._Accept = accept[0];
        try
        {
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnSSHChannelOpenRequest, e); else OnSSHChannelOpenRequest(this, e);
        } catch (Exception ex)
        {
          App.Cryptography.SshException ce = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the SSHChannelOpenRequest event handler: " + ex.Message);
          ReportEventError(ce);
          obj.ReportError(ce);
        }
				accept[0] = e._Accept;
			}
#endregion

#region SSHChannelReadyToSend

			public delegate void OnSSHChannelReadyToSendHandler(object sender, SshdaemonSSHChannelReadyToSendEventArgs e);
			[Description("Fired when the component is ready to send data.")]
			public event OnSSHChannelReadyToSendHandler OnSSHChannelReadyToSend;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public void FireSSHChannelReadyToSend(string connectionId, string channelId)
			{
			  
				// Raised when a channel can take more outgoing data; handlers typically resume
				// SendChannelData from here.
				if (OnSSHChannelReadyToSend == null) return;

        SshdaemonSSHChannelReadyToSendEventArgs e = new SshdaemonSSHChannelReadyToSendEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase) obj).GetCharset();
				e._ConnectionId = connectionId;
				e._ChannelId = channelId;
        try
        {
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnSSHChannelReadyToSend, e); else OnSSHChannelReadyToSend(this, e);
        } catch (Exception ex)
        {
          App.Cryptography.SshException ce = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the SSHChannelReadyToSend event handler: " + ex.Message);
          ReportEventError(ce);
          obj.ReportError(ce);
        }
			}
#endregion

#region SSHChannelRequest

			public delegate void OnSSHChannelRequestHandler(object sender, SshdaemonSSHChannelRequestEventArgs e);
			[Description("Fired when the SSHHost sends a channel request to the client.")]
			public event OnSSHChannelRequestHandler OnSSHChannelRequest;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public void FireSSHChannelRequest(string connectionId, string channelId, string requestType, byte[] packet, bool[] success)
			{
			  
				// With no subscriber, success[0] keeps the engine's value.
				if (OnSSHChannelRequest == null) return;

        SshdaemonSSHChannelRequestEventArgs e = new SshdaemonSSHChannelRequestEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase) obj).GetCharset();
				e._ConnectionId = connectionId;
				e._ChannelId = channelId;
				e._RequestType = requestType;
				e._PacketB = packet;
				// success is an in/out flag like accept in the other request events; the handler's
				// answer is copied back after the call.
				e._Success = success[0];
        try
        {
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnSSHChannelRequest, e); else OnSSHChannelRequest(this, e);
        } catch (Exception ex)
        {
          App.Cryptography.SshException ce = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the SSHChannelRequest event handler: " + ex.Message);
          ReportEventError(ce);
          obj.ReportError(ce);
        }
				// Copied back whether or not the handler threw.
				success[0] = e._Success;
			}
#endregion

#region SSHChannelRequested

			public delegate void OnSSHChannelRequestedHandler(object sender, SshdaemonSSHChannelRequestedEventArgs e);
			[Description("Fired if the SSHChannelRequest was successful, any further processing for the channel request should be done here.")]
			public event OnSSHChannelRequestedHandler OnSSHChannelRequested;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public void FireSSHChannelRequested(string connectionId, string channelId, string requestType, byte[] packet)
			{
			  
				// Follows FireSSHChannelRequest when that request succeeded. It carries no reply
				// field, so nothing is written back.
				if (OnSSHChannelRequested == null) return;

        SshdaemonSSHChannelRequestedEventArgs e = new SshdaemonSSHChannelRequestedEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase) obj).GetCharset();
				e._ConnectionId = connectionId;
				e._ChannelId = channelId;
				e._RequestType = requestType;
				e._PacketB = packet;
        try
        {
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnSSHChannelRequested, e); else OnSSHChannelRequested(this, e);
        } catch (Exception ex)
        {
          App.Cryptography.SshException ce = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the SSHChannelRequested event handler: " + ex.Message);
          ReportEventError(ce);
          obj.ReportError(ce);
        }
			}
#endregion

#region SSHServiceRequest

			public delegate void OnSSHServiceRequestHandler(object sender, SshdaemonSSHServiceRequestEventArgs e);
			[Description("Fired when a client requests a service to be started.")]
			public event OnSSHServiceRequestHandler OnSSHServiceRequest;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public void FireSSHServiceRequest(string connectionId, string service, bool[] accept)
			{
			  
				if (OnSSHServiceRequest == null) return;

        SshdaemonSSHServiceRequestEventArgs e = new SshdaemonSSHServiceRequestEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase) obj).GetCharset();
				e._ConnectionId = connectionId;
				e._Service = service;
				// Same in/out flag pattern: the engine's accept[0] seeds e.Accept, and the handler
				// may change it.
				e._Accept = accept[0];
        try
        {
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnSSHServiceRequest, e); else OnSSHServiceRequest(this, e);
        } catch (Exception ex)
        {
          App.Cryptography.SshException ce = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the SSHServiceRequest event handler: " + ex.Message);
          ReportEventError(ce);
          obj.ReportError(ce);
        }
				accept[0] = e._Accept;
			}
#endregion

#region SSHStatus

			public delegate void OnSSHStatusHandler(object sender, SshdaemonSSHStatusEventArgs e);
			[Description("Shows the progress of the secure connection.")]
			public event OnSSHStatusHandler OnSSHStatus;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public void FireSSHStatus(string connectionId, string message)
			{
			  
				// Progress messages only; no reply flows back to the engine.
				if (OnSSHStatus == null) return;

        SshdaemonSSHStatusEventArgs e = new SshdaemonSSHStatusEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase) obj).GetCharset();
				e._ConnectionId = connectionId;
				e._Message = message;
        try
        {
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnSSHStatus, e); else OnSSHStatus(this, e);
        } catch (Exception ex)
        {
          App.Cryptography.SshException ce = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the SSHStatus event handler: " + ex.Message);
          ReportEventError(ce);
          obj.ReportError(ce);
        }
			}
#endregion

#region SSHUserAuthRequest

			public delegate void OnSSHUserAuthRequestHandler(object sender, SshdaemonSSHUserAuthRequestEventArgs e);
			[Description("Fires when a client attempts to authenticate a connection.")]
			public event OnSSHUserAuthRequestHandler OnSSHUserAuthRequest;

			[EditorBrowsable(EditorBrowsableState.Never)]
			public void FireSSHUserAuthRequest(string connectionId, string user, string service, string authMethod, string authParam, bool[] accept, bool[] partialSuccess, string[] availableMethods, string keyAlgorithm)
			{
			  
				// With no subscriber, all three reply slots keep the values the engine passed in.
				if (OnSSHUserAuthRequest == null) return;

        SshdaemonSSHUserAuthRequestEventArgs e = new SshdaemonSSHUserAuthRequestEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase) obj).GetCharset();
				e._ConnectionId = connectionId;
				e._User = user;
				e._Service = service;
				e._AuthMethod = authMethod;
				e._AuthParam = authParam;
				// Three in/out values (accept, partialSuccess and availableMethods) each travel as
				// element 0 of an array. They are preloaded into the args here and copied back
				// after the handler.
				e._Accept = accept[0];
				e._PartialSuccess = partialSuccess[0];
				// availableMethods is a string slot rather than a flag; whatever string the
				// handler leaves in AvailableMethods is returned to the engine in
				// availableMethods[0].
				e._AvailableMethods = availableMethods[0];
				e._KeyAlgorithm = keyAlgorithm;
        try
        {
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnSSHUserAuthRequest, e); else OnSSHUserAuthRequest(this, e);
        } catch (Exception ex)
        {
          App.Cryptography.SshException ce = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the SSHUserAuthRequest event handler: " + ex.Message);
          ReportEventError(ce);
          obj.ReportError(ce);
        }
				// All three slots are copied back even if the handler threw, so partial changes it
				// made before failing still take effect.
				accept[0] = e._Accept;
				partialSuccess[0] = e._PartialSuccess;
				availableMethods[0] = e._AvailableMethods;
			}
#endregion

    /// <summary>
    /// Forwards a handler failure to OnError with the wrapped code and description. It calls
    /// OnError directly on the current thread rather than through InvokeEvent, and does nothing
    /// when there is no subscriber.
    /// </summary>
    private void ReportEventError(App.Cryptography.SshException ce)
    {
        if (OnError != null) {
          SshdaemonErrorEventArgs e = new SshdaemonErrorEventArgs();
          e._ErrorCode = ce.GetCode();
          e._Description = ce.GetDescription();
          OnError(this, e);
        }
    }

    // .NET-specific methods

    /// <summary>
    /// type=System.Windows.Forms.Control.
		/// If set to a valid Control, all event calls are synchronized through it.
    /// </summary>
		[Description("If set to a valid Control, all event calls are synchronized through it.")]
		[DefaultValue(null)]
		[Browsable(true)]
    public System.Windows.Forms.Control InvokeThrough
    {
        // Plain field access. Setting null makes every Fire method call its handler on the
        // engine's calling thread.
        get { return invoker; }
        set { invoker = value; }
    }
    private System.Windows.Forms.Control invoker = null;

    /// <summary>
    /// Runs a handler on the control's thread and blocks until it finishes. BeginInvoke queues the
    /// delegate with this component as sender. The loop polls IsCompleted through ThreadHelper.Wait
    /// on syncObj every 10 ms. EndInvoke then rethrows any exception from the handler, so the
    /// calling Fire method's catch block reports it.
    /// </summary>
    private void InvokeEvent(Delegate onEventDelegate, object onEventArgs)
    {
      // syncObj stays held for the whole call, so other code locking the same object waits until
      // the handler has completed.
      lock (syncObj)
      {
        IAsyncResult ar = invoker.BeginInvoke(onEventDelegate, new object[] { this, onEventArgs });
        while (!ar.IsCompleted)
        {
          App.Cryptography.ThreadHelper.Wait(syncObj, 10);
        }
        invoker.EndInvoke(ar);
      }
    }

    /// <summary>
    /// type=System.Object.
		/// Gets or sets an object that can be used to synchronize access to this component.
		/// </summary>
		[Description("Gets or sets an object that can be used to synchronize access to this component.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Browsable(false)]
		public object SyncRoot
		{
			// There is no local copy; both accessors go straight to the engine.
			get { return obj.GetSyncRoot(); }
			set { obj.SetSyncRoot(value); }
		}

		/// <summary>
		///   A collection of currently open channels.
		/// </summary>
		[Description("A collection of currently open channels.")]
		[Browsable(true)]
		[Category("SSHDaemon")]
		[DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)]
		public SSHChannelMap Channels
		{
			get
			{
				try
				{
					// A new map wrapper is built from the engine's channel set on every read.
					return new SSHChannelMap(obj.GetChannels());
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
		}

		/// <summary>
		///   The maximum number of pending connections maintained by the TCP/IP subsystem.
		/// </summary>
		[Description("The maximum number of pending connections maintained by the TCP/IP subsystem.")]
		[DefaultValue(5)]
		[Browsable(false)]
		[Category("SSHDaemon")]
		[DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)]
		public int ConnectionBacklog
		{
			get
			{
				try
				{
					// Only SshException is caught, so a failure of this cast would surface as an
					// unwrapped InvalidCastException.
					return ((App.Cryptography.ListenerEngine) obj).GetConnectionBacklog();
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
			set
			{
				try
				{
					((App.Cryptography.ListenerEngine) obj).SetConnectionBacklog(value);
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
		}
		
		/// <summary>
		///   A collection of currently connected SSH clients.
		/// </summary>
		[Description("A collection of currently connected SSH clients.")]
		[Browsable(true)]
		[Category("SSHDaemon")]
		[DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)]
		public SSHConnectionMap Connections
		{
			get
			{
				try
				{
					// As with Channels, each read wraps the engine's current connection set in a
					// new map.
					return new SSHConnectionMap(obj.GetConnections());
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
		}

		/// <summary>
		///   Specifies the supported authentication methods.
		/// </summary>
		[Description("Specifies the supported authentication methods.")]
		[Browsable(true)]
		[Category("SSHDaemon")]
		[DefaultValue("password,publickey")]
		[DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)]
		public string DefaultAuthMethods
		{
			get
			{
				try
				{
					return obj.GetAuthenticationMethods();
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
			set
			{
				try
				{
					// The string is passed as given; the constructor's "password,publickey" is the
					// starting value.
					obj.SetAuthenticationMethods(value);
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
		}

		/// <summary>
		///   An initial timeout value to be used by incoming connections.
		/// </summary>
		[Description("An initial timeout value to be used by incoming connections.")]
		[Browsable(true)]
		[Category("SSHDaemon")]
		[DefaultValue(60)]
		[DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)]
		public int DefaultTimeout
		{
			get
			{
				try
				{
					// The getter reads through the ConnectionEngine view of the engine, while the
					// setter calls the engine directly.
					return ((App.Cryptography.ConnectionEngine) obj).GetDefaultTimeout();
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
			set
			{
				try
				{
					obj.SetDefaultTimeout(value);
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
		}

		/// <summary>
		///   The instructions to send to the client during keyboard-interactive authentication.
		/// </summary>
		[Description("The instructions to send to the client during keyboard-interactive authentication.")]
		[Browsable(true)]
		[Category("SSHDaemon")]
		[DefaultValue("")]
		[DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)]
		public string KeyboardInteractiveMessage
		{
			get
			{
				try
				{
					return obj.GetKerberosSpn();
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
			set
			{
				try
				{
					obj.SetServerBanner(value);
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
		}

		/// <summary>
		///   A collection of prompts to present to the user for keyboard-interactive authentication.
		/// </summary>
		[Description("A collection of prompts to present to the user for keyboard-interactive authentication.")]
		[Browsable(true)]
		[Category("SSHDaemon")]
		[DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Content)]
		public SSHPromptList KeyboardInteractivePrompts
		{
			get
			{
				try
				{
					return new SSHPromptList(obj.GetExtraBanners(), false);
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
		}

		/// <summary>
		///   If True, the component accepts incoming connections on LocalPort.
		/// </summary>
		[Description("If True, the component accepts incoming connections on LocalPort.")]
		[DefaultValue(false)]
		[Browsable(false)]
		[Category("SSHDaemon")]
		[DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)]
		public bool Listening
		{
			get
			{
				try
				{
					// Reading Listening is not guarded by RTKCheck; only changing it triggers
					// validation.
					return ((App.Cryptography.ListenerEngine) obj).IsListening();
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
			set
			{
        // Starting or stopping the listener requires licensing to pass first, so an unlicensed
        // component fails here before any socket is opened or closed.
        RTKCheck();

				try
				{
					obj.SetListening(value);
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
		}

		/// <summary>
		///   The name of the local host or user-assigned IP interface through which connections are initiated or accepted.
		/// </summary>
		[Description("The name of the local host or user-assigned IP interface through which connections are initiated or accepted.")]
		[Browsable(true)]
		[Category("SSHDaemon")]
		[DefaultValue("")]
		[DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)]
		public string LocalHost
		{
			get
			{
				try
				{
					return obj.GetLocalHost();
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
			set
			{
				try
				{
					// Applied immediately to the engine; this class keeps no copy of the host.
					obj.SetLocalHost(value);
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
		}

		/// <summary>
		///   The TCP port in the local host where the component listens.
		/// </summary>
		[Description("The TCP port in the local host where the component listens.")]
		[Browsable(true)]
		[Category("SSHDaemon")]
		[DefaultValue(22)]
		[DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)]
		public int LocalPort
		{
			get
			{
				try
				{
					return obj.GetLocalPort();
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
			set
			{
				try
				{
					// No range check is made here; the value goes to the engine unchanged.
					obj.SetLocalPort(value);
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
		}

		/// <summary>
		///   A certificate to be used during SSH negotiation.
		/// </summary>
		[Description("A certificate to be used during SSH negotiation.")]
		[Browsable(true)]
		[Category("SSHDaemon")]
		[DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Content)]
		[Editor(typeof(CertificateUITypeEditor), typeof(UITypeEditor))]
		public Certificate SSHCert
		{
			get
			{
				try
				{
					// A missing host key maps to null rather than to an empty Certificate.
					App.Cryptography.CertificateData ret84 = obj.GetHostKey();
          return ret84 != null ? new Certificate(ret84) : null;
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
			set
			{
				try
				{
					// Assigning null clears the host key; otherwise the engine receives the
					// certificate's unwrapped data.
					obj.SetHostKey(value != null ? value.Unwrap() : null);
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeSSHCert()
		{
			// ShouldSerialize followed by the property name is the designer convention for
			// deciding whether to write SSHCert out, and it does so only when a host key is set.
			// Reading SSHCert here can throw the wrapped exception.
			return SSHCert != null;
		}

		/// <summary>
		///   A comma-separated list containing all allowable compression algorithms.
		/// </summary>
		[Description("A comma-separated list containing all allowable compression algorithms.")]
		[Browsable(true)]
		[Category("SSHDaemon")]
		[DefaultValue("none,zlib")]
		[DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)]
		public string SSHCompressionAlgorithms
		{
			get
			{
				try
				{
					return obj.GetCompressionList();
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
			set
			{
				try
				{
					// The comma-separated list is forwarded unchanged; the constructor sets
					// "none,zlib" as the starting list.
					obj.SetCompressionAlgorithms(value);
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
		}

		/// <summary>
		///   A comma-separated list containing all allowable encryption algorithms.
		/// </summary>
		[Description("A comma-separated list containing all allowable compression algorithms.")]
		[Browsable(true)]
		[Category("SSHDaemon")]
		[DefaultValue("aes256-ctr,aes192-ctr,aes128-ctr,aes256-cbc,aes192-cbc,aes128-cbc,3des-ctr,3des-cbc,blowfish-cbc,arcfour256,arcfour128,arcfour,cast128-cbc,aes256-gcm@openssh.com,aes128-gcm@openssh.com,chacha20-poly1305@openssh.com")]
		[DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)]
		public string SSHEncryptionAlgorithms
		{
			get
			{
				try
				{
					return obj.GetEncryptionList();
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
			set
			{
				try
				{
					obj.SetEncryptionAlgorithms(value);
				}
				catch(App.Cryptography.SshException e)
				{
					throw new IPWorksSSHSshdaemonException(e);
				}
			}
		}

		/// <summary>
		///   Closes the specified channel.
		/// </summary>
		public void CloseChannel(string channelId)
		{
      // Each operational method starts with RTKCheck, so an unlicensed component fails before
      // touching the engine.
      RTKCheck();

			try
			{
				obj.ResetChannel(channelId);
			}
			catch(App.Cryptography.SshException e)
			{
				throw new IPWorksSSHSshdaemonException(e);
			}
		}
		
    public string Config(string configurationString)
		{
      // Three queries are answered here before RTKCheck, so they work even without a valid
      // license. The comparison is exact and case-sensitive, so "nodeid" goes on to the engine
      // instead.
      if (configurationString == "NodeID") return App.Cryptography.SystemInfo.GetNodeId();
      if (configurationString == "BuildInfo") return "20.0.7529";
      // Reports on the current rtk, which may be null if no key was given or derived.
      if (configurationString == "LicenseInfo") return App.Cryptography.LicenseHelper.GetLicenseInfo(73, typeof(Sshdaemon), rtk, "");
      RTKCheck();
			try
			{
				// Any other string goes to the engine's configuration handler, and its
				// SshException is wrapped like the rest.
				return ((App.Cryptography.IEngineBase) obj).Config(configurationString);
			}
			catch(App.Cryptography.SshException e)
			{
				throw new IPWorksSSHSshdaemonException(e);
			}
		}

		/// <summary>
		///   Disconnects from the host.
		/// </summary>
		public void Disconnect(string connectionId)
		{
      // The cast selects the ConnectionEngine disconnect for the given id.
      RTKCheck();

			try
			{
				((App.Cryptography.ConnectionEngine) obj).Disconnect(connectionId);
			}
			catch(App.Cryptography.SshException e)
			{
				throw new IPWorksSSHSshdaemonException(e);
			}
		}
    
		/// <summary>
		///   Processes events from the internet connection queue.
		/// </summary>
		public void DoEvents()
		{
      RTKCheck();

			try
			{
				// Runs the engine's pending work on the calling thread; only SshException from it
				// is wrapped.
				obj.DoEvents();
			}
			catch(App.Cryptography.SshException e)
			{
				throw new IPWorksSSHSshdaemonException(e);
			}
		}

		/// <summary>
		///   Forces a key exchange with the remote peer.
		/// </summary>
    public void ExchangeKeys(string connectionId)
		{
      RTKCheck();

			try
			{
				obj.CloseConnection(connectionId);
			}
			catch(App.Cryptography.SshException e)
			{
				throw new IPWorksSSHSshdaemonException(e);
			}
		}

		/// <summary>
		///   Gets a field in a packet.
		/// </summary>
		public string GetSSHParam(byte[] payload, string field)
		{
      RTKCheck();

			try
			{
				return obj.UnprotectData(payload, field);
			}
			catch(App.Cryptography.SshException e)
			{
				throw new IPWorksSSHSshdaemonException(e);
			}
		}

		/// <summary>
		///   Gets a field in a packet.
		/// </summary>
		public byte[] GetSSHParamBytes(byte[] payload, string field)
		{
      RTKCheck();

			try
			{
				return obj.ProtectData(payload, field);
			}
			catch(App.Cryptography.SshException e)
			{
				throw new IPWorksSSHSshdaemonException(e);
			}
		}

		/// <summary>
		///   Negotiates the opening of an SSH channel.
		/// </summary>
		public string OpenChannel(string connectionId, string channelType)
		{
      RTKCheck();

			try
			{
				// The string returned by the engine is passed back to the caller unchanged.
				return obj.OpenChannel(connectionId, channelType);
			}
			catch(App.Cryptography.SshException e)
			{
				throw new IPWorksSSHSshdaemonException(e);
			}
		}
    
		/// <summary>
		///   Resets the component's properties to their default values.
		/// </summary>
		public void Reset()
		{
      RTKCheck();

			try
			{
				// Resets on the engine side only; the constructor's defaults are not reapplied
				// here, so the result depends on the engine's own defaults.
				obj.Reset();
			}
			catch(App.Cryptography.SshException e)
			{
				throw new IPWorksSSHSshdaemonException(e);
			}
		}

		/// <summary>
		///   Sends data on a channel.
		/// </summary>
		public void SendChannelData(string channelId, byte[] data)
		{
      RTKCheck();

			try
			{
				// Guarded like the other operational calls; the engine receives the channel id and
				// data as given.
				obj.SendChannelData(channelId, data);
			}
			catch(App.Cryptography.SshException e)
			{
				throw new IPWorksSSHSshdaemonException(e);
			}
		}

		/// <summary>
		///   Forms and sends an SSH packet.
		/// </summary>
		public void SendSSHPacket(string channelId, int packetType, byte[] payload)
		{
      RTKCheck();

			try
			{
				// packetType and payload go to the engine unchanged; no validation of the type is
				// done in this class.
				obj.SendRequest(channelId, packetType, payload);
			}
			catch(App.Cryptography.SshException e)
			{
				throw new IPWorksSSHSshdaemonException(e);
			}
		}

		/// <summary>
		///   Sets a field in a packet.
		/// </summary>
		public byte[] SetSSHParam(byte[] payload, string fieldType, string fieldValue)
		{
      RTKCheck();

			try
			{
				return obj.ProtectDataWithKey(payload, fieldType, fieldValue);
			}
			catch(App.Cryptography.SshException e)
			{
				throw new IPWorksSSHSshdaemonException(e);
			}
		}

		/// <summary>
		///   Shuts down the server completely.
		/// </summary>
		public void Shutdown()
		{
      RTKCheck();

			try
			{
				// Like the other operations, Shutdown requires RTKCheck to pass first.
				obj.Shutdown();
			}
			catch(App.Cryptography.SshException e)
			{
				throw new IPWorksSSHSshdaemonException(e);
			}
		}

    private static object httpCtx = null;

    private static object GetHttpContext()
    {
      try {
        // Returns httpCtx if it is set, otherwise GetHttpContextBase's value. An exception from
        // either is swallowed and reported as null, so the constructor then moves on to its other
        // licensing branches.
        return httpCtx ?? GetHttpContextBase();

      } catch {
        return null;
      }
    }

    private static object GetHttpContextBase()
    {
      return null;
    }
	}

}
