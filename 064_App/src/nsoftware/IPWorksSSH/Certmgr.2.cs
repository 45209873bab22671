/*
 * Exposes a certificate and key manager as a Windows Forms component by wrapping a CertmgrEngine
 * that does the actual work. The constructor creates the engine and gives it a default store,
 * password, store type and export settings. It then settles licensing through an exemption, an
 * explicit runtime key or the .NET LicenseManager. Properties and methods forward to the engine,
 * convert string values through the engine's charset, and rethrow SshException as
 * IPWorksSSHCertmgrException. Each operation method calls RTKCheck before reaching the engine,
 * except Config for three locally answered keys. The public Fire methods build event-args objects
 * and raise events, either directly or through the InvokeThrough control, and send handler
 * failures to OnError and the engine.
 */
using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Windows.Forms;

using App.Cryptography;
using CTL = nsoftware.IPWorksSSH.Certmgr;

namespace nsoftware.IPWorksSSH {
	/// <summary>
	///   The Certmgr component provides certificate management.
	///   
	///   <para><b>Certificates</b></para>
	///   <para>Certificate properties (see <see cref="Cert"/>), which are represented using the
	///   Certificate Type, provide access to the properties of certificates.</para>
	///   
	///   <para>Individual extensions for a certificate may be accessed using the <see cref="CertExtensions"/> property.</para>
	///   
	///   <para><b>Logging</b></para>
	///   <para>The Certmgr class fires the <see cref="OnLog">OnLog</see> event once for each log message.</para>
	/// </summary>
	[LicenseProvider(typeof(CertmgrExtraValues))]
	[DefaultEvent("OnStoreList")]
	public class Certmgr : Component, ICertmgrService {

        /// <summary>
        /// Returns the cached httpCtx if set, otherwise whatever GetHttpContextBase gives. Any
        /// exception becomes null, so the constructor can read null simply as "no web context" and
        /// fall through to plain validation.
        /// </summary>
        static object GetHttpContext() {
            try {
                return httpCtx ?? GetHttpContextBase();
#pragma warning disable 0168
            } catch (Exception ex) {
#pragma warning restore 0168
                return null;
            }
        }

        static object GetHttpContextBase() { return null;   }
        /// <summary>
        /// Key passed to both LicenseManager.LockContext and UnlockContext in the constructor; the
        /// unlock only succeeds with the same object that locked, so this must stay one shared
        /// static instance.
        /// </summary>
        static readonly object licenseManagerLock = new object();
        static object httpCtx = null;

		/// <summary>
		/// The engine behind every property, method and event; created once in the constructor and
		/// disposed by MyDispose.
		/// </summary>
		private CertmgrEngine obj;
		/// <summary>
		/// Runtime key, taken from the constructor, from the RuntimeLicense setter, or filled
		/// lazily by the RuntimeLicense getter; RTKCheck and Config's LicenseInfo read it.
		/// </summary>
		private string rtk;
		/// <summary>
		/// License returned by LicenseManager.Validate on the last constructor branch only; the
		/// other branches leave it null, and MyDispose releases it.
		/// </summary>
		private License lob;
		/// <summary>
		/// Once true, RTKCheck does nothing, so the license check runs at most once per successful
		/// instance; set by the exemption branch or by a check that returns without throwing.
		/// </summary>
		private bool rtk_pass = false;

		#region Constructors

		/// <summary>
		/// The shorter constructors all chain to the (container, rtk) constructor, passing null for
		/// whatever they omit.
		/// </summary>
		public Certmgr() : this((IContainer)null, (string)null) {
		}

		public Certmgr(string rtk) : this((IContainer)null, rtk) {
		}

		public Certmgr(IContainer container) : this(container, (string)null) {
		}

