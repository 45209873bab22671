/*
 * An SSH client session built on SshSessionBase. It runs the client side of key exchange (classic
 * Diffie-Hellman, group exchange, and ECDH or curve25519), checks the server's host key against
 * the configured trust settings, then works through user authentication before channels may be
 * opened. Settings arrive by name through GetConfigValue and live in private fields that
 * InitializeDefaults restores on ResetSession. Connecting goes through ConnectOrDisconnect(true)
 * and ResetForReconnect, which ends in AuthenticateUser, while ProcessPacket sends key-exchange
 * replies to HandleDhGroupReply and VerifyDhReply until keyExchangeState reaches 4. A timer-driven
 * loop retries the connection when AutoReconnect is set, connect, disconnect and retry steps run
 * under a lock on zs, and events are forwarded to the host objects supplied at construction or
 * through SetEventSinks.
 */
using System;
using System.Collections;
using System.IO;
using System.Net;
using System.Runtime.InteropServices;

namespace App.Cryptography
{
	/// <summary>
	/// Client-side session. It adds host-key trust checks, the authentication method loop, PTY and
	/// service channel requests, and timed reconnection on top of the base session's packet
	/// handling.
	/// </summary>
	internal class SshConnection : SshSessionBase
	{
		/// <summary>
		/// Host key the caller trusts. In VerifyDhReply, when this key and the server key both
		/// yield non-null qd() values, their equality replaces the acceptAnyHostKey starting value.
		/// </summary>
		private CertificateData trustedHostKey = null;
		/// <summary>
		/// Starting value of the accept flag in VerifyDhReply. The fingerprint, CA and
		/// OnServerAuthentication checks that follow can still turn it on, and the last of them can
		/// also turn it off.
		/// </summary>
		private bool acceptAnyHostKey = false;
		/// <summary>
		/// Comma-separated fingerprints. VerifyDhReply splits this list and compares each entry
		/// with the server fingerprint, first in the configured hash and then in SHA256, SHA1 and
		/// MD5.
		/// </summary>
		private string acceptedFingerprints = "";
		private string caKey = "";
		/// <summary>
		/// Certificate text used as the public key blob for publickey authentication when no local
		/// signing context could be built.
		/// </summary>
		private string signedCert = "";
		private string userName = "";
		private string password = "";
		/// <summary>
		/// Host key seen in the first key exchange of a connection. While it is null, VerifyDhReply
		/// runs the full acceptance checks. Once it is set, a renegotiation must present the same
		/// key. ResetForReconnect clears it.
		/// </summary>
		private CertificateData serverHostKey = null;
		/// <summary>
		/// Pattern matched against lowercased keyboard-interactive prompts. A prompt that matches
		/// is prefilled with the stored password before the host event fires.
		/// </summary>
		private string passwordPrompt = "";
		/// <summary>
		/// Authentication mode read by AuthenticateUser. A value of 6 selects the custom exchange,
		/// and 5 enables gssapi-with-mic when IEngineBase.zn also holds.
		/// </summary>
		private int authMode = 2;
		/// <summary>
		/// When true, the first user-auth request names the method "none" to obtain the server's
		/// method list. Otherwise an empty method name and a false flag are written in its place.
		/// </summary>
		private bool useNone = true;
		/// <summary>
		/// When true, each method is marked in the attempted array after it is tried, so the loop
		/// in AuthenticateUser never picks it again on a later pass.
		/// </summary>
		private bool doNotRepeatAuthMethods = true;
		private string kerberosRealm = null;
		private bool kerberosDelegation = true;
		/// <summary>
		/// When true, a failure reply to the signed publickey request is replaced with a locally
		/// made success packet, and the loop ends as if the server had accepted.
		/// </summary>
		private bool allowRejectedSignature = false;
		private int gssapiMechanisms = 0;
		/// <summary>
		/// Reconnect mode, read through IsSftpFileLogging. Any value above 0 lets OnTimerTick
		/// retry. With 2, ConnectToHost arms reconnection even when the first connect throws.
		/// </summary>
		private int autoReconnect = 0;
		/// <summary>
		/// Retry limit for ReconnectLoop. A value of zero or less means no limit, and TryReconnect
		/// then reports retriesLeft as -1.
		/// </summary>
		private int maxRetryCount = 0;
		/// <summary>
		/// Gap between attempts. ReconnectLoop adds retryInterval * 1000 to ArrayHelper.K(), so the
		/// default 5 puts the next attempt 5000 units ahead.
		/// </summary>
		private int retryInterval = 5;
		private string fingerprintHashAlgorithm = "SHA256";
		private long nextRetryTime = 0;
		/// <summary>
		/// Failed attempts since the last success. ReconnectLoop increments it on each thrown
		/// attempt and resets it after a success or an error with code 301.
		/// </summary>
		private int retryCount = 0;
		private bool reconnectEnabled = false;
		/// <summary>
		/// Reentrancy guard. It is set for the duration of one ReconnectLoop attempt so that
		/// OnTimerTick and nested calls do not start a second attempt.
		/// </summary>
		private bool reconnecting = false;
		/// <summary>
		/// Pageant use. With 0 the Pageant window is never looked up. With 1 a Pageant failure
		/// marks publickey as tried and the loop moves on. With 2 Pageant is always used and its
		/// failure is rethrown.
		/// </summary>
		private int pageantAuthMode = 0;
		/// <summary>
		/// When true, a failed method with no partial success leads to keyboard-interactive, if the
		/// server offers it and it has not been tried, instead of an exception.
		/// </summary>
		private bool fallbackKeyboardAuth = false;
		/// <summary>
		/// When true, disconnecting polls qD() until the channel table is empty or vh() turns
		/// false, before the channels are cleared.
		/// </summary>
		private bool waitForChannelClose = true;
		/// <summary>
		/// When true, disconnecting polls qD() until vh() turns false instead of calling the base
		/// disconnect directly.
		/// </summary>
		private bool waitForServerDisconnect = false;
		/// <summary>
		/// True only during the orderly disconnect in ConnectOrDisconnect(false). A finally block
		/// resets it.
		/// </summary>
		protected internal bool loggingOff = false;
		/// <summary>
		/// Preference order read by SelectSigningAlgorithm. Entries are comma-separated and scanned
		/// from first to last.
		/// </summary>
		private string pubKeyAuthSigAlgorithms = "ssh-rsa,ssh-dss,ecdsa-sha2-nistp256,ecdsa-sha2-nistp384,ecdsa-sha2-nistp521,ssh-ed25519";
		private IComponentSshHost authHost = null;
		private ISshClientHost clientHost = null;

		/// <summary>
		/// Win32 imports for the Pageant exchange. FindWindow is also used by AuthenticateUser, and
		/// the rest serve AuthenticateWithPageant, which passes data through a named shared memory
		/// section announced with WM_COPYDATA.
		/// </summary>
		[DllImport("Kernel32")]
		private static extern IntPtr CreateFileMapping(IntPtr hFile, uint lpAttributes, uint flProtect, uint dwMaximumSizeHigh, uint dwMaximumSizeLow, string lpName);
		[DllImport("Kernel32")]
		private static extern IntPtr MapViewOfFile(IntPtr hFileMappingObject, uint dwDesiredAccess, uint dwFileOffsetHigh, uint dwFileOffsetLow, uint dwNumberOfBytesToMap);
		[DllImport("Kernel32")]
		private static extern int UnmapViewOfFile(IntPtr lpBaseAddress);
		[DllImport("Kernel32")]
		private static extern int CloseHandle(IntPtr hObject);
		[DllImport("user32")]
		private static extern IntPtr FindWindow(string lpClassName, string lpWindowName);
		[DllImport("user32")]
		private static extern IntPtr SendMessage(IntPtr hWnd, int Msg, IntPtr wParam, ref CopyDataStruct lParam);

		/// <summary>
		/// The host may implement either callback interface, both, or neither. Each matching one is
		/// kept separately, and events for an interface the host lacks are dropped.
		/// </summary>
		public SshConnection(object host, object owner) : base(host, null, owner)
		{
			if (host is ISshClientHost) {
				clientHost = (ISshClientHost)host;
			}
			if (host is IComponentSshHost) {
				authHost = (IComponentSshHost)host;
			}
			InitializeDefaults();
		}

		/// <summary>
		/// Restores connection settings to their defaults. It leaves pageantAuthMode,
		/// fallbackKeyboardAuth, the two wait flags, fingerprintHashAlgorithm and loggingOff
		/// untouched, so those survive ResetSession.
		/// </summary>
		private void InitializeDefaults()
		{
			trustedHostKey = null;
			acceptAnyHostKey = false;
			acceptedFingerprints = "";
			caKey = "";
			signedCert = "";
			userName = "";
			password = "";
			serverHostKey = null;
			passwordPrompt = "";
			authMode = 2;
			useNone = true;
			doNotRepeatAuthMethods = true;
			kerberosRealm = null;
			kerberosDelegation = true;
			allowRejectedSignature = false;
			gssapiMechanisms = 0;
			autoReconnect = 0;
			maxRetryCount = 0;
			retryInterval = 5;
			nextRetryTime = 0;
			retryCount = 0;
			reconnectEnabled = false;
			reconnecting = false;
			pubKeyAuthSigAlgorithms = "ssh-rsa,ssh-dss,ecdsa-sha2-nistp256,ecdsa-sha2-nistp384,ecdsa-sha2-nistp521,ssh-ed25519";
			SetRemoteVersionString("SSH-2.0-RaldaRix Client 2020");
			// This becomes the preferred group size in SendDhGroupRequest. The default sits at the
			// 1024 minimum sent in that request, and PreferredDHGroupBits replaces it through
			// KexAlgorithms.H.
			this.windowSizeField = 1024;
		}

		/// <summary>
		/// A sink replaces only the interfaces it implements. A previous host stays registered for
		/// any interface the new sink lacks.
		/// </summary>
		public override void SetEventSinks(object sink)
		{
			if (sink is ISshClientHost) {
				clientHost = (ISshClientHost)sink;
			}
			if (sink is IComponentSshHost) {
				authHost = (IComponentSshHost)sink;
			}
			base.SetEventSinks(sink);
		}

		/// <summary>
		/// After this call every forwarding event method in this class does nothing until new sinks
		/// are set.
		/// </summary>
		public override void ClearEventSinks()
		{
			clientHost = null;
			authHost = null;
			base.ClearEventSinks();
		}

		/// <summary>
		/// Reports acceptChannelOpen. AuthenticateUser sets it true at its end, and OnLogMessage
		/// sets it false.
		/// </summary>
		public bool IsAuthenticated()
		{
			return acceptChannelOpen;
		}
		/// <summary>
		/// Returns the autoReconnect value. OnTimerTick and ConnectToHost read the reconnect mode
		/// through this method.
		/// </summary>
		public int IsSftpFileLogging()
		{
			return autoReconnect;
		}
		public int GetMaxRetryCount()
		{
			return maxRetryCount;
		}
		/// <summary>
		/// Returns retryInterval. TryReconnect passes it to OnKeyExchangeParams as the interval
		/// argument.
		/// </summary>
		public int GetKeepAliveCountMax()
		{
			return retryInterval;
		}
		public CertificateData GetHostKey()
		{
			return trustedHostKey;
		}
		/// <summary>
		/// Returns acceptAnyHostKey. GetConfigValue reports the AcceptAnyServerCert setting through
		/// it.
		/// </summary>
		public bool GetActiveChannelCount()
		{
			return acceptAnyHostKey;
		}
		public string GetUserName()
		{
			return userName;
		}
		/// <summary>
		/// Returns the stored password. The GSS-API path uses it to decide whether to log on with
		/// explicit credentials.
		/// </summary>
		public string GetMacAlgorithms()
		{
			return password;
		}
		public int GetAuthMode()
		{
			return authMode;
		}
		/// <summary>
		/// Returns gssapiMechanisms. AuthenticateUser passes it to KexAlgorithms.G to build the
		/// list of mechanism OIDs it offers.
		/// </summary>
		public int GetLocalIdentification()
		{
			return gssapiMechanisms;
		}
		/// <summary>
		/// Returns caKey. GetConfigValue reports SSHAcceptServerCAKey through it.
		/// </summary>
		public string GetCompressionAlgorithms()
		{
			return caKey;
		}

