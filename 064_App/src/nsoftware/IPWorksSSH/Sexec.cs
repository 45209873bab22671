/*
 * Wraps an SSH remote-execution channel object in a designer-visible component. Each public
 * property and method forwards to the inner channel created in the constructor, and converts an
 * SshException from it into IPWorksSSHSexecException. The channel calls back into the Fire
 * methods. Each Fire method builds an event-args object stamped with the channel's current charset
 * and raises the matching public event, either directly or marshalled through the InvokeThrough
 * control. The Connected setter and the public methods, apart from SetStdin and three special
 * Config keys, call RTKCheck first. Dispose releases the validated license object and then the
 * channel.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace nsoftware.IPWorksSSH {

	/// <summary>
	///   The Sexec component can be used to run a command on a remote system.
	/// </summary>
	[System.ComponentModel.DefaultEvent("OnStdout")]
	[System.ComponentModel.LicenseProviderAttribute(typeof(SexecExtraValues))]
	public class Sexec : System.ComponentModel.Component, App.Cryptography.IExecEventSink, App.Cryptography.IComponentSshHost {
		
		/// <summary>
		/// Inner channel that holds all connection state. It is built in the constructor with this
		/// component as its event-sink argument and syncObj as its lock, and every property
		/// accessor reads or writes through it.
		/// </summary>
		private App.Cryptography.ExecChannel2 obj;
		/// <summary>
		/// Lock object shared with the inner channel. InvokeEvent also holds and waits on it while
		/// a marshalled event handler runs on the UI thread.
		/// </summary>
		private object syncObj;
		
		#region Accessors
		/// <summary>
		/// Static key passed to both LicenseManager.LockContext and UnlockContext. The same object
		/// must be used for both calls, and because it is static it is shared by every instance of
		/// the component.
		/// </summary>
		private static readonly object licenseManagerLock = new object();
		#endregion
		
		#region Constructors and Destructors
		private static object GetHttpContext() {
			try {
				// Uses the cached httpCtx when set, otherwise asks GetHttpContextBase. Any
				// exception is swallowed and reported as null, so the constructor takes its
				// runtime-context branch only when a non-null object comes back.
				return httpCtx ?? GetHttpContextBase();
			} catch {
				return null;
			}
		}
		
		private static object GetHttpContextBase() {
			return null;
		}
		
		private static object httpCtx = null;

		/// <summary>The method initializes an instance of the class.</summary>
		public Sexec() : this(null, null) { }
		/// <summary>The method initializes an instance of the class.</summary>
		public Sexec(string rtk) : this(null, rtk) { }
		/// <summary>The method initializes an instance of the class.</summary>
		public Sexec(System.ComponentModel.IContainer container) : this(container, null) { }
		/// <summary>
		/// Becomes true once a license check has passed or the engine reports itself pre-licensed.
		/// RTKCheck returns at once while it is true, so a successful check is not repeated on
		/// later calls.
		/// </summary>
		private bool rtk_pass = false;
		/// <summary>The method initializes an instance of the class.</summary>
		public Sexec(System.ComponentModel.IContainer container, string rtk) {
			// Adding to the container before anything else means the container will dispose this
			// component together with itself.
			if (container != null) container.Add(this);
				// Defaults are pushed into the channel here. An SshException from any of these
				// calls is swallowed, and the settings after the failing call in this block are
				// then left unapplied.
				try {
				syncObj = new object();
				// The channel gets this component as its callback target, so Fire methods can be
				// invoked as soon as the channel starts raising events.
				obj = new App.Cryptography.ExecChannel2(this, syncObj);
				obj.SetLocalPort(0);
				// The password mode and the two algorithm lists set here match the DefaultValue
				// attributes on SSHAuthMode, SSHCompressionAlgorithms and SSHEncryptionAlgorithms.
				// The designer therefore treats untouched properties as default and does not
				// serialize them.
				obj.SetAuthMode((int)SexecSSHAuthModes.amPassword);
				obj.SetCompressionAlgorithms("none,zlib");
				obj.SetEncryptionAlgorithms("aes256-ctr,aes192-ctr,aes128-ctr,aes256-cbc,aes192-cbc,aes128-cbc,3des-ctr,3des-cbc,blowfish-cbc,arcfour256,arcfour128,arcfour,cast128-cbc,aes256-gcm@openssh.com,aes128-gcm@openssh.com,chacha20-poly1305@openssh.com");
				((App.Cryptography.SshSessionBase) obj).SetLocalKeyPassphrase("");
				((App.Cryptography.SshConnection) obj).SetPassword("");
				obj.ApplyChannelWindowLimit(22);
				obj.SetUserName("");
				// Sixty matches the DefaultValue(60) on the Timeout property, just as the empty
				// user name above matches SSHUser's default.
				obj.SetTimeout(60);
				} catch (App.Cryptography.SshException ) { }
			// License resolution takes one of three paths. A pre-licensed engine skips all checks.
			// An explicit runtime key is stored and checked immediately. Otherwise LicenseManager
			// validates the type.
			if (App.Cryptography.IEngineBase.IsPreLicensed()) {
				rtk_pass = true;
			} else {
			// The object cast makes this a plain reference test against null. An empty string
			// still counts as a supplied key and goes straight to RTKCheck.
			if ((object)rtk != null) {
				this.rtk = rtk;
				RTKCheck();
			} else {
			// This branch applies only when a host context object is found and LicenseManager
			// reports runtime usage. It swaps in a runtime license context for the duration of a
			// single Validate call.
			if ((GetHttpContext() != null) && (LicenseManager.CurrentContext.UsageMode == LicenseUsageMode.Runtime)) {
				bool lk = false;
				try {
					// Locking the LicenseManager type serializes this block across all instances.
					// The ref flag records whether the lock was really taken, so the outer finally
					// exits only a lock this thread owns.
					System.Threading.Monitor.Enter(typeof(LicenseManager), ref lk);
					// The current context is saved so the inner finally can restore it even when
					// Validate throws.
					LicenseContext context = LicenseManager.CurrentContext;
					try {
						LicenseManager.CurrentContext = new App.Cryptography.RuntimeLicenseContext();
						// Locking the context with licenseManagerLock prevents other code from
						// replacing CurrentContext until UnlockContext is called with that same
						// key.
						LicenseManager.LockContext(licenseManagerLock);
						// On this path the returned license is not kept, and the empty catch
						// swallows any validation exception, so a failed Validate does not fail
						// construction.
						LicenseManager.Validate(typeof(Sexec), this);
					} catch (Exception ) { }
					finally {
						// Unlocking must come before restoring CurrentContext, because
						// LicenseManager refuses to change CurrentContext while a context lock is
						// held.
						LicenseManager.UnlockContext(licenseManagerLock);
						LicenseManager.CurrentContext = context;
					}
				} finally {
					if (lk) System.Threading.Monitor.Exit(typeof(LicenseManager));
				}
			} else {
				// On this plain path, Validate throws LicenseException when no valid license is
				// found, which makes the constructor fail. A returned license is kept in lob so
				// that MyDispose can dispose it.
				lob = LicenseManager.Validate(typeof(Sexec), this);
			}
			} }
			
		}
		
		[DefaultValue("IPWorks SSH 2020 - www.componentvendor.example")]
		[ParenthesizePropertyName(true), Description("Information about the component. Click to visit the product web page.")]
		[Editor(typeof(AboutSexecTypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
		public string About {
			// The setter discards whatever is assigned, so a read always returns this fixed build
			// string.
			get { return "IPWorks SSH 2020 [Build 7529]"; }
			set {}
		}
		
		/// <summary>
		/// Runtime key supplied to the constructor or to the RuntimeLicense setter. Null means none
		/// is stored, and in that case the RuntimeLicense getter tries to fill it on demand.
		/// </summary>
		string rtk;
		/// <summary>
		/// License object returned by LicenseManager.Validate on the plain validation path. It
		/// stays null on the other paths and is disposed in MyDispose.
		/// </summary>
		System.ComponentModel.License lob;
		/// <summary>The runtime license key.</summary>
		[Browsable(false), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)]
		[Category("SExec"), DefaultValue("")]
		[Description("Runtime license key (derived automatically from the development license).")]
		public string RuntimeLicense {
			get {
				// A stored non-empty key is returned unchanged. Otherwise the getter asks the
				// helper to derive one and caches the result in rtk.
				if (!((object)rtk == null || rtk.Length <= 0)) return rtk;
				try { 
					int i = 0; 
					// An exception from the helper is swallowed and rtk keeps its previous value.
					rtk = App.Cryptography.LicenseHelper.GetRuntimeLicense(83, typeof(Sexec), ref i); 
				} catch (Exception ) { }
				// Falls back to an empty string, so this getter never returns null even when no
				// key could be derived.
				return rtk ?? "";
			}
			// Null and empty assignments are ignored rather than clearing the key. For example,
			// assigning "-" first stores "-" because it is non-empty, and the second test then
			// resets rtk to null, which lets the getter derive a key again.
			set { if (!(value == null || value.Length <= 0)) rtk = value; if (value == "-") rtk = null; }
		}
		
		/// <summary>
		/// Runs the helper's check at most until it first succeeds. If CheckRuntimeLicense throws,
		/// rtk_pass stays false and the exception reaches the caller, so every later licensed call
		/// retries the check.
		/// </summary>
		private void RTKCheck() {
			if (rtk_pass) return;
			App.Cryptography.LicenseHelper.CheckRuntimeLicense(83, typeof(Sexec), rtk);
			rtk_pass = true;
		}
		
		/// <summary>This method is used internally to free component-allocated resources.</summary>
		private void MyDispose() {
			// The license is disposed before the channel. lob is set to null so that a repeated
			// Dispose skips it.
			if (lob != null) { lob.Dispose(); lob = null; }
			if (obj != null) obj.Dispose();
		}
		/// <summary>This method dispose resources.</summary>
		protected override void Dispose(bool disposing) {
			// The finally block makes sure the base Component disposal, including removal from its
			// container, still runs when disposing the channel throws.
			try {
				MyDispose();
			} finally {
				base.Dispose(disposing);
			}
		}
		
		#endregion
		
		#region Events

		public delegate void OnConnectedHandler(object sender, SexecConnectedEventArgs e);
		/// <summary>Fired when a connection is established or when the connection fails.</summary>
		[Description("Fired immediately after a connection completes (or fails).")]
		public event OnConnectedHandler OnConnected;
		/// <summary>This event is fired immediately after a connection request completes (or fails).</summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireConnected(int statusCode, string description) {
			// Called by the inner channel. The args object is built only when at least one handler
			// is attached, so with no subscribers nothing happens.
			if (OnConnected != null) {
				SexecConnectedEventArgs e = new SexecConnectedEventArgs();
				// Every Fire method stamps its args with the channel's charset as it stands at the
				// moment of raising.
				e.Charset = ((App.Cryptography.IEngineBase)obj).GetCharset();
				e._StatusCode = statusCode; e._Description = description;
				try {
				// Handlers run on the calling thread unless InvokeThrough is set and its control
				// reports InvokeRequired. In that case InvokeEvent marshals the call to the
				// control's thread and blocks until the handler finishes.
				if (((invoker == null) || (!invoker.InvokeRequired))) OnConnected(this, e); else InvokeEvent(OnConnected, e);
				} catch (Exception ex) {
				// A handler exception never propagates to the channel's caller here. It is wrapped
				// with code -1 and the handler's message, reported through OnError, and then
				// handed back to the channel through RaiseHandlerError.
				App.Cryptography.SshException ex2 = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the Connected event handler: " + ex.Message);
				ReportEventError(ex2);
				obj.RaiseHandlerError(ex2);
				}
			}
		}

		public delegate void OnConnectionStatusHandler(object sender, SexecConnectionStatusEventArgs e);
		/// <summary>This event is fired to indicate changes in the connection state.</summary>
		[Description("Fired to indicate changes in connection state.")]
		public event OnConnectionStatusHandler OnConnectionStatus;
		/// <summary>This event is fired to indicate changes in the connection state.</summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireConnectionStatus(string connectionEvent, int statusCode, string description) {
			if (OnConnectionStatus != null) {
				SexecConnectionStatusEventArgs e = new SexecConnectionStatusEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase)obj).GetCharset();
				// ConnectionEvent has a public setter on the args, but nothing the handler writes
				// is read back. Only SSHCustomAuth, SSHKeyboardInteractive and
				// SSHServerAuthentication copy a value back to the channel.
				e._ConnectionEvent = connectionEvent;
				e._StatusCode = statusCode; e._Description = description;
				try {
				if (((invoker == null) || (!invoker.InvokeRequired))) OnConnectionStatus(this, e); else InvokeEvent(OnConnectionStatus, e);
				} catch (Exception ex) {
				App.Cryptography.SshException ex2 = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the ConnectionStatus event handler: " + ex.Message);
				ReportEventError(ex2);
				obj.RaiseHandlerError(ex2);
				}
			}
		}

		public delegate void OnDisconnectedHandler(object sender, SexecDisconnectedEventArgs e);
		/// <summary>This event is fired when a connection is closed.</summary>
		[Description("Fired when a connection is closed.")]
		public event OnDisconnectedHandler OnDisconnected;
		/// <summary>This event is fired when a connection is closed.</summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireDisconnected(int statusCode, string description) {
			// Follows the same pattern as FireConnected, carrying the disconnect status code and
			// description.
			if (OnDisconnected != null) {
				SexecDisconnectedEventArgs e = new SexecDisconnectedEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase)obj).GetCharset();
				e._StatusCode = statusCode; e._Description = description;
				try {
				if (((invoker == null) || (!invoker.InvokeRequired))) OnDisconnected(this, e); else InvokeEvent(OnDisconnected, e);
				} catch (Exception ex) {
				App.Cryptography.SshException ex2 = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the Disconnected event handler: " + ex.Message);
				ReportEventError(ex2);
				obj.RaiseHandlerError(ex2);
				}
			}
		}

		public delegate void OnErrorHandler(object sender, SexecErrorEventArgs e);
		/// <summary>This event is fired when information is available about errors during data delivery.</summary>
		[Description("Information about errors during data delivery.")]
		public event OnErrorHandler OnError;
		/// <summary>This event is fired when information is available about errors during data delivery.</summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireError(int errorCode, string description) {
			// Raised by the channel for delivery errors, and also indirectly by ReportEventError
			// when another event's handler fails.
			if (OnError != null) {
				SexecErrorEventArgs e = new SexecErrorEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase)obj).GetCharset();
				e._ErrorCode = errorCode; e._Description = description;
				try {
				if (((invoker == null) || (!invoker.InvokeRequired))) OnError(this, e); else InvokeEvent(OnError, e);
				} catch (Exception ex) {
				// Unlike the other Fire methods, a failing Error handler is not passed to
				// ReportEventError. That call would raise OnError again inside its own failure, so
				// this failure goes only to RaiseHandlerError.
				App.Cryptography.SshException ex2 = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the Error event handler: " + ex.Message);
				obj.RaiseHandlerError(ex2);
				}
			}
		}

		public delegate void OnLogHandler(object sender, SexecLogEventArgs e);
		/// <summary>This event is fired when a log message is emitted by the component.</summary>
		[Description("Fires once for each log message.")]
		public event OnLogHandler OnLog;
		/// <summary>This event is fired when a log message is emitted by the component.</summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireLog(int logLevel, string message, string logType) {
			// LogLevel, Message and LogType are passed through unchanged, and the args expose them
			// read-only.
			if (OnLog != null) {
				SexecLogEventArgs e = new SexecLogEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase)obj).GetCharset();
				e._LogLevel = logLevel;
				e._Message = message; e._LogType = logType;
				try {
				if (((invoker == null) || (!invoker.InvokeRequired))) OnLog(this, e); else InvokeEvent(OnLog, e);
				} catch (Exception ex) {
				App.Cryptography.SshException ex2 = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the Log event handler: " + ex.Message);
				ReportEventError(ex2);
				obj.RaiseHandlerError(ex2);
				}
			}
		}

		public delegate void OnSSHCustomAuthHandler(object sender, SexecSSHCustomAuthEventArgs e);
		/// <summary>This event is fired when the component is doing custom authentication.</summary>

		[Description("Fired when the component is doing custom authentication.")]
		public event OnSSHCustomAuthHandler OnSSHCustomAuth;
		/// <summary>This event is fired when the component is doing custom authentication.</summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireSSHCustomAuth(string[] packet) {
			if (OnSSHCustomAuth != null) {
				SexecSSHCustomAuthEventArgs e = new SexecSSHCustomAuthEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase)obj).GetCharset();
				// packet is a one-element array used as an in/out slot. Element 0 seeds the args,
				// and after the handlers run it receives the possibly edited Packet.
				e._Packet = packet[0];
				try {
				if (((invoker == null) || (!invoker.InvokeRequired))) OnSSHCustomAuth(this, e); else InvokeEvent(OnSSHCustomAuth, e);
				} catch (Exception ex) {
				App.Cryptography.SshException ex2 = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the SSHCustomAuth event handler: " + ex.Message);
				ReportEventError(ex2);
				obj.RaiseHandlerError(ex2);
				}
				// The write-back also runs when a handler threw, so an edit made before the
				// exception is kept. With no handler attached, packet[0] is left untouched.
				packet[0] = e._Packet;
			}
		}

		public delegate void OnSSHKeyboardInteractiveHandler(object sender, SexecSSHKeyboardInteractiveEventArgs e);
		/// <summary>This event fires when the component receives a request for user input from the server.</summary>

		[Description("Fired when the component receives a request for user input from the server.")]
		public event OnSSHKeyboardInteractiveHandler OnSSHKeyboardInteractive;
		/// <summary>This event fires when the component receives a request for user input from the server.</summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireSSHKeyboardInteractive(string name, string instructions, string prompt, string[] response, bool echoResponse) {
			if (OnSSHKeyboardInteractive != null) {
				SexecSSHKeyboardInteractiveEventArgs e = new SexecSSHKeyboardInteractiveEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase)obj).GetCharset();
				e._Name = name;
				e._Instructions = instructions;
				e._Prompt = prompt;
				// response works like packet in SSHCustomAuth. For example, a handler that sets
				// Response to a typed password leaves that exact string in response[0] for the
				// channel once the method returns.
				e._Response = response[0];
				e._EchoResponse = echoResponse;
				try {
				if (((invoker == null) || (!invoker.InvokeRequired))) OnSSHKeyboardInteractive(this, e); else InvokeEvent(OnSSHKeyboardInteractive, e);
				} catch (Exception ex) {
				App.Cryptography.SshException ex2 = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the SSHKeyboardInteractive event handler: " + ex.Message);
				ReportEventError(ex2);
				obj.RaiseHandlerError(ex2);
				}
				response[0] = e._Response;
			}
		}

		public delegate void OnSSHServerAuthenticationHandler(object sender, SexecSSHServerAuthenticationEventArgs e);
		/// <summary>This event is fired after the server presents its public key to the client.</summary>

		[Description("Fired after the server presents its public key to the client.")]
		public event OnSSHServerAuthenticationHandler OnSSHServerAuthentication;
		/// <summary>This event is fired after the server presents its public key to the client.</summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireSSHServerAuthentication(byte[] hostKey, string fingerprint, string keyAlgorithm, 
		string certSubject, string certIssuer, string status, bool[] accept) {
			if (OnSSHServerAuthentication != null) {
				SexecSSHServerAuthenticationEventArgs e = new SexecSSHServerAuthenticationEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase)obj).GetCharset();
				// The args hold the same hostKey array, not a copy, so a handler that modifies
				// HostKeyB changes the channel's buffer as well.
				e._HostKeyB = hostKey;
				e._Fingerprint = fingerprint;
				e._KeyAlgorithm = keyAlgorithm;
				e._CertSubject = certSubject;
				e._CertIssuer = certIssuer;
				e._Status = status;
				// accept[0] carries the channel's initial verdict into the args. A handler may
				// flip Accept, and the final value is written back to accept[0] below, even when a
				// handler threw.
				e._Accept = accept[0];
				try {
				if (((invoker == null) || (!invoker.InvokeRequired))) OnSSHServerAuthentication(this, e); else InvokeEvent(OnSSHServerAuthentication, e);
				} catch (Exception ex) {
				App.Cryptography.SshException ex2 = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the SSHServerAuthentication event handler: " + ex.Message);
				ReportEventError(ex2);
				obj.RaiseHandlerError(ex2);
				}
				accept[0] = e._Accept;
			}
		}

		public delegate void OnSSHStatusHandler(object sender, SexecSSHStatusEventArgs e);
		/// <summary>This event shows the progress of the secure connection.</summary>
		[Description("Shows the progress of the secure connection.")]
		public event OnSSHStatusHandler OnSSHStatus;
		/// <summary>This event shows the progress of the secure connection.</summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireSSHStatus(string message) {
			if (OnSSHStatus != null) {
				SexecSSHStatusEventArgs e = new SexecSSHStatusEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase)obj).GetCharset();
				e._Message = message;
				try {
				if (((invoker == null) || (!invoker.InvokeRequired))) OnSSHStatus(this, e); else InvokeEvent(OnSSHStatus, e);
				} catch (Exception ex) {
				App.Cryptography.SshException ex2 = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the SSHStatus event handler: " + ex.Message);
				ReportEventError(ex2);
				obj.RaiseHandlerError(ex2);
				}
			}
		}

		public delegate void OnStderrHandler(object sender, SexecStderrEventArgs e);
		/// <summary>This event is fired when data (complete lines) come in through stderr.</summary>
		[Description("Fired when data (complete lines) come in through stderr.")]
		public event OnStderrHandler OnStderr;
		/// <summary>This event is fired when data (complete lines) come in through stderr.</summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireStderr(byte[] text) {
			if (OnStderr != null) {
				SexecStderrEventArgs e = new SexecStderrEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase)obj).GetCharset();
				// The received bytes are stored as they are. The args' Text property decodes them
				// on each read, using the charset copied above.
				e._TextB = text;
				try {
				if (((invoker == null) || (!invoker.InvokeRequired))) OnStderr(this, e); else InvokeEvent(OnStderr, e);
				} catch (Exception ex) {
				App.Cryptography.SshException ex2 = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the Stderr event handler: " + ex.Message);
				ReportEventError(ex2);
				obj.RaiseHandlerError(ex2);
				}
			}
		}

		public delegate void OnStdoutHandler(object sender, SexecStdoutEventArgs e);
		/// <summary>This event is fired when data (complete lines) come in through stdout.</summary>
		[Description("Fired when data (complete lines) come in through stdout.")]
		public event OnStdoutHandler OnStdout;
		/// <summary>This event is fired when data (complete lines) come in through stdout.</summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireStdout(byte[] text) {
			if (OnStdout != null) {
				SexecStdoutEventArgs e = new SexecStdoutEventArgs();
				e.Charset = ((App.Cryptography.IEngineBase)obj).GetCharset();
				// Same as Stderr. Handlers needing exact bytes should read TextB, because Text
				// depends on the charset decoding.
				e._TextB = text;
				try {
				if (((invoker == null) || (!invoker.InvokeRequired))) OnStdout(this, e); else InvokeEvent(OnStdout, e);
				} catch (Exception ex) {
				App.Cryptography.SshException ex2 = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the Stdout event handler: " + ex.Message);
				ReportEventError(ex2);
				obj.RaiseHandlerError(ex2);
				}
			}
		}
		
		/// <summary>This method fires the appropriate event from inside an event handler and catches any unhandled exceptions.</summary>
		private void ReportEventError(App.Cryptography.SshException ce) {
			// Raises OnError directly on the current thread, without InvokeThrough marshalling and
			// without setting Charset on the args. An exception from this handler is not caught
			// here and leaves the Fire method's catch block, which skips the following
			// RaiseHandlerError call.
			if (OnError != null) {
				SexecErrorEventArgs ce2 = new SexecErrorEventArgs();
				ce2._ErrorCode = ce.GetCode(); ce2._Description = ce.GetDescription();
				OnError(this, ce2);
			}
		}
		
		[Browsable(true), DefaultValue(null)]
		[Description("If set to a valid Control, all event calls are synchronized through it.")]
		public System.Windows.Forms.Control InvokeThrough { get { return invoker; } set { invoker = value; } }
		/// <summary>
		/// When null, every event fires on whatever thread the channel raises it from.
		/// </summary>
		private System.Windows.Forms.Control invoker;
		
		/// <summary>
		/// Holds syncObj for the whole marshalled call, so only one marshalled event runs at a
		/// time. BeginInvoke posts the handler to the control's thread, and the loop waits briefly
		/// on syncObj until the call completes. EndInvoke then rethrows any handler exception, so
		/// the calling Fire method's catch block handles it.
		/// </summary>
		private void InvokeEvent(System.Delegate onEventDelegate, object onEventArgs) {
			object syncRoot = syncObj;
			lock(syncRoot) {
				IAsyncResult ar = invoker.BeginInvoke(onEventDelegate, new object[] {this, onEventArgs});
				while (!ar.IsCompleted) App.Cryptography.ThreadHelper.Wait(syncObj, 10);
				invoker.EndInvoke(ar);
			}
		}

		[Browsable(false)]
		[Description("Gets or sets an object that can be used to synchronize access to this component.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public object SyncRoot {
			// Both accessors delegate to the channel. The setter lets a caller substitute its own
			// object for synchronizing access.
			get { return ((App.Cryptography.IEngineBase)obj).GetSyncRoot(); }
			set { obj.SetSyncRoot(value); }
		}
		
		#endregion

		#region Public Properties


		/// <summary>The command to be sent to the remote host.</summary>
		[Browsable(true)]
		[DefaultValue("")]
		[Description("The command to be sent to the remote host.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Category("SExec")]
		public string Command {
		    get {
				try {
					// Every property accessor below has the same shape: it forwards to the channel
					// and rethrows an SshException as IPWorksSSHSexecException. Other exception
					// types pass through unwrapped.
					return obj.GetCommand();
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		
		    set {
				try {
					obj.SetCommand(value);
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		}
		
		/// <summary>Triggers a connection or disconnection.</summary>
		[Browsable(false)]
		[DefaultValue(false)]
		[Description("Triggers a connection or disconnection.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Category("SExec")]
		public bool Connected {
		    get {
				try {
					return obj.IsConnected();
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		
		    set {
				// Assigning true or false runs the license check before asking the channel to
				// connect or disconnect. Reading Connected runs no check.
				RTKCheck();
				try {
					obj.ConnectOrDisconnect(value);
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		}
		
		/// <summary>The error message returned by the server along with the ExitStatus .</summary>
		[Browsable(true)]
		[DefaultValue("")]
		[Description("The error message returned by the server along with the ExitStatus .")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Category("SExec")]
		[ReadOnly(true)]
		public string ErrorMessage {
		    get {
				try {
					// There is no setter, so the value always comes from the channel. ExitStatus
					// below works the same way.
					return obj.GetErrorMessage();
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		}
		
		/// <summary>The exit code for the last executed command.</summary>
		[Browsable(true)]
		[DefaultValue(0)]
		[Description("The exit code for the last executed command.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Category("SExec")]
		[ReadOnly(true)]
		public int ExitStatus {
		    get {
				try {
					return obj.GetExitStatus();
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		}
		
		/// <summary>A set of properties related to firewall access.</summary>
		[Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[Description("A set of properties related to firewall access.")]
		[Category("SExec")]
		public Firewall Firewall {
		    get {
				try {
					App.Cryptography.FirewallHandle ret = obj.GetFirewall();
					// Each read wraps the channel's handle in a new Firewall object, so two reads
					// give different wrapper instances. A null handle stays null.
					return ret == null ? null : new Firewall(ret);
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
					set {
				try {
					// Unwrap hands the channel the inner handle, and assigning null passes null
					// through.
					obj.SetFirewall(value == null ? null : value.Unwrap());
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
				}
		
		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeFirewall() {
			// The designer finds this method by naming convention and serializes Firewall whenever
			// the channel reports a handle. Because it calls the getter, a channel error surfaces
			// here as the component's exception.
			return !(this.Firewall == null);
		}

		/// <summary>The name of the local host or user-assigned IP interface through which connections are initiated or accepted.</summary>
		[Browsable(true)]
		[DefaultValue("")]
		[Description("The name of the local host or user-assigned IP interface through which connections are initiated or accepted.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Category("SExec")]
		public string LocalHost {
		    get {
				try {
					return obj.GetLocalHost();
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		
		    set {
				try {
					obj.SetLocalHost(value);
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		}
		
		/// <summary>The TCP port in the local host where the component binds.</summary>
		[Browsable(true)]
		[DefaultValue(0)]
		[Description("The TCP port in the local host where the component binds.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		[Category("SExec")]
		public int LocalPort {
		    get {
				try {
					return obj.GetLocalPort();
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		
		    set {
				try {
					obj.SetLocalPort(value);
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		}
		
		/// <summary>Instructs the component to accept the server host key that matches the supplied key.</summary>
		[Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[Description("Instructs the component to accept the server host key that matches the supplied key.")]
		[Editor(typeof(CertificateUITypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
		[Category("SExec")]
		public Certificate SSHAcceptServerHostKey {
		    get {
				try {
					// Works like Firewall: a fresh Certificate wrapper is created per read, and
					// null maps to null in both directions.
					App.Cryptography.CertificateData ret = obj.GetHostKey();
					return ret == null ? null : new Certificate(ret);
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
					set {
				try {
					obj.SetHostKey(value == null ? null : value.Unwrap());
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
				}
		
		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeSSHAcceptServerHostKey() {
			// Serializes the accepted host key only when the channel holds one.
			return !(this.SSHAcceptServerHostKey == null);
		}

		/// <summary>The authentication method to be used the component when calling SSHLogon .</summary>
		[Browsable(true)]
		[DefaultValue(SexecSSHAuthModes.amPassword)]
		[Description("The authentication method to be used the component when calling SSHLogon .")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		[Category("SExec")]
		public SexecSSHAuthModes SSHAuthMode {
		    get {
				try {
					// The mode is stored as an int in the channel. The cast back does not validate
					// it, so a stored value outside the enum's members comes back as an undefined
					// enum value rather than throwing.
					return (SexecSSHAuthModes)obj.GetAuthMode();
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		
		    set {
				try {
					obj.SetAuthMode((int) value);
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		}
		
		/// <summary>A certificate to be used for authenticating the SSHUser .</summary>
		[Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[Description("A certificate to be used for authenticating the SSHUser .")]
		[Editor(typeof(CertificateUITypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
		[Category("SExec")]
		public Certificate SSHCert {
		    get {
				try {
					// Same wrapping scheme as SSHAcceptServerHostKey, applied to the client's
					// authentication certificate.
					App.Cryptography.CertificateData ret = obj.GetLocalCertificate();
					return ret == null ? null : new Certificate(ret);
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
					set {
				try {
					obj.SetLocalCertificate(value == null ? null : value.Unwrap());
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
				}
		
		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeSSHCert() {
			return !(this.SSHCert == null);
		}

		/// <summary>A comma-separated list containing all allowable compression algorithms.</summary>
		[Browsable(true)]
		[DefaultValue("none,zlib")]
		[Description("A comma-separated list containing all allowable compression algorithms.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		[Category("SExec")]
		public string SSHCompressionAlgorithms {
		    get {
				try {
					// Read through the SshSessionBase view of the channel but written through the
					// channel itself.
					return ((App.Cryptography.SshSessionBase) obj).GetCompressionAlgorithms();
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		
		    set {
				try {
					obj.SetCompressionAlgorithms(value);
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		}
		
		/// <summary>A comma-separated list containing all allowable encryption algorithms.</summary>
		[Browsable(true)]
		[DefaultValue("aes256-ctr,aes192-ctr,aes128-ctr,aes256-cbc,aes192-cbc,aes128-cbc,3des-ctr,3des-cbc,blowfish-cbc,arcfour256,arcfour128,arcfour,cast128-cbc,aes256-gcm@openssh.com,aes128-gcm@openssh.com,chacha20-poly1305@openssh.com")]
		[Description("A comma-separated list containing all allowable compression algorithms.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		[Category("SExec")]
		public string SSHEncryptionAlgorithms {
		    get {
				try {
					return obj.GetEncryptionAlgorithms();
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		
		    set {
				try {
					obj.SetEncryptionAlgorithms(value);
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		}
		
		/// <summary>The address of the SSH host.</summary>
		[Browsable(true)]
		[DefaultValue("")]
		[Description("The address of the SSH host.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		[Category("SExec")]
		public string SSHHost {
		    get {
				try {
					return ((App.Cryptography.SshSessionBase) obj).GetLocalIdentification();
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		
		    set {
				try {
					((App.Cryptography.SshSessionBase) obj).SetLocalKeyPassphrase(value);
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		}

		/// <summary>The password for SSH password-based authentication.</summary>
		[Browsable(true)]
		[DefaultValue("")]
		[Description("The password for SSH password-based authentication.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		[Category("SExec")]
		public string SSHPassword {
		    get {
				try {
					return ((App.Cryptography.SshConnection) obj).GetMacAlgorithms();
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		
		    set {
				try {
					((App.Cryptography.SshConnection) obj).SetPassword(value);
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		}

		/// <summary>The port on the SSH server where the SSH service is running; by default, 22.</summary>
		[Browsable(true)]
		[DefaultValue(22)]
		[Description("The port on the SSH server where the SSH service is running; by default, 22.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		[Category("SExec")]
		public int SSHPort {
		    get {
				try {
					return ((App.Cryptography.SshSessionBase) obj).GetActiveChannelCount();
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		
		    set {
				try {
					obj.ApplyChannelWindowLimit(value);
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		}

		/// <summary>The username for SSH authentication.</summary>
		[Browsable(true)]
		[DefaultValue("")]
		[Description("The username for SSH authentication.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		[Category("SExec")]
		public string SSHUser {
		    get {
				try {
					// Read through the SshConnection view of the channel and written through
					// SetUserName, the same call the constructor uses for the empty default.
					return ((App.Cryptography.SshConnection) obj).GetUserName();
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		
		    set {
				try {
					obj.SetUserName(value);
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		}
		
		/// <summary>A string of data to be sent to the remote host while connected.</summary>
		[Browsable(false)]
		[Description("A string of data to be sent to the remote host while connected.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Category("SExec")]
		public byte[] StdinB {
		    get {
				try {
					return new byte[0];
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		
		    set {
				try {
					// The array is cloned before being handed over, so later changes to the
					// caller's buffer do not reach the channel. Null is passed through as null.
					obj.SetStdinData(value == null ? null : (byte[]) value.Clone());
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		}
		
		/// <summary>A string of data to be sent to the remote host while connected.</summary>
		[Browsable(false)]
		[DefaultValue("")]
		[Description("A string of data to be sent to the remote host while connected.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Category("SExec")]
		public string Stdin {
		    get {
				try {
					return "";
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		
		    set {
				try {
					// The string is encoded with the charset in effect at the moment of
					// assignment.
					obj.SetStdinData(App.Cryptography.CharsetEncoder.GetBytes(value, ((App.Cryptography.IEngineBase) obj).GetCharset()));
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		}
		
		/// <summary>
		/// Sends only part of a buffer, selected by offset and length. Unlike the other public
		/// methods, it does not call RTKCheck.
		/// </summary>
		public void SetStdin(byte[] value, int offset, int length)
		{
			try {
				obj.SetStdinData(App.Cryptography.ByteBufferHelper.CopyRange(value, offset, length));
			} catch (App.Cryptography.SshException ex) {
				throw new IPWorksSSHSexecException(ex);
			}
		}
		
		/// <summary>A timeout for the component.</summary>
		[Browsable(true)]
		[DefaultValue(60)]
		[Description("A timeout for the component.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		[Category("SExec")]
		public int Timeout {
		    get {
				try {
					// Read through the ITimeoutSettings view of the channel.
					return ((App.Cryptography.ITimeoutSettings) obj).GetTimeout();
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		
		    set {
				try {
					obj.SetTimeout(value);
				} catch (App.Cryptography.SshException ex) {
					throw new IPWorksSSHSexecException(ex);
				}
			}
		}
		
		#endregion
		
		#region Public Methods
		
		
		public string Config(string configurationString) {
			// Three keys are answered locally before the license check, so they return without
			// involving the channel. The comparison is exact and case-sensitive; for example,
			// "nodeid" falls through to RTKCheck and ApplyConfig.
			if (configurationString == "NodeID") return App.Cryptography.SystemInfo.GetNodeId();
			if (configurationString == "BuildInfo") return "20.0.7529";
			if (configurationString == "LicenseInfo") return App.Cryptography.LicenseHelper.GetLicenseInfo(83, typeof(Sexec), rtk, "");
			RTKCheck();
			try {
				return obj.ApplyConfig(configurationString);
			} catch (App.Cryptography.SshException ex) {
				throw new IPWorksSSHSexecException(ex);
			}
		}
		
		/// <summary>Decodes an SSH binary packet that was encoded with EncodePacket</summary>
		public byte[] DecodePacket(string encodedPacket) {
			RTKCheck();
			try {
				// Base64 text becomes raw packet bytes; EncodePacket below performs the opposite
				// step.
				return obj.DecodeFromBase64(encodedPacket);
			} catch (App.Cryptography.SshException ex) {
				throw new IPWorksSSHSexecException(ex);
			}
		}
		
		/// <summary>This method processes events from the internal message queue.</summary>
		///
		/// <remarks>	This method processes events from the internal message queue.</remarks>
		public void DoEvents() {
			RTKCheck();
			try {
				// Lets the channel process its pending queued events on the calling thread, so
				// Fire methods may run before this returns.
				obj.ProcessEvents();
			} catch (App.Cryptography.SshException ex) {
				throw new IPWorksSSHSexecException(ex);
			}
		}
		
		/// <summary>Encodes a buffer containing an SSH binary packet into a human readable (base64 encoded) string</summary>
		public string EncodePacket(byte[] packet) {
			RTKCheck();
			try {
				return obj.EncodeBase64(packet);
			} catch (App.Cryptography.SshException ex) {
				throw new IPWorksSSHSexecException(ex);
			}
		}
		
		/// <summary>Executes a command on the remote SSH host.</summary>
		public void Execute(string command) {
			RTKCheck();
			try {
				// The argument goes to ExecuteCommand directly rather than through the Command
				// property setter.
				obj.ExecuteCommand(command);
			} catch (App.Cryptography.SshException ex) {
				throw new IPWorksSSHSexecException(ex);
			}
		}
		
		/// <summary>Returns a text parameter from an SSH binary packet</summary>
		public string GetSSHParam(byte[] payload, string field) {
			RTKCheck();
			try {
				return obj.DecodeBytes(payload, field);
			} catch (App.Cryptography.SshException ex) {
				throw new IPWorksSSHSexecException(ex);
			}
		}
		
		/// <summary>Returns a binary parameter from an SSH binary packet</summary>
		public byte[] GetSSHParamBytes(byte[] payload, string field) {
			RTKCheck();
			try {
				return obj.EncodeBytes(payload, field);
			} catch (App.Cryptography.SshException ex) {
				throw new IPWorksSSHSexecException(ex);
			}
		}
		
		/// <summary>Interrupt the current method.</summary>
		public void Interrupt() {
			RTKCheck();
			try {
				// As with every licensed method, RTKCheck runs first, so on an unlicensed instance
				// even Interrupt throws.
				obj.Interrupt();
			} catch (App.Cryptography.SshException ex) {
				throw new IPWorksSSHSexecException(ex);
			}
		}
		
		/// <summary>Reset the component parameters.</summary>
		public void Reset() {
			RTKCheck();
			try {
				// Hands the reset to the channel, which owns all settings. The component itself
				// keeps no copies apart from the license fields and invoker.
				obj.ResetState();
			} catch (App.Cryptography.SshException ex) {
				throw new IPWorksSSHSexecException(ex);
			}
		}
		
		/// <summary>Sends data to the remote server.</summary>
		public void Send(byte[] text) {
			RTKCheck();
			try {
				// The array goes to the channel as it is, with no cloning, unlike the StdinB
				// setter.
				obj.SendBytes(text);
			} catch (App.Cryptography.SshException ex) {
				throw new IPWorksSSHSexecException(ex);
			}
		}
		
		/// <summary>Constructs an SSH payload from an SSH message descriptor (in the form of an array of strings prefixed by the field type); the payload is for binary fields.</summary>
		public byte[] SetSSHParam(byte[] payload, string fieldType, string fieldValue) {
			RTKCheck();
			try {
				// Returns the payload built by the channel, while the input array is passed in
				// unchanged.
				return obj.SetSshParam(payload, fieldType, fieldValue);
			} catch (App.Cryptography.SshException ex) {
				throw new IPWorksSSHSexecException(ex);
			}
		}
		
		/// <summary>Logs off the SSH connection.</summary>
		public void SSHLogoff() {
			RTKCheck();
			try {
				// Ends the session through the channel's Disconnect.
				obj.Disconnect();
			} catch (App.Cryptography.SshException ex) {
				throw new IPWorksSSHSexecException(ex);
			}
		}
		
		/// <summary>Logs on to the SSH service using the current property settings.</summary>
		public void SSHLogon(string SSHHost, int SSHPort) {
			RTKCheck();
			try {
				// Host and port are passed as arguments. The parameters shadow the SSHHost and
				// SSHPort properties, which are not read here.
				obj.ConnectToHost(SSHHost, SSHPort);
			} catch (App.Cryptography.SshException ex) {
				throw new IPWorksSSHSexecException(ex);
			}
		}
			
		#endregion
		
	}
	
}
