/*
 * Wraps an SshTunnelEngine as a Windows Forms designer component that exposes SSH tunnel settings
 * as properties and raises the engine's callbacks as .NET events. The constructor creates the
 * engine with the shared syncObj, loads default settings into it, and then takes one of four
 * licensing paths. Each property and method forwards to the engine and rethrows SshException as
 * IPWorksSSHSshtunnelException; the Connected and Listening setters and the action methods first
 * call RTKCheck. The Fire* methods, the ISshTunnelEvents members given to the engine through this,
 * build an event-args object and run the handler directly or through the InvokeThrough control.
 * Where the engine passes a single-element array, they copy the handler's answer back into it.
 * Disposal releases the license and the engine before the base Component cleanup.
 */
using System;
using System.ComponentModel;
using nsoftware.IPWorksSSH;
using System.ComponentModel.Design;
using System.Windows.Forms;
using System.Drawing.Design;
using App.Cryptography;


namespace nsoftware.IPWorksSSH {
    /// <summary>
    /// DefaultEvent makes OnSSHStatus the event the designer wires up by default.
    /// LicenseProviderAttribute names the provider type that LicenseManager.Validate consults for
    /// the checks in the constructor.
    /// </summary>
    [DefaultEvent("OnSSHStatus")]
    [LicenseProviderAttribute(typeof(SshtunnelExtraValues))]
    public class Sshtunnel : System.ComponentModel.Component, ISshTunnelEvents {
        /// <summary>
        /// Engine that holds every setting and connection. It is created once in the constructor
        /// and disposed in MyDispose; nearly every member below is a thin forward to it.
        /// </summary>
        private SshTunnelEngine obj = null;
        /// <summary>
        /// Passed to the engine and also used as the lock in InvokeEvent, so marshalled event
        /// dispatch and the engine share one monitor object.
        /// </summary>
        private object syncObj = new Object();
        /// <summary>
        /// Static key for LicenseManager.LockContext and UnlockContext. While the lock is held,
        /// only code with this exact object can unlock the context, and that lock is shared by
        /// every instance of this class.
        /// </summary>
        private static readonly Object licenseManagerLock = new Object();
        /// <summary>
        /// License returned by LicenseManager.Validate, which is set only in the final constructor
        /// branch. It stays null for the exempt, runtime-key and web-context paths, and MyDispose
        /// releases it.
        /// </summary>
        private License lob = null;

        /// <summary>
        /// Static context object that GetHttpContext returns when it is non-null. When it is null,
        /// GetHttpContextBase is asked instead.
        /// </summary>
        private static object httpCtx = null;

        /// <summary>
        /// Any exception while getting the context becomes null. The constructor then skips the
        /// web-context branch and uses the plain LicenseManager.Validate path.
        /// </summary>
        private static Object GetHttpContext()
        {
            try {
                return httpCtx ?? GetHttpContextBase();
            }
            catch (Exception) {
                return null;
            }
        }

        /// <summary>
        /// Always returns null, so with httpCtx unset GetHttpContext also yields null and the
        /// web-context license branch is never entered.
        /// </summary>
        private static Object GetHttpContextBase() {
            return null;
        }

        // constructors
        public Sshtunnel() : this(null, null) { }
        
        /// <summary>
        /// All the short constructors chain into the two-argument one, so initialisation has a
        /// single path. Passing rtk here causes an immediate runtime-key check.
        /// </summary>
        public Sshtunnel(String rtk) : this(null, rtk) { }
        