		public void SetAutoReconnect(int value)
		{
			autoReconnect = value;
		}
		public void SetHostKey(CertificateData value)
		{
			trustedHostKey = value;
		}
		public void SetHostKeyAccepted(bool value)
		{
			acceptAnyHostKey = value;
		}
		public void SetUserName(string value)
		{
			userName = value;
		}
		public void SetPassword(string value)
		{
			password = value;
		}
		public void SetAuthMode(int value)
		{
			authMode = value;
		}
		public void SetGssapiMechanisms(int value)
		{
			gssapiMechanisms = value;
		}
		public void SetCaKey(string value)
		{
			caKey = value;
			string[] algorithms = this.GetHostKeyAlgorithmList();
			ObjectList list = new ObjectList();
			if (!ByteBufferHelper.EW(value)) list.Add("ssh-rsa-cert-v01@openssh.com");
			int i;
			for (i = 0; i < algorithms.Length; i++) {
				string name = algorithms[i];
				if (!ByteBufferHelper.R(name, "ssh-rsa-cert-v01@openssh.com")) list.Add(algorithms[i]);
			}
			// The list is copied into a new array sized from list.m(), keeping the new order.
			algorithms = new string[list.m()];
			for (i = 0; i < list.m(); i++) {
				algorithms[i] = (string)list.c(i);
			}
			this.ApplyHostKeyList(algorithms);
		}
		public void SetFingerprintHashAlgorithm(string value)
		{
			fingerprintHashAlgorithm = value;
		}
		public string GetFingerprintHashAlgorithm()
		{
			return fingerprintHashAlgorithm;
		}

		/// <summary>
		/// The base reset runs first, then this class's defaults are reapplied on top.
		/// </summary>
		public override void ResetSession()
		{
			base.ResetSession();
			InitializeDefaults();
		}

		protected internal virtual void OnReconnected()
		{
		}

		protected internal virtual void OnConnectionFailed(int code, string message, int attempt, int retriesLeft)
		{
		}

		/// <summary>
		/// Makes one reconnect attempt. OnKeyExchangeParams receives the attempt number and the
		/// retries left, and a handler can set cancel[0] to switch reconnection off. For example,
		/// with MaxRetryCount 3 and retryCount 0 it reports attempt 1 with 2 retries left.
		/// </summary>
		protected internal virtual void TryReconnect()
		{
			if (vh()) {
				return;
			}
			bool[] cancel;
			int retriesLeft = (GetMaxRetryCount() > 0 ? GetMaxRetryCount() - retryCount - 1 : -1);
			cancel = new bool[1];
			OnKeyExchangeParams(base.GetLocalIdentification(), base.GetActiveChannelCount(), (retryCount + 1), retriesLeft, GetMaxRetryCount(), GetKeepAliveCountMax(), 0, 0, cancel);
			// A cancelled attempt returns normally, so ReconnectLoop treats it as a success and
			// resets retryCount.
			if (cancel[0]) {
				reconnectEnabled = false;
			}
			else {
				// Errors are raised as events only while vh() is false. The wrapped exception is
				// rethrown either way so that ReconnectLoop counts the failure.
				lock (zs) {
					try {
						ConnectOrDisconnect(true);
						if (vh()) {
							retryCount = 0;
							OnReconnected();
						}
					} catch(Exception ex) {
						if (!vh()) {
							OnError(SshException.N(ex), SshException.Q(ex));
							OnConnectionFailed(SshException.N(ex), SshException.Q(ex), retryCount + 1, retriesLeft);
						}
						throw new SshException(ex);
					}
				}
			}
		}

		/// <summary>
		/// Runs one retry when the limit and the schedule allow it. For example, with MaxRetryCount
		/// 3, three thrown attempts bring retryCount to 3, and the finally block then disables
		/// reconnection and raises error 1037. An SshException with code 301 stops retries at once.
		/// </summary>
		protected internal virtual void ReconnectLoop()
		{
			if (reconnecting) {
				return;
			}
			if (GetMaxRetryCount() <= 0 || retryCount < GetMaxRetryCount()) {
				if (ArrayHelper.K() >= nextRetryTime) {
					try {
						reconnecting = true;
						TryReconnect();
						retryCount = 0;
					} catch(Exception ex) {
						retryCount++;
						if (ex is SshException) {
							if (((SshException)ex).c() == 301) {
								reconnectEnabled = false;
								retryCount = 0;
							}
						}
					} finally {
						// The limit check runs whether the attempt succeeded or threw. The error
						// event is raised only while vh() is false.
						if (reconnectEnabled && GetMaxRetryCount() > 0 && retryCount >= GetMaxRetryCount()) {
							reconnectEnabled = false;
							if (!vh()) {
								OnError(1037, "Reconnection attempts stopped. MaxRetryCount reached.");
							}
						}
						// The next attempt is always scheduled one interval ahead, even after a
						// success, and the reentrancy guard is released last.
						nextRetryTime = ArrayHelper.K() + retryInterval * 1000;
						reconnecting = false;
					}
				}
			}
		}

		/// <summary>
		/// Exceptions from the base timer tick are caught first. If reconnection is active, they
		/// are reported, Uk() is called and a retry is attempted under the lock. Otherwise they are
		/// rethrown wrapped in SshException.
		/// </summary>
		internal override void OnTimerTick(int elapsed)
		{
			Exception error = null;
			try {
				base.OnTimerTick(elapsed);
			} catch (Exception ex) {
				error = ex;
			}
			if (!reconnecting && reconnectEnabled && IsSftpFileLogging() > 0) {
				if (error != null) {
					OnError(SshException.N(error), SshException.Q(error));
					Uk();
				}
				lock (zs) {
					ReconnectLoop();
				}
			}
			else {
				if (error != null) {
					throw new SshException(error);
				}
			}
		}

		/// <summary>
		/// Gets or sets a setting by name. Each branch returns the current value as text when
		/// setting.m() holds, and otherwise stores the value read from the setting. After a store
		/// the method returns an empty string, and names not handled here go to the base class.
		/// </summary>
		protected internal override string GetConfigValue(SettingReader setting)
		{
			if (setting.v("UseNone")) {
				if (setting.m()) {
					return "" + useNone;
				}
				useNone = setting.H();
			}
			else {
				if (setting.v("AcceptAnyServerCert") || setting.v("SSHAcceptAnyServerHostKey")) {
					if (setting.m()) {
						return "" + GetActiveChannelCount();
					}
					SetHostKeyAccepted(setting.H());
				}
				else {
					if (setting.v("SSHAcceptServerHostKeyFingerPrint")) {
						if (setting.m()) {
							return acceptedFingerprints;
						}
						acceptedFingerprints = setting.p();
					}
					else {
						if (setting.v("SSHAcceptServerCAKey")) {
							if (setting.m()) {
								return GetCompressionAlgorithms();
							}
							SetCaKey(setting.p());
						}
						else {
							if (setting.v("DoNotRepeatAuthMethods")) {
								if (setting.m()) {
									return "" + doNotRepeatAuthMethods;
								}
								doNotRepeatAuthMethods = setting.H();
							}
							else {
								if (setting.v("ClientSSHVersion") || setting.v("ClientSSHVersionString")) {
									if (setting.m()) {
										return GetRemoteVersion();
									}
									SetRemoteVersionString(setting.p());
								}
								else {
									if (setting.v("KerberosRealm")) {
										if (setting.m()) {
											return kerberosRealm;
										}
										kerberosRealm = setting.e();
									}
									else {
										if (setting.v("KerberosDelegation")) {
											if (setting.m()) {
												return "" + kerberosDelegation;
											}
											kerberosDelegation = setting.H();
										}
										else {
											if (setting.v("GSSAPIMechanisms")) {
												if (setting.m()) {
													return "" + GetLocalIdentification();
												}
												SetGssapiMechanisms(setting.K());
											}
											else {
												if (setting.v("KerberosCacheCredentials")) {
													if (setting.m()) {
														return "" + GssapiContext.F();
													}
													GssapiContext.d(setting.H());
												}
												else {
													if (setting.v("KerberosCacheExpiration")) {
														if (setting.m()) {
															return "" + GssapiContext.H();
														}
														GssapiContext.P(setting.K());
													}
													else {
														if (setting.v("KerberosReleaseCachedCredentials")) {
															// Each setting name is a one-shot action that
															// releases the cached GSS-API credentials. It
															// returns an empty string for both get and set.
															GssapiContext.P();
														}
														else {
															if (setting.v("PreferredDHGroupBits")) {
																if (setting.m()) {
																	return "" + windowSizeField;
																}
	                                                            windowSizeField = KexAlgorithms.H(setting.K());
															}
															else {
																if (setting.v("AllowRejectedSignature")) {
																	if (setting.m()) {
																		return "" + allowRejectedSignature;
																	}
																	allowRejectedSignature = setting.H();
																}
																else {
																	// Write-only. The value is split on commas and must
																	// have exactly four parts: channel id, width, height
																	// and the pixel flag. Any other count is ignored.
																	// The fourth part is passed with "true" to
																	// IEngineBase.t, and a result of 0 selects pixel
																	// units.
																	if (setting.v("UpdateTerminalSize") && !setting.m()) {
																		string[] parts = ByteBufferHelper.j(setting.p(), ",");
																		if (parts.Length == 4) {
																			ResizeTerminal(GetChannel(parts[0]), (int) ByteBufferHelper.c(parts[1]), (int) ByteBufferHelper.c(parts[2]), ((IEngineBase)this).t(parts[3], "true") == 0);
																		}
																	}
																	else {
																		if (setting.v("SignedSSHCert")) {
																			if (setting.m()) {
																				return "" + signedCert;
																			}
																			signedCert = setting.p();
																		}
																		else {
																			if (setting.v("SSHPubKeyAuthSigAlgorithms")) {
																				if (setting.m()) {
																					return "" + pubKeyAuthSigAlgorithms;
																				}
																				pubKeyAuthSigAlgorithms = setting.e();
																			}
																			else {
																				if (setting.v("PasswordPrompt")) {
																					if (setting.m()) return passwordPrompt;
																					passwordPrompt = setting.p();
																				}
																				else {
																					if (setting.v("AutoReconnect")) {
																						if (setting.m()) {
																							return "" + autoReconnect;
																						}
																						autoReconnect = setting.K();
																					}
																					else {
																						if (setting.v("MaxRetryCount")) {
																							if (setting.m()) {
																								return "" + maxRetryCount;
																							}
																							maxRetryCount = setting.K();
																						}
																						else {
																							if (setting.v("RetryInterval")) {
																								if (setting.m()) {
																									return "" + retryInterval;
																								}
																								retryInterval = setting.K();
																							}
																							else {
																								if (setting.v("SSHFingerprintHashAlgorithm")) {
																									if (setting.m()) {
																										return GetFingerprintHashAlgorithm();
																									}
																									SetFingerprintHashAlgorithm(setting.p());
																								}
																								else {
																									if (setting.v("EnablePageantAuth")) {
																										if (setting.m()) {
																											return "" + pageantAuthMode;
																										}
																										pageantAuthMode = setting.K();
																									}
																									else {
																										if (setting.v("FallbackKeyboardAuth")) {
																											if (setting.m()) {
																												return "" + fallbackKeyboardAuth;
																											}
																											fallbackKeyboardAuth = setting.H();
																										}
																										else {
																											if (setting.v("WaitForServerDisconnect")) {
																												if (setting.m()) {
																													return "" + waitForServerDisconnect;
																												}
																												waitForServerDisconnect = setting.H();
																											}
																											else {
																												if (setting.v("WaitForChannelClose")) {
																													if (setting.m()) {
																														return "" + waitForChannelClose;
																													}
																													waitForChannelClose = setting.H();
																												}
																												else {
																													return base.GetConfigValue(setting);
																												}
																											}
																										}
																									}
																								}
																							}
																						}
																					}
																				}
																			}
																		}
																	}
																}
															}
														}
													}
												}
											}
										}
									}
								}
							}
						}
					}
				}
			}
			return "";
		}

