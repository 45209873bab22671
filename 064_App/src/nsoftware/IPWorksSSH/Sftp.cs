/*
 * Wraps an SFTP engine object in a Windows Forms component. Each public property and method
 * forwards to the shared engine in obj, and an SshException from the engine is rethrown as
 * IPWorksSSHSftpException. The engine calls back into the public Fire methods. These pack the
 * arguments into event-args objects and run the user's handler, either directly or, when
 * InvokeThrough names a control on another thread, through InvokeEvent. They then copy any values
 * the handler changed back into the caller's one-element arrays. The constructor seeds the
 * engine's starting values and then follows one of four license paths. The Connected setter and
 * every public method from Append onward call RTKCheck first, so a key supplied later is still
 * checked before use.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Security.Cryptography;
using App.Cryptography;
namespace nsoftware.IPWorksSSH {
    /// <summary>
    /// The Sftp component provides a set of methods which simplify moving files to and from remote SSH-enabled hosts.
    /// </summary>
    [DefaultEvent("OnTransfer")]
    [LicenseProvider(typeof(nsoftware.IPWorksSSH.SftpExtraValues))]
    public class Sftp : System.ComponentModel.Component, App.Cryptography.IComponentBase, App.Cryptography.IComponentSshHost {
        /// <summary>
        /// The engine that every member forwards to. It is built with this component and syncObj,
        /// so it can call the Fire methods back and share the same lock. If one of the seeding
        /// calls in the constructor throws SshException, the calls after it are skipped, because
        /// the single catch covers the whole block.
        /// </summary>
        private App.Cryptography.SftpClient obj;
        /// <summary>
        /// A lock object shared with the engine. It is passed to the engine's constructor, and
        /// InvokeEvent holds it while a marshaled handler runs on the control's thread.
        /// </summary>
        private object syncObj;
        /// <summary>
        /// The runtime license key. It is set by the constructor or the RuntimeLicense setter, or
        /// filled on demand by the RuntimeLicense getter. Null means no key is known. RTKCheck and
        /// the LicenseInfo key of Config read it as it stands.
        /// </summary>
        private string rtk;
        /// <summary>
        /// Holds the License returned by LicenseManager.Validate, which only the constructor's
        /// final path sets. MyDispose disposes it and clears it.
        /// </summary>
        private License lob;
        /// <summary>
        /// The control behind InvokeThrough. When it is non-null and its InvokeRequired is true,
        /// event handlers are marshaled to its thread instead of running on the calling thread.
        /// </summary>
        private Control invoker;
    	
    	/// <summary>
    	/// This static is only read by GetHttpContext. While it is null, the lookup falls through
    	/// to GetHttpContextBase.
    	/// </summary>
    	private static object httpCtx = null;

    	/// <summary>
    	/// Returns httpCtx or, failing that, GetHttpContextBase's result. Any exception yields
    	/// null. The constructor uses a non-null result, together with runtime usage mode, to
    	/// choose the path that swaps in a temporary license context.
    	/// </summary>
    	private static object GetHttpContext() {
    		try {

    			return httpCtx ?? GetHttpContextBase();
    		} catch {
    			return null;
    		}
        }
    		
    	/// <summary>
    	/// Returns null here. So unless httpCtx is set, GetHttpContext gives null and the
    	/// constructor never takes its temporary-context branch.
    	/// </summary>
    	private static object GetHttpContextBase() {
    	    return null;
    	}
    	

        /// <summary>
        /// Passes no container and no key. Licensing is therefore decided by IEngineBase.p() or by
        /// the later branches of the full constructor.
        /// </summary>
        public Sftp() : this(null, null) { }

        /// <summary>
        /// A non-null key makes the full constructor store it and validate it at once through
        /// RTKCheck, unless IEngineBase.p() returns true first.
        /// </summary>
        public Sftp(string rtk) : this(null, rtk) { }

        /// <summary>
        /// Used when the component is added to a container, for example by the designer. No runtime
        /// key is passed.
        /// </summary>
        public Sftp(System.ComponentModel.IContainer container) : this(container, null) { }

        /// <summary>
        /// True once this instance counts as licensed. RTKCheck does nothing while it is true, so a
        /// successful check runs at most once per instance. Setting a new RuntimeLicense does not
        /// reset it.
        /// </summary>
        private bool rtk_pass = false;

        /// <summary>
        /// Seeds the engine first, then settles licensing. Exceptions from the key path and from
        /// the plain LicenseManager.Validate path are not caught, so they leave the constructor.
        /// </summary>
        public Sftp(System.ComponentModel.IContainer container, string rtk) {
            // Once added, the container's own Dispose also disposes this component, which reaches
            // MyDispose.
            if (container != null)
                container.Add(this);
            // These calls give the engine the same starting values as the DefaultValue attributes
            // on the matching properties. For example, ApplyChannelWindowLimit is SSHPort's setter
            // and 22 matches DefaultValue(22); UJ is Timeout's setter and 60 matches
            // DefaultValue(60).
            try {
		        // Created before obj because the engine's constructor takes it as the shared lock.
		        syncObj = new object();
		        obj = new App.Cryptography.SftpClient(this, syncObj);
                // This is the call the LocalFile setter makes, and "" matches its DefaultValue.
                // The call through the SshSessionBase cast below is the one
                // SSHCompressionAlgorithms' setter makes, seeded with its DefaultValue
                // "none,zlib".
                obj.SetCompressionAlgorithms("");
                // This is the call the LocalPort setter makes, starting it at 0 as in
                // DefaultValue(0).
                obj.Ux(0);
                // This is the call the Overwrite setter makes; false matches DefaultValue(false).
                obj.SetCompression(false);
                // This is the call the RemoteFile setter makes; the empty string matches its
                // DefaultValue.
                obj.SetRemoteFile("");
                // This is the call the RemotePath setter makes; the empty string matches its
                // DefaultValue.
                obj.ChangeRemoteDirectory("");
                // The SSHAuthMode setter passes the enum cast to int, so 2 is the starting mode's
                // numeric value. The property's DefaultValue names amPassword.
                obj.SetAuthMode(2);
                ((App.Cryptography.SshSessionBase)obj).SetCompressionAlgorithms("none,zlib");
                // The same comma-separated list appears as SSHEncryptionAlgorithms' DefaultValue,
                // so the designer treats this starting value as the default and does not serialize
                // it.
                obj.SetEncryptionAlgorithms("aes256-ctr,aes192-ctr,aes128-ctr,aes256-cbc,aes192-cbc,aes128-cbc,3des-ctr,3des-cbc,blowfish-cbc,arcfour256,arcfour128,arcfour,cast128-cbc,aes256-gcm@openssh.com,aes128-gcm@openssh.com,chacha20-poly1305@openssh.com");
                // This is the call the SSHHost setter makes, so the host starts as the empty
                // string given in its DefaultValue.
                obj.SetLocalKeyPassphrase("");
                // This is the call the SSHPassword setter makes; the password starts empty.
                obj.SetPassword("");
                // This is the call the SSHPort setter makes, with 22 as its starting value.
                obj.ApplyChannelWindowLimit(22);
                // This is the call the SSHUser setter makes; the user name starts empty.
                obj.SetUserName("");
                // This is the call the StartByte setter makes; transfers start at offset 0 unless
                // it is changed.
                obj.SetStartByte(0);
                // This is the call the Timeout setter makes, with 60 as its starting value.
                obj.UJ(60);
            }
            catch (App.Cryptography.SshException) {
            }
			
			
			// Four license paths are tried in order, and only the first that applies runs. A true
			// IEngineBase.p() marks the instance as passed. A supplied key is stored and checked
			// now. A non-null GetHttpContext at runtime validates under a temporary context and
			// ignores failure. Otherwise LicenseManager.Validate runs normally.
			if (App.Cryptography.IEngineBase.p()) {
				rtk_pass = true;
			} else if (rtk != null) {
                // The key is stored first because RTKCheck reads this.rtk, not the parameter.
                this.rtk = rtk;
                RTKCheck();
            } else if (GetHttpContext() != null && System.ComponentModel.LicenseManager.CurrentContext.UsageMode == System.ComponentModel.LicenseUsageMode.Runtime) {
			    // Locking on the LicenseManager type object serializes this change to the
			    // process-wide CurrentContext with any other code that locks the same object.
			    lock (typeof(System.ComponentModel.LicenseManager)) {
				    // The current context is saved so the finally block can put it back, whether
				    // Validate succeeds or not.
				    LicenseContext ctx = System.ComponentModel.LicenseManager.CurrentContext;
				    try {
					    // The context is assigned before LockContext, because LicenseManager
					    // refuses to change CurrentContext while it is locked.
					    System.ComponentModel.LicenseManager.CurrentContext = new App.Cryptography.RuntimeLicenseContext();
    	                // Locks with the static licenseManagerLock. UnlockContext must be given
    	                // that same object to release the lock.
    	                System.ComponentModel.LicenseManager.LockContext(licenseManagerLock);
    				    // The returned License is discarded, so lob stays null on this path. Any
    				    // failure is swallowed by the empty catch, and construction continues.
    				    System.ComponentModel.LicenseManager.Validate(typeof(Sftp), this);
				    } catch (Exception) {
				    } finally {
    	                // Unlocking must come before the next line, which restores the saved
    	                // context; reassigning CurrentContext while it is locked would throw.
    	                System.ComponentModel.LicenseManager.UnlockContext(licenseManagerLock);
					    // Restores the caller's license context so other components see it
					    // unchanged.
					    System.ComponentModel.LicenseManager.CurrentContext = ctx;
				    }
			    }
		    } else {
                // The License is kept in lob so MyDispose can release it. Validate throws
                // LicenseException when no valid license exists, and that exception ends
                // construction.
                this.lob = System.ComponentModel.LicenseManager.Validate(typeof(Sftp), this);
            }
        }

        /// <summary>
        /// The getter returns a fixed string and the setter discards every value, so assignments,
        /// including designer ones, have no effect.
        /// </summary>
        [DefaultValue("IPWorks SSH 2020 - www.sshvendor.example")]
        [ParenthesizePropertyName(true)]
        [Description("Information about the component. Click to visit the product web page.")]
        [Editor(typeof(AboutSftpTypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
        public string About {
            get { return "IPWorks SSH 2020 [Build 7529]"; }
            set { }
        }

        [Description("Runtime license key (derived automatically from the development license).")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        [Browsable(false)]
        [DefaultValue("")]
        [Category("SFTP")]
        public string RuntimeLicense {
            // Returns the stored key when it is non-empty. Otherwise it asks LicenseHelper.h for
            // one and caches the result in rtk, so later reads and RTKCheck use it.
            get {
                if (rtk != null && rtk.Length > 0)
                    return rtk;
                try {
                    int creation_flags = 0;
                    // creation_flags is passed by ref, and its value is not read afterwards. The
                    // same 17 and type are passed to LicenseHelper.B and LicenseHelper.O.
                    rtk = App.Cryptography.LicenseHelper.h(17, typeof(Sftp), ref creation_flags);
                } catch (Exception) {
                }
                // If h threw or returned null, the caller gets "" rather than null.
                return rtk ?? "";
            }
            // A null or empty value leaves rtk unchanged, and "-" clears it. Trace: setting "abc"
            // stores "abc"; then "" keeps "abc"; then "-" first stores "-" and is then set to
            // null, so the next get asks LicenseHelper.h again.
            set {
                if (value != null && value.Length > 0)
                    rtk = value;
                if (value == "-")
                    rtk = null;
            }
        }

        /// <summary>
        /// Validates rtk once through LicenseHelper.B, then sets rtk_pass so later calls return
        /// immediately.
        /// </summary>
        private void RTKCheck() {
            if (!rtk_pass) {
                // If B throws, the next line does not run. rtk_pass stays false, the exception
                // reaches the caller, and the check repeats on the next guarded call.
                App.Cryptography.LicenseHelper.B(17, typeof(Sftp), rtk);
                rtk_pass = true;
            }
        }

        /// <summary>
        /// Clearing lob after disposing it means a second Dispose does not dispose it again. obj is
        /// not cleared, so every Dispose call reaches obj.Dispose.
        /// </summary>
        private void MyDispose() {
            if (lob != null) {
                lob.Dispose();
                lob = null;
            }
			if (obj != null)
				obj.Dispose();
        }

        /// <summary>
        /// The finally block makes base.Dispose run even if releasing the license or the engine
        /// throws, so the component is still removed from its container.
        /// </summary>
        protected override void Dispose(bool disposing) {
            try {
                MyDispose();
            } finally {
                base.Dispose(disposing);
            }
        }

        //Events

        // OnConnected

        public delegate void OnConnectedHandler(object sender, SftpConnectedEventArgs e);

        /// <summary>
        ///Fired immediately after a connection completes (or fails).
        ///</summary>
        [Description("Fired immediately after a connection completes (or fails).")]
        public event OnConnectedHandler OnConnected;

        /// <summary>
        /// Called by the engine. With no subscriber it returns before building any args. If
        /// InvokeThrough is set and its thread differs from the caller's, InvokeEvent marshals the
        /// call; otherwise the handler runs inline. A handler exception is wrapped with code -1,
        /// raised through OnError by ReportEventError, and then passed to obj.b.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireConnected(int statusCode, string description) {
            if (OnConnected == null)
                return;
            SftpConnectedEventArgs e = new SftpConnectedEventArgs();
            // Charset is taken from the engine on each call, so a handler sees the engine's value
            // at the moment the event fires.
            e.Charset = ((App.Cryptography.IEngineBase)obj).E();
            e._StatusCode = statusCode;
            e._Description = description;
            try {
            // Both conditions are needed. With no InvokeThrough control, or when the caller is
            // already on that control's thread, the handler is called directly, which avoids
            // InvokeEvent's BeginInvoke round trip.
            if ((invoker != null) && invoker.InvokeRequired)
                InvokeEvent(OnConnected, e);
		  else
		      OnConnected(this, e);
}
            catch (Exception ex) { App.Cryptography.SshException ie = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the Connected event handler: " + ex.Message); ReportEventError(ie); obj.b(ie); }
        }

        // OnConnectionStatus

        public delegate void OnConnectionStatusHandler(object sender, SftpConnectionStatusEventArgs e);

        /// <summary>
        ///Fired to indicate changes in connection state.
        ///</summary>
        [Description("Fired to indicate changes in connection state.")]
        public event OnConnectionStatusHandler OnConnectionStatus;

        /// <summary>
        /// Same dispatch as FireConnected. connectionEvent is the extra string passed on from the
        /// engine, alongside the status code and description.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireConnectionStatus(string connectionEvent, int statusCode, string description) {
            if (OnConnectionStatus == null)
                return;
            SftpConnectionStatusEventArgs e = new SftpConnectionStatusEventArgs();
            e.Charset = ((App.Cryptography.IEngineBase)obj).E();
            e._ConnectionEvent = connectionEvent;
            e._StatusCode = statusCode;
            e._Description = description;
            try {
            if ((invoker != null) && invoker.InvokeRequired)
                InvokeEvent(OnConnectionStatus, e);
		  else
		      OnConnectionStatus(this, e);
}
            catch (Exception ex) { App.Cryptography.SshException ie = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the ConnectionStatus event handler: " + ex.Message); ReportEventError(ie); obj.b(ie); }
        }

        // OnDirList

        public delegate void OnDirListHandler(object sender, SftpDirListEventArgs e);

        /// <summary>
        ///Fired when a directory entry is received.
        ///</summary>
        [Description("Fired when a directory entry is received.")]
        public event OnDirListHandler OnDirList;

        /// <summary>
        /// Copies every field the engine supplies for a directory entry into the args unchanged:
        /// the raw entry line, name, directory and symlink flags, size and time string. No parsing
        /// happens here.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireDirList(string dirEntry, string fileName, bool isDir, long fileSize, string fileTime, bool isSymlink) {
            if (OnDirList == null)
                return;
            SftpDirListEventArgs e = new SftpDirListEventArgs();
            e.Charset = ((App.Cryptography.IEngineBase)obj).E();
            e._DirEntry = dirEntry;
            e._FileName = fileName;
            e._IsDir = isDir;
            e._FileSize = fileSize;
            e._FileTime = fileTime;
            e._IsSymlink = isSymlink;
            try {
            if ((invoker != null) && invoker.InvokeRequired)
                InvokeEvent(OnDirList, e);
		  else
		      OnDirList(this, e);
}
            catch (Exception ex) { App.Cryptography.SshException ie = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the DirList event handler: " + ex.Message); ReportEventError(ie); obj.b(ie); }
        }

        // OnDisconnected

        public delegate void OnDisconnectedHandler(object sender, SftpDisconnectedEventArgs e);

        /// <summary>
        ///Fired when a connection is closed.
        ///</summary>
        [Description("Fired when a connection is closed.")]
        public event OnDisconnectedHandler OnDisconnected;

        /// <summary>
        /// Same dispatch as FireConnected, carrying the status code and description supplied when
        /// the connection closes.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireDisconnected(int statusCode, string description) {
            if (OnDisconnected == null)
                return;
            SftpDisconnectedEventArgs e = new SftpDisconnectedEventArgs();
            e.Charset = ((App.Cryptography.IEngineBase)obj).E();
            e._StatusCode = statusCode;
            e._Description = description;
            try {
            if ((invoker != null) && invoker.InvokeRequired)
                InvokeEvent(OnDisconnected, e);
		  else
		      OnDisconnected(this, e);
}
            catch (Exception ex) { App.Cryptography.SshException ie = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the Disconnected event handler: " + ex.Message); ReportEventError(ie); obj.b(ie); }
        }

        // OnEndTransfer

        public delegate void OnEndTransferHandler(object sender, SftpEndTransferEventArgs e);

        /// <summary>
        ///Fired when a file completes downloading/uploading.
        ///</summary>
        [Description("Fired when a file completes downloading/uploading.")]
        public event OnEndTransferHandler OnEndTransfer;

        /// <summary>
        /// direction, localFile and remoteFile are passed through as given. The int direction is
        /// not converted to an enum here.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireEndTransfer(int direction, string localFile, string remoteFile) {
            if (OnEndTransfer == null)
                return;
            SftpEndTransferEventArgs e = new SftpEndTransferEventArgs();
            e.Charset = ((App.Cryptography.IEngineBase)obj).E();
            e._Direction = direction;
            e._LocalFile = localFile;
            e._RemoteFile = remoteFile;
            try {
            if ((invoker != null) && invoker.InvokeRequired)
                InvokeEvent(OnEndTransfer, e);
		  else
		      OnEndTransfer(this, e);
}
            catch (Exception ex) { App.Cryptography.SshException ie = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the EndTransfer event handler: " + ex.Message); ReportEventError(ie); obj.b(ie); }
        }

        // OnError

        public delegate void OnErrorHandler(object sender, SftpErrorEventArgs e);

        /// <summary>
        ///Information about errors during data delivery.
        ///</summary>
        [Description("Information about errors during data delivery.")]
        public event OnErrorHandler OnError;

        /// <summary>
        /// Unlike the other Fire methods, a throwing OnError handler is not sent to
        /// ReportEventError, since that would call the same failing handler a second time. The
        /// wrapped error goes straight to obj.b.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireError(int errorCode, string description, string localFile, string remoteFile) {
            if (OnError == null)
                return;
            SftpErrorEventArgs e = new SftpErrorEventArgs();
            e.Charset = ((App.Cryptography.IEngineBase)obj).E();
            e._ErrorCode = errorCode;
            e._Description = description;
            e._LocalFile = localFile;
            e._RemoteFile = remoteFile;
            try {
            if ((invoker != null) && invoker.InvokeRequired)
                InvokeEvent(OnError, e);
		  else
		      OnError(this, e);
}
            catch (Exception ex) { App.Cryptography.SshException ie = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the Error event handler: " + ex.Message); obj.b(ie); }
        }

        // OnLog

        public delegate void OnLogHandler(object sender, SftpLogEventArgs e);

        /// <summary>
        ///Fires once for each log message.
        ///</summary>
        [Description("Fires once for each log message.")]
        public event OnLogHandler OnLog;

        /// <summary>
        /// Same dispatch as FireConnected. The level, message and logType values are copied
        /// unchanged, and no level filtering happens here.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireLog(int logLevel, string message, string logType) {
            if (OnLog == null)
                return;
            SftpLogEventArgs e = new SftpLogEventArgs();
            e.Charset = ((App.Cryptography.IEngineBase)obj).E();
            e._LogLevel = logLevel;
            e._Message = message;
            e._LogType = logType;
            try {
            if ((invoker != null) && invoker.InvokeRequired)
                InvokeEvent(OnLog, e);
		  else
		      OnLog(this, e);
}
            catch (Exception ex) { App.Cryptography.SshException ie = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the Log event handler: " + ex.Message); ReportEventError(ie); obj.b(ie); }
        }

        // OnSSHCustomAuth

        public delegate void OnSSHCustomAuthHandler(object sender, SftpSSHCustomAuthEventArgs e);

        /// <summary>
        ///Fired when the component is doing custom authentication.
        ///</summary>
        [Description("Fired when the component is doing custom authentication.")]
        public event OnSSHCustomAuthHandler OnSSHCustomAuth;

        /// <summary>
        /// packet is a one-element array used as an in/out slot. Element 0 is loaded into the args,
        /// and whatever the handler leaves in e._Packet is written back. With no subscriber, the
        /// early return leaves packet[0] untouched.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireSSHCustomAuth(string[] packet) {
            if (OnSSHCustomAuth == null)
                return;
            SftpSSHCustomAuthEventArgs e = new SftpSSHCustomAuthEventArgs();
            e.Charset = ((App.Cryptography.IEngineBase)obj).E();
            // Only element 0 is read; an array of any other length than one is not checked.
            e._Packet = packet[0];
            try {
            if ((invoker != null) && invoker.InvokeRequired)
                InvokeEvent(OnSSHCustomAuth, e);
		  else
		      OnSSHCustomAuth(this, e);
}
            catch (Exception ex) { App.Cryptography.SshException ie = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the SSHCustomAuth event handler: " + ex.Message); ReportEventError(ie); obj.b(ie); }
            // This copy-back comes after the catch, so even when the handler throws, any value it
            // set before throwing is still returned to the engine.
            packet[0] = e._Packet;
        }

        // OnSSHKeyboardInteractive

        public delegate void OnSSHKeyboardInteractiveHandler(object sender, SftpSSHKeyboardInteractiveEventArgs e);

        /// <summary>
        ///Fired when the component receives a request for user input from the server.
        ///</summary>
        [Description("Fired when the component receives a request for user input from the server.")]
        public event OnSSHKeyboardInteractiveHandler OnSSHKeyboardInteractive;

        /// <summary>
        /// response is an in/out slot like FireSSHCustomAuth's packet. echoResponse goes in only,
        /// so a handler's change to it is not returned.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireSSHKeyboardInteractive(string name, string instructions, string prompt, string[] response, bool echoResponse) {
            if (OnSSHKeyboardInteractive == null)
                return;
            SftpSSHKeyboardInteractiveEventArgs e = new SftpSSHKeyboardInteractiveEventArgs();
            e.Charset = ((App.Cryptography.IEngineBase)obj).E();
            e._Name = name;
            e._Instructions = instructions;
            e._Prompt = prompt;
            e._Response = response[0];
            e._EchoResponse = echoResponse;
            try {
            if ((invoker != null) && invoker.InvokeRequired)
                InvokeEvent(OnSSHKeyboardInteractive, e);
		  else
		      OnSSHKeyboardInteractive(this, e);
}
            catch (Exception ex) { App.Cryptography.SshException ie = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the SSHKeyboardInteractive event handler: " + ex.Message); ReportEventError(ie); obj.b(ie); }
            // The copy-back runs after the catch, so a response set before a handler exception
            // still reaches the engine.
            response[0] = e._Response;
        }

        // OnSSHServerAuthentication

        public delegate void OnSSHServerAuthenticationHandler(object sender, SftpSSHServerAuthenticationEventArgs e);

        /// <summary>
        ///Fired after the server presents its public key to the client.
        ///</summary>
        [Description("Fired after the server presents its public key to the client.")]
        public event OnSSHServerAuthenticationHandler OnSSHServerAuthentication;

        /// <summary>
        /// accept[0] goes into the args and comes back after the handler. hostKey is assigned by
        /// reference, not copied, so the handler sees the caller's own byte array.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireSSHServerAuthentication(byte[] hostKey, string fingerprint, string keyAlgorithm, string certSubject, string certIssuer, string status, bool[] accept) {
            if (OnSSHServerAuthentication == null)
                return;
            SftpSSHServerAuthenticationEventArgs e = new SftpSSHServerAuthenticationEventArgs();
            e.Charset = ((App.Cryptography.IEngineBase)obj).E();
            e._HostKeyB = hostKey;
            e._Fingerprint = fingerprint;
            e._KeyAlgorithm = keyAlgorithm;
            e._CertSubject = certSubject;
            e._CertIssuer = certIssuer;
            e._Status = status;
            e._Accept = accept[0];
            try {
            if ((invoker != null) && invoker.InvokeRequired)
                InvokeEvent(OnSSHServerAuthentication, e);
		  else
		      OnSSHServerAuthentication(this, e);
}
            catch (Exception ex) { App.Cryptography.SshException ie = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the SSHServerAuthentication event handler: " + ex.Message); ReportEventError(ie); obj.b(ie); }
            // With no subscriber, the early return means accept[0] keeps whatever value the engine
            // put in it.
            accept[0] = e._Accept;
        }

        // OnSSHStatus

        public delegate void OnSSHStatusHandler(object sender, SftpSSHStatusEventArgs e);

        /// <summary>
        ///Shows the progress of the secure connection.
        ///</summary>
        [Description("Shows the progress of the secure connection.")]
        public event OnSSHStatusHandler OnSSHStatus;

        /// <summary>
        /// Same dispatch as FireConnected, carrying a single progress message string.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireSSHStatus(string message) {
            if (OnSSHStatus == null)
                return;
            SftpSSHStatusEventArgs e = new SftpSSHStatusEventArgs();
            e.Charset = ((App.Cryptography.IEngineBase)obj).E();
            e._Message = message;
            try {
            if ((invoker != null) && invoker.InvokeRequired)
                InvokeEvent(OnSSHStatus, e);
		  else
		      OnSSHStatus(this, e);
}
            catch (Exception ex) { App.Cryptography.SshException ie = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the SSHStatus event handler: " + ex.Message); ReportEventError(ie); obj.b(ie); }
        }

        // OnStartTransfer

        public delegate void OnStartTransferHandler(object sender, SftpStartTransferEventArgs e);

        /// <summary>
        ///Fired when a file starts downloading/uploading.
        ///</summary>
        [Description("Fired when a file starts downloading/uploading.")]
        public event OnStartTransferHandler OnStartTransfer;

        /// <summary>
        /// Same dispatch as FireEndTransfer, with the same three values: direction, local path and
        /// remote path.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireStartTransfer(int direction, string localFile, string remoteFile) {
            if (OnStartTransfer == null)
                return;
            SftpStartTransferEventArgs e = new SftpStartTransferEventArgs();
            e.Charset = ((App.Cryptography.IEngineBase)obj).E();
            e._Direction = direction;
            e._LocalFile = localFile;
            e._RemoteFile = remoteFile;
            try {
            if ((invoker != null) && invoker.InvokeRequired)
                InvokeEvent(OnStartTransfer, e);
		  else
		      OnStartTransfer(this, e);
}
            catch (Exception ex) { App.Cryptography.SshException ie = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the StartTransfer event handler: " + ex.Message); ReportEventError(ie); obj.b(ie); }
        }

        // OnTransfer

        public delegate void OnTransferHandler(object sender, SftpTransferEventArgs e);

        /// <summary>
        ///Fired during file download/upload.
        ///</summary>
        [Description("Fired during file download/upload.")]
        public event OnTransferHandler OnTransfer;

        /// <summary>
        /// cancel[0] is the only way a handler's Cancel flag gets back to the engine. text is
        /// assigned by reference, like hostKey in FireSSHServerAuthentication.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void FireTransfer(int direction, string localFile, string remoteFile, long bytesTransferred, int percentDone, byte[] text, bool[] cancel) {
            if (OnTransfer == null)
                return;
            SftpTransferEventArgs e = new SftpTransferEventArgs();
            e.Charset = ((App.Cryptography.IEngineBase)obj).E();
            e._Direction = direction;
            e._LocalFile = localFile;
            e._RemoteFile = remoteFile;
            e._BytesTransferred = bytesTransferred;
            e._PercentDone = percentDone;
            e._TextB = text;
            e._Cancel = cancel[0];
            try {
            if ((invoker != null) && invoker.InvokeRequired)
                InvokeEvent(OnTransfer, e);
		  else
		      OnTransfer(this, e);
}
            catch (Exception ex) { App.Cryptography.SshException ie = new App.Cryptography.SshException(ex, -1, "An unhandled error occurred in the Transfer event handler: " + ex.Message); ReportEventError(ie); obj.b(ie); }
            // The copy-back comes after the catch, so a Cancel set before a handler exception is
            // still returned.
            cancel[0] = e._Cancel;
        }

        /// <summary>
        /// Raises OnError directly on the current thread. It bypasses InvokeThrough and sets no
        /// Charset. Only ErrorCode, from ce.c(), and Description, from ce.G(), are filled. If this
        /// OnError handler throws, the exception leaves the calling Fire method's catch block, and
        /// obj.b is never reached.
        /// </summary>
        private void ReportEventError(App.Cryptography.SshException ce) {
            if (OnError != null) {
                SftpErrorEventArgs e = new SftpErrorEventArgs();
                e._ErrorCode = ce.c();
                e._Description = ce.G();
                OnError(this, e);
            }
        }


        /// <summary>
        /// Null by default, which means handlers run on whatever thread raised them.
        /// </summary>
        [Description("If set to a valid Control, all event calls are synchronized through it.")]
        [Browsable(true)]
        [DefaultValue(null)]
        public Control InvokeThrough {
            get { return invoker; }
            set { invoker = value; }
        }

        /// <summary>
        /// Holding syncObj, it posts the delegate with (this, args) to the control's thread through
        /// BeginInvoke, then calls ThreadHelper.t(syncObj, 10) in a loop until IsCompleted.
        /// EndInvoke then rethrows any exception the handler threw on that thread, so it reaches
        /// the Fire method's catch just as a direct call would.
        /// </summary>
        private void InvokeEvent(Delegate onEventDelegate, object onEventArgs) {
			lock (syncObj) {
				IAsyncResult ar = invoker.BeginInvoke(onEventDelegate, new object[2] {this, onEventArgs});
				while (!ar.IsCompleted)
					App.Cryptography.ThreadHelper.t(syncObj, 10);
				invoker.EndInvoke(ar);
			}
        }


        /// <summary>
        /// One static key shared by all instances. LockContext and UnlockContext in the constructor
        /// must be given the same object for the unlock to succeed.
        /// </summary>
        private static readonly object licenseManagerLock = new object();
        [Browsable(false)]
        [Description("Gets or sets an object that can be used to synchronize access to this component.")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public object SyncRoot {
            // The component stores no copy. The getter reads from the engine through IEngineBase,
            // and the setter hands the object to the engine.
            get { return ((App.Cryptography.IEngineBase)obj).l(); }
            set { obj.x(value); }
        }


//postregion properties, methods, and misc
        /// <summary>
        ///Triggers a connection or disconnection.
        /// </summary>
        [Category("SFTP")]
        [Browsable(false)]
        [Description("Triggers a connection or disconnection.")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [DefaultValue(false)]
        public bool Connected {
          get  {
            // Every property and method here converts only SshException into
            // IPWorksSSHSftpException. Other exception types pass through unchanged.
            try {
              return obj.vh();
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          set  {
			// Only the setter checks the license, so reading Connected never triggers RTKCheck.
			RTKCheck();
            try {
              // Both true and false go through ConnectOrDisconnect, so one assignment both
              // connects and disconnects depending on the value.
              obj.ConnectOrDisconnect(value);
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
        }

        /// <summary>
        ///Collection of entries resulting in the last directory listing.
        /// </summary>
        [Category("SFTP")]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [Description("Collection of entries resulting in the last directory listing.")]
        public DirEntryList DirList {
          get  {
            try {
              // Builds a new DirEntryList on every read from the engine's GetCompressionAlgorithms
              // result, with true as the second argument. Repeated reads return distinct objects.
              return new DirEntryList(obj.GetCompressionAlgorithms(), true);
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          
        }

        /// <summary>
        ///The attributes of the RemoteFile .
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        [Description("The attributes of the RemoteFile .")]
        [Category("SFTP")]
        public SFTPFileAttributes FileAttributes {
          get  {
            try {
              App.Cryptography.SftpFileAttributes ret_val = obj.GetRemoteAttributes();
              // Each read wraps the engine's attributes in a new SFTPFileAttributes object. A null
              // from the engine comes back as null.
              return ret_val == null ? null : new SFTPFileAttributes(ret_val);
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          set  {
            try {
              // Setting null passes null to the engine without calling Unwrap. Any other value is
              // unwrapped to the engine's own attributes type.
              obj.SetRemoteAttributes(value == null ? null : value.Unwrap());
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
        }
        
        /// <summary>
        /// The designer finds this method by its name. FileAttributes is serialized only when the
        /// getter returns non-null, and since the getter asks the engine, an engine error here
        /// surfaces during serialization.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        private bool ShouldSerializeFileAttributes() { return !(this.FileAttributes == null); }


        /// <summary>
        ///Returns <i>true</i> if the file specified by RemoteFile exists on the remote server.
        /// </summary>
        [Description("Returns true if the file specified by RemoteFile exists on the remote server.")]
        [ReadOnly(true)]
        [Category("SFTP")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [DefaultValue(false)]
        [Browsable(false)]
        public bool FileExists {
          get  {
            try {
              // Each read asks the engine again; nothing is cached, so the result can change
              // between reads.
              return obj.RemoteFileExists();
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          
        }

        /// <summary>
        ///A set of properties related to firewall access.
        /// </summary>
        [Category("SFTP")]
        [Browsable(true)]
        [Description("A set of properties related to firewall access.")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public Firewall Firewall {
          get  {
            try {
              App.Cryptography.FirewallHandle ret_val = obj.iD();
              // Each read wraps the engine's firewall handle in a new Firewall object. A null
              // handle comes back as null.
              return ret_val == null ? null : new Firewall(ret_val);
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          set  {
            try {
              // Passes null through unchanged. Otherwise it hands the engine the object that
              // Unwrap returns from the given Firewall.
              obj.Un(value == null ? null : value.Unwrap());
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
        }
        
        /// <summary>
        /// The designer finds this method by its name. Firewall is serialized only while the getter
        /// returns non-null.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        private bool ShouldSerializeFirewall() { return !(this.Firewall == null); }


        /// <summary>
        ///The current status of the component.
        ///</summary>
        [Category("SFTP")]
        [ReadOnly(true)]
        [Browsable(true)]
        [Description("The current status of the component.")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [DefaultValue(true)]
        public bool Idle {
          get  {
            try {
              // Read from the engine on every access; the component keeps no idle flag of its own.
              return obj.IsIdle();
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          
        }

        /// <summary>
        ///The path to a local file for upload/download.
        /// </summary>
        [Category("SFTP")]
        [Browsable(true)]
        [Description("The path to a local file for upload/download.")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [DefaultValue("")]
        public string LocalFile {
          get  {
            try {
              // Reads through the engine's GetActiveChannelCount and writes through
              // SetCompressionAlgorithms on obj's own type. The constructor's first seeding call
              // uses that same setter with "".
              return obj.GetActiveChannelCount();
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          set  {
            try {
              obj.SetCompressionAlgorithms(value);
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
        }

        /// <summary>
        ///The name of the local host or user-assigned IP interface through which connections are initiated or accepted.
        /// </summary>
        [Category("SFTP")]
        [Browsable(true)]
        [Description("The name of the local host or user-assigned IP interface through which connections are initiated or accepted.")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [DefaultValue("")]
        public string LocalHost {
          get  {
            try {
              // The getter and setter forward to the engine's ip() and Ue(). The component itself
              // stores no value.
              return obj.ip();
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          set  {
            try {
              obj.Ue(value);
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
        }

        /// <summary>
        ///The TCP port in the local host where the component binds.
        /// </summary>
        [Description("The TCP port in the local host where the component binds.")]
        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [Category("SFTP")]
        [DefaultValue(0)]
        public int LocalPort {
          get  {
            try {
              // The setter shares its engine call, Ux, with the constructor, which starts it at 0.
              return obj.iO();
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          set  {
            try {
              obj.Ux(value);
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
        }

        /// <summary>
        ///Whether or not the component should overwrite files during transfer.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [Browsable(true)]
        [Description("Whether or not the component should overwrite files during transfer.")]
        [DefaultValue(false)]
        [Category("SFTP")]
        public bool Overwrite {
          get  {
            try {
              // Reads through GetHostKeyAlgorithms and writes through SetCompression. The bool
              // passes through both unchanged.
              return obj.GetHostKeyAlgorithms();
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          set  {
            try {
              obj.SetCompression(value);
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
        }

        /// <summary>
        ///The name of the remote file for uploading, downloading, etc.
        /// </summary>
        [Category("SFTP")]
        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [Description("The name of the remote file for uploading, downloading, etc.")]
        [DefaultValue("")]
        public string RemoteFile {
          get  {
            try {
              // Calls GetHostKey on obj's own type, which returns a string. SSHAcceptServerHostKey
              // reaches a different GetHostKey through the SshConnection cast.
              return obj.GetHostKey();
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          set  {
            try {
              obj.SetRemoteFile(value);
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
        }

        /// <summary>
        ///The current path in the SFTP server.
        /// </summary>
        [Browsable(true)]
        [Category("SFTP")]
        [Description("The current path in the SFTP server.")]
        [DefaultValue("")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        public string RemotePath {
          get  {
            try {
              // Read back from the engine each time.
              return obj.GetRemoteDirectory();
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          set  {
            try {
              // Forwards to ChangeRemoteDirectory, the same call the constructor makes with "".
              obj.ChangeRemoteDirectory(value);
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
        }

        /// <summary>
        ///Instructs the component to accept the server host key that matches the supplied key.
        /// </summary>
        [Category("SFTP")]
        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        [Description("Instructs the component to accept the server host key that matches the supplied key.")]
        [Editor(typeof(CertificateUITypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
        public Certificate SSHAcceptServerHostKey {
          get  {
            try {
              // The SshConnection cast selects the GetHostKey that returns CertificateData, rather
              // than the string-returning one that RemoteFile uses on obj's own type.
              App.Cryptography.CertificateData ret_val = ((App.Cryptography.SshConnection)obj).GetHostKey();
              // Null from the engine stays null. Otherwise the data is wrapped in a new
              // Certificate on every read.
              return ret_val == null ? null : new Certificate(ret_val);
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          set  {
            try {
              // Setting null passes null to SetHostKey. Otherwise the Certificate is unwrapped to
              // the engine's CertificateData.
              obj.SetHostKey(value == null ? null : value.Unwrap());
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
        }
        
        /// <summary>
        /// The designer finds this method by its name. The key is serialized only while the getter
        /// returns non-null.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        private bool ShouldSerializeSSHAcceptServerHostKey() { return !(this.SSHAcceptServerHostKey == null); }


        /// <summary>
        ///The authentication method to be used the component when calling <see cref="Sftp.SSHLogon">SSHLogon</see>.
        /// </summary>
        [Description("The authentication method to be used the component when calling SSHLogon .")]
        [Category("SFTP")]
        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [DefaultValue(SftpSSHAuthModes.amPassword)]
        public SftpSSHAuthModes SSHAuthMode {
          get  {
            try {
              // C# enum casts are unchecked, so any int the engine returns becomes an
              // SftpSSHAuthModes value even if no named member matches. The setter passes any enum
              // value on as its int.
              return (SftpSSHAuthModes)obj.GetAuthMode();
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          set  {
            try {
              obj.SetAuthMode((int)value);
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
        }

        /// <summary>
        ///A certificate to be used for authenticating the <see cref="Sftp.SSHUser">SSHUser</see>.
        /// </summary>
        [Category("SFTP")]
        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        [Description("A certificate to be used for authenticating the SSHUser .")]
        [Editor(typeof(CertificateUITypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
        public Certificate SSHCert {
          get  {
            try {
              // The SshSessionBase cast selects that type's GetLocalCertificate. Null stays null;
              // otherwise a new Certificate wraps the result on each read.
              App.Cryptography.CertificateData ret_val = ((App.Cryptography.SshSessionBase)obj).GetLocalCertificate();
              return ret_val == null ? null : new Certificate(ret_val);
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          set  {
            try {
              // Setting null passes null. Any other Certificate is unwrapped before it reaches the
              // engine.
              obj.SetLocalCertificate(value == null ? null : value.Unwrap());
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
        }
        
        /// <summary>
        /// The designer finds this method by its name. SSHCert is serialized only when a
        /// certificate is present.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        private bool ShouldSerializeSSHCert() { return !(this.SSHCert == null); }


        /// <summary>
        ///A comma-separated list containing all allowable compression algorithms.
        /// </summary>
        [Browsable(true)]
        [Category("SFTP")]
        [DefaultValue("none,zlib")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [Description("A comma-separated list containing all allowable compression algorithms.")]
        public string SSHCompressionAlgorithms {
          get  {
            try {
              // Both the getter and the setter go through the SshSessionBase cast. The setter
              // matches the cast call the constructor seeds with "none,zlib".
              return ((App.Cryptography.SshSessionBase)obj).GetCompressionAlgorithms();
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          set  {
            try {
              ((App.Cryptography.SshSessionBase)obj).SetCompressionAlgorithms(value);
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
        }

        /// <summary>
        ///A comma-separated list containing all allowable encryption algorithms.
        /// </summary>
        [Browsable(true)]
        [Category("SFTP")]
        [DefaultValue("aes256-ctr,aes192-ctr,aes128-ctr,aes256-cbc,aes192-cbc,aes128-cbc,3des-ctr,3des-cbc,blowfish-cbc,arcfour256,arcfour128,arcfour,cast128-cbc,aes256-gcm@openssh.com,aes128-gcm@openssh.com,chacha20-poly1305@openssh.com")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [Description("A comma-separated list containing all allowable compression algorithms.")]
        public string SSHEncryptionAlgorithms {
          get  {
            try {
              // The value is a single comma-separated string, passed to and from the engine
              // unchanged.
              return obj.GetEncryptionAlgorithms();
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          set  {
            try {
              obj.SetEncryptionAlgorithms(value);
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
        }

        /// <summary>
        ///The name or address of the SSH host.
        /// </summary>
        [Category("SFTP")]
        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [Description("The address of the SSH host.")]
        [DefaultValue("")]
        public string SSHHost {
          get  {
            try {
              // Reads through GetLocalIdentification on the SshSessionBase cast. The setter below
              // uses SetLocalKeyPassphrase, which the constructor seeds with "".
              return ((App.Cryptography.SshSessionBase)obj).GetLocalIdentification();
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          set  {
            try {
              // SSHLogon takes its host as a parameter, so this property does not feed that call.
              obj.SetLocalKeyPassphrase(value);
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
        }

        /// <summary>
        ///The password for SSH password-based authentication.
        /// </summary>
        [Category("SFTP")]
        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [Description("The password for SSH password-based authentication.")]
        [DefaultValue("")]
        public string SSHPassword {
          get  {
            try {
              // Reads through the SshConnection cast's GetMacAlgorithms. The setter calls
              // SetPassword, which the constructor seeds with "".
              return ((App.Cryptography.SshConnection)obj).GetMacAlgorithms();
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          set  {
            try {
              obj.SetPassword(value);
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
        }

        /// <summary>
        ///The port on the SSH server where the SSH service is running; by default, 22.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [Category("SFTP")]
        [Description("The port on the SSH server where the SSH service is running; by default, 22.")]
        [Browsable(true)]
        [DefaultValue(22)]
        public int SSHPort {
          get  {
            try {
              // Reads through GetActiveChannelCount on the SshSessionBase cast. The setter uses
              // ApplyChannelWindowLimit, which the constructor seeds with 22.
              return ((App.Cryptography.SshSessionBase)obj).GetActiveChannelCount();
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          set  {
            try {
              // SSHLogon takes its own port argument, so this value does not feed that call.
              obj.ApplyChannelWindowLimit(value);
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
        }

        /// <summary>
        ///The username for SSH authentication.
        /// </summary>
        [Description("The username for SSH authentication.")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [Category("SFTP")]
        [Browsable(true)]
        [DefaultValue("")]
        public string SSHUser {
          get  {
            try {
              // Forwarded to the engine's GetUserName and SetUserName. The constructor starts it
              // as "".
              return obj.GetUserName();
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          set  {
            try {
              obj.SetUserName(value);
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
        }

        /// <summary>
        ///The offset in bytes at which to begin the <see cref="Sftp.Upload">Upload</see> or <see cref="Sftp.Download">Download</see>.
        /// </summary>
        [Category("SFTP")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [DefaultValue(0L)]
        [Description("The offset in bytes at which to begin the Upload or Download.")]
        [Browsable(true)]
        public long StartByte {
          get  {
            try {
              // The property is a long, so offsets beyond the int range can be passed. It reads
              // through GetRemoteVersion and writes through SetStartByte.
              return obj.GetRemoteVersion();
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          set  {
            try {
              obj.SetStartByte(value);
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
        }

        /// <summary>
        ///A timeout for the component.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [Browsable(true)]
        [DefaultValue(60)]
        [Category("SFTP")]
        [Description("A timeout for the component.")]
        public int Timeout {
          get  {
            try {
              // Reads through the ITimeoutSettings cast's qa(). The setter calls UJ, which the
              // constructor seeds with 60.
              return ((App.Cryptography.ITimeoutSettings)obj).qa();
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
          set  {
            try {
              obj.UJ(value);
            }
            catch (App.Cryptography.SshException ex) {
              throw new IPWorksSSHSftpException(ex);
            }

          }
        }
        /// <summary>
        ///This method uploads the LocalFile and appends it to the RemoteFile.
        /// </summary>
        public void Append()  {
			  // RTKCheck sits outside the try, so a license failure from LicenseHelper.B is
			  // rethrown as it was thrown, not as IPWorksSSHSftpException. The same holds in every
			  // method below.
			  RTKCheck();
          try {
            // Forwards to the engine's ResumeUpload; no local state is touched here.
            obj.ResumeUpload();
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///This method sets and retrieves configuration settings for the component.
        /// </summary>
        public string Config(string configurationString)  {
          // Three keys are answered here, before RTKCheck, so they work without a checked license.
          // Matching is exact and case-sensitive, so "nodeid" is sent to the engine instead.
          if (configurationString == "NodeID") return App.Cryptography.SystemInfo.Y();
          if (configurationString == "BuildInfo") return "20.0.7529";
          // rtk may still be null here if no key was supplied or read.
          if (configurationString == "LicenseInfo") return App.Cryptography.LicenseHelper.O(17, typeof(Sftp), rtk, "");
			RTKCheck();
          try {
            // Any other key goes to the engine's I(). What is set or returned there depends on the
            // engine.
            return obj.I(configurationString);
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }

        }
        /// <summary>
        ///This method creates a remote file.
        /// </summary>
        public void CreateFile(string fileName)  {
			  // The name is passed through unchanged; relative or absolute paths are resolved by
			  // the engine, not here.
			  RTKCheck();
          try {
            obj.CreateRemoteFile(fileName);
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///This method decodes an encoded packet string.
        /// </summary>
        public byte[] DecodePacket(string encodedPacket)  {
			  RTKCheck();
          try {
            // Forwards to DecodeFromBase64. EncodePacket forwards to EncodeBase64 on the same
            // engine.
            return obj.DecodeFromBase64(encodedPacket);
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///This method deletes a file on the remote server.
        /// </summary>
        public void DeleteFile(string fileName)  {
			  RTKCheck();
          try {
            // The file to delete comes from the argument, not from the RemoteFile property.
            obj.DeleteRemoteFile(fileName);
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///Processes events from the internal event queue.
        /// </summary>
        public void DoEvents()  {
			  RTKCheck();
          try {
            // Forwards to the engine's ig(). Like the other methods, it checks the license first.
            obj.ig();
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///This method downloads the RemoteFile into the LocalFile.
        /// </summary>
        public void Download()  {
			  RTKCheck();
          try {
            // Takes no arguments, so the source and target come from state already set on the
            // engine, such as the last RemoteFile, LocalFile and StartByte settings.
            obj.Download();
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///This method encodes a byte array.
        /// </summary>
        public string EncodePacket(byte[] packet)  {
			  RTKCheck();
          try {
            // The pairing of EncodePacket with DecodePacket relies on the engine's EncodeBase64
            // and DecodeFromBase64.
            return obj.EncodeBase64(packet);
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///This methods parses a field from an incoming SSH protocol packet.
        /// </summary>
        public string GetSSHParam(byte[] payload, string field)  {
			  RTKCheck();
          try {
            // GetSSHParam returns the field as a string through DecodeBytes. GetSSHParamBytes
            // returns it as a byte array through EncodeBytes.
            return obj.DecodeBytes(payload, field);
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///This methods parses a field from an incoming SSH protocol packet.
        /// </summary>
        public byte[] GetSSHParamBytes(byte[] payload, string field)  {
			  RTKCheck();
          try {
            // Takes the same payload and field name as GetSSHParam, but returns bytes.
            return obj.EncodeBytes(payload, field);
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///This method forces the component to stop the transfer that it is currently performing.
        /// </summary>
        public void Interrupt()  {
			  RTKCheck();
          try {
            // Forwards to Disconnect3. SSHLogoff uses the engine's separate Disconnect.
            obj.Disconnect3();
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///This method lists the contents of the current directory.
        /// </summary>
        public void ListDirectory()  {
			  RTKCheck();
          try {
            // Entries are reported through FireDirList. DirList reads the engine's collection
            // afterwards.
            obj.ListDirectory();
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///This method creates a directory.
        /// </summary>
        public void MakeDirectory(string newDir)  {
			  RTKCheck();
          try {
            // The new directory's path comes only from the argument.
            obj.CreateDirectory(newDir);
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///This method adds files to the queue for uploading or downloading.
        /// </summary>
        public void QueueFile(string localFile, string remoteFile)  {
			  RTKCheck();
          try {
            // Queued pairs are held by the engine until ResetQueue calls ClearPendingTransfers.
            obj.AddPendingTransfer(localFile, remoteFile);
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///This method removes a directory.
        /// </summary>
        public void RemoveDirectory(string dirName)  {
			  RTKCheck();
          try {
            // The directory to remove is named by the argument alone.
            obj.RemoveDirectory(dirName);
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///This method renames a file on the remote server.
        /// </summary>
        public void RenameFile(string newName)  {
			  RTKCheck();
          try {
            // Only the new name is passed. Which file is renamed is decided by state already held
            // by the engine.
            obj.RenameRemoteFile(newName);
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///This method resets the component.
        /// </summary>
        public void Reset()  {
			  RTKCheck();
          try {
            // Forwards to ResetSession. The component's own fields, such as rtk, rtk_pass and
            // invoker, are left as they are.
            obj.ResetSession();
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///This method resets the queue.
        /// </summary>
        public void ResetQueue()  {
			  RTKCheck();
          try {
            // Clears what QueueFile added through AddPendingTransfer.
            obj.ClearPendingTransfers();
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///Sets the provided Stream to write downloaded data to.
        /// </summary>
        public void SetDownloadStream(System.IO.Stream downloadStream)  {
			  RTKCheck();
          try {
            // The cast to DataStream throws InvalidCastException for any other Stream type, and
            // that exception is not wrapped. Null casts without error and is passed on to
            // SetUploadSource.
            obj.SetUploadSource((App.Cryptography.DataStream)downloadStream);
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///This method adds a field to the specified payload.
        /// </summary>
        public byte[] SetSSHParam(byte[] payload, string fieldType, string fieldValue)  {
			  RTKCheck();
          try {
            // Returns a new payload from EncryptBytesWithKey; whether the input array is changed
            // is up to the engine.
            return obj.EncryptBytesWithKey(payload, fieldType, fieldValue);
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///Sets the provided Stream to upload from rather than from a file.
        /// </summary>
        public void SetUploadStream(System.IO.Stream uploadStream)  {
			  RTKCheck();
          try {
            // The same cast rules as SetDownloadStream apply: a non-DataStream throws unwrapped,
            // and null passes through to SetDownloadTarget.
            obj.SetDownloadTarget((App.Cryptography.DataStream)uploadStream);
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///This method terminates the SSH session with the remote host.
        /// </summary>
        public void SSHLogoff()  {
			  RTKCheck();
          try {
            // Forwards to Disconnect, which differs from the Disconnect3 that Interrupt uses.
            obj.Disconnect();
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///This method logs onto an SSH host.
        /// </summary>
        public void SSHLogon(string SSHHost, int SSHPort)  {
			  RTKCheck();
          try {
            // The host and port come from the arguments, not from the SSHHost and SSHPort
            // properties.
            obj.ConnectToHost(SSHHost, SSHPort);
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///This method updates a current file's attributes on the server.
        /// </summary>
        public void UpdateFileAttributes()  {
			  RTKCheck();
          try {
            // Takes no arguments, so the attributes it sends come from state the engine already
            // holds.
            obj.SetFileAttributes();
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
        /// <summary>
        ///This method uploads the LocalFile to the RemoteFile.
        /// </summary>
        public void Upload()  {
			  RTKCheck();
          try {
            // Like Download, it takes no arguments and relies on state already set on the engine.
            // Append forwards to ResumeUpload instead.
            obj.Upload();
          }
          catch (App.Cryptography.SshException ex) {
            throw new IPWorksSSHSftpException(ex);
          }
        }
    }

}