        /// <summary>
        /// Passing a container registers the component with it, so disposing the container also
        /// disposes this instance.
        /// </summary>
        public Sshtunnel(IContainer container) : this(container, null) { }
        
        
        /// <summary>
        /// Becomes true once the runtime key has passed, or at once when the process is
        /// license-exempt. After that, RTKCheck does nothing.
        /// </summary>
        private bool rtk_pass = false;
        public Sshtunnel(IContainer container, String rtk) {

            // Registration comes before the engine exists, so the container holds this component
            // even if the setup below fails.
            if (container != null) container.Add(this);

            // These values match the DefaultValue attributes on the matching properties, so the
            // designer leaves out any property still at its initial value. Examples are SSHPort
            // 22, Linger true and LocalPort 0.
            try {
                obj = new SshTunnelEngine(this, syncObj);
                // An empty array, not null, gives incoming connections no default line terminator
                // while still handing the engine a real buffer.
                obj.SetDefaultEOL(new byte[0]);
                obj.SetDefaultSingleLineMode(false);
                obj.SetDefaultTimeout(0);
                obj.SetKeepAlive(false);
                obj.SetLinger(true);
                obj.SetLocalPort(0);
                // The engine stores the auth mode as an int, so the enum is cast here and cast
                // back in the SSHAuthMode getter.
                obj.SetSSHAuthMode((int)SshtunnelSSHAuthModes.amPassword);
                obj.SetSSHCompressionAlgorithms("none,zlib");
                obj.SetSSHEncryptionAlgorithms("aes256-ctr,aes192-ctr,aes128-ctr,aes256-cbc,aes192-cbc,aes128-cbc,3des-ctr,3des-cbc,blowfish-cbc,arcfour256,arcfour128,arcfour,cast128-cbc,aes256-gcm@openssh.com,aes128-gcm@openssh.com,chacha20-poly1305@openssh.com");
                obj.SetSSHForwardHost("");
                obj.SetSSHForwardPort(0);
                obj.SetSSHHost("");
                obj.SetSSHPassword("");
                obj.SetSSHPort(22);
                obj.SetSSHUser("");
            }
            catch (SshException) { }

            // The branches are tried in order: process exemption, then an explicit runtime key,
            // then a web context at runtime, and finally standard design-time or runtime
            // validation. Only the first match runs.
            if (IEngineBase.IsLicenseExempt()) {
                rtk_pass = true;
            }
            else if (rtk != null) {
                // The key is stored before RTKCheck because RTKCheck reads the rtk field, not a
                // parameter.
                this.rtk = rtk;
                RTKCheck();
            }
            else if (GetHttpContext() != null &&
                System.ComponentModel.LicenseManager.CurrentContext.UsageMode == System.ComponentModel.LicenseUsageMode.Runtime)
            {
              // Locking on the LicenseManager type serialises this temporary context swap across
              // every instance in the process.
              lock (typeof(System.ComponentModel.LicenseManager)) {
                // The current context is saved so the finally block can restore it even when
                // Validate throws.
                System.ComponentModel.LicenseContext saveLicenseManagerContext = System.ComponentModel.LicenseManager.CurrentContext;
                try {
                  // Validation runs under App.Cryptography.RuntimeLicenseContext instead of
                  // whatever context was current.
                  System.ComponentModel.LicenseManager.CurrentContext = new App.Cryptography.RuntimeLicenseContext();
                  // LockContext stops other code from replacing CurrentContext until UnlockContext
                  // is called with the same key object.
                  System.ComponentModel.LicenseManager.LockContext(licenseManagerLock);
                  // The returned License is discarded and any failure is swallowed by the empty
                  // catch, so this branch never stops construction and leaves lob null.
                  System.ComponentModel.LicenseManager.Validate(typeof(Sshtunnel), this);
                } catch (Exception) {
                } finally {
                  // Unlocking comes before restoring because CurrentContext cannot be assigned
                  // while the context is locked.
                  System.ComponentModel.LicenseManager.UnlockContext(licenseManagerLock);
                  System.ComponentModel.LicenseManager.CurrentContext = saveLicenseManagerContext;
                }
              }
            }
            else
            {
                // LicenseManager.Validate(Type, object) throws LicenseException when no valid
                // license is found, so construction fails here. On success, the License is kept in
                // lob for disposal.
                lob = System.ComponentModel.LicenseManager.Validate(typeof(Sshtunnel), this);
            }

        }