		/// <summary>
		/// The host is handed to SetLocalKeyPassphrase and the port to ApplyChannelWindowLimit
		/// before connecting. The finally block runs even when the connect throws, so mode 2 arms
		/// reconnection after a failed first attempt and the timer can retry it.
		/// </summary>
		public virtual void ConnectToHost(string host, int port)
		{
			lock (zs) {
				try {
					SetLocalKeyPassphrase(host);
					ApplyChannelWindowLimit(port);
					ConnectOrDisconnect(true);
				} finally {
					if(IsSftpFileLogging() == 2) {
						reconnectEnabled = true;
					}
					UB();
				}
			}
		}

		/// <summary>
		/// Connect or disconnect under the session lock. Connecting while vh() holds throws code
		/// 104. A failure during setup calls the base disconnect and rethrows: an SshException is
		/// wrapped as is, and any other exception gets code 1036.
		/// </summary>
		public override void ConnectOrDisconnect(bool connect)
		{
			lock (zs) {
				if (connect) {
					if (vh()) {
						string message = "Already connected. If you want to reconnect, close the current connection first.";
						throw new SshException(104, message);
					}
					try {
						// ResetForReconnect performs key exchange and authentication.
						// reconnectEnabled is set only after it returns without an exception.
						ResetForReconnect();
						reconnectEnabled = true;
					} catch (Exception ex) {
						base.ConnectOrDisconnect(false);
						if (ex is SshException) {
							throw new SshException(ex);
						}
						string message = "SSH connection failed: " + SshException.Q(ex);
						throw new SshException(ex, 1036, message);
					}
				}
				else {
					if (vh()) {
						// Reconnection is switched off first so that the timer does not reconnect
						// during an orderly logoff.
						reconnectEnabled = false;
						loggingOff = true;
						try {
							Hashtable channels = GetChannels();
							IEnumerator keys = ThreadHelper.r(channels);
							// mD() is called on each channel, and an exception from one channel
							// does not stop the rest.
							while (keys.MoveNext()) {
								string key = (string)keys.Current;
								try {
									((ISubsystemHandler)ThreadHelper.n(channels, key)).mD();
								} catch(Exception) {
								}
							}
							// The disconnect message carries reason code 11 and the text "logoff".
							SendDisconnect(11, "logoff");
							try {
								if(waitForChannelClose) {
									while(vh() && ThreadHelper.A(channels) > 0) {qD();}
								}
							}
							finally {
								// The channel table is cleared even if the wait loop throws. The
								// base disconnect then runs, or, when waitForServerDisconnect is
								// set, qD() is polled until vh() turns false.
								channels.Clear();
								if(waitForServerDisconnect) {
									while(vh()) {qD();}
								}
								else {
									base.ConnectOrDisconnect(false);
								}
							}
						} finally {
							loggingOff = false;
						}
					}
				}
			}
		}

		// Methods.

		protected internal override void ResetForReconnect()
		{
			// The order matters. serverHostKey is cleared so that the coming exchange runs the
			// first-time host key checks, the base reset then runs, and only after that does user
			// authentication for ssh-connection start.
			Uk();
			serverHostKey = null;
			mz(IEngineBase.F);
			mF(true);
			base.D(true, true);
			base.ResetForReconnect();
			AuthenticateUser("ssh-connection");
			UB();
		}

		public virtual void Disconnect()
		{
			ConnectOrDisconnect(false);
		}

		/// <summary>
		/// Calls StartKeyExchange.
		/// </summary>
		public void Poll()
		{
			StartKeyExchange();
		}

		/// <summary>
		/// Opens a channel with the command as its data and returns the channel's j() value as
		/// text.
		/// </summary>
		public string ExecuteCommand(string command)
		{
			ISubsystemHandler channel = OpenChannelWithData(command, null);
			return "" + channel.j();
		}

		/// <summary>
		/// Opens a channel toward host:port with the given origin and returns the channel's j()
		/// value as text.
		/// </summary>
		public string ExecuteChannelCommand(string host, int port, string originHost, int originPort)
		{
			ISubsystemHandler channel = OpenChannel(host, port, originHost, originPort);
			return "" + channel.j();
		}

		/// <summary>
		/// Looks up the channel by id and requests a pseudo-terminal on it through OpenPtyChannel.
		/// </summary>
		public void OpenChannel(string channelId, string terminalType, int width, int height, bool inPixels, string modes)
		{
			OpenPtyChannel(GetChannel(channelId), terminalType, width, height, inPixels, modes);
		}

		public void StartService(string channelId, string service, string parameter)
		{
			StartChannelService(GetChannel(channelId), service, parameter);
		}

		protected internal override void OnSessionReady()
		{
			mW(22);
		}

		protected internal override string NegotiateAlgorithm(string[] clientList, string[] serverList)
		{
			return SshSessionBase.FindMatchingAlgorithm(clientList, serverList);
		}

		/// <summary>
		/// Stores the client's own Diffie-Hellman public value. HandleDhGroupReply writes
		/// dhRemoteValue into the group-exchange init packet.
		/// </summary>
		public override void SendMpInt(BigNumber value)
		{
			dhRemoteValue = value;
		}

		/// <summary>
		/// Stores the server's Diffie-Hellman value. VerifyDhReply calls this, and
		/// OnKeyExchangeStart derives the shared secret from dhLocalValue.
		/// </summary>
		public override void ReceiveMpInt(BigNumber value)
		{
			dhLocalValue = value;
		}

		/// <summary>
		/// Stores the client's ECDH public key. SendEcdhInit calls this with the same bytes it
		/// sends.
		/// </summary>
		public override void SendBytes(byte[] value)
		{
			serverIvSeed = value;
		}

		/// <summary>
		/// Stores the server's ECDH public key. VerifyDhReply calls this, and OnKeyExchangeStart
		/// uses clientIvSeed as the peer key.
		/// </summary>
		public override void ReceiveBytes(byte[] value)
		{
			clientIvSeed = value;
		}

		/// <summary>
		/// Computes sharedSecret. For ECDH algorithms, the client key pair in hostKeyParams is
		/// combined with the server key in clientIvSeed: curve25519 takes the raw key through fi,
		/// and the NIST curves take it through keyData.y. Derivation errors are raised as error
		/// 1038. For Diffie-Hellman, the secret comes from dhLocalValue.w(dhPrivate, dhPrime).
		/// </summary>
		public override void OnKeyExchangeStart()
		{
			if (KexAlgorithms.y(keyExchangeAlgorithm)) {
				byte[] secret = null;
				CngKeyData keyData = new CngKeyData();
				keyData.B = hostKeyParams.B;
				if (keyExchangeAlgorithm.Equals("curve25519-sha256") || keyExchangeAlgorithm.Equals("curve25519-sha256@libssh.org")) {
					keyData.fi = clientIvSeed;
					try {
						secret = CngCurveAlgorithm.DeriveSecret(hostKeyParams.fn, keyData, false);
					} catch (Exception ex) {
						OnError(1038, SshException.Q(ex));
					}
				} else {
					keyData.y(clientIvSeed);
					try {
						secret = CngCurveAlgorithm.DeriveSecret(hostKeyParams.fa, keyData, false);
					} catch (Exception ex) {
						OnError(1038, SshException.Q(ex));
					}
				}
				// The derived bytes are read as a positive big-endian number, which is what sign 1
				// requests.
				sharedSecret = new BigNumber(1, secret);
				return;
			}
			sharedSecret = dhLocalValue.w(dhPrivate, dhPrime);
		}

		/// <summary>
		/// SetLocalVersion and SetRemoteVersion store the client and server identification strings,
		/// and GetHostKeyName returns the server one.
		/// </summary>
		public override void SetLocalVersion(string value)
		{
			clientIdentification = value;
		}

		public override void SetRemoteVersion(string value)
		{
			serverIdentification = value;
		}

		public override string GetHostKeyName()
		{
			return serverIdentification;
		}

		/// <summary>
		/// Stores the bytes in clientKexPayload.
		/// </summary>
		public override void SetEncryptionIv(byte[] value)
		{
			clientKexPayload = value;
		}

		/// <summary>
		/// Stores the bytes in serverKexPayload.
		/// </summary>
		public override void SetCookie(byte[] value)
		{
			serverKexPayload = value;
		}

		/// <summary>
		/// After the base class reads the server's algorithm lists, the negotiated key exchange
		/// picks the first client message: a group-exchange request, an ECDH init, or a classic DH
		/// init (message 30) carrying the value from GetDhRemoteValue.
		/// </summary>
		protected internal override void ReadAlgorithmList(SftpPacket packet)
		{
			base.ReadAlgorithmList(packet);
			if (KexAlgorithms.u(keyExchangeAlgorithm)) {
				SendDhGroupRequest();
			}
			else {
				if (KexAlgorithms.y(keyExchangeAlgorithm)) {
					SendEcdhInit();
				}
				else {
					GenerateDhParameters();
					LogInfo("Sending Diffie-Hellman key exchange initialization request.");
					packet = SshSessionBase.CreatePacket(30);
					packet.vi(GetDhRemoteValue().f());
					SendPacketWithFlag(packet, true);
				}
			}
		}

		/// <summary>
		/// Sends message 34 with the group-size bounds: minimum 1024, preferred windowSizeField and
		/// maximum 8192. ProcessKeyExchangePacket accepts the group reply, message 31, only in
		/// state 1.
		/// </summary>
		protected internal void SendDhGroupRequest()
		{
			LogInfo("Sending Diffie-Hellman Group key exchange initialization request.");
			SftpPacket packet = SshSessionBase.CreatePacket(34);
			packet.vq(1024);
			packet.vq(windowSizeField);
			packet.vq(8192);
			SendPacketWithFlag(packet, true);
		}

