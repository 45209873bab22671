/*
 * Wraps an SFTP server engine (IFileServer) as a designer-friendly component. The constructor
 * builds the engine, hands it this object as host along with a shared lock object, applies default
 * settings and runs one of several license checks. Properties and methods mostly forward to obj
 * and rethrow any SshException as IPWorksSSHSftpserverException. Each Fire method copies its
 * arguments into an event-args object, raises the matching public event (marshalled through
 * InvokeThrough when needed), and copies back any values the handler may change. Methods that act
 * on the engine call RTKCheck before forwarding, so the runtime key check runs before the engine
 * does work.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

using System.Net.Sockets;

using App.Cryptography;

namespace nsoftware.IPWorksSSH {
/// <summary>
/// Component whose events are the server's extension points: each Fire method raises one event and
/// hands handler results back through single-element arrays. The designer opens
/// OnSSHUserAuthRequest by default, and validation goes through SftpserverExtraValues as the
/// license provider.
/// </summary>
[DefaultEvent("OnSSHUserAuthRequest")]
[LicenseProvider(typeof(SftpserverExtraValues))]
public class Sftpserver : System.ComponentModel.Component, ISftpserverHost {
 private static readonly object licenseManagerLock = new object();
 private static object httpCtx = null;

  private static object GetHttpContext() {
    try {
      return httpCtx == null ? GetHttpContextBase() : httpCtx;
    } catch {return null;}
  }
  private static object GetHttpContextBase() {
      return null;
  }

  /// <summary>
  /// The three shorter constructors all chain to the two-argument one, passing null for whatever is
  /// not given, so there is only one initialization path.
  /// </summary>
  public Sftpserver() : this(null, null) {}
  public Sftpserver(string rtk) : this(null, rtk) {}
  public Sftpserver(System.ComponentModel.IContainer container) : this(container, null) {}
  /// <summary>
  /// Latched to true once a license check has passed. After that, RTKCheck does nothing for the
  /// rest of this instance's life.
  /// </summary>
  private bool rtk_pass = false;

  /// <summary>
  /// The order matters: the engine must exist before the license branches run, because RTKCheck and
  /// the later property calls all go through obj.
  /// </summary>
  public Sftpserver(System.ComponentModel.IContainer container, string rtk) {

      // Registering with the container lets the designer's container dispose this component, which
      // then reaches MyDispose.
      if (container != null) container.Add(this);


    try {
      // The same lock object goes to the engine and is later locked by InvokeEvent, so both sides
      // lock the same instance.
      syncObj = new object();
      obj = new IFileServer(this, syncObj);
      // Each default below is set with the same engine call its property setter uses. The values
      // therefore match the DefaultValue attributes on the properties: "password,publickey" for
      // DefaultAuthMethods, 60 for DefaultTimeout, "" for KeyboardInteractiveMessage, 22 for
      // LocalPort, "" for RootDirectory, and the listed compression and encryption strings.
      obj.SetAuthenticationMethods("password,publickey");
      obj.Uz(60);
      obj.r("");
      obj.Ux(22);
      obj.l("");
      obj.SetCompressionAlgorithms("none,zlib");
      obj.SetEncryptionAlgorithms("aes256-ctr,aes192-ctr,aes128-ctr,aes256-cbc,aes192-cbc,aes128-cbc,3des-ctr,3des-cbc,blowfish-cbc,arcfour256,arcfour128,arcfour,cast128-cbc,aes256-gcm@openssh.com,aes128-gcm@openssh.com,chacha20-poly1305@openssh.com");

    }
    catch (SshException) {
    }

    // The license path is chosen in order: a true result from IEngineBase.p() skips checking
    // entirely. Otherwise an explicit rtk is stored and checked at once. Otherwise the framework
    // LicenseManager validates the type.
    if (IEngineBase.p() == true) {
      rtk_pass = true;
    }
    else if (rtk != null) {
        // Storing rtk before RTKCheck is required because the check reads the field, not the
        // constructor argument.
        this.rtk = rtk;
        RTKCheck();
    }
    else if (GetHttpContext() != null && System.ComponentModel.LicenseManager.CurrentContext.UsageMode == System.ComponentModel.LicenseUsageMode.Runtime ) {
      lock (typeof(System.ComponentModel.LicenseManager)) {
        System.ComponentModel.LicenseContext oldContext = System.ComponentModel.LicenseManager.CurrentContext;
        try
        {
          System.ComponentModel.LicenseManager.CurrentContext = new RuntimeLicenseContext();
          
            System.ComponentModel.LicenseManager.LockContext(licenseManagerLock);
            System.ComponentModel.LicenseManager.Validate(typeof(Sftpserver), this);
        }
        catch (Exception) {
          }
        finally {
              System.ComponentModel.LicenseManager.UnlockContext(licenseManagerLock);
              System.ComponentModel.LicenseManager.CurrentContext = oldContext;
          }
      }        
    }
  else {
        // LicenseManager.Validate throws a LicenseException when no valid license is found, so
        // construction fails here. On success the returned License is kept so that MyDispose can
        // release it.
        lob = System.ComponentModel.LicenseManager.Validate(typeof(Sftpserver), this);
    }
}

  /// <summary>
  /// The License object from LicenseManager.Validate, or null when another path was taken. It is
  /// released and cleared in MyDispose.
  /// </summary>
  private License lob;

  /// <summary>
  /// Read-only in practice: the getter returns a constant and the setter discards its value. The
  /// property exists so the designer can show it with its custom editor.
  /// </summary>
  [DefaultValue("IPWorks SSH 2020 - www.vendor.example")]
  [Description("Information about the component. Click to visit the product web page.")]
  [ParenthesizePropertyName(true)]
  [Editor(typeof(AboutSftpserverTypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
  public string About {
    get {return "IPWorks SSH 2020 [Build 7529]";}
    set {}
  }

  /// <summary>
  /// Backing field for RuntimeLicense. It holds null until a key is passed to the constructor,
  /// assigned through the property, or produced by the getter.
  /// </summary>
  private string rtk;
  [Category("SFTPServer")]
  [Description("Runtime license key (derived automatically from the development license).")]
  [DefaultValue("")]
  [Browsable(false)]
  [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
  public string RuntimeLicense {
    // A stored non-empty key is returned as is. Otherwise the getter asks LicenseHelper.h for one
    // and caches the result in rtk, so later reads skip that call.
    get {
      if (rtk != null && rtk.Length > 0) return rtk;
      else {
        // Any exception from LicenseHelper.h is swallowed. The property then yields "" instead of
        // throwing or returning null.
        try {
          int i = 0;
          rtk = LicenseHelper.h(74, typeof(Sftpserver), ref i);
        }
        catch (Exception) {}
        return rtk != null ? rtk : "";
      }
    }
    // Null and "" are ignored, so they never overwrite a stored key. Worked case for "-": its
    // length is 1, so rtk is first set to "-" and then to null by the next test, which clears the
    // key.
    set {
      if (value != null && value.Length > 0)
        rtk = value;
      if (value == "-")
        rtk = null;
    }
  }

  /// <summary>
  /// Runs LicenseHelper.B with the current rtk at most until it succeeds once. If B throws,
  /// rtk_pass stays false, so the exception reaches the caller and the next call tries again.
  /// </summary>
  private void RTKCheck() {
    if (!rtk_pass) {
      LicenseHelper.B(74, typeof(Sftpserver), rtk);
      rtk_pass = true;
    }
  }

  /// <summary>
  /// The engine every property and method forwards to. It is cast to IEngineBase, ListenerEngine,
  /// ConnectionEngine and SshServer where a member belongs to that type.
  /// </summary>
  private IFileServer obj;
  /// <summary>
  /// Lock object created in the constructor and shared with obj. InvokeEvent locks it while waiting
  /// for the UI thread.
  /// </summary>
  private object syncObj;

  /// <summary>
  /// Frees the License object first and clears it, so a repeated call skips it. Then it disposes
  /// the engine.
  /// </summary>
  private void MyDispose() {
    if (lob != null) {
      lob.Dispose();
      lob = null;
    }
    if (obj != null) obj.Dispose();
  }

  /// <summary>
  /// The finally block makes base.Dispose run even if releasing the license or the engine throws.
  /// </summary>
  protected override void Dispose(bool disposing) {
    try {
      MyDispose();
    } finally {
      base.Dispose(disposing);
    }
}

  // predelegates
  
  public delegate void OnConnectedHandler(object sender, SftpserverConnectedEventArgs e);
  public delegate void OnConnectionRequestHandler(object sender, SftpserverConnectionRequestEventArgs e);
  public delegate void OnDirCreateHandler(object sender, SftpserverDirCreateEventArgs e);
  public delegate void OnDirListHandler(object sender, SftpserverDirListEventArgs e);
  public delegate void OnDirRemoveHandler(object sender, SftpserverDirRemoveEventArgs e);
  public delegate void OnDisconnectedHandler(object sender, SftpserverDisconnectedEventArgs e);
  public delegate void OnErrorHandler(object sender, SftpserverErrorEventArgs e);
  public delegate void OnFileCloseHandler(object sender, SftpserverFileCloseEventArgs e);
  public delegate void OnFileOpenHandler(object sender, SftpserverFileOpenEventArgs e);
  public delegate void OnFileReadHandler(object sender, SftpserverFileReadEventArgs e);
  public delegate void OnFileRemoveHandler(object sender, SftpserverFileRemoveEventArgs e);
  public delegate void OnFileRenameHandler(object sender, SftpserverFileRenameEventArgs e);
  public delegate void OnFileWriteHandler(object sender, SftpserverFileWriteEventArgs e);
  public delegate void OnGetAttributesHandler(object sender, SftpserverGetAttributesEventArgs e);
  public delegate void OnLogHandler(object sender, SftpserverLogEventArgs e);
  public delegate void OnResolvePathHandler(object sender, SftpserverResolvePathEventArgs e);
  public delegate void OnSSHStatusHandler(object sender, SftpserverSSHStatusEventArgs e);
  public delegate void OnSSHUserAuthRequestHandler(object sender, SftpserverSSHUserAuthRequestEventArgs e);
  public delegate void OnSetAttributesHandler(object sender, SftpserverSetAttributesEventArgs e);

  // events
    
  [Description("Fired immediately after a connection completes (or fails).")]
  public event OnConnectedHandler OnConnected;

  /// <summary>
  /// When no handler is attached, every Fire method returns at once and leaves its arguments
  /// untouched. The caller then keeps whatever values it passed in.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never)]
  public void FireConnected(string connectionId, int statusCode, string description) {
    if (OnConnected == null) return;
    SftpserverConnectedEventArgs e = new SftpserverConnectedEventArgs();
    // Charset is taken from the engine on each call, so the event args decode strings with the
    // engine's current setting.
    e.Charset = ((IEngineBase)obj).E();
    e._ConnectionId = connectionId;
    e._StatusCode = statusCode;
    e._Description = description;
    try {
      // A handler runs on the InvokeThrough control's thread only when a control is set and it
      // reports InvokeRequired. Otherwise it runs on the thread that called the Fire method.
      if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnConnected, e);
      else OnConnected(this, e);

    }catch (Exception ex) {
      // A handler's exception is wrapped with code -1 and a message naming the event. It is
      // reported through OnError and passed to obj.b instead of propagating.
      SshException ex2 = new SshException(ex, -1, "An unhandled error occurred in the Connected event handler: " + ex.Message);
      ReportEventError(ex2);
      obj.b(ex2);
    }
  }

  [Description("Fired when a request for connection comes from a remote host.")]
  public event OnConnectionRequestHandler OnConnectionRequest;

  /// <summary>
  /// accept is an in/out single-element array. The handler sees accept[0] as e.Accept, and whatever
  /// it leaves there is written back.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never)]
  public void FireConnectionRequest(string address, int port, bool[] accept) {
    if (OnConnectionRequest == null) return;
    SftpserverConnectionRequestEventArgs e = new SftpserverConnectionRequestEventArgs();
    e.Charset = ((IEngineBase)obj).E();
    e._Address = address;
    e._Port = port;
    e._Accept = accept[0];
    try {
      if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnConnectionRequest, e);
      else OnConnectionRequest(this, e);

    }catch (Exception ex) {
      SshException ex2 = new SshException(ex, -1, "An unhandled error occurred in the ConnectionRequest event handler: " + ex.Message);
      ReportEventError(ex2);
      obj.b(ex2);
    }
    // The write-back sits outside the try, so it also happens after a handler threw. Worked case:
    // accept[0] arrives false, the handler sets Accept to true, and the caller then reads
    // accept[0] as true.
    accept[0] = e._Accept;
  }

  [Description("Fires when a client wants to create a new directory.")]
  public event OnDirCreateHandler OnDirCreate;

  /// <summary>
  /// Every attribute value goes in one way, and only statusCode is an in/out array. A handler can
  /// therefore change the reported status but not the attributes. beforeExec is passed through
  /// unchanged.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never)]
  public void FireDirCreate(string connectionId, string user, string path, int fileType, long fileSize, string fileOwner, string fileGroup, int filePermissions, long fileATime, long fileCreateTime, long fileMTime, int fileAttribBits, int fileAttribBitsValid, string otherAttributes, bool beforeExec, int[] statusCode) {
    if (OnDirCreate == null) return;
    SftpserverDirCreateEventArgs e = new SftpserverDirCreateEventArgs();
    e.Charset = ((IEngineBase)obj).E();
    e._ConnectionId = connectionId;
    e._User = user;
    e._Path = path;
    e._FileType = fileType;
    e._FileSize = fileSize;
    e._FileOwner = fileOwner;
    e._FileGroup = fileGroup;
    e._FilePermissions = filePermissions;
    e._FileATime = fileATime;
    e._FileCreateTime = fileCreateTime;
    e._FileMTime = fileMTime;
    e._FileAttribBits = fileAttribBits;
    e._FileAttribBitsValid = fileAttribBitsValid;
    e._OtherAttributes = otherAttributes;
    e._BeforeExec = beforeExec;
    e._StatusCode = statusCode[0];
    try {
      if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnDirCreate, e);
      else OnDirCreate(this, e);

    }catch (Exception ex) {
      SshException ex2 = new SshException(ex, -1, "An unhandled error occurred in the DirCreate event handler: " + ex.Message);
      ReportEventError(ex2);
      obj.b(ex2);
    }
    // Worked case: statusCode[0] arrives as 0, the handler sets StatusCode to a nonzero value, and
    // that value is what the caller reads back.
    statusCode[0] = e._StatusCode;
  }

  [Description("Fires when a client attempts to open a directory for listing.")]
  public event OnDirListHandler OnDirList;

  /// <summary>
  /// Same in/out pattern as FireDirCreate, with only path data going in and statusCode[0] coming
  /// back.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never)]
  public void FireDirList(string connectionId, string user, string path, bool beforeExec, int[] statusCode) {
    if (OnDirList == null) return;
    SftpserverDirListEventArgs e = new SftpserverDirListEventArgs();
    e.Charset = ((IEngineBase)obj).E();
    e._ConnectionId = connectionId;
    e._User = user;
    e._Path = path;
    e._BeforeExec = beforeExec;
    e._StatusCode = statusCode[0];
    try {
      if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnDirList, e);
      else OnDirList(this, e);

    }catch (Exception ex) {
      SshException ex2 = new SshException(ex, -1, "An unhandled error occurred in the DirList event handler: " + ex.Message);
      ReportEventError(ex2);
      obj.b(ex2);
    }
    statusCode[0] = e._StatusCode;
  }

  [Description("Fires when a client wants to delete a directory.")]
  public event OnDirRemoveHandler OnDirRemove;

  /// <summary>
  /// Only statusCode[0] is written back. Path and beforeExec reach the handler read-only.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never)]
  public void FireDirRemove(string connectionId, string user, string path, bool beforeExec, int[] statusCode) {
    if (OnDirRemove == null) return;
    SftpserverDirRemoveEventArgs e = new SftpserverDirRemoveEventArgs();
    e.Charset = ((IEngineBase)obj).E();
    e._ConnectionId = connectionId;
    e._User = user;
    e._Path = path;
    e._BeforeExec = beforeExec;
    e._StatusCode = statusCode[0];
    try {
      if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnDirRemove, e);
      else OnDirRemove(this, e);

    }catch (Exception ex) {
      SshException ex2 = new SshException(ex, -1, "An unhandled error occurred in the DirRemove event handler: " + ex.Message);
      ReportEventError(ex2);
      obj.b(ex2);
    }
    statusCode[0] = e._StatusCode;
  }

  [Description("Fired when a connection is closed.")]
  public event OnDisconnectedHandler OnDisconnected;

  /// <summary>
  /// Purely informational: nothing is written back, so a handler cannot change what the caller
  /// sees.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never)]
  public void FireDisconnected(string connectionId, int statusCode, string description) {
    if (OnDisconnected == null) return;
    SftpserverDisconnectedEventArgs e = new SftpserverDisconnectedEventArgs();
    e.Charset = ((IEngineBase)obj).E();
    e._ConnectionId = connectionId;
    e._StatusCode = statusCode;
    e._Description = description;
    try {
      if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnDisconnected, e);
      else OnDisconnected(this, e);

    }catch (Exception ex) {
      SshException ex2 = new SshException(ex, -1, "An unhandled error occurred in the Disconnected event handler: " + ex.Message);
      ReportEventError(ex2);
      obj.b(ex2);
    }
  }

  [Description("Information about errors during data delivery.")]
  public event OnErrorHandler OnError;

  /// <summary>
  /// Unlike the other Fire methods, a failing OnError handler is not routed to ReportEventError.
  /// Doing so would call the same throwing handler again from inside its own catch.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never)]
  public void FireError(string connectionId, int errorCode, string description) {
    if (OnError == null) return;
    SftpserverErrorEventArgs e = new SftpserverErrorEventArgs();
    e.Charset = ((IEngineBase)obj).E();
    e._ConnectionId = connectionId;
    e._ErrorCode = errorCode;
    e._Description = description;
    try {
      if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnError, e);
      else OnError(this, e);

    }catch (Exception ex) {
      SshException ex2 = new SshException(ex, -1, "An unhandled error occurred in the Error event handler: " + ex.Message);
      // do not report on error event if exception is thrown
      obj.b(ex2);
    }
  }

  [Description("Fires when a client attempts to close an open file or directory handle.")]
  public event OnFileCloseHandler OnFileClose;

  /// <summary>
  /// handle identifies what is being closed. Only statusCode[0] comes back.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never)]
  public void FireFileClose(string connectionId, string user, string path, string handle, int[] statusCode) {
    if (OnFileClose == null) return;
    SftpserverFileCloseEventArgs e = new SftpserverFileCloseEventArgs();
    e.Charset = ((IEngineBase)obj).E();
    e._ConnectionId = connectionId;
    e._User = user;
    e._Path = path;
    e._Handle = handle;
    e._StatusCode = statusCode[0];
    try {
      if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnFileClose, e);
      else OnFileClose(this, e);

    }catch (Exception ex) {
      SshException ex2 = new SshException(ex, -1, "An unhandled error occurred in the FileClose event handler: " + ex.Message);
      ReportEventError(ex2);
      obj.b(ex2);
    }
    statusCode[0] = e._StatusCode;
  }

  [Description("Fires when a client wants to open or create a file.")]
  public event OnFileOpenHandler OnFileOpen;

  /// <summary>
  /// handle and statusCode are both in/out. The handler can supply the handle string the caller
  /// will use for this open file, in addition to a status.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never)]
  public void FireFileOpen(string connectionId, string user, string path, int desiredAccess, int flags, int fileType, long fileSize, string fileOwner, string fileGroup, int filePermissions, long fileATime, long fileCreateTime, long fileMTime, int fileAttribBits, int fileAttribBitsValid, string otherAttributes, string[] handle, bool beforeExec, int[] statusCode) {
    if (OnFileOpen == null) return;
    SftpserverFileOpenEventArgs e = new SftpserverFileOpenEventArgs();
    e.Charset = ((IEngineBase)obj).E();
    e._ConnectionId = connectionId;
    e._User = user;
    e._Path = path;
    e._DesiredAccess = desiredAccess;
    e._Flags = flags;
    e._FileType = fileType;
    e._FileSize = fileSize;
    e._FileOwner = fileOwner;
    e._FileGroup = fileGroup;
    e._FilePermissions = filePermissions;
    e._FileATime = fileATime;
    e._FileCreateTime = fileCreateTime;
    e._FileMTime = fileMTime;
    e._FileAttribBits = fileAttribBits;
    e._FileAttribBitsValid = fileAttribBitsValid;
    e._OtherAttributes = otherAttributes;
    e._Handle = handle[0];
    e._BeforeExec = beforeExec;
    e._StatusCode = statusCode[0];
    try {
      if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnFileOpen, e);
      else OnFileOpen(this, e);

    }catch (Exception ex) {
      SshException ex2 = new SshException(ex, -1, "An unhandled error occurred in the FileOpen event handler: " + ex.Message);
      ReportEventError(ex2);
      obj.b(ex2);
    }
    // Both results are copied back after the try, so a handle set before a handler threw is still
    // returned.
    handle[0] = e._Handle;
    statusCode[0] = e._StatusCode;
  }

  [Description("Fires when a client wants to read from an open file.")]
  public event OnFileReadHandler OnFileRead;

  /// <summary>
  /// fileOffset and length describe the requested read. As in the other file events, only
  /// statusCode[0] is written back here.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never)]
  public void FireFileRead(string connectionId, string user, string handle, long fileOffset, int length, int[] statusCode) {
    if (OnFileRead == null) return;
    SftpserverFileReadEventArgs e = new SftpserverFileReadEventArgs();
    e.Charset = ((IEngineBase)obj).E();
    e._ConnectionId = connectionId;
    e._User = user;
    e._Handle = handle;
    e._FileOffset = fileOffset;
    e._Length = length;
    e._StatusCode = statusCode[0];
    try {
      if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnFileRead, e);
      else OnFileRead(this, e);

    }catch (Exception ex) {
      SshException ex2 = new SshException(ex, -1, "An unhandled error occurred in the FileRead event handler: " + ex.Message);
      ReportEventError(ex2);
      obj.b(ex2);
    }
    statusCode[0] = e._StatusCode;
  }

  [Description("Fires when a client wants to delete a file.")]
  public event OnFileRemoveHandler OnFileRemove;

  /// <summary>
  /// Only statusCode[0] is returned to the caller.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never)]
  public void FireFileRemove(string connectionId, string user, string path, bool beforeExec, int[] statusCode) {
    if (OnFileRemove == null) return;
    SftpserverFileRemoveEventArgs e = new SftpserverFileRemoveEventArgs();
    e.Charset = ((IEngineBase)obj).E();
    e._ConnectionId = connectionId;
    e._User = user;
    e._Path = path;
    e._BeforeExec = beforeExec;
    e._StatusCode = statusCode[0];
    try {
      if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnFileRemove, e);
      else OnFileRemove(this, e);

    }catch (Exception ex) {
      SshException ex2 = new SshException(ex, -1, "An unhandled error occurred in the FileRemove event handler: " + ex.Message);
      ReportEventError(ex2);
      obj.b(ex2);
    }
    statusCode[0] = e._StatusCode;
  }

  [Description("Fires when a client wants to rename a file.")]
  public event OnFileRenameHandler OnFileRename;

  /// <summary>
  /// path and newPath both go to the handler. flags is passed through unchanged, and only
  /// statusCode[0] comes back.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never)]
  public void FireFileRename(string connectionId, string user, string path, string newPath, int flags, bool beforeExec, int[] statusCode) {
    if (OnFileRename == null) return;
    SftpserverFileRenameEventArgs e = new SftpserverFileRenameEventArgs();
    e.Charset = ((IEngineBase)obj).E();
    e._ConnectionId = connectionId;
    e._User = user;
    e._Path = path;
    e._NewPath = newPath;
    e._Flags = flags;
    e._BeforeExec = beforeExec;
    e._StatusCode = statusCode[0];
    try {
      if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnFileRename, e);
      else OnFileRename(this, e);

    }catch (Exception ex) {
      SshException ex2 = new SshException(ex, -1, "An unhandled error occurred in the FileRename event handler: " + ex.Message);
      ReportEventError(ex2);
      obj.b(ex2);
    }
    statusCode[0] = e._StatusCode;
  }

  [Description("Fires when a client wants to write to an open file.")]
  public event OnFileWriteHandler OnFileWrite;

  /// <summary>
  /// fileOffset and beforeExec reach the handler. Only statusCode[0] is written back.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never)]
  public void FireFileWrite(string connectionId, string user, string handle, long fileOffset, bool beforeExec, int[] statusCode) {
    if (OnFileWrite == null) return;
    SftpserverFileWriteEventArgs e = new SftpserverFileWriteEventArgs();
    e.Charset = ((IEngineBase)obj).E();
    e._ConnectionId = connectionId;
    e._User = user;
    e._Handle = handle;
    e._FileOffset = fileOffset;
    e._BeforeExec = beforeExec;
    e._StatusCode = statusCode[0];
    try {
      if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnFileWrite, e);
      else OnFileWrite(this, e);

    }catch (Exception ex) {
      SshException ex2 = new SshException(ex, -1, "An unhandled error occurred in the FileWrite event handler: " + ex.Message);
      ReportEventError(ex2);
      obj.b(ex2);
    }
    statusCode[0] = e._StatusCode;
  }

  [Description("Fires when a client needs to get file information.")]
  public event OnGetAttributesHandler OnGetAttributes;

  /// <summary>
  /// Every attribute is an in/out array, so the handler fills in the file information rather than
  /// only reading it.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never)]
  public void FireGetAttributes(string connectionId, string user, string path, int flags, int[] fileType, long[] fileSize, string[] fileOwner, string[] fileGroup, int[] filePermissions, long[] fileATime, long[] fileCreateTime, long[] fileMTime, int[] fileAttribBits, int[] fileAttribBitsValid, string[] otherAttributes, int[] statusCode) {
    if (OnGetAttributes == null) return;
    SftpserverGetAttributesEventArgs e = new SftpserverGetAttributesEventArgs();
    e.Charset = ((IEngineBase)obj).E();
    e._ConnectionId = connectionId;
    e._User = user;
    e._Path = path;
    e._Flags = flags;
    e._FileType = fileType[0];
    e._FileSize = fileSize[0];
    e._FileOwner = fileOwner[0];
    e._FileGroup = fileGroup[0];
    e._FilePermissions = filePermissions[0];
    e._FileATime = fileATime[0];
    e._FileCreateTime = fileCreateTime[0];
    e._FileMTime = fileMTime[0];
    e._FileAttribBits = fileAttribBits[0];
    e._FileAttribBitsValid = fileAttribBitsValid[0];
    e._OtherAttributes = otherAttributes[0];
    e._StatusCode = statusCode[0];
    try {
      if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnGetAttributes, e);
      else OnGetAttributes(this, e);

    }catch (Exception ex) {
      SshException ex2 = new SshException(ex, -1, "An unhandled error occurred in the GetAttributes event handler: " + ex.Message);
      ReportEventError(ex2);
      obj.b(ex2);
    }
    // All eleven attribute arrays and statusCode are refreshed from the args object. Worked case:
    // fileSize[0] arrives as 0 and the handler sets FileSize to 1024, so the caller reads 1024.
    // With no handler attached, the early return leaves all of them as passed.
    fileType[0] = e._FileType;
    fileSize[0] = e._FileSize;
    fileOwner[0] = e._FileOwner;
    fileGroup[0] = e._FileGroup;
    filePermissions[0] = e._FilePermissions;
    fileATime[0] = e._FileATime;
    fileCreateTime[0] = e._FileCreateTime;
    fileMTime[0] = e._FileMTime;
    fileAttribBits[0] = e._FileAttribBits;
    fileAttribBitsValid[0] = e._FileAttribBitsValid;
    otherAttributes[0] = e._OtherAttributes;
    statusCode[0] = e._StatusCode;
  }

  [Description("Fires once for each log message.")]
  public event OnLogHandler OnLog;

  /// <summary>
  /// Log data flows one way only; nothing is returned to the caller.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never)]
  public void FireLog(string connectionId, int logLevel, string message, string logType) {
    if (OnLog == null) return;
    SftpserverLogEventArgs e = new SftpserverLogEventArgs();
    e.Charset = ((IEngineBase)obj).E();
    e._ConnectionId = connectionId;
    e._LogLevel = logLevel;
    e._Message = message;
    e._LogType = logType;
    try {
      if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnLog, e);
      else OnLog(this, e);

    }catch (Exception ex) {
      SshException ex2 = new SshException(ex, -1, "An unhandled error occurred in the Log event handler: " + ex.Message);
      ReportEventError(ex2);
      obj.b(ex2);
    }
  }

  [Description("Fires when a client attempts to canonicalize a path.")]
  public event OnResolvePathHandler OnResolvePath;

  /// <summary>
  /// realPath is in/out. The handler may replace the path the caller will use for originalPath, and
  /// statusCode[0] is returned as well.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never)]
  public void FireResolvePath(string connectionId, string user, string originalPath, int controlFlags, string[] realPath, int[] statusCode) {
    if (OnResolvePath == null) return;
    SftpserverResolvePathEventArgs e = new SftpserverResolvePathEventArgs();
    e.Charset = ((IEngineBase)obj).E();
    e._ConnectionId = connectionId;
    e._User = user;
    e._OriginalPath = originalPath;
    e._ControlFlags = controlFlags;
    e._RealPath = realPath[0];
    e._StatusCode = statusCode[0];
    try {
      if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnResolvePath, e);
      else OnResolvePath(this, e);

    }catch (Exception ex) {
      SshException ex2 = new SshException(ex, -1, "An unhandled error occurred in the ResolvePath event handler: " + ex.Message);
      ReportEventError(ex2);
      obj.b(ex2);
    }
    realPath[0] = e._RealPath;
    statusCode[0] = e._StatusCode;
  }

  [Description("Fires when a client attempts to set file or directory attributes.")]
  public event OnSetAttributesHandler OnSetAttributes;

  /// <summary>
  /// Mirrors FireDirCreate: attributes are read-only for the handler, and only statusCode[0] is
  /// written back.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never)]
  public void FireSetAttributes(string connectionId, string user, string path, int fileType, long fileSize, string fileOwner, string fileGroup, int filePermissions, long fileATime, long fileCreateTime, long fileMTime, int fileAttribBits, int fileAttribBitsValid, string otherAttributes, bool beforeExec, int[] statusCode) {
    if (OnSetAttributes == null) return;
    SftpserverSetAttributesEventArgs e = new SftpserverSetAttributesEventArgs();
    e.Charset = ((IEngineBase)obj).E();
    e._ConnectionId = connectionId;
    e._User = user;
    e._Path = path;
    e._FileType = fileType;
    e._FileSize = fileSize;
    e._FileOwner = fileOwner;
    e._FileGroup = fileGroup;
    e._FilePermissions = filePermissions;
    e._FileATime = fileATime;
    e._FileCreateTime = fileCreateTime;
    e._FileMTime = fileMTime;
    e._FileAttribBits = fileAttribBits;
    e._FileAttribBitsValid = fileAttribBitsValid;
    e._OtherAttributes = otherAttributes;
    e._BeforeExec = beforeExec;
    e._StatusCode = statusCode[0];
    try {
      if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnSetAttributes, e);
      else OnSetAttributes(this, e);

    }catch (Exception ex) {
      SshException ex2 = new SshException(ex, -1, "An unhandled error occurred in the SetAttributes event handler: " + ex.Message);
      ReportEventError(ex2);
      obj.b(ex2);
    }
    statusCode[0] = e._StatusCode;
  }

  [Description("Shows the progress of the secure connection.")]
  public event OnSSHStatusHandler OnSSHStatus;

  /// <summary>
  /// One-way notification carrying only a connection id and a message.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never)]
  public void FireSSHStatus(string connectionId, string message) {
    if (OnSSHStatus == null) return;
    SftpserverSSHStatusEventArgs e = new SftpserverSSHStatusEventArgs();
    e.Charset = ((IEngineBase)obj).E();
    e._ConnectionId = connectionId;
    e._Message = message;
    try {
      if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnSSHStatus, e);
      else OnSSHStatus(this, e);

    }catch (Exception ex) {
      SshException ex2 = new SshException(ex, -1, "An unhandled error occurred in the SSHStatus event handler: " + ex.Message);
      ReportEventError(ex2);
      obj.b(ex2);
    }
  }

  [Description("Fires when a client attempts to authenticate a connection.")]
  public event OnSSHUserAuthRequestHandler OnSSHUserAuthRequest;

  /// <summary>
  /// Four results come back through arrays: accept, partialSuccess, availableMethods and homeDir.
  /// keyAlgorithm and the other leading arguments are read-only for the handler.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never)]
  public void FireSSHUserAuthRequest(string connectionId, string user, string service, string authMethod, string authParam, bool[] accept, bool[] partialSuccess, string[] availableMethods, string[] homeDir, string keyAlgorithm) {
    if (OnSSHUserAuthRequest == null) return;
    SftpserverSSHUserAuthRequestEventArgs e = new SftpserverSSHUserAuthRequestEventArgs();
    e.Charset = ((IEngineBase)obj).E();
    e._ConnectionId = connectionId;
    e._User = user;
    e._Service = service;
    e._AuthMethod = authMethod;
    e._AuthParam = authParam;
    e._Accept = accept[0];
    e._PartialSuccess = partialSuccess[0];
    e._AvailableMethods = availableMethods[0];
    e._HomeDir = homeDir[0];
    e._KeyAlgorithm = keyAlgorithm;
    try {
      if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnSSHUserAuthRequest, e);
      else OnSSHUserAuthRequest(this, e);

    }catch (Exception ex) {
      SshException ex2 = new SshException(ex, -1, "An unhandled error occurred in the SSHUserAuthRequest event handler: " + ex.Message);
      ReportEventError(ex2);
      obj.b(ex2);
    }
    // Worked case: accept[0] arrives false, and the handler sets Accept true and HomeDir to a
    // folder. The caller then reads accept[0] as true and homeDir[0] as that folder.
    // partialSuccess and availableMethods come back the same way.
    accept[0] = e._Accept;
    partialSuccess[0] = e._PartialSuccess;
    availableMethods[0] = e._AvailableMethods;
    homeDir[0] = e._HomeDir;
  }

  //properties
  [Description("The maximum number of pending connections maintained by the TCP/IP subsystem.")]
  [DefaultValue(5)]
  [Browsable(false)]
  [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
  [Category("SFTPServer")]
  public int ConnectionBacklog {
    // Like every property below, this one forwards to the engine and converts SshException to
    // IPWorksSSHSftpserverException, so callers see a single exception type.
    get
    {
      try {
          return ((ListenerEngine)obj).y();
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
    set
    {
      try {
          ((ListenerEngine)obj).P(value);
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
  }

  [Description("A collection of currently connected SFTP clients.")]
  [Browsable(true)]
  [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
  [Category("SFTPServer")]
  public SFTPConnectionMap Connections {
    // Builds a new SFTPConnectionMap around obj.P() on every read, so two reads return different
    // wrapper objects.
    get
    {
      try {
        return new SFTPConnectionMap(obj.P());
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
  }

  [Description("Specifies the supported authentication methods.")]
  [DefaultValue("password,publickey")]
  [Browsable(true)]
  [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
  [Category("SFTPServer")]
  public string DefaultAuthMethods {
    // Reads and writes the same engine setting the constructor seeds with "password,publickey".
    get
    {
      try {
          return obj.GetAuthenticationMethods();
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
    set
    {
      try {
          obj.SetAuthenticationMethods(value);
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
  }

  [Description("An initial timeout value to be used by incoming connections.")]
  [DefaultValue(60)]
  [Browsable(true)]
  [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
  [Category("SFTPServer")]
  public int DefaultTimeout {
    // The getter reads through ConnectionEngine, while the setter uses obj.Uz, the same call the
    // constructor makes with 60.
    get
    {
      try {
          return ((ConnectionEngine)obj).d();
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
    set
    {
      try {
          obj.Uz(value);
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
  }

  [Description("The instructions to send to the client during keyboard-interactive authentication.")]
  [DefaultValue("")]
  [Browsable(true)]
  [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
  [Category("SFTPServer")]
  public string KeyboardInteractiveMessage {
    // Backed by obj.y and obj.r. The constructor sets it to "" through obj.r.
    get
    {
      try {
          return obj.y();
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
    set
    {
      try {
          obj.r(value);
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
  }

  [Description("A collection of prompts to present to the user for keyboard-interactive authentication.")]
  [Browsable(true)]
  [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
  [Category("SFTPServer")]
  public SSHPromptList KeyboardInteractivePrompts {
    // A new SSHPromptList around obj.va() is made on each read, with false as its second argument.
    get
    {
      try {
        return new SSHPromptList(obj.va(), false);
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
  }

  [Description("If True, the component accepts incoming connections on LocalPort.")]
  [DefaultValue(false)]
  [Browsable(false)]
  [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
  [Category("SFTPServer")]
  public bool Listening {
    get
    {
      try {
          return ((ListenerEngine)obj).o();
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
    // RTKCheck runs outside the try, so a license failure surfaces unwrapped and before obj.Uk
    // changes the listening state.
    set
    {
      this.RTKCheck();
      try {
          obj.Uk(value);
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
  }

  [Description("The name of the local host or user-assigned IP interface through which connections are initiated or accepted.")]
  [DefaultValue("")]
  [Browsable(true)]
  [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
  [Category("SFTPServer")]
  public string LocalHost {
    // The getter uses obj.ip and the setter uses obj.Ue. No value is seeded in the constructor.
    get
    {
      try {
          return obj.ip();
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
    set
    {
      try {
          obj.Ue(value);
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
  }

  [Description("The TCP port in the local host where the component listens.")]
  [DefaultValue(22)]
  [Browsable(true)]
  [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
  [Category("SFTPServer")]
  public int LocalPort {
    // Seeded with 22 through obj.Ux in the constructor, matching DefaultValue.
    get
    {
      try {
          return obj.iO();
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
    set
    {
      try {
          obj.Ux(value);
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
  }

  [Description("The root directory for the entire SFTP server.")]
  [DefaultValue("")]
  [Browsable(true)]
  [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
  [Category("SFTPServer")]
  public string RootDirectory {
    // The setter uses the string overload obj.l, the same call the constructor makes with "".
    get
    {
      try {
          return obj.F();
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
    set
    {
      try {
          obj.l(value);
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
  }

  [Description("A certificate to be used during SSH negotiation.")]
  [Browsable(true)]
  [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
  [Editor(typeof(CertificateUITypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
  [Category("SFTPServer")]
  public Certificate SSHCert {
    // A null key from the engine yields null. Otherwise the engine's CertificateData is wrapped in
    // a new Certificate on each read.
    get
    {
      try {
        CertificateData inner = obj.GetHostKey();
        return inner == null ? null : new Certificate(inner);
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
    set
    {
      try {
          // Assigning null passes null to SetHostKey. Any other value is unwrapped to its inner
          // CertificateData first.
          obj.SetHostKey(value != null ? value.Unwrap() : null);
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
  }
  /// <summary>
  /// Follows the designer's ShouldSerialize naming convention, so SSHCert is written to designer
  /// code only when a key is set. It reads through the getter, which can throw.
  /// </summary>
  [EditorBrowsable(EditorBrowsableState.Never)]
  private bool ShouldSerializeSSHCert() { return SSHCert != null; }


  [Description("A comma-separated list containing all allowable compression algorithms.")]
  [DefaultValue("none,zlib")]
  [Browsable(true)]
  [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
  [Category("SFTPServer")]
  public string SSHCompressionAlgorithms {
    // Reads the list through the SshServer view of obj, and writes it through obj directly.
    get
    {
      try {
          return ((SshServer)obj).GetCompressionList();
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
    set
    {
      try {
          obj.SetCompressionAlgorithms(value);
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
  }

  [Description("A comma-separated list containing all allowable compression algorithms.")]
  [DefaultValue("aes256-ctr,aes192-ctr,aes128-ctr,aes256-cbc,aes192-cbc,aes128-cbc,3des-ctr,3des-cbc,blowfish-cbc,arcfour256,arcfour128,arcfour,cast128-cbc,aes256-gcm@openssh.com,aes128-gcm@openssh.com,chacha20-poly1305@openssh.com")]
  [Browsable(true)]
  [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
  [Category("SFTPServer")]
  public string SSHEncryptionAlgorithms {
    // The DefaultValue string matches the one the constructor passes to SetEncryptionAlgorithms.
    get
    {
      try {
          return ((SshServer)obj).GetEncryptionList();
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
    set
    {
      try {
          obj.SetEncryptionAlgorithms(value);
      } catch (SshException ex) {
         throw new IPWorksSSHSftpserverException(ex);
      }
    }
  }

  //methods
  
  public string Config(string configurationString) {
    // Three keys are answered locally, compared case-sensitively and without the license check.
    // Any other string passes through RTKCheck and goes to the engine.
    if (configurationString == "NodeID")
      return SystemInfo.Y();
    if (configurationString == "BuildInfo")
      return "20.0.7529";
    if (configurationString == "LicenseInfo")
      return LicenseHelper.O(74, typeof(Sftpserver), rtk, "");
    // RTKCheck sits outside the try, so its exceptions are not wrapped.
    RTKCheck();
    try {
      return ((IEngineBase)obj).I(configurationString);
    } catch (SshException ex) {
      throw new IPWorksSSHSftpserverException(ex);
    }
  }

  /// <summary>
  /// Like the methods below, this one runs RTKCheck first and then forwards to the engine, wrapping
  /// SshException.
  /// </summary>
  public void Disconnect(string connectionId) {
    RTKCheck();
    try {
      ((ConnectionEngine)obj).Q(connectionId);
    } catch (SshException ex) {
      throw new IPWorksSSHSftpserverException(ex);
    }
  }

  /// <summary>
  /// Forwards to obj.ig after the license check.
  /// </summary>
  public void DoEvents() {
    RTKCheck();
    try {
      obj.ig();
    } catch (SshException ex) {
      throw new IPWorksSSHSftpserverException(ex);
    }
  }

  /// <summary>
  /// Forwards connectionId to obj.XA after the license check.
  /// </summary>
  public void ExchangeKeys(string connectionId) {
    RTKCheck();
    try {
      obj.XA(connectionId);
    } catch (SshException ex) {
      throw new IPWorksSSHSftpserverException(ex);
    }
  }

  /// <summary>
  /// Forwards to obj.iM after the license check.
  /// </summary>
  public void Reset() {
    RTKCheck();
    try {
      obj.iM();
    } catch (SshException ex) {
      throw new IPWorksSSHSftpserverException(ex);
    }
  }

  /// <summary>
  /// The list array goes to obj.N as it is, together with connectionId.
  /// </summary>
  public void SetFileList(string connectionId, string []list) {
    RTKCheck();
    try {
      obj.N(connectionId, list);
    } catch (SshException ex) {
      throw new IPWorksSSHSftpserverException(ex);
    }
  }

  /// <summary>
  /// Forwards to obj.W after the license check.
  /// </summary>
  public void Shutdown() {
    RTKCheck();
    try {
      obj.W();
    } catch (SshException ex) {
      throw new IPWorksSSHSftpserverException(ex);
    }
  }


  // event externs-invokers

  private void ReportEventError(SshException ce) {
    // Raises OnError directly on the calling thread, without going through InvokeThrough, using
    // the code and text read from the wrapped exception. When no handler is attached, nothing is
    // reported here.
    if (OnError != null) {    
      SftpserverErrorEventArgs f = new SftpserverErrorEventArgs();
      f._ErrorCode = ce.c();
      f._Description = ce.G();
      OnError(this, f);
    }
  }

  /// <summary>
  /// Control used to marshal event handlers. While it is null, handlers run on the calling thread.
  /// </summary>
  private Control invoker;

  [Description("If set to a valid Control, all event calls are synchronized through it.")]
  [DefaultValue(null)]
  [Browsable(true)]
  public Control InvokeThrough { 
    // Setting this takes effect on the next Fire call, because each Fire method checks invoker and
    // InvokeRequired at the moment it runs.
    get { return invoker; }
    set { invoker = value; }
  }

  /// <summary>
  /// Queues the handler on the control's thread with this as sender. It then loops until that call
  /// completes and ends it with EndInvoke, so the Fire method reads back handler results only after
  /// the handler has finished.
  /// </summary>
  private void InvokeEvent(Delegate onEventDelegate, object onEventArgs) {
    lock (syncObj) {
      IAsyncResult ar = invoker.BeginInvoke(onEventDelegate, new object[] {this, onEventArgs});
      // The loop calls ThreadHelper.t with syncObj and 10 between completion checks.
      while (!ar.IsCompleted)
        ThreadHelper.t(syncObj, 10);
      invoker.EndInvoke(ar);
    }
  }

  [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
  [Description("Gets or sets an object that can be used to synchronize access to this component.")]
  [Browsable(false)]
  public object SyncRoot { 
    // The getter goes to the no-argument obj.l and the setter to obj.x. Neither touches the
    // syncObj field used by InvokeEvent.
    get { return obj.l(); }
    set { obj.x(value); }
  }

}

}