		/// <summary>
		/// The component is added to its container before anything that can throw, and an
		/// SshException during engine setup is caught so construction still reaches the licensing
		/// steps.
		/// </summary>
		public Certmgr(IContainer container, string rtk) {
			if (container != null) container.Add(this);
			try {
				// syncObj already holds its object here because field initializers run before this
				// constructor's body; the engine and InvokeEvent share that same lock.
				obj = new CertmgrEngine(this, syncObj);
				// These seeds match the DefaultValue attributes on CertStore, CertStorePassword,
				// ExportFormat and ExportPrivateKey, so the designer treats a fresh component as
				// unchanged and serializes none of them; keep both sides in step when changing a
				// default.
				obj.SetCertStore(ByteBufferHelper.ToBytes("MY"));
				obj.SetCertStorePassword("");
				obj.SetCertStoreType(0);
				obj.SetExportFormat("PFX");
				obj.SetExportPrivateKey(true);
			} catch (SshException) {
			}

			// Branch order matters: exemption first, then an explicit key, then the web-runtime
			// path, then ordinary LicenseManager validation. Only the first two touch rtk_pass
			// here.
			if (IEngineBase.IsLicenseExempt()) {
				rtk_pass = true;
			} else if (rtk != null) {
				// The key is stored before RTKCheck because RTKCheck reads the field; if
				// CheckRuntimeLicense throws, the exception leaves the constructor and rtk_pass
				// stays false.
				this.rtk = rtk;
				RTKCheck();
			} else if (GetHttpContext() != null && LicenseManager.CurrentContext.UsageMode == LicenseUsageMode.Runtime) {
				// Locking on the LicenseManager type serializes threads that swap the process-wide
				// CurrentContext, so one thread cannot restore another's context midway.
				lock (typeof(LicenseManager)) {
					LicenseContext previousContext = LicenseManager.CurrentContext;
					try {
						try {
							// Validation runs under a RuntimeLicenseContext with the context
							// locked; its failures are ignored and its result is not kept, so lob
							// stays null on this branch.
							LicenseManager.CurrentContext = new RuntimeLicenseContext();
							LicenseManager.LockContext(licenseManagerLock);
							LicenseManager.Validate(typeof(Certmgr), this);
						} catch (Exception) {
						}
					} finally {
						// Unlock comes before restoring the old context because LicenseManager
						// refuses to change CurrentContext while it is locked; reversing these two
						// lines would make the restore throw.
						LicenseManager.UnlockContext(licenseManagerLock);
						LicenseManager.CurrentContext = previousContext;
					}
				}
			} else {
				// The returned License is kept in lob so MyDispose can release it, and a
				// validation exception escapes the constructor.
				lob = LicenseManager.Validate(typeof(Certmgr), this);
			}
		}

		#endregion

		#region About Property (string About)
		/// <summary>
		///   Information about the component.
		/// </summary>
		[Editor(typeof(AboutCertmgrTypeEditor), typeof(UITypeEditor))]
		[Description("Information about the component. Click to visit the product web page.")]
		[DefaultValue("IPWorks SSH 2020 - www.vendor.example")]
		[ParenthesizePropertyName(true)]
		public string About {
			// The getter always returns the same fixed text, and the setter discards whatever it
			// is given.
			get { return "IPWorks SSH 2020 [Build 7529]"; }
			set { }
		}
		#endregion Property (string About)

		#region RuntimeLicense Property (string RuntimeLicense)
		/// <summary>
		///   Runtime license key (derived automatically from the development license).
		/// </summary>
		[DefaultValue("")]
		[Category("CertMgr")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[Browsable(false)]
		[Description("Runtime license key (derived automatically from the development license).")]
		public string RuntimeLicense {
			get {
				// A non-empty cached key is returned at once; otherwise LicenseHelper is asked for
				// one, and any exception leaves rtk as it was. The null-coalescing return means
				// callers get "" instead of null, for example when rtk is null and the helper
				// throws.
				if (rtk != null && rtk.Length > 0) return rtk;
				try {
					int unused = 0;
					rtk = LicenseHelper.GetRuntimeLicense(57, typeof(Certmgr), ref unused);
				} catch (Exception) {
				}
				return rtk ?? "";
			}
			set {
				// Null or empty values are ignored and keep the current key. The value "-" is
				// first stored by this line and then cleared by the next, so "-" resets rtk to
				// null and the getter regenerates it on its next read.
				if (value != null && value.Length > 0) rtk = value;
				if (value == "-") rtk = null;
			}
		}
		#endregion Property (string RuntimeLicense)

		/// <summary>
		/// Runs CheckRuntimeLicense with whatever rtk holds, which may be null when no key was ever
		/// given. Only a call that returns normally sets rtk_pass; a throwing check leaves it
		/// false, so the next operation checks again.
		/// </summary>
		private void RTKCheck() {
			if (!rtk_pass) {
				LicenseHelper.CheckRuntimeLicense(57, typeof(Certmgr), rtk);
				rtk_pass = true;
			}
		}

		/// <summary>
		/// lob is nulled after disposal so a second call skips it; obj is checked because it may
		/// never have been created.
		/// </summary>
		private void MyDispose() {
			if (lob != null) {
				lob.Dispose();
				lob = null;
			}
			if (obj != null) obj.Dispose();
		}

		// OnCertChain event:
		#region OnCertChain
		/// <summary>
		///   This event fires once for each certificate in the certificate chain.
		/// </summary>
		/// <remarks>
		///   This event is fired once for each certificate in a certificate chain when
		///   ShowCertificateChain is called.
		/// </remarks>
		#endregion
		[Description("Shows the certificate chain for the certificate (see the ShowCertificateChain method).")]
		public event CTL.OnCertChainHandler OnCertChain;
		public delegate void OnCertChainHandler(object sender, CertmgrCertChainEventArgs e);

		/// <summary>
		/// Pattern shared by every Fire method. With no subscribers it returns before building
		/// arguments. Otherwise it copies the engine's charset and the values into a new args
		/// object and raises the event on the current thread, or through InvokeEvent when
		/// InvokeThrough needs a thread switch. A handler exception is not rethrown: it is wrapped
		/// as an SshException with code -1, raised through OnError, then handed to the engine's
		/// ReportError.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireCertChain(byte[] certEncoded, string certSubject, string certIssuer, string certSerialNumber, int trustStatus, int trustInfo) {
			if (OnCertChain == null) return;
			CertmgrCertChainEventArgs e = new CertmgrCertChainEventArgs();
			e.Charset = ((IEngineBase)obj).GetCharset();
			e._CertEncodedB = certEncoded;
			e._CertSubject = certSubject;
			e._CertIssuer = certIssuer;
			e._CertSerialNumber = certSerialNumber;
			e._TrustStatus = trustStatus;
			e._TrustInfo = trustInfo;
			try {
				// InvokeRequired is true when this call is on a thread other than the control's
				// own; InvokeEvent then blocks until the handler has run on the control's thread.
				if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnCertChain, e);
				else OnCertChain(this, e);
			} catch (Exception ex) {
				SshException error = new SshException(ex, -1, "An unhandled error occurred in the CertChain event handler: " + ex.Message);
				ReportEventError(error);
				obj.ReportError(error);
			}
		}