		/// <summary>
		/// Selects the curve and exchange hash from the algorithm name: nistp256, nistp384 and
		/// nistp521 map to curve ids 0, 1 and 2 with SHA256, SHA384 and SHA512, and curve25519 maps
		/// to id 5 with SHA256. A name that matches none of these leaves both unchanged.
		/// CryptographicException is mapped to code 1038.
		/// </summary>
		protected internal void SendEcdhInit()
		{
			LogInfo("Sending ECDH key exchange initialization request.");
			try {
				SftpPacket packet = SshSessionBase.CreatePacket(30);
				CngCurveAlgorithm curve = (CngCurveAlgorithm)CryptoProvider.r("ecdh");
				if (keyExchangeAlgorithm.Equals("ecdh-sha2-nistp256")) {
					curve.SetCurveId(0);
					exchangeHashAlgorithm = CryptoProvider.E("SHA256");
				}
				else {
					if (keyExchangeAlgorithm.Equals("ecdh-sha2-nistp384")) {
						curve.SetCurveId(1);
						exchangeHashAlgorithm = CryptoProvider.E("SHA384");
					}
					else {
						if (keyExchangeAlgorithm.Equals("ecdh-sha2-nistp521")) {
							curve.SetCurveId(2);
							exchangeHashAlgorithm = CryptoProvider.E("SHA512");
						}
						else {
							if (keyExchangeAlgorithm.Equals("curve25519-sha256") || keyExchangeAlgorithm.Equals("curve25519-sha256@libssh.org")) {
								curve.SetCurveId(5);
								exchangeHashAlgorithm = CryptoProvider.E("SHA256");
							}
						}
					}
				}
				// The client's ephemeral key pair is kept in hostKeyParams for OnKeyExchangeStart.
				// Curve25519 sends the raw key from fi, and the NIST curves send the encoding from
				// d(false).
				hostKeyParams = curve.ExportKeyData(true);
				byte[] publicKey = IEngineBase.a;
				if (keyExchangeAlgorithm.Equals("curve25519-sha256") || keyExchangeAlgorithm.Equals("curve25519-sha256@libssh.org")) {
					publicKey = hostKeyParams.fi;
				} else {
					publicKey = hostKeyParams.d(false);
				}
				SendBytes(publicKey);
				packet.vi(publicKey);
				SendPacketWithFlag(packet, true);
			} catch (System.Security.Cryptography.CryptographicException ex) {
				throw new SshException(1038, SshException.Q(ex));
			}
		}

		/// <summary>
		/// Reads the prime and generator sent by the server. The exchange hash is SHA256 when the
		/// algorithm equals KexAlgorithms.r and SHA1 otherwise. The client value is built from
		/// CryptoProvider.D(bits / 8), so a 2048-bit prime gives 256, and it is then sent in
		/// message 32.
		/// </summary>
		protected internal void HandleDhGroupReply(SftpPacket packet)
		{
			dhPrime = new BigNumber(1, packet.W());
			dhGenerator = new BigNumber(1, packet.W());
			int bits = dhPrime.P();
			try {
				if (keyExchangeAlgorithm.Equals(KexAlgorithms.r)) {
					exchangeHashAlgorithm = CryptoProvider.E("SHA256");
				}
				else {
					exchangeHashAlgorithm = CryptoProvider.E("SHA1");
				}
			} catch (System.Security.Cryptography.CryptographicException ex) {
				string message = "Cannot set diffie-hellman group: " + SshException.Q(ex);
				throw new SshException(1034, message);
			}
			SendDhValue(new BigNumber(CryptoProvider.D((bits / 8))));
			LogInfo("Sending Diffie-Hellman group exchange init message. Server selected safe prime with order of " + bits + " bits.");
			packet = SshSessionBase.CreatePacket(32);
			packet.vi(dhRemoteValue.f());
			SendPacketWithFlag(packet, true);
		}

		/// <summary>
		/// Handles the server's reply, whose fields are read in order: host key blob, server
		/// ephemeral value, then signature. On the first exchange the host key must be accepted. On
		/// a renegotiation it must equal the original. Only then is the exchange hash computed, the
		/// signature verified and the keys derived.
		/// </summary>
		protected internal void VerifyDhReply(SftpPacket packet)
		{
			LogInfo("Verifying server's Diffie-Hellman key exchange response.");
			byte[] hostKeyBlob = packet.W();
			SetLocalHostKeyBlob(hostKeyBlob);
			byte[] caKeyBlob = IEngineBase.a;
			bool caVerified = false;
			string certSubject = "";
			string certIssuer = "";
			CertificateData key = null;
			// An RSA host certificate is unpacked by ParseSignedHostKey into the plain key, the CA
			// key and a verification result. X.509 keys also supply a subject and an issuer for
			// the authentication event.
			if (ByteBufferHelper.R(serverHostKeyAlgorithm, "ssh-rsa-cert-v01@openssh.com")) {
				Hashtable certInfo = ParseSignedHostKey(hostKeyBlob);
				key = new CertificateData(10, (byte[])certInfo["HostKey"], "", "");
				caKeyBlob = (byte[])certInfo["CAKey"];
				caVerified = ByteBufferHelper.R("true", (string)certInfo["Result"]);
			}
			else {
				if (SshSessionBase.IsX509Algorithm(serverHostKeyAlgorithm)) {
					key = new CertificateData(hostKeyBlob);
					certSubject = key.va();
					certIssuer = key.vO();
				}
				else {
					key = new CertificateData(10, hostKeyBlob, "", "");
				}
			}
			if (serverHostKey == null) {
				serverHostKey = key;
				bool[] accepted = new bool[1];
				accepted[0] = acceptAnyHostKey;
				// A trusted host key, when both qd() values exist, decides the starting verdict
				// and overrides acceptAnyHostKey in either direction.
				if (trustedHostKey != null) {
					Qs trustedInfo = trustedHostKey.qd();
					Qs serverInfo = serverHostKey.qd();
					if (trustedInfo != null && serverInfo != null) {
						accepted[0] = (trustedInfo.Equals(serverInfo));
					}
				}
				string fingerprint = serverHostKey.l(GetFingerprintHashAlgorithm());
				if (acceptedFingerprints != null && acceptedFingerprints.Length > 0) {
					string[] fingerprints = ByteBufferHelper.W(acceptedFingerprints, ",", true, false);
					if (fingerprints != null && fingerprints.Length > 0) {
						int i;
						// The loop guard stops at the first match, and each entry is compared with
						// the fingerprint in the configured hash.
						for (i = 0; !accepted[0] && i < fingerprints.Length; i++) {
							accepted[0] |= (ByteBufferHelper.R(fingerprint, fingerprints[i]));
						}
						// If no entry matches, fingerprints in SHA256, SHA1 and MD5 are tried as
						// well. The configured algorithm is skipped because it was already
						// compared, and the search stops at the first match.
						if (!accepted[0]) {
							string[] hashAlgorithms = new string[] {
								"SHA256",
								"SHA1",
								"MD5"
							};
							for (i = 0; i < hashAlgorithms.Length; i++) {
								if (ByteBufferHelper.R(hashAlgorithms[i], GetFingerprintHashAlgorithm())) {
									continue;
								}
								string otherFingerprint = serverHostKey.l(hashAlgorithms[i]);
								int j;
								for (j = 0; !accepted[0] && j < fingerprints.Length; j++) {
									accepted[0] |= (ByteBufferHelper.R(otherFingerprint, fingerprints[j]));
								}
								if (accepted[0]) {
									break;
								}
							}
						}
					}
				}
				// CA acceptance requires a certificate that passed ParseSignedHostKey's checks, a
				// non-empty CA blob and a configured caKey whose decoded blob matches under
				// ByteBufferHelper.n.
				if (!accepted[0] && caVerified != false && caKeyBlob.Length > 0 && !ByteBufferHelper.EW(caKey)) {
					if (ByteBufferHelper.n(caKeyBlob, ParseCertificateBlob(caKey, null))) accepted[0] = true;
				}
				// The host event sees the verdict so far in accepted[0] and may overwrite it. A
				// false value after the event rejects the connection with code 1030.
				OnServerAuthentication(hostKeyBlob, fingerprint, serverHostKeyAlgorithm, certSubject, certIssuer, "", accepted);
				if (!accepted[0]) {
					throw new SshException(1030, "Server's host key has been rejected by user.");
				}
			}
			else {
				// On renegotiation no trust checks or events run. The new key must equal the
				// stored one by qd(), and otherwise the exchange fails with code 1030.
				LogInfo("Verifying that server's host key matches original.");
				Qs newKeyInfo = key.qd();
				Qs originalKeyInfo = serverHostKey.qd();
				bool matches = false;
				if (newKeyInfo != null && originalKeyInfo != null) {
					matches = newKeyInfo.Equals(originalKeyInfo);
				}
				if (!matches) {
					throw new SshException(1030, "Server's host key was different during key renegotiation.");
				}
				LogInfo("Verified server's host key matched original.");
			}
			// ECDH replies carry the server public key as raw bytes, and DH replies carry it as a
			// positive big integer.
			if (KexAlgorithms.y(keyExchangeAlgorithm)) {
				ReceiveBytes(packet.W());
			}
			else {
				ReceiveMpInt(new BigNumber(1, packet.W()));
			}
			byte[] signature = packet.W();
			ComputeExchangeHash();
			// For an RSA certificate host key, the exchange signature is checked as plain ssh-rsa.
			string signatureAlgorithm = serverHostKeyAlgorithm.Equals("ssh-rsa-cert-v01@openssh.com") ? "ssh-rsa" : serverHostKeyAlgorithm;
			if (!VerifySignature(serverHostKey, signatureAlgorithm, signature, GetExchangeHash())) {
				throw new SshException(1031, "Cannot verify server host key.");
			}
			LogInfo("Diffie-Hellman key exchange complete. Calculating key sets.");
			DeriveKeys();
			// When sendLocalKeysAfterRemote is false, the client's new-keys message is sent right
			// after key derivation.
			if (!sendLocalKeysAfterRemote) {
				OnNewKeysReceived();
			}
		}

		/// <summary>
		/// Sends message 21 and switches outgoing traffic to the client-to-server cipher, MAC, keys
		/// and compression.
		/// </summary>
		protected internal override void OnNewKeysReceived()
		{
			LogInfo("Sending new key packet to server. Setting client keys.");
			SendPacketWithFlag(SshSessionBase.CreatePacket(21), true);
			SetupEncryption(clientCipherName, ivClientToServer, encryptionKeyClientToServer, clientMacName, integrityKeyClientToServer, clientCompressionName);
		}

		/// <summary>
		/// Switches incoming traffic to the server-to-client cipher, MAC, keys and compression.
		/// </summary>
		protected internal override void OnNewKeysSent()
		{
			LogInfo("Received new key packet from server. Setting server keys.");
			SetupDecryption(serverCipherName, ivServerToClient, encryptionKeyServerToClient, serverMacName, integrityKeyServerToClient, serverCompressionName);
		}