        [DefaultValue("IPWorks SSH 2020 - www.sshvendor.example")]
        [ParenthesizePropertyName(true)]
        [Description("Information about the component. Click to visit the product web page.")]
        [Editor(typeof(AboutSshtunnelTypeEditor), typeof(UITypeEditor))]
        public String About {
            // Returns a fixed product-and-build string. The empty setter lets the property grid
            // show an editable About entry without any value being stored.
            get { return "IPWorks SSH 2020 [Build 7529]"; }
            set { }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        [DefaultValue("")]
        [Category("SSHTunnel")]
        [Description("Runtime license key (derived automatically from the development license).")]
        [Browsable(false)]
        public String RuntimeLicense {
            // Returns the cached key when non-empty. Otherwise it asks LicenseHelper for the key
            // for product code 81 and this type, caches it in rtk, and maps a null or failed
            // lookup to "".
            get { if (rtk != null && rtk.Length > 0) return rtk; else try {
                int _n=0;
                // _n is passed by reference as GetRuntimeKey requires; this getter does not read
                // it afterwards.
                rtk = LicenseHelper.GetRuntimeKey(81, typeof(Sshtunnel), ref _n);
              } catch (Exception) { }
              return ((rtk == null) ? "" : rtk); }
            // Null or empty values are ignored. "-" clears the key: it is first stored by the
            // length test and then reset to null by the second test, so the next get derives the
            // key again.
            set { if (value != null && value.Length > 0) rtk = value; if (value == "-") rtk = null; }
        }
        private String rtk = null;
        /// <summary>
        /// Validates the stored key with CheckRuntimeKey only until the first success. If that call
        /// throws, rtk_pass stays false and the next guarded call checks again.
        /// </summary>
        private void RTKCheck() {
            if (!rtk_pass) { LicenseHelper.CheckRuntimeKey(81, typeof(Sshtunnel), rtk); rtk_pass = true; }
        }

        /// <summary>
        /// lob is set to null after release so a repeated Dispose does not dispose the same License
        /// twice.
        /// </summary>
        private void MyDispose() {
            if (lob != null) {
                lob.Dispose();
                lob = null;
            }
            if (obj != null) obj.Dispose();
        }
        /// <summary>
        /// The finally block ensures base.Dispose runs, which removes the component from its
        /// container and raises Disposed, even if releasing the license or engine throws.
        /// </summary>
        protected override void Dispose(bool disposing) {
            try {
                MyDispose();
            } finally {
                base.Dispose(disposing);
            }
        }

        // events
        public delegate void OnConnectedHandler (
          Object sender, 
          SshtunnelConnectedEventArgs e);
        
        /// <summary>
        /// Raised by the engine when a tunnelled connection attempt finishes. StatusCode and
        /// Description carry the outcome for ConnectionId.
        /// </summary>
        [Description("Fired immediately after a connection completes (or fails).")]
        public event OnConnectedHandler OnConnected;
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireConnected(String connectionId, int statusCode, String description) {
          // With no subscriber, no args object is built and the engine's call returns at once.
          if (OnConnected != null) {
            SshtunnelConnectedEventArgs e = new SshtunnelConnectedEventArgs();
            // Charset is read from the engine's current setting each time the event fires, so a
            // later change to that setting affects later events.
            e.Charset = obj.SettingChar();
            e._ConnectionId = connectionId;
            e._StatusCode = statusCode;
            e._Description = description;
            try {
              // Marshals only when InvokeThrough is set and the engine thread is not the control's
              // thread. Otherwise the handler runs synchronously on the engine's calling thread.
              if (invoker != null && invoker.InvokeRequired)
                InvokeEvent(OnConnected, e);
              else
                OnConnected(this, e);
            }
            catch(Exception ex) {
              // A throwing handler does not propagate into the engine. The exception is wrapped
              // with code -1, reported to OnError subscribers, and then handed to the engine's own
              // error path.
              SshException ipwex = new SshException(ex, -1, "An unhandled error occurred in the Connected event handler: " + ex.Message);
              ReportEventError(ipwex);
              obj.FireErrorEvent(ipwex);
            }
          } //if
       }
        
        public delegate void OnConnectionRequestHandler (
          Object sender, 
          SshtunnelConnectionRequestEventArgs e);
        
        [Description("Fired when a request for connection comes from a remote host.")]
        public event OnConnectionRequestHandler OnConnectionRequest;
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireConnectionRequest(String address, int port, bool[] accept) {
          if (OnConnectionRequest != null) {
            SshtunnelConnectionRequestEventArgs e = new SshtunnelConnectionRequestEventArgs();
            e.Charset = obj.SettingChar();
            e._Address = address;
            e._Port = port;
            e._Accept = accept[0];
            try {
              if (invoker != null && invoker.InvokeRequired)
                InvokeEvent(OnConnectionRequest, e);
              else
                OnConnectionRequest(this, e);
            }
            catch(Exception ex) {
              SshException ipwex = new SshException(ex, -1, "An unhandled error occurred in the ConnectionRequest event handler: " + ex.Message);
              ReportEventError(ipwex);
              obj.FireErrorEvent(ipwex);
            }
          // The write-back sits after the try/catch, so a handler that sets Accept and then throws
          // still has its decision applied.
          accept[0] = e._Accept;
          } //if
       }
        
        public delegate void OnDataInHandler (
          Object sender, 
          SshtunnelDataInEventArgs e);
        
        [Description("Fired when data comes in.")]
        public event OnDataInHandler OnDataIn;
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireDataIn(String connectionId, byte[] text, bool EOL) {
          if (OnDataIn != null) {
            SshtunnelDataInEventArgs e = new SshtunnelDataInEventArgs();
            e.Charset = obj.SettingChar();
            e._ConnectionId = connectionId;
            e._TextB = text;
            e._EOL = EOL;
            try {
              if (invoker != null && invoker.InvokeRequired)
                InvokeEvent(OnDataIn, e);
              else
                OnDataIn(this, e);
            }
            catch(Exception ex) {
              SshException ipwex = new SshException(ex, -1, "An unhandled error occurred in the DataIn event handler: " + ex.Message);
              ReportEventError(ipwex);
              obj.FireErrorEvent(ipwex);
            }
          } //if
       }
        
        public delegate void OnDisconnectedHandler (
          Object sender, 
          SshtunnelDisconnectedEventArgs e);
        
        [Description("Fired when a connection is closed.")]
        public event OnDisconnectedHandler OnDisconnected;
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireDisconnected(String connectionId, int statusCode, String description) {
          if (OnDisconnected != null) {
            SshtunnelDisconnectedEventArgs e = new SshtunnelDisconnectedEventArgs();
            e.Charset = obj.SettingChar();
            e._ConnectionId = connectionId;
            e._StatusCode = statusCode;
            e._Description = description;
            try {
              if (invoker != null && invoker.InvokeRequired)
                InvokeEvent(OnDisconnected, e);
              else
                OnDisconnected(this, e);
            }
            catch(Exception ex) {
              SshException ipwex = new SshException(ex, -1, "An unhandled error occurred in the Disconnected event handler: " + ex.Message);
              ReportEventError(ipwex);
              obj.FireErrorEvent(ipwex);
            }
          } //if
       }
        
        public delegate void OnErrorHandler (
          Object sender, 
          SshtunnelErrorEventArgs e);
        
        [Description("Information about errors during data delivery.")]
        public event OnErrorHandler OnError;
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireError(String connectionId, int errorCode, String description) {
          if (OnError != null) {
            SshtunnelErrorEventArgs e = new SshtunnelErrorEventArgs();
            e.Charset = obj.SettingChar();
            e._ConnectionId = connectionId;
            e._ErrorCode = errorCode;
            e._Description = description;
            try {
              if (invoker != null && invoker.InvokeRequired)
                InvokeEvent(OnError, e);
              else
                OnError(this, e);
            }
            catch(Exception ex) {
              // ReportEventError is not called here because it would invoke OnError again for a
              // failure inside OnError itself. The wrapped exception goes only to the engine.
              SshException ipwex = new SshException(ex, -1, "An unhandled error occurred in the Error event handler: " + ex.Message);
              obj.FireErrorEvent(ipwex);
            }
          } //if
       }
        
        public delegate void OnLogHandler (
          Object sender, 
          SshtunnelLogEventArgs e);
        
        [Description("Fires once for each log message.")]
        public event OnLogHandler OnLog;
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireLog(int logLevel, String message, String logType) {
          if (OnLog != null) {
            SshtunnelLogEventArgs e = new SshtunnelLogEventArgs();
            e.Charset = obj.SettingChar();
            e._LogLevel = logLevel;
            e._Message = message;
            e._LogType = logType;
            try {
              if (invoker != null && invoker.InvokeRequired)
                InvokeEvent(OnLog, e);
              else
                OnLog(this, e);
            }
            catch(Exception ex) {
              SshException ipwex = new SshException(ex, -1, "An unhandled error occurred in the Log event handler: " + ex.Message);
              ReportEventError(ipwex);
              obj.FireErrorEvent(ipwex);
            }
          } //if
       }
        
        public delegate void OnSSHCustomAuthHandler (
          Object sender, 
          SshtunnelSSHCustomAuthEventArgs e);
        
        [Description("Fired when the component is doing custom authentication.")]
        public event OnSSHCustomAuthHandler OnSSHCustomAuth;
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireSSHCustomAuth(String[] packet) {
          if (OnSSHCustomAuth != null) {
            SshtunnelSSHCustomAuthEventArgs e = new SshtunnelSSHCustomAuthEventArgs();
            e.Charset = obj.SettingChar();
            e._Packet = packet[0];
            try {
              if (invoker != null && invoker.InvokeRequired)
                InvokeEvent(OnSSHCustomAuth, e);
              else
                OnSSHCustomAuth(this, e);
            }
            catch(Exception ex) {
              SshException ipwex = new SshException(ex, -1, "An unhandled error occurred in the SSHCustomAuth event handler: " + ex.Message);
              ReportEventError(ipwex);
              obj.FireErrorEvent(ipwex);
            }
          // As with accept above, the copy-back runs even when the handler threw, so a partly
          // updated packet still reaches the engine.
          packet[0] = e._Packet;
          } //if
       }
        
        public delegate void OnSSHKeyboardInteractiveHandler (
          Object sender, 
          SshtunnelSSHKeyboardInteractiveEventArgs e);
        
        [Description("Fired when the component receives a request for user input from the server.")]
        public event OnSSHKeyboardInteractiveHandler OnSSHKeyboardInteractive;
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireSSHKeyboardInteractive(String name, String instructions, String prompt, String[] response, bool echoResponse) {
          if (OnSSHKeyboardInteractive != null) {
            SshtunnelSSHKeyboardInteractiveEventArgs e = new SshtunnelSSHKeyboardInteractiveEventArgs();
            e.Charset = obj.SettingChar();
            e._Name = name;
            e._Instructions = instructions;
            e._Prompt = prompt;
            e._Response = response[0];
            e._EchoResponse = echoResponse;
            try {
              if (invoker != null && invoker.InvokeRequired)
                InvokeEvent(OnSSHKeyboardInteractive, e);
              else
                OnSSHKeyboardInteractive(this, e);
            }
            catch(Exception ex) {
              SshException ipwex = new SshException(ex, -1, "An unhandled error occurred in the SSHKeyboardInteractive event handler: " + ex.Message);
              ReportEventError(ipwex);
              obj.FireErrorEvent(ipwex);
            }
          response[0] = e._Response;
          } //if
       }
        
        public delegate void OnSSHServerAuthenticationHandler (
          Object sender, 
          SshtunnelSSHServerAuthenticationEventArgs e);
        
        [Description("Fired after the server presents its public key to the client.")]
        public event OnSSHServerAuthenticationHandler OnSSHServerAuthentication;
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireSSHServerAuthentication(byte[] hostKey, String fingerprint, String keyAlgorithm, String certSubject, String certIssuer, String status, bool[] accept) {
          if (OnSSHServerAuthentication != null) {
            SshtunnelSSHServerAuthenticationEventArgs e = new SshtunnelSSHServerAuthenticationEventArgs();
            e.Charset = obj.SettingChar();
            e._HostKeyB = hostKey;
            e._Fingerprint = fingerprint;
            e._KeyAlgorithm = keyAlgorithm;
            e._CertSubject = certSubject;
            e._CertIssuer = certIssuer;
            e._Status = status;
            e._Accept = accept[0];
            try {
              if (invoker != null && invoker.InvokeRequired)
                InvokeEvent(OnSSHServerAuthentication, e);
              else
                OnSSHServerAuthentication(this, e);
            }
            catch(Exception ex) {
              SshException ipwex = new SshException(ex, -1, "An unhandled error occurred in the SSHServerAuthentication event handler: " + ex.Message);
              ReportEventError(ipwex);
              obj.FireErrorEvent(ipwex);
            }
          // The engine reads accept[0] after this returns. Leaving e.Accept unchanged keeps the
          // verdict the engine supplied.
          accept[0] = e._Accept;
          } //if
       }
        
        public delegate void OnSSHStatusHandler (
          Object sender, 
          SshtunnelSSHStatusEventArgs e);
        
        [Description("Shows the progress of the secure connection.")]
        public event OnSSHStatusHandler OnSSHStatus;
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireSSHStatus(String message) {
          if (OnSSHStatus != null) {
            SshtunnelSSHStatusEventArgs e = new SshtunnelSSHStatusEventArgs();
            e.Charset = obj.SettingChar();
            e._Message = message;
            try {
              if (invoker != null && invoker.InvokeRequired)
                InvokeEvent(OnSSHStatus, e);
              else
                OnSSHStatus(this, e);
            }
            catch(Exception ex) {
              SshException ipwex = new SshException(ex, -1, "An unhandled error occurred in the SSHStatus event handler: " + ex.Message);
              ReportEventError(ipwex);
              obj.FireErrorEvent(ipwex);
            }
          } //if
       }

       /// <summary>
       /// Calls OnError directly on the current thread, without InvokeThrough marshalling and
       /// without setting Charset or ConnectionId. Only the wrapped code and message reach the
       /// handler.
       /// </summary>
       private void ReportEventError(SshException ce) {
        if (OnError != null) {
          SshtunnelErrorEventArgs e = new SshtunnelErrorEventArgs();
          e._ErrorCode = ce.Code;
          e._Description = ce.Message;

          OnError(this, e);
        }
      }

      /** Represents the Control through which events will be synchronized. */
      private Control invoker;
      
      /**
      * If set to a valid Control, all event calls are synchronized through it.
      *
      * InvokeThrough represents a Control through which events will be synchronized.  If set to
      * a valid Control, all event calls will be synchronized through it (using Invoke).
      */
      [DefaultValue(null)]
      [Description("If set to a valid Control, all event calls are synchronized through it.")]
      [Browsable(true)]
      public Control InvokeThrough {
         // InvokeThrough is read on every event, so changing it affects events fired afterwards.
         get {
            return invoker;
         }
         set {
            // Assigning null turns marshalling off, and handlers then run on the engine's thread.
            invoker = value;
         }
      }
      
      /* Invokes event through the given Control's thread.*/
      private void InvokeEvent(Delegate onEventDelegate, object onEventArgs) {
         // The whole dispatch holds syncObj, the lock the engine also holds. BeginInvoke queues
         // the handler on the control's thread, and the loop polls IsCompleted with a
         // ThreadHelper.Wait(syncObj, 10) pause between checks. EndInvoke then rethrows any
         // handler exception to the calling Fire* method.
         lock (syncObj) {
            IAsyncResult result = invoker.BeginInvoke(onEventDelegate, new object[]{ this, onEventArgs });
            while (!result.IsCompleted)
               ThreadHelper.Wait(syncObj, 10);
            invoker.EndInvoke(result);
         }
      }
            // properties
        [Browsable(false)]
        [Description("Gets or sets an object that can be used to synchronize access to this component.")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Object SyncRoot {
            get {
                // The sync root lives in the engine, so getting and setting it reads and replaces
                // the engine's object and keeps no copy here.
                return obj.GetSyncRoot();
            }
            set {
                obj.SetSyncRoot(value);
            }
        }
      [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
      [Category("SSHTunnel")]
      [Description("Triggers a connection or disconnection.")]
      [DefaultValue(false)]
      [Browsable(false)]
        public bool Connected {
            get {
                // Every accessor and method below uses this pattern: the engine's SshException is
                // wrapped in IPWorksSSHSshtunnelException, so callers catch one component-specific
                // type.
                try { return obj.GetConnected(); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                // The runtime key is checked before any connect or disconnect. Reading Connected
                // skips the check.
                RTKCheck();
                try { obj.SetConnected(value); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }

      [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
      [Category("SSHTunnel")]
      [Description("The maximum number of pending connections maintained by the TCP/IP subsystem.")]
      [DefaultValue(5)]
      [Browsable(false)]
        public int ConnectionBacklog {
            get {
                try { return obj.GetConnectionBacklog(); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                try { obj.SetConnectionBacklog(value); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }

      [Category("SSHTunnel")]
      [Description("A collection of currently connected clients.")]
      [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
      [Browsable(true)]
        public ConnectionMap Connections {
            get {
                // Each read wraps the engine's current collection in a new ConnectionMap, so two
                // reads return two distinct wrapper objects.
                try { return new ConnectionMap(obj.GetConnections()); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }

      [Category("SSHTunnel")]
      [Description("A default EOL value to be used by incoming connections.")]
      [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
      [Browsable(false)]
        public byte[] DefaultEOLB {
            get {
                // Returns the engine's array as it stands; any caller change to it is not isolated
                // here.
                try { return obj.GetDefaultEOL(); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                // The incoming array is cloned so later changes to the caller's buffer do not
                // alter the engine's EOL. Null is passed through as null.
                try { obj.SetDefaultEOL(value == null ? null : (byte[])value.Clone()); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }

      [Category("SSHTunnel")]
      [Description("A default EOL value to be used by incoming connections.")]
      [DefaultValue("")]
      [Browsable(true)]
        public String DefaultEOL {
            get {
                // String view of the same bytes as DefaultEOLB, converted with the engine's
                // current charset in both directions.
                try { return CharsetEncoder.FromByteArray(obj.GetDefaultEOL(), obj.SettingChar()); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                try { obj.SetDefaultEOL(CharsetEncoder.ToByteArray(value, obj.SettingChar())); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }
        public  void SetDefaultEOL(Byte[] value, int offset, int length) {
            // Only the range chosen by offset and length is given to the engine, through
            // ByteBufferHelper.Copy, so the rest of the buffer is ignored.
            try { obj.SetDefaultEOL(ByteBufferHelper.Copy(value, offset, length)); }
            catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
        }

      [Category("SSHTunnel")]
      [Description("Tells the component whether or not to treat new connections as line-oriented.")]
      [DefaultValue(false)]
      [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
      [Browsable(true)]
        public bool DefaultSingleLineMode {
            get {
                try { return obj.GetDefaultSingleLineMode(); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                try { obj.SetDefaultSingleLineMode(value); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }

      [Category("SSHTunnel")]
      [Description("An initial timeout value to be used by incoming connections.")]
      [DefaultValue(0)]
      [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
      [Browsable(true)]
        public int DefaultTimeout {
            get {
                try { return obj.GetDefaultTimeout(); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                try { obj.SetDefaultTimeout(value); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }

      [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
      [Category("SSHTunnel")]
      [Description("A set of properties related to firewall access.")]
      [Browsable(true)]
        public Firewall Firewall {
            get {
                try {
                    FirewallHandle firewall = obj.GetFirewall();
                    // A null engine handle maps to a null Firewall. Otherwise a new wrapper is
                    // made on each read, and the setter's Unwrap returns the handle the engine
                    // expects.
                    return firewall != null ? new Firewall(firewall) : null;
                }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                try { obj.SetFirewall(value == null ? null : value.Unwrap()); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }
      [EditorBrowsable(EditorBrowsableState.Never)]
      private bool ShouldSerializeFirewall() {
         return !(Firewall == null);
      }

      [Category("SSHTunnel")]
      [Description("When True, KEEPALIVE packets are enabled (for long connections).")]
      [DefaultValue(false)]
      [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
      [Browsable(true)]
        public bool KeepAlive {
            get {
                try { return obj.GetKeepAlive(); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                try { obj.SetKeepAlive(value); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }


      [Category("SSHTunnel")]
      [Description("When set to True, connections are terminated gracefully.")]
      [DefaultValue(true)]
      [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
      [Browsable(true)]
        public bool Linger {
            get {
                try { return obj.GetLinger(); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                try { obj.SetLinger(value); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }


      [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
      [Category("SSHTunnel")]
      [Description("If True, the component accepts incoming connections on LocalPort.")]
      [DefaultValue(false)]
      [Browsable(false)]
        public bool Listening {
            get {
                try { return obj.GetListening(); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                // Like Connected, starting or stopping listening first checks the runtime key,
                // while reading the state does not.
                RTKCheck();
                try { obj.SetListening(value); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }


      [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
      [Category("SSHTunnel")]
      [Description("The name of the local host or user-assigned IP interface through which connections are initiated or accepted.")]
      [DefaultValue("")]
      [Browsable(true)]
        public string LocalHost {
            get {
                try { return obj.GetLocalHost(); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                try { obj.SetLocalHost(value); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }


      [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
      [Category("SSHTunnel")]
      [Description("The TCP port in the local host where the component binds.")]
      [DefaultValue(0)]
      [Browsable(true)]
        public int LocalPort {
            get {
                try { return obj.GetLocalPort(); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                // A value of 0 matches the constructor default and the DefaultValue attribute.
                try { obj.SetLocalPort(value); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }


      [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
      [Category("SSHTunnel")]
      [Description("Instructs the component to accept the server host key that matches the supplied key.")]
      [Editor(typeof(CertificateUITypeEditor), typeof(UITypeEditor))]
      [Browsable(true)]
        public Certificate SSHAcceptServerHostKey {
            get {
                try {
                    CertificateData cert = obj.GetSSHAcceptServerHostKey();
                    // As with Firewall, the engine's certificate data is wrapped on each read and
                    // unwrapped on write; null passes through in both directions.
                    return cert != null ? new Certificate(cert) : null;
                }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                try { obj.SetSSHAcceptServerHostKey(value == null ? null : value.Unwrap()); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }
      [EditorBrowsable(EditorBrowsableState.Never)]
      private bool ShouldSerializeSSHAcceptServerHostKey() {
         // The designer persists the accepted host key only when one is set.
         return !(SSHAcceptServerHostKey == null);
      }

      [Category("SSHTunnel")]
      [Description("The authentication method to be used the component when calling SSHLogon .")]
      [DefaultValue(SshtunnelSSHAuthModes.amPassword)]
      [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
      [Browsable(true)]
        public SshtunnelSSHAuthModes SSHAuthMode {
            get {
                // The int from the engine is cast straight to the enum, so a value the enum does
                // not define is returned as is and not rejected.
                try { return (SshtunnelSSHAuthModes) obj.GetSSHAuthMode(); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                try { obj.SetSSHAuthMode((int) value); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }


      [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
      [Category("SSHTunnel")]
      [Description("A certificate to be used for authenticating the SSHUser .")]
      [Editor(typeof(CertificateUITypeEditor), typeof(UITypeEditor))]
      [Browsable(true)]
        public Certificate SSHCert {
            get {
                try {
                    CertificateData cert = obj.GetSSHCert();
                    // Same wrap-and-unwrap handling as SSHAcceptServerHostKey, for the client
                    // certificate used in authentication.
                    return cert != null ? new Certificate(cert) : null;
                }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                try { obj.SetSSHCert(value == null ? null : value.Unwrap()); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }
      [EditorBrowsable(EditorBrowsableState.Never)]
      private bool ShouldSerializeSSHCert() {
         // The designer persists SSHCert only when a certificate is set.
         return !(SSHCert == null);
      }

      [Category("SSHTunnel")]
      [Description("A comma-separated list containing all allowable compression algorithms.")]
      [DefaultValue("none,zlib")]
      [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
      [Browsable(true)]
        public string SSHCompressionAlgorithms {
            get {
                try { return obj.GetSSHCompressionAlgorithms(); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                // The comma-separated string is passed to the engine unchanged; this wrapper does
                // no parsing or validation.
                try { obj.SetSSHCompressionAlgorithms(value); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }


      [Category("SSHTunnel")]
      [Description("A comma-separated list containing all allowable compression algorithms.")]
      [DefaultValue("aes256-ctr,aes192-ctr,aes128-ctr,aes256-cbc,aes192-cbc,aes128-cbc,3des-ctr,3des-cbc,blowfish-cbc,arcfour256,arcfour128,arcfour,cast128-cbc,aes256-gcm@openssh.com,aes128-gcm@openssh.com,chacha20-poly1305@openssh.com")]
      [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
      [Browsable(true)]
        public string SSHEncryptionAlgorithms {
            get {
                try { return obj.GetSSHEncryptionAlgorithms(); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                // The constructor sets the same list that the DefaultValue attribute names, so the
                // designer serialises this property only after it is changed.
                try { obj.SetSSHEncryptionAlgorithms(value); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }


      [Category("SSHTunnel")]
      [Description("The address of the remote host.  Domain names are resolved to IP addresses.")]
      [DefaultValue("")]
      [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
      [Browsable(true)]
        public string SSHForwardHost {
            get {
                try { return obj.GetSSHForwardHost(); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                // Host the SSH server is asked to forward tunnelled traffic to; the constructor
                // starts it at "".
                try { obj.SetSSHForwardHost(value); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }


      [Category("SSHTunnel")]
      [Description("The TCP port in the remote host.")]
      [DefaultValue(0)]
      [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
      [Browsable(true)]
        public int SSHForwardPort {
            get {
                try { return obj.GetSSHForwardPort(); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                // Paired with SSHForwardHost as the forwarding destination's port; it starts at 0
                // from the constructor.
                try { obj.SetSSHForwardPort(value); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }


      [Category("SSHTunnel")]
      [Description("The address of the SSH host.")]
      [DefaultValue("")]
      [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
      [Browsable(true)]
        public string SSHHost {
            get {
                try { return obj.GetSSHHost(); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                // SSH server address; the constructor starts it empty, and it is checked only when
                // the engine uses it.
                try { obj.SetSSHHost(value); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }


      [Category("SSHTunnel")]
      [Description("The password for SSH password-based authentication.")]
      [DefaultValue("")]
      [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
      [Browsable(true)]
        public string SSHPassword {
            get {
                // Returns whatever value the engine holds for the password.
                try { return obj.GetSSHPassword(); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                try { obj.SetSSHPassword(value); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }


      [Category("SSHTunnel")]
      [Description("The port on the SSH server where the SSH service is running; by default, 22.")]
      [DefaultValue(22)]
      [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
      [Browsable(true)]
        public int SSHPort {
            get {
                try { return obj.GetSSHPort(); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                // Defaults to 22 from the constructor, matching the DefaultValue attribute.
                try { obj.SetSSHPort(value); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }


      [Category("SSHTunnel")]
      [Description("The username for SSH authentication.")]
      [DefaultValue("")]
      [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
      [Browsable(true)]
        public string SSHUser {
            get {
                try { return obj.GetSSHUser(); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
            set {
                // User name sent during SSH authentication; the constructor starts it empty.
                try { obj.SetSSHUser(value); }
                catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
            }
        }

  
        /**
         * This method can be used to set and retrieve various configuration settings.
         *
         * While this component provides clearly defined methods and properties for most
         * settings, a small number of check-only and rarely needed settings are not
         * available as properties.
         *
         * For most applications this method does not need to be used.
         */
        public string Config(string configurationString) {
            // The string match is exact and case-sensitive. "NodeID", "BuildInfo" and
            // "LicenseInfo" are answered here before RTKCheck, so they work without a validated
            // runtime key.
            if (configurationString == "NodeID") return SystemInfo.GetNodeID(); else if (configurationString == "BuildInfo") return "20.0.7529"; 
            // License details are derived from product code 81, this type and the current rtk. An
            // unset key is passed as null.
            if (configurationString == "LicenseInfo") return LicenseHelper.GetLicenseInfo(81, typeof(Sshtunnel), rtk, "");
            // Every other setting name passes the runtime-key check and then goes to the engine's
            // SharedConfig, which returns the resulting value as a string.
            RTKCheck();
            try { return obj.SharedConfig(configurationString); }
            catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
        }

        /**
         * Decodes the given packet string.
         *
         * This methods takes the packet string generated by the OnSSHCustomAuth event and returns a byte array containing the packet data. 
         */
        public byte[] DecodePacket(string encodedPacket) {
            // Counterpart of EncodePacket. Every public method from here on runs RTKCheck before
            // touching the engine.
            RTKCheck();
            try { return obj.DecodePacket(encodedPacket); }
            catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
        }

        /**
         * Disconnects a client.
         *
         * This method disconnects the client specified by ConnectionId.
         */
        public void Disconnect(string connectionId) {
            RTKCheck();
            // Affects only the connection named by connectionId; others stay open, unlike
            // Shutdown.
            try { obj.Disconnect(connectionId); }
            catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
        }

        /**
         * Processes events from the internal message queue.
         *
         * DoEvents processes events that are in the internal message queue. This allows a program to be responsive while performing a time-consuming process.
         */
        public void DoEvents() {
            RTKCheck();
            // Runs pending engine events on the calling thread. Event handlers may therefore
            // execute inside this call.
            try { obj.DoEvents(); }
            catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
        }

        /**
         * Encodes the given packet.
         *
         * This methods takes the byte array of a newly created packet and returns a text-safe encoding that may be sent with SendData. 
         */
        public string EncodePacket(byte[] packet) {
            RTKCheck();
            // Produces the text form that an OnSSHCustomAuth handler assigns back to e.Packet.
            try { return obj.EncodePacket(packet); }
            catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
        }

        /**
         * Returns the parameter of the given field in a standard SSH payload.
         *
         * This methods takes the byte array of a standard SSH payload and returns the value of the specified field type. 
         */
        public string GetSSHParam(byte[] payload, string field) {
            RTKCheck();
            // Reads a field from a payload as a string; GetSSHParamBytes reads the same field as
            // raw bytes.
            try { return obj.GetSSHParam(payload, field); }
            catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
        }

        /**
         * Returns the parameter of the given field in a standard SSH payload.
         *
         * This methods takes the byte array of a standard SSH payload and returns the value of the specified field type. 
         */
        public byte[] GetSSHParamBytes(byte[] payload, string field) {
            RTKCheck();
            // Byte form of GetSSHParam for fields whose value is not text.
            try { return obj.GetSSHParamBytes(payload, field); }
            catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
        }

        /**
         * Resets the component's state.
         *
         * This method will reset the component to its initial state.
         */
        public void Reset() {
            RTKCheck();
            // Returns the engine to its initial state. The license state kept here (rtk, rtk_pass,
            // lob) is untouched.
            try { obj.Reset(); }
            catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
        }

        /**
         * Sets the parameter of the given field in a standard SSH payload.
         *
         * This methods takes the byte array of a standard SSH payload, the desired field type, and the desired field value; it then returns a byte array containing the new standard SSH payload. 
         */
        public byte[] SetSSHParam(byte[] payload, string fieldType, string fieldValue) {
            RTKCheck();
            // Returns a new payload instead of changing the argument, so callers must use the
            // returned array.
            try { return obj.SetSSHParam(payload, fieldType, fieldValue); }
            catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
        }

        /**
         * Terminates all connections.
         *
         * This method terminates all existing connections.
         */
        public void Shutdown() {
            RTKCheck();
            // Closes every connection at once, whereas Disconnect closes a single connection by
            // its id.
            try { obj.Shutdown(); }
            catch(SshException e) { throw new IPWorksSSHSshtunnelException(e); }
        }

  }

}