		// OnCertList event:
		#region OnCertList
		/// <summary>
		///   This event is fired once for each certificate in a store when ListStoreCertificates is called.
		/// </summary>
		#endregion
		[Description("Lists the certificates in a store (see the ListStoreCertificates method).")]
		public event CTL.OnCertListHandler OnCertList;
		public delegate void OnCertListHandler(object sender, CertmgrCertListEventArgs e);

		/// <summary>
		/// Delivers one certificate's encoded bytes, subject, issuer, serial number and private-key
		/// flag to OnCertList subscribers.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireCertList(byte[] certEncoded, string certSubject, string certIssuer, string certSerialNumber, bool hasPrivateKey) {
			if (OnCertList == null) return;
			CertmgrCertListEventArgs e = new CertmgrCertListEventArgs();
			e.Charset = ((IEngineBase)obj).GetCharset();
			e._CertEncodedB = certEncoded;
			e._CertSubject = certSubject;
			e._CertIssuer = certIssuer;
			e._CertSerialNumber = certSerialNumber;
			e._HasPrivateKey = hasPrivateKey;
			try {
				if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnCertList, e);
				else OnCertList(this, e);
			} catch (Exception ex) {
				SshException error = new SshException(ex, -1, "An unhandled error occurred in the CertList event handler: " + ex.Message);
				ReportEventError(error);
				obj.ReportError(error);
			}
		}

		// OnError event:
		#region OnError
		/// <summary>
		///   Fired when information is available about errors during data delivery.
		/// </summary>
		#endregion
		[Description("Information about errors during data delivery.")]
		public event CTL.OnErrorHandler OnError;
		public delegate void OnErrorHandler(object sender, CertmgrErrorEventArgs e);

		/// <summary>
		/// Unlike the other Fire methods, its catch skips ReportEventError and only reports to the
		/// engine, so a failing OnError handler is not called again with its own failure.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireError(int errorCode, string description) {
			if (OnError == null) return;
			CertmgrErrorEventArgs e = new CertmgrErrorEventArgs();
			e.Charset = ((IEngineBase)obj).GetCharset();
			e._ErrorCode = errorCode;
			e._Description = description;
			try {
				if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnError, e);
				else OnError(this, e);
			} catch (Exception ex) {
				// The handler's message is appended to the text so the engine receives the
				// original cause along with the code -1.
				SshException error = new SshException(ex, -1, "An unhandled error occurred in the Error event handler: " + ex.Message);
				obj.ReportError(error);
			}
		}

		// OnKeyList event:
		#region OnKeyList
		/// <summary>
		///   This event is fired once for each key in a CSP when ListKeys is called.
		/// </summary>
		#endregion
		[Description("Lists the keysets in a CSP (see the ListKeys method).")]
		public event CTL.OnKeyListHandler OnKeyList;
		public delegate void OnKeyListHandler(object sender, CertmgrKeyListEventArgs e);

		/// <summary>
		/// Delivers one key container's name, type, algorithm identifier and length to OnKeyList
		/// subscribers.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireKeyList(string keyContainer, int keyType, string algId, int keyLen) {
			if (OnKeyList == null) return;
			CertmgrKeyListEventArgs e = new CertmgrKeyListEventArgs();
			e.Charset = ((IEngineBase)obj).GetCharset();
			e._KeyContainer = keyContainer;
			e._KeyType = keyType;
			e._AlgId = algId;
			e._KeyLen = keyLen;
			try {
				if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnKeyList, e);
				else OnKeyList(this, e);
			} catch (Exception ex) {
				SshException error = new SshException(ex, -1, "An unhandled error occurred in the KeyList event handler: " + ex.Message);
				ReportEventError(error);
				obj.ReportError(error);
			}
		}

		// OnLog event:
		#region OnLog
		/// <summary>
		///   This event fires once for each log message.
		/// </summary>
		#endregion
		[Description("Fires once for each log message.")]
		public event CTL.OnLogHandler OnLog;
		public delegate void OnLogHandler(object sender, CertmgrLogEventArgs e);

		/// <summary>
		/// Delivers a log level, message and log type to OnLog subscribers, following the shared
		/// pattern above.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireLog(int logLevel, string message, string logType) {
			if (OnLog == null) return;
			CertmgrLogEventArgs e = new CertmgrLogEventArgs();
			e.Charset = ((IEngineBase)obj).GetCharset();
			e._LogLevel = logLevel;
			e._Message = message;
			e._LogType = logType;
			try {
				if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnLog, e);
				else OnLog(this, e);
			} catch (Exception ex) {
				SshException error = new SshException(ex, -1, "An unhandled error occurred in the Log event handler: " + ex.Message);
				ReportEventError(error);
				obj.ReportError(error);
			}
		}

		// OnStoreList event:
		#region OnStoreList
		/// <summary>
		///   This event is fired once for each store when ListMachineStores or ListCertificateStores is called.
		/// </summary>
		/// <remarks>
		///   The <i>CertStore</i> property will specify the name of the cert store.
		/// </remarks>
		#endregion
		[Description("Lists the system certificate stores (see the ListCertificateStores and ListMachineStores methods).")]
		public event CTL.OnStoreListHandler OnStoreList;
		public delegate void OnStoreListHandler(object sender, CertmgrStoreListEventArgs e);

		/// <summary>
		/// Carries only the store name; subscribers read it through
		/// CertmgrStoreListEventArgs.CertStore.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireStoreList(string certStore) {
			if (OnStoreList == null) return;
			CertmgrStoreListEventArgs e = new CertmgrStoreListEventArgs();
			e.Charset = ((IEngineBase)obj).GetCharset();
			e._CertStore = certStore;
			try {
				if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnStoreList, e);
				else OnStoreList(this, e);
			} catch (Exception ex) {
				SshException error = new SshException(ex, -1, "An unhandled error occurred in the StoreList event handler: " + ex.Message);
				ReportEventError(error);
				obj.ReportError(error);
			}
		}

		/// <summary>
		/// Lock object shared with the engine through the constructor and held by InvokeEvent while
		/// a marshalled event is in flight.
		/// </summary>
		object syncObj = new object();

		/// <summary>
		/// MyDispose runs for both disposing values, and the finally block ensures base.Dispose
		/// still runs if releasing the license or engine throws.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			try {
                MyDispose();
			} finally {
                base.Dispose(disposing);
            }
		}
		/// <summary>
		/// Control that events are marshalled through; null means every event is raised on the
		/// thread that fired it.
		/// </summary>
		private Control invoker;
		/// <summary>
		/// Raises OnError directly on the current thread, bypassing InvokeThrough and leaving
		/// Charset unset. Any exception from this handler leaves the calling Fire method's catch
		/// block, so the following obj.ReportError call is not reached.
		/// </summary>
		private void ReportEventError(SshException ce)
		{
			if (OnError != null)
			{
				CertmgrErrorEventArgs oe = new CertmgrErrorEventArgs();
				oe._ErrorCode = ce.GetCode();
				oe._Description = ce.GetDescription();
				OnError(this, oe);
			}
		}

		/// <summary>
		///   If set to a valid Control, all event calls are synchronized through it. 
		/// </summary>
		[DefaultValue(null)]
		[Browsable(true)]
		[Description("If set to a valid Control, all event calls are synchronized through it.")]
		public Control InvokeThrough
		{
			// Setting or clearing this takes effect with the next fired event; no other state
			// depends on it.
			get { return invoker; }
			set { invoker = value; }
		}

		/// <summary>Invokes the event through the control specified by the InvokeThrough property.</summary>
		private void InvokeEvent(Delegate onEventDelegate, object onEventArgs)
        {
            // BeginInvoke queues the handler on the control's thread, and this thread polls every
            // 10 units on syncObj until it completes. EndInvoke then rethrows any exception the
            // handler raised, which reaches the calling Fire method's catch block.
            lock (syncObj) {
                IAsyncResult async = invoker.BeginInvoke(onEventDelegate, new object[] { this, onEventArgs });
                while (!async.IsCompleted) ThreadHelper.Wait(syncObj, 10);
                invoker.EndInvoke(async);
            }
        }
		/// <summary>
		///   Gets or sets an object that can be used to synchronize access to this component.
		/// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Description("Gets or sets an object that can be used to synchronize access to this component.")]
		public object SyncRoot {
			// Both directions go to the engine, so the value read back is whatever the engine
			// holds, not a copy stored here.
			get { return ((IEngineBase)obj).GetSyncRoot();  }
			set { obj.SetSyncRoot(value); }
		}

		// currently-selected certificate
		#region Cert Property (ICert Cert)
		/// <summary>
		///   The current selected certificate.
		/// </summary>
		[Browsable(true)]
		[Category("CertMgr")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[Description("The current selected certificate.")]
		[Editor(typeof(CertificateUITypeEditor), typeof(UITypeEditor))]
		public Certificate Cert {
			get {
				try {
					// A null result from the engine means no certificate is selected. Otherwise
					// each read wraps the data in a new Certificate, so two reads give two
					// distinct objects over the engine's data.
					CertificateData data = obj.GetCert();
					return data == null ? null
						: new Certificate(data);
				} catch (SshException ex) {
					throw new IPWorksSSHCertmgrException(ex);
				}
			}
			set {
				try {
					// Unwrap hands the engine the certificate's underlying data, and null is
					// passed through to clear the selection.
					obj.SetCert(value != null ? value.Unwrap() : null);
				} catch (SshException ex) {
					throw new IPWorksSSHCertmgrException(ex);
				}
			}
		}

		/// <summary>Whether the designer serializes the Cert property.</summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeCert() { return Cert != null; }
		#endregion Property (ICert Cert)

		#region CertExtensions Property (CertExtensionList CertExtensions)
		/// <summary>
		///   A list of extensions used by the currently selected certificate.
		/// </summary>
		[Browsable(false)]
		[Category("CertMgr")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[Description("A list of extensions used by the currently selected certificate.")]
		public CertExtensionList CertExtensions {
			get {
				try {
					// Each read builds a new CertExtensionList over the engine's current
					// extensions; cache the result when reading many entries.
					return new CertExtensionList(obj.GetCertExtensions(), false);
				} catch (SshException ex) {
					throw new IPWorksSSHCertmgrException(ex);
				}
			}
		}
		#endregion  Property (CertExtensionList Extensions)

		#region CertStore Properties (string CertStore)
		/// <summary>
		///   The certificate store to search for certificates.
		/// </summary>
		/// 
        [Browsable(true)]
		[Category("CertMgr")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [DefaultValue("MY")]
		[Description("The certificate store to search for certificates.")]
		
		public string CertStore {
			get {
				try {
					// The engine keeps the store name as bytes; this view decodes them with the
					// engine's current charset, and the setter encodes the same way, so a charset
					// change alters how existing bytes read back.
					return CharsetEncoder.Decode(obj.GetCertStore(), ((IEngineBase)obj).GetCharset());
				} catch (SshException ex) {
					throw new IPWorksSSHCertmgrException(ex);
				}
			}
			set {
				try {
					obj.SetCertStore(CharsetEncoder.Encode(value, ((IEngineBase)obj).GetCharset()));
				} catch (SshException ex) {
					throw new IPWorksSSHCertmgrException(ex);
				}
			}
		}
		/// <summary>Sets the CertStore from a part of a byte array.
		/// </summary>
		/// <param name="value">The array holding the store name.</param>
		/// <param name="offset">Offset inside the array where the store name begins.</param>
		/// <param name="length">How many bytes of the array hold the store name.</param>
		public void SetCertStore(byte [] value, int offset, int length) {
			try {
				obj.SetCertStore(ByteBufferHelper.Slice(value, offset, length));
			} catch (SshException ex) {
				throw new IPWorksSSHCertmgrException(ex);
			}
		}
		[Browsable(false)]
		[Category("CertMgr")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Description("The certificate store to search for certificates.")]
		
		public byte[] CertStoreB { 
			// Raw-byte view of the same value as CertStore; the getter returns what the engine
			// gives without cloning it here.
			get {
				try {
					return obj.GetCertStore();
				} catch (SshException ex) {
					throw new IPWorksSSHCertmgrException(ex);
				}
			}
			set {
				try {
					// The incoming array is cloned so later changes by the caller do not alter the
					// engine's store name; null passes through unchanged.
					obj.SetCertStore(value == null ? null : (byte[]) value.Clone());
				} catch (SshException ex) {
					throw new IPWorksSSHCertmgrException(ex);
				}
			}
		}
		#endregion Properties (string CertStore)

		#region CertStorePassword Property (string CertStorePassword)
		/// <summary>
		///   The password for the certificate store (if any).
		/// </summary>
        [Browsable(true)]
		[Category("CertMgr")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [DefaultValue("")]
		[Description("The password for the certificate store (if any).")]
		
		public string CertStorePassword {
			get {
				try {
					// Unlike CertStore, the password travels as a string with no charset encoding
					// on this side.
					return obj.GetCertStorePassword();
				} catch (SshException ex) {
					throw new IPWorksSSHCertmgrException(ex);
				}
			}
			set {
				try {
					obj.SetCertStorePassword(value);
				} catch (SshException ex) {
					throw new IPWorksSSHCertmgrException(ex);
				}
			}
		}
		#endregion  Property (string CertStorePassword)

		#region CertStoreType Property (CertStoreTypes CertStoreType)
		/// <summary>
		///   The type of certificate store for <i>CertStore</i>.
		/// </summary>
        [Browsable(true)]
		[Category("CertMgr")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [DefaultValue(CertStoreTypes.cstUser)]
		[Description("The type of certificate store for CertStore .")]
		
		public CertStoreTypes CertStoreType {
			get {
				try {
					// Plain casts between the enum and the engine's int, so an engine value with
					// no matching member still comes back as that number.
					return (CertStoreTypes) obj.GetCertStoreType();
				} catch (SshException ex) {
					throw new IPWorksSSHCertmgrException(ex);
				}
			}
			set {
				try {
					obj.SetCertStoreType((int) value);
				} catch (SshException ex) {
					throw new IPWorksSSHCertmgrException(ex);
				}
			}
		}
		#endregion Property (CertStoreTypes CertStoreType)

		#region ExportedCert[B] Properties (string ExportedCert)
		/// <summary>
		///   The exported certificate string.
		/// </summary>
        [Browsable(false)]
		[Category("CertMgr")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [DefaultValue("")]
		[Description("The exported certificate string.")]
		public string ExportedCert { 
			get {
				try {
					// Read-only text form of the engine's exported bytes, decoded with the
					// engine's charset; ExportedCertB gives the same data undecoded.
					return CharsetEncoder.Decode(obj.GetExportedCert(), ((IEngineBase)obj).GetCharset());
				} catch (SshException ex) {
					throw new IPWorksSSHCertmgrException(ex);
				}
			}
		}
		[Browsable(false)]
		[Category("CertMgr")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[ReadOnly(true)]
		[Description("The exported certificate string.")]
		
		public byte[] ExportedCertB { 
			get {
				try {
					return obj.GetExportedCert();
				} catch (SshException ex) {
					throw new IPWorksSSHCertmgrException(ex);
				}
			}
		}
		#endregion Properties (string ExportedCert)

		#region ExportFormat Property (string ExportFormat)
		/// <summary>
		///   The format to which the certficate is exported.
		/// </summary>
        [Browsable(true)]
		[Category("CertMgr")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [DefaultValue("PFX")]
		[Description("The format to which the certficate is exported.")]
		
		public string ExportFormat {
			// Passed to and from the engine as a plain string; this class itself applies no
			// validation.
			get {
				try {
					return obj.GetExportFormat();
				} catch (SshException ex) {
					throw new IPWorksSSHCertmgrException(ex);
				}
			}
			set {
				try {
					obj.SetExportFormat(value);
				} catch (SshException ex) {
					throw new IPWorksSSHCertmgrException(ex);
				}
			}
		}
		#endregion Property (string ExportFormat)

		#region ExportPrivateKey Property (bool ExportPrivateKey)
		/// <summary>
		///   Whether to export the private key. 
		/// </summary>
        [Browsable(true)]
		[Category("CertMgr")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [DefaultValue(true)]
		[Description("Whether to export the private key.")]
		public bool ExportPrivateKey {
			get {
				try {
					return obj.GetExportPrivateKey();
				} catch (SshException ex) {
					throw new IPWorksSSHCertmgrException(ex);
				}
			}
			set {
				try {
					obj.SetExportPrivateKey(value);
				} catch (SshException ex) {
					throw new IPWorksSSHCertmgrException(ex);
				}
			}
		}
		#endregion Property (bool ExportPrivateKey)

		#region Config Method (string Config())
        /// <include file="IPWorksSSHDocs.xml" path='docs/members[@name="definitions"]/Config/*'/>
		public string Config(string configurationString) {
			// NodeID, BuildInfo and LicenseInfo are answered here before RTKCheck, so they work
			// even when the license check would fail. For example, "BuildInfo" returns the fixed
			// build string, and LicenseInfo passes rtk even when it is null. Every other key is
			// checked and then handed to the engine.
			if (configurationString == "NodeID")
				return SystemInfo.GetNodeId();
			if (configurationString == "BuildInfo")
				return "20.0.7529";
			if (configurationString == "LicenseInfo")
				return LicenseHelper.GetLicenseInfo(57, typeof(Certmgr), rtk, "");
			RTKCheck();
			try {
				return ((IEngineBase)obj).Config(configurationString);
			} catch (SshException ex) {
				throw new IPWorksSSHCertmgrException(ex);
			}
		}
		#endregion Method (string Config())

		#region CreateCertificate Method (void CreateCertificate (string certSubject, int serialNumber))
        /// <include file="IPWorksSSHDocs.xml" path='docs/members[@name="definitions"]/CreateCertificate/*'/>
		public void CreateCertificate(string certSubject, int serialNumber) {
			// Pattern shared by all the operation methods below: RTKCheck first, so the first call
			// may throw a license error, then a single engine call, with any SshException rethrown
			// as IPWorksSSHCertmgrException. Exceptions of other types pass through unwrapped.
			RTKCheck();
			try {
				obj.CreateCertificate(certSubject, serialNumber);
			} catch (SshException ex) {
				throw new IPWorksSSHCertmgrException(ex);
			}
		}
		#endregion CreateCertificate Method (void CreateCertificate (string certSubject, int serialNumber))

		#region CreateKey Method (void CreateKey (string keyName))
        /// <include file="IPWorksSSHDocs.xml" path='docs/members[@name="definitions"]/CreateKey/*'/>
		public void CreateKey(string keyName) {
			RTKCheck();
			try {
				obj.CreateKey(keyName);
			} catch (SshException ex) {
				throw new IPWorksSSHCertmgrException(ex);
			}
		}
		#endregion CreateKey Method (void CreateKey (string keyName))

		#region DeleteCertificate Method (void DeleteCertificate ())
        /// <include file="IPWorksSSHDocs.xml" path='docs/members[@name="definitions"]/DeleteCertificate/*'/>
		public void DeleteCertificate() {
			RTKCheck();
			try {
				// Takes no arguments, so what gets deleted is decided by the engine's current
				// state, such as the selected certificate and store.
				obj.DeleteCertificate();
			} catch (SshException ex) {
				throw new IPWorksSSHCertmgrException(ex);
			}
		}
		#endregion DeleteCertificate Method (void DeleteCertificate ())

		#region DeleteKey Method (void DeleteKey (string keyName))
        /// <include file="IPWorksSSHDocs.xml" path='docs/members[@name="definitions"]/DeleteKey/*'/>
		public void DeleteKey(string keyName) {
			RTKCheck();
			try {
				obj.DeleteKey(keyName);
			} catch (SshException ex) {
				throw new IPWorksSSHCertmgrException(ex);
			}
		}
		#endregion DeleteKey Method (void DeleteKey (string keyName))

		#region ExportCertificate Method (void ExportCertificate (string certFile, string password))
        /// <include file="IPWorksSSHDocs.xml" path='docs/members[@name="definitions"]/ExportCertificate/*'/>
		public void ExportCertificate(string certFile, string password) {
			RTKCheck();
			try {
				// The file name and password go straight to the engine; export settings come from
				// ExportFormat and ExportPrivateKey as currently set.
				obj.ExportCertificate(certFile, password);
			} catch (SshException ex) {
				throw new IPWorksSSHCertmgrException(ex);
			}
		}
		#endregion ExportCertificate Method (void ExportCertificate (string certFile, string password))

		#region GenerateCSR Method (string GenerateCSR (string certSubject, string keyName))
        /// <include file="IPWorksSSHDocs.xml" path='docs/members[@name="definitions"]/GenerateCSR/*'/>
		public string GenerateCSR(string certSubject, string keyName) {
			RTKCheck();
			try {
				// The CSR text comes back as the engine's return value, not through a property or
				// event.
				return obj.GenerateCSR(certSubject, keyName);
			} catch (SshException ex) {
				throw new IPWorksSSHCertmgrException(ex);
			}
		}
		#endregion GenerateCSR Method (string GenerateCSR (string certSubject, string keyName))

		#region ImportCertificate Method (void ImportCertificate (string certFile, string password, string subject))
        /// <include file="IPWorksSSHDocs.xml" path='docs/members[@name="definitions"]/ImportCertificate/*'/>
		public void ImportCertificate(string certFile, string password, string subject) {
			RTKCheck();
			try {
				obj.ImportCertificate(certFile, password, subject);
			} catch (SshException ex) {
				throw new IPWorksSSHCertmgrException(ex);
			}
		}
		#endregion ImportCertificate Method (void ImportCertificate (string	certFile, string password, string subject))

		#region ImportSignedCSR Method (void ImportSignedCSR (byte[] signedCSR, string keyName))
        /// <include file="IPWorksSSHDocs.xml" path='docs/members[@name="definitions"]/ImportSignedCSR/*'/>
		public void ImportSignedCSR(byte[] signedCSR, string keyName) {
			RTKCheck();
			try {
				// The signed CSR bytes are passed without copying or charset conversion, along
				// with the key name.
				obj.ImportSignedCSR(signedCSR, keyName);
			} catch (SshException ex) {
				throw new IPWorksSSHCertmgrException(ex);
			}
		}
		#endregion ImportSignedCSR Method (void ImportSignedCSR (byte[] signedCSR, string keyName))

		#region IssueCertificate Method (void IssueCertificate (string certSubject, int serialNumber))
        /// <include file="IPWorksSSHDocs.xml" path='docs/members[@name="definitions"]/IssueCertificate/*'/>
		public void IssueCertificate(string certSubject, int serialNumber) {
			RTKCheck();
			try {
				obj.IssueCertificate(certSubject, serialNumber);
			} catch (SshException ex) {
				throw new IPWorksSSHCertmgrException(ex);
			}
		}
		#endregion IssueCertificate Method (void IssueCertificate (string certSubject, int serialNumber))

		#region ListCertificateStores Method (string ListCertificateStores ())
        /// <include file="IPWorksSSHDocs.xml" path='docs/members[@name="definitions"]/ListCertificateStores/*'/>
		public string ListCertificateStores() {
			RTKCheck();
			try {
				// Returns the engine's string result. While the engine runs, handlers may also
				// receive events on this thread or on the InvokeThrough thread.
				return obj.ListCertificateStores();
			} catch (SshException ex) {
				throw new IPWorksSSHCertmgrException(ex);
			}
		}
		#endregion ListCertificateStores Method (string ListCertificateStores ())

		#region ListKeys Method (string ListKeys ())
        /// <include file="IPWorksSSHDocs.xml" path='docs/members[@name="definitions"]/ListKeys/*'/>
		public string ListKeys() {
			RTKCheck();
			try {
				// Same forwarding as the other list methods; its result string comes straight from
				// the engine.
				return obj.ListKeys();
			} catch (SshException ex) {
				throw new IPWorksSSHCertmgrException(ex);
			}
		}
		#endregion ListKeys Method (string ListKeys ())

		#region ListMachineStores Method (string ListMachineStores ())
        /// <include file="IPWorksSSHDocs.xml" path='docs/members[@name="definitions"]/ListMachineStores/*'/>
		public string ListMachineStores() {
			RTKCheck();
			try {
				return obj.ListMachineStores();
			} catch (SshException ex) {
				throw new IPWorksSSHCertmgrException(ex);
			}
		}
		#endregion ListMachineStores Method (string ListMachineStores ())

		#region ListStoreCertificates Method (string ListStoreCertificates ())
        /// <include file="IPWorksSSHDocs.xml" path='docs/members[@name="definitions"]/ListStoreCertificates/*'/>
		public string ListStoreCertificates() {
			RTKCheck();
			try {
				// The store searched is set by CertStore, CertStoreType and CertStorePassword,
				// which the constructor seeds with the defaults above.
				return obj.ListStoreCertificates();
			} catch (SshException ex) {
				throw new IPWorksSSHCertmgrException(ex);
			}
		}
		#endregion ListStoreCertificates Method (void ListStoreCertificates ())

		#region ReadCertificate Method (void ReadCertificate (string fileName))
        /// <include file="IPWorksSSHDocs.xml" path='docs/members[@name="definitions"]/ReadCertificate/*'/>
		public void ReadCertificate(string fileName) {
			RTKCheck();
			try {
				obj.ReadCertificate(fileName);
			} catch (SshException ex) {
				throw new IPWorksSSHCertmgrException(ex);
			}
		}
		#endregion ReadCertificate Method (void ReadCertificate (string fileName))

		#region ReadCSR Method (string ReadCSR(string CSR))
        /// <include file="IPWorksSSHDocs.xml" path='docs/members[@name="definitions"]/ReadCSR/*'/>
		public string ReadCSR(string CSR) {
			RTKCheck();
			try {
				// The CSR text is passed as given, and the engine's returned string is handed back
				// unchanged.
				return obj.ReadCSR(CSR);
			} catch (SshException ex) {
				throw new IPWorksSSHCertmgrException(ex);
			}
		}
		#endregion ReadCSR Method (string ReadCSR(string CSR))

		#region Reset Method (void Reset())
        /// <include file="IPWorksSSHDocs.xml" path='docs/members[@name="definitions"]/Reset/*'/>
		public void Reset() {
			RTKCheck();
			try {
				// Still subject to RTKCheck like the others; what the engine resets is decided by
				// the engine, not by this class.
				obj.Reset();
			} catch (SshException ex) {
				throw new IPWorksSSHCertmgrException(ex);
			}
		}
		#endregion Reset Method (void Reset())

		#region SaveCertificate Method (void SaveCertificate (string fileName))
        /// <include file="IPWorksSSHDocs.xml" path='docs/members[@name="definitions"]/SaveCertificate/*'/>
		public void SaveCertificate(string fileName) {
			RTKCheck();
			try {
				obj.SaveCertificate(fileName);
			} catch (SshException ex) {
				throw new IPWorksSSHCertmgrException(ex);
			}
		}
		#endregion SaveCertificate Method (void SaveCertificate (string fileName))

		#region ShowCertificateChain Method (string ShowCertificateChain ())
        /// <include file="IPWorksSSHDocs.xml" path='docs/members[@name="definitions"]/ShowCertificateChain/*'/>
		public string ShowCertificateChain() {
			RTKCheck();
			try {
				// Returns the engine's result string after the engine's chain walk, during which
				// OnCertChain may fire.
				return obj.ShowCertificateChain();
			} catch (SshException ex) {
				throw new IPWorksSSHCertmgrException(ex);
			}
		}
		#endregion ShowCertificateChain Method (string ShowCertificateChain ())

		#region SignCSR Method (string SignCSR (byte[] CSR, int serialNumber))
        /// <include file="IPWorksSSHDocs.xml" path='docs/members[@name="definitions"]/SignCSR/*'/>
		public string SignCSR(byte[] CSR, int serialNumber) {
			RTKCheck();
			try {
				// The CSR bytes and serial number go to the engine unchanged, and the string it
				// returns is passed back.
				return obj.SignCSR(CSR, serialNumber);
			} catch (SshException ex) {
				throw new IPWorksSSHCertmgrException(ex);
			}
		}
		#endregion SignCSR Method (string SignCSR (byte[] CSR, int serialNumber))
	}
}