		/// <summary>
		/// Picks the publickey signature algorithm from pubKeyAuthSigAlgorithms and the local key
		/// type: 1 pairs with ssh-rsa, 2 with ssh-dss, 3 with the ECDSA names and 4 with ssh-ed448
		/// or ssh-ed25519. Entries are checked in list order, and the first entry that fits the key
		/// type wins. When the list passes ByteBufferHelper.EW, the name checks are bypassed and
		/// only the key type decides.
		/// </summary>
		private string SelectSigningAlgorithm()
		{
			string separator = ",";
			string list = separator;
			if (pubKeyAuthSigAlgorithms != null) {
				// A comma is always appended, so a null setting still yields a list for the loop
				// to scan.
				list = pubKeyAuthSigAlgorithms + list;
			}
			string[] algorithms = ByteBufferHelper.W(list, ",", true, true);
			int i;
			for (i = 0; i < algorithms.Length; i++) {
				string name = algorithms[i].Trim();
				if ((ByteBufferHelper.EW(pubKeyAuthSigAlgorithms) || ByteBufferHelper.R(name, "ssh-rsa")) && GetCertificateKeyType() == 1) {
					return "ssh-rsa";
				}
				if ((ByteBufferHelper.EW(pubKeyAuthSigAlgorithms) || ByteBufferHelper.R(name, "ssh-dss")) && GetCertificateKeyType() == 2) {
					return "ssh-dss";
				}
				if ((ByteBufferHelper.EW(pubKeyAuthSigAlgorithms) || ByteBufferHelper.R(name, "ecdsa-sha2-nistp256") || ByteBufferHelper.R(name, "ecdsa-sha2-nistp384") || ByteBufferHelper.R(name, "ecdsa-sha2-nistp521")) && GetCertificateKeyType() == 3) {
					// For ECDSA the returned name is the leading field of the key's own public
					// blob, read by reader.Q(), so the curve comes from the key and not from the
					// list.
					byte[] blob = GetPublicKeyBlob(GetLocalCertificate());
					SftpPacket reader = new SftpPacket(blob);
					return reader.Q();
				}
				if ((ByteBufferHelper.EW(pubKeyAuthSigAlgorithms) || ByteBufferHelper.R(name, "ssh-ed448")) && GetCertificateKeyType() == 4) {
					return "ssh-ed448";
				}
				if ((ByteBufferHelper.EW(pubKeyAuthSigAlgorithms) || ByteBufferHelper.R(name, "ssh-ed25519")) && GetCertificateKeyType() == 4) {
					return "ssh-ed25519";
				}
				// The X.509 names are returned only when they are listed explicitly and the local
				// certificate's qS() check is false.
				if (ByteBufferHelper.R(name, "x509v3-sign-rsa") && GetCertificateKeyType() == 1 && !GetLocalCertificate().qS()) {
					return "x509v3-sign-rsa";
				}
				if (ByteBufferHelper.R(name, "x509v3-sign-dss") && GetCertificateKeyType() == 2 && !GetLocalCertificate().qS()) {
					return "x509v3-sign-dss";
				}
			}
			// No match ends authentication with code 1032. The message names the configured list
			// when one was given.
			string message;
			if (ByteBufferHelper.EW(pubKeyAuthSigAlgorithms)) {
				message = "Can not find a valid client signing algorithm.";
				throw new SshException(1032, message);
			}
			message = "The client signing algorithm is not available: " + pubKeyAuthSigAlgorithms;
			throw new SshException(1032, message);
		}

		/// <summary>
		/// Authenticates the user after requesting the ssh-userauth service. Each pass of the main
		/// loop tries one method in priority order: custom, publickey, GSS-API with MIC, password,
		/// then keyboard-interactive. A failure reply refreshes the method list. The loop ends only
		/// on success message 52 or by an exception.
		/// </summary>
		protected internal void AuthenticateUser(string service)
		{
			RequestService("ssh-userauth");
			LogInfo("Authenticating user for service \"" + service + "\".");
			SftpPacket request = SshSessionBase.CreatePacket(50);
			request.D(userName, "UTF-8");
			request.D(service, "US-ASCII");
			if (useNone) {
				request.D("none", "US-ASCII");
			}
			else {
				request.vB("");
				request.x(false);
			}
			LogInfo("Requesting user's authentication mechanism list from SSH host.");
			// The first request waits for success (52) or failure (51). On immediate success, no
			// method is tried at all.
			SftpPacket reply = SendAndWait(request, new byte[] {52,51});
			string methods = "";
			if (SshSessionBase.GetMessageType(reply) != 52) {
				methods = reply.Q();
			}
			// Indexes 2, 3, 4 and 5 mark password, publickey, keyboard-interactive and GSS-API as
			// tried. Index 0 is set at the start.
			bool[] attempted = new bool[7];
			attempted[0] = true;
			IntPtr pageantWindow = IntPtr.Zero;
			if (pageantAuthMode != 0) {
				// The Pageant window is looked up once per authentication. Finding it makes
				// publickey eligible even without a local key.
				pageantWindow = FindWindow("Pageant", "Pageant");
			}
			while (SshSessionBase.GetMessageType(reply) != 52) {
				string[] available = ByteBufferHelper.j(methods, ",");
				string methodName = "Anonymous";
				{
					request = SshSessionBase.CreatePacket(50);
					request.D(userName, "UTF-8");
					request.D(service, "US-ASCII");
					// In custom mode, each server reply is Base64-encoded for OnCustomAuth, and
					// the handler's Base64 text in authPacket[0] is decoded and sent back. This
					// repeats until a success or failure reply arrives.
					if (GetAuthMode() == 6) {
						LogInfo("Attempting custom authentication.");
						while (true) {
							string[] authPacket = new string[] {EncodeBase64(reply.m())};
							OnCustomAuth(authPacket);
							request = new SftpPacket();
							request.vq(0);
							request.m(0);
							request.W(DecodeFromBase64(authPacket[0]));
							reply = SendAndWait(request, IEngineBase.a);
							if (SshSessionBase.GetMessageType(reply) == 52 || SshSessionBase.GetMessageType(reply) == 51) {
								break;
							}
						}
					}
					else {
						// Publickey needs the server to offer it, a key source (local key, Pageant
						// mode 2 or a Pageant window) and no earlier attempt when
						// doNotRepeatAuthMethods is set.
						if (ByteBufferHelper.w(available, "publickey") && (GetCertificateKeyType() != 0 || pageantAuthMode == 2 || pageantWindow != IntPtr.Zero) && !attempted[3]) {
							methodName = "Public key";
							LogInfo("Attempting public key authentication.");
							if (pageantAuthMode == 2 || (GetCertificateKeyType() == 0 && pageantWindow != IntPtr.Zero)) {
								LogInfo("PageantAuth is enabled, attempting Pageant authentication.");
								try {
									AuthenticateWithPageant(service, ref reply);
									LogInfo("Pageant authentication succeeded.");
								} catch (Exception ex) {
									LogInfo("Pageant authentication falied: " + ex.Message);
									// In mode 2 the Pageant error ends authentication. In mode 1
									// publickey is marked as tried and the loop restarts with the
									// same method list.
									if (pageantAuthMode == 2) {
										throw ex;
									} else if (pageantAuthMode == 1) {
										attempted[3] = true;
										continue;
									}
								}
							}
							else {
								byte[] keyBlob = IEngineBase.a;
								string signatureAlgorithm = "";
								int keyType = 0;
								string hashAlgorithm = "";
								SigningContext signer = null;
								// The local certificate is used directly when present and its qO()
								// check holds. Key type and curve choose the algorithm: ECDSA
								// curves 0, 1 and 2 pair with SHA256, SHA384 and SHA512, and
								// Edwards curves 3 and 4 pair with ed25519 and ed448. Any error
								// disposes the signer, so the signedCert or SelectSigningAlgorithm
								// path runs instead.
								if (GetLocalCertificate() != null && GetLocalCertificate().qO()) {
									try {
										signer = new SigningContext(null, zs);
										signer.b(GetLocalCertificate());
										keyType = GetLocalCertificate().vZ();
										if (keyType == 1) {
											signatureAlgorithm = "ssh-rsa";
										}
										else {
											if (keyType == 2) {
												signatureAlgorithm = "ssh-dss";
											}
											else {
												if (keyType == 3) {
													int curve = ((CngKeyData)KeyConverter.X(GetLocalCertificate())).B;
													if (curve == 0) {
														hashAlgorithm = "SHA256";
														signatureAlgorithm = "ecdsa-sha2-nistp256";
													}
													else {
														if (curve == 1) {
															hashAlgorithm = "SHA384";
															signatureAlgorithm = "ecdsa-sha2-nistp384";
														}
														else {
															if (curve == 2) {
																hashAlgorithm = "SHA512";
																signatureAlgorithm = "ecdsa-sha2-nistp521";
															}
														}
													}
												}
												else {
													if (keyType == 4) {
														int curve = ((CngKeyData)KeyConverter.y(GetLocalCertificate())).B;
														if (curve == 3) {
															signatureAlgorithm = "ssh-ed25519";
														}
														else {
															if (curve == 4) {
																signatureAlgorithm = "ssh-ed448";
															}
														}
													}
												}
											}
										}
										keyBlob = GetPublicKeyBlob(GetLocalCertificate());
									} catch(Exception) {
										if (signer.t()) signer.r();
										signer.m();
										signer = null;
									}
								}
								if (signer == null) {
									// The signedCert text supplies both the key blob and the
									// algorithm name from its first part. A parse failure is only
									// logged, and the request is still sent.
									if (!ByteBufferHelper.EW(signedCert)) {
										string[] certAlgorithm = new string[1];
										keyBlob = ParseCertificateBlob(signedCert, certAlgorithm);
										signatureAlgorithm = certAlgorithm[0];
										if (keyBlob.Length == 0) LogInfo("Failed to parse 'SignedSSHCert': \"" + signedCert + "\".");
									}
									else {
										signatureAlgorithm = SelectSigningAlgorithm();
										keyBlob = GetSignatureKeyBlob(signatureAlgorithm);
									}
								}
								// The first publickey request carries a false flag and no
								// signature. Reply 60 means the server would accept this key, and
								// only then is the signed request built.
								request.D("publickey", "US-ASCII");
								request.x(false);
								request.vB(signatureAlgorithm);
								request.vi(keyBlob);
								reply = SendAndWait(request, new byte[] {60,51,52});
								if (SshSessionBase.GetMessageType(reply) == 60) {
									request = SshSessionBase.CreatePacket(50);
									request.D(userName, "UTF-8");
									request.D(service, "US-ASCII");
									request.D("publickey", "US-ASCII");
									request.x(true);
									request.vB(signatureAlgorithm);
									request.vi(keyBlob);
									// The data to sign is the session id followed by request.d(5),
									// the same layout AuthenticateWithPageant signs.
									SftpPacket signedData = new SftpPacket();
									signedData.vi(GetSessionId());
									signedData.W(request.d(5));
									if (signer != null) {
										try {
											if (keyType == 1) {
												signer.t(6);
												signer.X(signedData.m());
											}
											else {
												if (keyType == 3) {
													System.Security.Cryptography.HashAlgorithm hash = CryptoProvider.E(hashAlgorithm);
													byte[] digest = hash.ComputeHash(signedData.m());
													signer.t(0x1041);
													signer.X(digest);
												}
											}
											signer.u();
											byte[] signature = signer.I();
											// An ECDSA signature from the signer is cut into two
											// equal halves, for example 64 bytes into 32 and 32.
											// Each half is passed through CryptoProvider.N and
											// written as a separate field, giving the two-integer
											// blob SSH uses for ECDSA.
											if (keyType == 3) {
												signedData = new SftpPacket();
												int half = signature.Length / 2;
												{
													signedData.vi(CryptoProvider.N(ByteBufferHelper.T(signature, 0, half)));
													signedData.vi(CryptoProvider.N(ByteBufferHelper.T(signature, half, half)));
													signature = signedData.m();
												}
											}
											// The length prefix covers the name and the signature
											// plus their two 4-byte length fields. For example,
											// "ssh-rsa" (7) with a 256-byte signature gives 271.
											request.vq(signatureAlgorithm.Length + signature.Length + 8);
											request.vB(signatureAlgorithm);
											request.vi(signature);
										} finally {
											// The signer is released whether signing succeeds or
											// throws.
											if (signer.t()) signer.r();
											signer.m();
											signer = null;
										}
									}
									else WriteSignature(request, signedData.m(), signatureAlgorithm);
									reply = SendAndWait(request, new byte[] {52,51});
									if (SshSessionBase.GetMessageType(reply) == 51 && allowRejectedSignature) {
										reply = SshSessionBase.CreatePacket(52);
									}
								}
							}
							if (doNotRepeatAuthMethods) {
								attempted[3] = true;
							}
						}
						else {
							// GSS-API runs only when IEngineBase.zn holds, the server offers
							// gssapi-with-mic and authMode is 5. The request lists one OID for
							// each mechanism that KexAlgorithms.G derives from gssapiMechanisms.
							if (((IEngineBase.zn && ByteBufferHelper.w(available, "gssapi-with-mic") && GetAuthMode() == 5)) && !attempted[5]) {
								methodName = "GSS-API with MIC";
								LogInfo("Attempting GSS-API with MIC authentication.");
								request.D("gssapi-with-mic", "US-ASCII");
								GssapiContext context = new GssapiContext();
								try {
									string[] mechanisms = KexAlgorithms.G(GetLocalIdentification());
									request.vq(mechanisms.Length);
									int i;
									for (i = 0; i < mechanisms.Length; i++) {
										GssapiOid oid = new GssapiOid();
										oid.vv(mechanisms[i]);
										request.vi(oid.fq());
									}
									reply = SendAndWait(request, new byte[] {60,51});
									if (SshSessionBase.GetMessageType(reply) == 60) {
										bool useKerberos = true;
										string realm = kerberosRealm;
										context.l(KexAlgorithms.s(reply.W()));
										useKerberos = context.s();
										bool hasPassword = (! String.ReferenceEquals(this.GetMacAlgorithms(), null) && this.GetMacAlgorithms().Length > 0);
										// The default realm is looked up only for Kerberos with no
										// configured realm, and only when iC() is empty or a
										// password is set.
										if (useKerberos && (String.ReferenceEquals(realm, null) || realm.Length == 0) && (String.ReferenceEquals(iC(), null) || iC().Length == 0 || hasPassword)) {
											LogInfo("Looking up default Kerberos Realm.");
											realm = context.X(null);
										}
										if (!String.ReferenceEquals(realm, null) && realm.Length > 0) {
											LogInfo("Using Kerberos Realm '" + realm + "'.");
										}
										if (hasPassword) {
											// With a password, explicit credentials are used, and
											// Kerberos appends @realm to the user name.
											context.w(GetUserName() + (useKerberos ? "@" + realm : ""), null, this.GetMacAlgorithms());
										}
										string principal = iC();
										if (useKerberos && (String.ReferenceEquals(principal, null) || principal.Length == 0)) {
											// Without an iC() value, the service principal is
											// built as host/ followed by
											// base.GetLocalIdentification() and @realm.
											principal = "host/" + base.GetLocalIdentification() + "@" + realm;
										}
										if (useKerberos) {
											LogInfo("Acquiring client Kerberos credentials with service principal '" + principal + "'.");
										}
										// The MIC covers the session id, message number 50, the
										// user, the service and the method name, all written
										// before any tokens are exchanged.
										SftpPacket micData = new SftpPacket();
										micData.vi(GetSessionId());
										micData.k(50);
										micData.D(userName, "UTF-8");
										micData.D(service, "US-ASCII");
										micData.vB("gssapi-with-mic");
										context.y(principal, false);
										byte[] serverToken = null;
										byte[] clientToken = null;
										bool continueNeeded = true;
										// Tokens go back and forth in message 61 while the context
										// reports that more are needed. Any other reply breaks the
										// loop, and the code then goes on to send the MIC.
										while (continueNeeded) {
											LogInfo("Calling InitializeSecurityContext." + (serverToken != null ? " Server Token has " + serverToken.Length + " bytes." : ""));
											continueNeeded = context.s(principal, kerberosDelegation, false, serverToken, out clientToken);
											if (continueNeeded) {
												request = SshSessionBase.CreatePacket(61);
												request.vi(clientToken);
												reply = SendAndWait(request, new byte[] {61,51});
												if (SshSessionBase.GetMessageType(reply) != 61) {
													LogInfo("GSSAPI-WITH-MIC authentication failed - invalid server response");
													break;
												}
												serverToken = reply.W();
											}
										}
										// A final client token produced when the loop ends is sent
										// without waiting for a reply.
										if (clientToken != null && clientToken.Length > 0) {
											request = SshSessionBase.CreatePacket(61);
											request.vi(clientToken);
											SendPacket(request);
										}
										LogInfo("Authenticating with username '" + context.G() + "'.");
										LogInfo("Signing GSSAPI MIC packet.");
										byte[] mic = context.c(micData.m());
										request = SshSessionBase.CreatePacket(66);
										request.vi(mic);
										reply = SendAndWait(request, new byte[] {52,51,64});
									}
								} finally {
									// The security context is released whether the exchange
									// succeeds or throws.
									context.m();
								}
								if (doNotRepeatAuthMethods) {
									attempted[5] = true;
								}
							}
							else {
								if (ByteBufferHelper.w(available, "password") && (password != null && password.Length > 0) && !attempted[2]) {
									methodName = "Password";
									LogInfo("Attempting password authentication.");
									request.D("password", "US-ASCII");
									request.x(false);
									request.D(password, "UTF-8");
									reply = SendAndWait(request, new byte[] {52,51,60});
									// Reply 60 means the server asks for a new password. It is
									// requested through OnKeyboardInteractive and sent with the
									// old one, and a null answer becomes an empty string. The
									// stored password changes only if the server does not answer
									// with failure 51.
									if (SshSessionBase.GetMessageType(reply) == 60) {
										LogInfo("SSHHost has requested that the user change their password.");
										string[] newPassword = new string[] {""};
										OnKeyboardInteractive("", "Please enter a new password.", "New password: ", newPassword, true);
										if (newPassword[0] == null) {
											newPassword[0] = "";
										}
										LogInfo("Requesting new user password.");
										request = SshSessionBase.CreatePacket(50);
										request.D(userName, "UTF-8");
										request.D(service, "US-ASCII");
										request.D("password", "US-ASCII");
										request.x(true);
										request.D(password, "UTF-8");
										request.D(newPassword[0], "UTF-8");
										reply = SendAndWait(request, new byte[] {52,51});
										if (SshSessionBase.GetMessageType(reply) != 51) {
											password = newPassword[0];
										}
									}
									if (doNotRepeatAuthMethods) {
										attempted[2] = true;
									}
								}
								else {
									if (ByteBufferHelper.w(available, "keyboard-interactive") && !attempted[4]) {
										methodName = "Keyboard-Interactive";
										LogInfo("Attempting keyboard-interactive authentication.");
										request.D("keyboard-interactive", "US-ASCII");
										request.vB("");
										request.vB("");
										reply = SendAndWait(request, new byte[] {52,60,51});
										// Each info request (60) gives a name, an instruction, a
										// discarded third string and a prompt count. With zero
										// prompts the event still fires once, and the reply
										// carries a count of 0.
										while (SshSessionBase.GetMessageType(reply) == 60) {
											string name = reply.Q();
											string instruction = reply.Q();
											reply.Q();
											int promptCount = reply.E();
											string[] response = new string[] {""};
											request = SshSessionBase.CreatePacket(61);
											request.vq(promptCount);
											if (promptCount == 0) {
												OnKeyboardInteractive(name, instruction, "", response, false);
											} else {
												for (int i = 0; i < promptCount; i++) {
													string prompt = reply.Q();
													bool echo = reply.u();
													// A matching prompt is prefilled with the stored
													// password, and the host may still replace it. The
													// response is cleared after each prompt so that an
													// answer never carries over to the next one.
													if (PatternMatcher.o(prompt.ToLower().Trim(), passwordPrompt.ToLower())) {
														response[0] = password;
													}
													OnKeyboardInteractive(name, instruction, prompt, response, echo);
													if (response[0] == null) {
														response[0] = "";
													}
													request.vB(response[0]);
													response[0] = "";
												}
											}
											reply = SendAndWait(request, new byte[] {52,60,51});
										}
										if (doNotRepeatAuthMethods) {
											attempted[4] = true;
										}
									}
									else {
										// None of the offered methods is usable with the current
										// settings, so authentication stops with code 1032 and
										// lists what the server offers.
										string message = "Cannot authenticate with provided credentials. The following authentication methods are available for this user: " + methods + ".";
										throw new SshException(1032, message);
									}
								}
							}
						}
					}
				}
				// On failure 51 the method list is refreshed. A partial success continues the loop
				// with the new list. A full failure either falls back to keyboard-interactive or
				// throws code 1032.
				if (SshSessionBase.GetMessageType(reply) == 51) {
					methods = reply.Q();
					bool partialSuccess = reply.u();
					if (!partialSuccess) {
						if (fallbackKeyboardAuth && ByteBufferHelper.w(available, "keyboard-interactive") && !attempted[4]) {
							LogInfo(methodName + " authentication failed. Attemping keyboard-interactive authentication.");
							continue;
						}
						string message = methodName + " authentication failed. The following authentication methods are available for this user: " + methods + ".";
						throw new SshException(1032, message);
					}
				}
				LogInfo(methodName + " authentication succeeded.");
			}
			if (serverCompressionName.Equals("zlib@openssh.com")) ResetCompression();
			LogInfo("Successfully authenticated user for service \"" + service + "\".");
			acceptChannelOpen = true;
		}

		/// <summary>
		/// Sends a pty-req channel request and waits for success (99) or failure (100), throwing
		/// code 1033 on failure. Only one unit pair is filled in: 80 by 24 characters is sent as
		/// 80, 24, 0, 0, and 640 by 480 pixels as 0, 0, 640, 480.
		/// </summary>
		protected internal void OpenPtyChannel(ISubsystemHandler channel, string terminalType, int width, int height, bool inPixels, string modes)
		{
			int channelId = channel.j();
			LogInfo("Attempting to open " + terminalType + " terminal for channel [" + channelId + "].");
			SftpPacket request = SshSessionBase.CreatePacket(98);
			request.vq(channel.mm());
			request.vB("pty-req");
			request.x(true);
			request.vB(terminalType);
			request.vq(inPixels ? 0 : width);
			request.vq(inPixels ? 0 : height);
			request.vq(inPixels ? width : 0);
			request.vq(inPixels ? height : 0);
			request.vi(ByteBufferHelper.EQ(modes));
			SftpPacket reply = SendAndWait(request, new byte[] {99,100});
			if (SshSessionBase.GetMessageType(reply) == 100) {
				string message = "Could not open " + terminalType + " terminal for channel [" + channelId + "].";
				throw new SshException(1033, message);
			}
			LogInfo("Successfully opened " + terminalType + " terminal for channel [" + channelId + "].");
		}

		/// <summary>
		/// Sends window-change with the same size layout as OpenPtyChannel. It requests no reply,
		/// so it returns without waiting.
		/// </summary>
		protected internal void ResizeTerminal(ISubsystemHandler channel, int width, int height, bool inPixels)
		{
			int channelId = channel.j();
			LogInfo("Attempting to update terminal size for channel [" + channelId + "].");
			SftpPacket request = SshSessionBase.CreatePacket(98);
			request.vq(channel.mm());
			request.vB("window-change");
			request.x(false);
			request.vq(inPixels ? 0 : width);
			request.vq(inPixels ? 0 : height);
			request.vq(inPixels ? width : 0);
			request.vq(inPixels ? height : 0);
			SendPacket(request);
			LogInfo("Successfully update terminal size for channel [" + channelId + "].");
		}

		/// <summary>
		/// Starts a shell, exec or subsystem request. For "subsystem" with parameter "sftp", the
		/// log text becomes "sftp subsystem". The parameter is written with the encoding from
		/// IEngineBase.E(), and failure reply 100 throws code 1033.
		/// </summary>
		protected internal void StartChannelService(ISubsystemHandler channel, string service, string parameter)
		{
			string description = "";
			if (ByteBufferHelper.R(service, "subsystem") && parameter != null && parameter.Length > 0) {
				description = description + parameter + " ";
			}
			description += service;
			int channelId = channel.j();
			LogInfo("Attempting to start service \"" + description + "\" on channel [" + channelId + "].");
			SftpPacket request = SshSessionBase.CreatePacket(98);
			request.vq(channel.mm());
			request.vB(service);
			request.x(true);
			if (parameter != null && parameter.Length > 0) {
				request.D(parameter, ((IEngineBase)this).E());
			}
			SftpPacket reply = SendAndWait(request, new byte[] {99,100});
			if (SshSessionBase.GetMessageType(reply) == 100) {
				string message = "Channel request failed: could not start \"" + description + "\".";
				throw new SshException(1033, message);
			}
			LogInfo("Successfully started service \"" + description + "\" on channel [" + channelId + "].");
		}

		/// <summary>
		/// Until keyExchangeState is 4, every packet goes to ProcessKeyExchangePacket. After that,
		/// a banner (53) is logged and message 64 is raised as error 1032, prefixed with the two
		/// numbers read from it.
		/// </summary>
		protected internal override bool ProcessPacket(SftpPacket packet)
		{
			if (keyExchangeState != 4) {
				return ProcessKeyExchangePacket(packet);
			}
			switch (SshSessionBase.GetMessageType(packet)) {
			case 53:
				LogInfo("Userauth banner: " + packet.vd("UTF-8"));
				break;
			case 64:
				string message = "(" + packet.E() + "." + packet.E() + ") " + packet.vd("UTF-8");
				OnError(1032, message);
				break;
			default:
				return base.ProcessPacket(packet);
			}
			return true;
		}

		/// <summary>
		/// Parses certificate text of three space-separated parts. The first part goes to
		/// algorithm[0] when a slot is given, and the second is converted by ByteBufferHelper.Q.
		/// Any other part count or any exception returns IEngineBase.a.
		/// </summary>
		protected internal byte[] ParseCertificateBlob(string certificate, string[] algorithm)
		{
			try {
				if (ByteBufferHelper.EW(certificate))
					return IEngineBase.a;
				string[] parts = ByteBufferHelper.W(certificate, " ", true, false);
				if (parts.Length != 3)
					return IEngineBase.a;
				if (algorithm != null && algorithm.Length > 0)
					algorithm[0] = parts[0];
				return ByteBufferHelper.Q(parts[1]);
			} catch (Exception) {
				return IEngineBase.a;
			}
		}

		/// <summary>
		/// Runs two request and reply rounds with Pageant through a 0x2000-byte named section. The
		/// client writes a request, sends the section name with WM_COPYDATA (74), and reads
		/// Pageant's answer from the same section. The first round lists keys and probes each with
		/// the server. The second round has the chosen key sign the data. Handles and views are
		/// released in finally blocks.
		/// </summary>
		private void AuthenticateWithPageant(string service, ref SftpPacket reply)
		{
			string keyAlgorithm = "";
			byte[] keyBlob = null;
			byte[] publicKeyBlob = null;
			IntPtr mapping = IntPtr.Zero;
			IntPtr readView = IntPtr.Zero;
			IntPtr pageantWindow = FindWindow("Pageant", "Pageant");
			if (pageantWindow == IntPtr.Zero) {
				throw new SshException("Pageant is not running");
			}
			string mappingName;
			IntPtr writeView;
			CopyDataStruct copyData;
			int i;
			try {
				mappingName = Path.GetRandomFileName();
				// A handle of -1 asks for a section backed by the paging file. The random name is
				// what Pageant uses to open it.
				mapping = CreateFileMapping(new IntPtr(-1), 0, 0x00000004, 0, 0x2000, mappingName);
				if (mapping == IntPtr.Zero) {
					throw new SshException("Failed to CreateFileMapping.");
				}
				writeView = IntPtr.Zero;
				try {
					writeView = MapViewOfFile(mapping, 0x0002, 0, 0, 0x2000);
					if (writeView == IntPtr.Zero) {
						throw new SshException("Failed to MapViewOfFile for hWrite.");
					}
					// The header holds a 4-byte big-endian length followed by a request code byte,
					// 11 in the first round.
					Marshal.WriteInt32(writeView, 0, IPAddress.NetworkToHostOrder(8188));
					Marshal.WriteByte(writeView, 4, 11);
				} finally {
					if (writeView != IntPtr.Zero) {
						UnmapViewOfFile(writeView);
						writeView = IntPtr.Zero;
					}
				}
				copyData = new CopyDataStruct();
				// The constant is placed in dwData. On 32-bit processes it goes through an
				// unchecked int conversion so that it fits a 4-byte IntPtr.
				if (IntPtr.Size == 4)
					copyData.Q = new IntPtr(unchecked((int)0x804E50BA));
				else
					copyData.Q = new IntPtr(0x804E50BAL);
				// The length counts the terminating NUL of the ANSI name.
				copyData.O = mappingName.Length + 1;
				try {
					copyData.V = Marshal.StringToCoTaskMemAnsi(mappingName);
					SendMessage(pageantWindow, 74, IntPtr.Zero, ref copyData);
				} finally {
					if (copyData.V != IntPtr.Zero) {
						Marshal.FreeCoTaskMem(copyData.V);
						copyData.V = IntPtr.Zero;
					}
				}
				readView = MapViewOfFile(mapping, 0x0004, 0, 0, 0x2000);
				if (readView == IntPtr.Zero) {
					throw new SshException("Failed to MapViewOfFile for hRead.");
				}
				// Byte 4 of the answer must be 12. Next come a big-endian key count at offset 5
				// and the entries from offset 9. HostToNetworkOrder reverses the bytes on
				// little-endian hosts, so the values decode correctly.
				if (Marshal.ReadByte(readView, 4) != 12) {
					throw new SshException("No response from Pageant. Verify this application and Pageant are running under the same user account.");
				}
				int keyCount = IPAddress.HostToNetworkOrder(Marshal.ReadInt32(readView, 5));
				if (keyCount == 0) {
					throw new SshException("No keys are available from Pageant.");
				}
				// Each entry is a length-prefixed key blob followed by a length-prefixed comment.
				// For a 51-byte blob, the comment length is at 9+4+51 = 64.
				int offset = 9;
				for (i = 0; i < keyCount; i++) {
					int blobLength = IPAddress.HostToNetworkOrder(Marshal.ReadInt32(readView, offset));
					offset += 4;
					keyBlob = new byte[blobLength];
					for (int j = 0; j < blobLength; j++) {
						keyBlob[j] = Marshal.ReadByte(readView, offset + j);
					}
					offset += blobLength;
					int commentLength = IPAddress.HostToNetworkOrder(Marshal.ReadInt32(readView, offset));
					offset += 4;
					offset += commentLength;
					SftpPacket query = new SftpPacket(keyBlob);
					keyAlgorithm = query.Q();
					CertificateData agentKey = new CertificateData(99, keyBlob, "", "");
					publicKeyBlob = GetPublicKeyBlob(agentKey);
					query = SshSessionBase.CreatePacket(50);
					query.D(userName, "UTF-8");
					query.D(service, "US-ASCII");
					query.D("publickey", "US-ASCII");
					query.x(false);
					query.vB(keyAlgorithm);
					query.vi(publicKeyBlob);
					// Each key is probed with an unsigned publickey request, and the first one
					// answered with 60 is kept in keyBlob and publicKeyBlob.
					reply = SendAndWait(query, new byte[] {60,51,52});
					if (SshSessionBase.GetMessageType(reply) == 60)
						break;
				}
			} finally {
				if (readView != IntPtr.Zero) {
					UnmapViewOfFile(readView);
					readView = IntPtr.Zero;
				}
				if (mapping != IntPtr.Zero) {
					CloseHandle(mapping);
					mapping = IntPtr.Zero;
				}
			}
			// reply holds the answer to the last probe, so any value other than 60 means no
			// Pageant key was accepted.
			if (reply != null && SshSessionBase.GetMessageType(reply) == 60) {
				SftpPacket request = SshSessionBase.CreatePacket(50);
				request.D(userName, "UTF-8");
				request.D(service, "US-ASCII");
				request.D("publickey", "US-ASCII");
				request.x(true);
				request.vB(keyAlgorithm);
				request.vi(publicKeyBlob);
				SftpPacket signedData = new SftpPacket();
				signedData.vi(GetSessionId());
				signedData.W(request.d(5));
				byte[] dataToSign = signedData.m();
				try {
					mappingName = Path.GetRandomFileName();
					mapping = CreateFileMapping(new IntPtr(-1), 0, 0x00000004, 0, 0x2000, mappingName);
					if (mapping == IntPtr.Zero) {
						throw new SshException("Failed to CreateFileMapping.");
					}
					writeView = IntPtr.Zero;
					try {
						writeView = MapViewOfFile(mapping, 0x0002, 0, 0, 0x2000);
						if (writeView == IntPtr.Zero) {
							throw new SshException("Failed to MapViewOfFile for hWrite.");
						}
						// The sign request uses code 13 and holds the key blob and the data to
						// sign, each with a 4-byte length. With a 51-byte blob, the data length
						// sits at offset 60 and the data starts at 64.
						Marshal.WriteInt32(writeView, 0, IPAddress.NetworkToHostOrder(8188));
						Marshal.WriteByte(writeView, 4, 13);
						Marshal.WriteInt32(writeView, 5, IPAddress.NetworkToHostOrder(keyBlob.Length));
						for (i = 0; i < keyBlob.Length; i++) {
							Marshal.WriteByte(writeView, 9 + i, keyBlob[i]);
						}
						Marshal.WriteInt32(writeView, 9 + keyBlob.Length, IPAddress.NetworkToHostOrder(dataToSign.Length));
						for (i = 0; i < dataToSign.Length; i++) {
							Marshal.WriteByte(writeView, 13 + keyBlob.Length + i, dataToSign[i]);
						}
					} finally {
						if (writeView != IntPtr.Zero) {
							UnmapViewOfFile(writeView);
							writeView = IntPtr.Zero;
						}
					}
					copyData = new CopyDataStruct();
					if (IntPtr.Size == 4)
						copyData.Q = new IntPtr(unchecked((int)0x804E50BA));
					else
						copyData.Q = new IntPtr(0x804E50BAL);
					copyData.O = mappingName.Length + 1;
					try {
						copyData.V = Marshal.StringToCoTaskMemAnsi(mappingName);
						SendMessage(pageantWindow, 74, IntPtr.Zero, ref copyData);
					} finally {
						if (copyData.V != IntPtr.Zero) {
							Marshal.FreeCoTaskMem(copyData.V);
							copyData.V = IntPtr.Zero;
						}
					}
					readView = MapViewOfFile(mapping, 0x0004, 0, 0, 0x2000);
					if (readView == IntPtr.Zero) {
						throw new SshException("Failed to MapViewOfFile for hRead.");
					}
					// The reply code must be 14. The signature length is at offset 5 and the bytes
					// start at 9, and the signature is appended to the signed publickey request.
					if (Marshal.ReadByte(readView, 4) != 14) {
						throw new SshException("No response from Pageant. Verify this application and Pageant are running under the same user account.");
					}
					int signatureLength = IPAddress.HostToNetworkOrder(Marshal.ReadInt32(readView, 5));
					byte[] signature = new byte[signatureLength];
					for (int j = 0; j < signatureLength; j++) {
						signature[j] = Marshal.ReadByte(readView, 9 + j);
					}
					request.vi(signature);
					reply = SendAndWait(request, new byte[] {52,51});
					if (SshSessionBase.GetMessageType(reply) != 52) {
						throw new SshException("Sign get response SSH_MSG_USERAUTH_FAILURE.");
					}
				} finally {
					if (readView != IntPtr.Zero) {
						UnmapViewOfFile(readView);
						readView = IntPtr.Zero;
					}
					if (mapping != IntPtr.Zero) {
						CloseHandle(mapping);
						mapping = IntPtr.Zero;
					}
				}
			}
			else throw new SshException("Pageant does not contain the required key.");
		}

		/// <summary>
		/// Used only in ParseSignedHostKey's expiry log line. It offsets the epoch by the given
		/// seconds and formats the result.
		/// </summary>
		private string FormatUnixTime(long seconds)
		{
			DateFormatter date = new DateFormatter("19700101000000+00:00").m((int) seconds);
			return date.W("yyyy-MM-dd HH:mm:ss");
		}

		protected internal Hashtable ParseSignedHostKey(byte[] blob)
		{
			Hashtable result = new Hashtable();
			result["HostKey"] = blob;
			result["CAKey"] = IEngineBase.a;
			result["Result"] = "True";
			try {
				SftpPacket reader = new SftpPacket(blob);
				string certType = reader.Q();
				byte[] nonce = reader.W();
				byte[] exponent = reader.W();
				byte[] modulus = reader.W();
				byte[] serial = reader.vt(8);
				int type = reader.E();
				string keyId = reader.Q();
				byte[] principals = reader.W();
				long validAfter = reader.K();
				long validBefore = reader.K();
				byte[] criticalOptions = reader.W();
				byte[] extensions = reader.W();
				byte[] reserved = reader.W();
				byte[] signatureKey = reader.W();
				SftpPacket keyReader = new SftpPacket(signatureKey);
				string caKeyType = keyReader.Q();
				byte[] caExponent = keyReader.W();
				byte[] caModulus = keyReader.W();
				// The current time comes from ByteBufferHelper.y() and is compared directly with
				// the validAfter and validBefore values read from the certificate.
				long now = ByteBufferHelper.y();
				if (now < validAfter || now > validBefore) {
					LogInfo("The server host key is expired.(valid after: " + FormatUnixTime(validAfter) + "  valid before: " + FormatUnixTime(validBefore) + ").");
					result["Result"] = "False";
				}
				else if (type != 2 || !HasCertPrincipal(principals, base.GetLocalIdentification())) {
					LogInfo("The server host key certificate is not a host certificate for this host.");
					result["Result"] = "False";
				}
				else {
					// The position reached so far, reader.p(), is taken as the length of the
					// signed part. After reader.y(), that many bytes are read as signedData, and
					// the signature blob follows them.
					int signedLength = reader.p();
					reader.y();
					byte[] signedData = reader.vt(signedLength);
					byte[] signatureData = reader.W();
					keyReader = new SftpPacket(signatureData);
					string signatureType = keyReader.Q();
					byte[] signatureValue = keyReader.W();
					// The hash follows the signature type: rsa-sha2-256 gives SHA256, rsa-sha2-512
					// gives SHA512, and any other name gives SHA1.
					string signatureHash = "SHA1";
					if (ByteBufferHelper.R(signatureType, "rsa-sha2-256")) {
						signatureHash = "SHA256";
					}
					else if (ByteBufferHelper.R(signatureType, "rsa-sha2-512")) {
						signatureHash = "SHA512";
					}
					if (!CryptoProvider.t(new System.Security.Cryptography.RSAParameters() {
						Exponent = caExponent,
						Modulus = caModulus
					}, signatureValue, signedData, signatureHash)) {
						LogInfo("Failed to verify signed host key.");
						result["Result"] = "False";
					}
				}
				// Even when Result is "False", HostKey is replaced by a plain ssh-rsa blob built
				// from the certificate's exponent and modulus, and CAKey holds the signature key.
				// VerifyDhReply accepts through the CA only when Result passes.
				SftpPacket hostKey = new SftpPacket();
				hostKey.vB("ssh-rsa");
				hostKey.vi(exponent);
				hostKey.vi(modulus);
				result["HostKey"] = hostKey.m();
				result["CAKey"] = signatureKey;
			} catch (Exception ex) {
				LogInfo("Failed to parse signed host key: " + SshException.Q(ex));
				result["Result"] = "False";
			}
			return result;
		}

		/// <summary>
		/// An empty or null principals list matches any host. Otherwise names are read in turn
		/// until the reader's position reaches the end of the list.
		/// </summary>
		private bool HasCertPrincipal(byte[] principals, string host)
		{
			if (principals == null || principals.Length == 0) return true;
			SftpPacket reader = new SftpPacket(principals);
			while (reader.p() < principals.Length) {
				if (ByteBufferHelper.R(reader.Q(), host)) return true;
			}
			return false;
		}

		/// <summary>
		/// Key-exchange state machine. For group exchange, 31 in state 1 leads to
		/// HandleDhGroupReply and state 2, and 33 in state 2 leads to VerifyDhReply and state 3.
		/// For the other exchanges, 31 in state 1 leads directly to VerifyDhReply. A known message
		/// in the wrong state throws code 13003.
		/// </summary>
		private bool ProcessKeyExchangePacket(SftpPacket packet)
		{
			string message;
			if (KexAlgorithms.u(keyExchangeAlgorithm)) {
				switch (SshSessionBase.GetMessageType(packet)) {
				case 31:
					if (keyExchangeState != 1) {
						message = "Received unexpected message SSH_MSG_KEX_DH_GEX_GROUP from server.";
						throw new SshException(13003, message);
					}
					HandleDhGroupReply(packet);
					keyExchangeState = 2;
					break;
				case 33:
					if (keyExchangeState != 2) {
						message = "Received unexpected message SSH_MSG_KEX_DH_GEX_REPLY from server.";
						throw new SshException(13003, message);
					}
					VerifyDhReply(packet);
					keyExchangeState = 3;
					break;
				default:
					return base.ProcessPacket(packet);
				}
			}
			else {
				int messageType = SshSessionBase.GetMessageType(packet);
				switch (messageType) {
				case 31:
					if (keyExchangeState != 1) {
						message = "Received unexpected message SSH_MSG_KEXDH_REPLY from server.";
						throw new SshException(13003, message);
					}
					VerifyDhReply(packet);
					keyExchangeState = 3;
					break;
				default:
					return base.ProcessPacket(packet);
				}
			}
			return true;
		}

		// Event trigger methods.

		protected internal virtual void OnKeyExchangeParams(string host, int port, int attempt, int retriesLeft, int maxRetries, int interval, int reserved1, int reserved2, bool[] cancel)
		{
		}

		/// <summary>
		/// After the base handling, the code and description are forwarded to
		/// clientHost.FireConnected.
		/// </summary>
		public override void OnErrorMessage(int code, string description)
		{
			base.OnErrorMessage(code, description);
			if (clientHost != null) {
				clientHost.FireConnected(code, description);
			}
		}

		/// <summary>
		/// Only the event name, code and description are forwarded, and the extra argument is
		/// dropped.
		/// </summary>
		public override void OnConnectionStatus(string eventName, int code, string description, string extra)
		{
			if (clientHost != null) {
				clientHost.FireConnectionStatus(eventName, code, description);
			}
		}

		/// <summary>
		/// After the base handling and FireDisconnected, acceptChannelOpen is cleared, so
		/// IsAuthenticated returns false, and each key yielded by ThreadHelper.r is removed from
		/// the channel table.
		/// </summary>
		public override void OnLogMessage(int code, string description)
		{
			base.OnLogMessage(code, description);
			if (clientHost != null) {
				clientHost.FireDisconnected(code, description);
			}
			acceptChannelOpen = false;
			Hashtable channels = GetChannels();
			IEnumerator keys = ThreadHelper.r(channels);
			while (keys.MoveNext()) {
				string key = (string)keys.Current;
				channels.Remove(key);
			}
		}

		/// <summary>
		/// Errors are only forwarded to clientHost, and the base class is not called. With no
		/// client host, the error is dropped.
		/// </summary>
		public override void OnError(int code, string description)
		{
			if (clientHost != null) {
				clientHost.FireError(code, description);
			}
		}

		/// <summary>
		/// The channel open, close and EOF events send the channel's j() value as text. The data
		/// and request events send channel.N() instead.
		/// </summary>
		protected internal override void OnChannelOpened(ISubsystemHandler channel)
		{
			if (clientHost != null) {
				clientHost.FireSSHChannelOpened("" + channel.j());
			}
		}

		protected internal override void OnChannelClosed(ISubsystemHandler channel)
		{
			if (clientHost != null) {
				clientHost.FireSSHChannelClosed("" + channel.j());
			}
		}

		protected internal override void OnChannelEofReceived(ISubsystemHandler channel)
		{
			if (clientHost != null) {
				clientHost.FireSSHChannelEOF("" + channel.j());
			}
		}

		protected internal override void OnChannelData(ISubsystemHandler channel, SftpPacket data)
		{
			if (clientHost != null) {
				clientHost.FireSSHChannelData(channel.N(), data.W());
			}
		}

		protected internal override void HandleChannelRequest(ISubsystemHandler channel, string requestType, SftpPacket data, bool[] accept)
		{
			if (clientHost != null) {
				clientHost.FireSSHChannelRequest(channel.N(), requestType, data.m(), accept);
			}
		}

		protected internal override void OnChannelRequest(ISubsystemHandler channel, string requestType, SftpPacket data)
		{
			if (clientHost != null) {
				clientHost.FireSSHChannelRequested(channel.N(), requestType, data.m());
			}
		}

		protected internal override void OnChannelReady(ISubsystemHandler channel)
		{
			if (clientHost != null) {
				clientHost.FireSSHChannelReadyToSend(channel.N());
			}
		}

		/// <summary>
		/// The handler reads the server packet from packet[0] and replaces it with the Base64 reply
		/// that AuthenticateUser sends next.
		/// </summary>
		protected internal virtual void OnCustomAuth(string[] packet)
		{
			if (authHost != null) {
				authHost.FireSSHCustomAuth(packet);
			}
		}

		/// <summary>
		/// accept[0] already holds VerifyDhReply's verdict. Without an authHost it is left as is,
		/// so that verdict decides.
		/// </summary>
		protected internal virtual void OnServerAuthentication(byte[] hostKey, string fingerprint, string keyAlgorithm, string certSubject, string certIssuer, string status, bool[] accept)
		{
			if (authHost != null) {
				authHost.FireSSHServerAuthentication(hostKey, fingerprint, keyAlgorithm, certSubject, certIssuer, status, accept);
			}
		}

		protected internal override void OnDebugMessage(string message)
		{
			if (authHost != null) {
				authHost.FireSSHStatus(message);
			}
		}

		public override void OnLog(int level, string message, string logType)
		{
			if (authHost != null) {
				authHost.FireLog(level, message, logType);
			}
		}

		/// <summary>
		/// response[0] may already hold a prefilled password. Without an authHost, that value or
		/// the empty default is what gets sent.
		/// </summary>
		protected internal virtual void OnKeyboardInteractive(string name, string instructions, string prompt, string[] response, bool echo)
		{
			if (authHost != null) {
				authHost.FireSSHKeyboardInteractive(name, instructions, prompt, response, echo);
			}
		}

		protected internal override void OnChannelOpenRequest(string channelType, string channelId, byte[] data, bool[] accept)
		{
			if (clientHost != null) {
				clientHost.FireSSHChannelOpenRequest(channelType, channelId, data, accept);
			}
		}
	}
}
