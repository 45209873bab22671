/*
 * Provides operating-system helpers for an installer. It detects hotfixes through WMI, reports
 * certificate details from the Windows certificate stores or from a certificate file, and imports
 * a certificate file into a chosen store; it also declares firewall, Restart Manager and
 * process-output plumbing. Each public method first cuts its string arguments at the first NUL
 * character and validates them. It then returns an integer status code, with readable text in ref
 * string parameters, rather than throwing. Both certificate reporters send every certificate
 * through one shared formatter that writes CRLF-terminated key=value lines, and the import skips
 * the store write when the existence check reports a matching hash.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Management;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;


namespace Priveren.InstallUtilsNoUI
{
    public partial class OSUtils
    {
        /// <summary>
        /// Firewall COM enumeration values paired with display names. The PROFILE2 values 1, 2 and
        /// 4 are distinct bits, so profiles can be OR-combined, and PROFILE2_ALL is int.MaxValue,
        /// which has all of those bits set. Protocol values follow IANA numbering: TCP 6, UDP 17,
        /// ICMPv4 1 and ICMPv6 58.
        /// </summary>
        private const int NET_FW_SCOPE_ALL = 0;
        private const string NET_FW_SCOPE_ALL_NAME = "All subnets";
        private const int NET_FW_SCOPE_LOCAL_SUBNET = 1;
        private const string NET_FW_SCOPE_LOCAL_SUBNET_NAME = "Local subnet only";
        private const int NET_FW_SCOPE_CUSTOM = 2;
        private const string NET_FW_SCOPE_CUSTOM_NAME = "Custom Scope (see RemoteAddresses)";
        private const int NET_FW_PROFILE_DOMAIN = 0;
        private const string NET_FW_PROFILE_DOMAIN_NAME = "Domain";
        private const int NET_FW_PROFILE_STANDARD = 1;
        private const string NET_FW_PROFILE_STANDARD_NAME = "Standard";
        private const int NET_FW_PROFILE2_ALL = 2147483647;
        private const int NET_FW_PROFILE2_DOMAIN = 1;
        private const int NET_FW_PROFILE2_PRIVATE = 2;
        private const int NET_FW_PROFILE2_PUBLIC = 4;
        private const int NET_FW_IP_VERSION_V4 = 0;
        private const string NET_FW_IP_VERSION_V4_NAME = "IPv4";
        private const int NET_FW_IP_VERSION_V6 = 1;
        private const string NET_FW_IP_VERSION_V6_NAME = "IPv6";
        private const int NET_FW_IP_VERSION_ANY = 2;
        private const string NET_FW_IP_VERSION_ANY_NAME = "ANY";
        private const int NET_FW_IP_PROTOCOL_TCP = 6;
        private const string NET_FW_IP_PROTOCOL_TCP_NAME = "TCP";
        private const int NET_FW_IP_PROTOCOL_UDP = 17;
        private const string NET_FW_IP_PROTOCOL_UDP_NAME = "UDP";
        private const int NET_FW_IP_PROTOCOL_ICMPv4 = 1;
        private const string NET_FW_IP_PROTOCOL_ICMPv4_NAME = "ICMP v4";
        private const int NET_FW_IP_PROTOCOL_ICMPv6 = 58;
        private const string NET_FW_IP_PROTOCOL_ICMPv6_NAME = "ICMP v6";
        private const int NET_FW_RULE_DIR_IN = 1;
        private const int NET_FW_RULE_DIR_OUT = 2;
        private const int NET_FW_ACTION_BLOCK = 0;
        private const int NET_FW_ACTION_ALLOW = 1;
        /// <summary>
        /// ProgID strings in the form Helper_CreateCOMObjInstance accepts; Type.GetTypeFromProgID
        /// resolves each one to a registered COM class.
        /// </summary>
        private const string cstrProgIDFirewallManager = "HNetCfg.FwMgr";
        private const string cstrProgIDFirewallPolicy = "HNetCfg.FwPolicy";
        private const string cstrProgIDFirewallPolicy2 = "HNetCfg.FwPolicy2";
        private const string cstrProgIDFirewallRule = "HNetCfg.FWRule";
        private const string cstrProgIDFirewallPort = "HNetCfg.FWOpenPort";
        /// <summary>
        /// Restart Manager values: a reboot reason of 0 means no reboot is needed, and the two
        /// lengths bound the fixed-size application and service name buffers in the process-info
        /// records.
        /// </summary>
        private const int RmRebootReasonNone = 0;
        private const int CCH_RM_MAX_APP_NAME = 255;
        private const int CCH_RM_MAX_SVC_NAME = 63;

        /// <summary>
        /// Capture buffer shared by both data-received handlers. While it is null, incoming output
        /// lines are dropped, so it must be assigned before asynchronous output reading begins for
        /// any lines to be kept.
        /// </summary>
        private StringBuilder g_sbRunProcessStdOutAndStdErr;

        private const string cstrCertFilename = "SSLAuthCert.crt";
        private const string cstrPfxFilename = "SSLAuthCert.pfx";

        /// <summary>
        /// The Restart Manager calls are used as a sequence: start a session, register files, query
        /// the affected processes with RmGetList, then end the session with the same handle. Each
        /// function returns a Win32 error code, with 0 meaning success.
        /// </summary>
        [DllImport("rstrtmgr.dll", EntryPoint = "RmStartSession", CharSet = CharSet.Unicode)]
        private static extern int RmStartSession(out uint pSessionHandle, int dwSessionFlags, string strSessionKey);

        [DllImport("rstrtmgr.dll", EntryPoint = "RmEndSession")]
        private static extern int RmEndSession(uint pSessionHandle);

        [DllImport("rstrtmgr.dll", EntryPoint = "RmRegisterResources", CharSet = CharSet.Unicode)]
        private static extern int RmRegisterResources(uint pSessionHandle, uint nFiles, string[] rgsFilenames,
            uint nApplications, [In] RM_UNIQUE_PROCESS[] rgApplications, uint nServices, string[] rgsServiceNames);

        /// <summary>
        /// pnProcInfo passes the array capacity in and the filled count out, while pnProcInfoNeeded
        /// reports how many entries are required, so a caller can retry with a larger array when
        /// the first call has too few slots.
        /// </summary>
        [DllImport("rstrtmgr.dll", EntryPoint = "RmGetList")]
        private static extern int RmGetList(uint dwSessionHandle, out uint pnProcInfoNeeded, ref uint pnProcInfo,
            [In, Out] RM_PROCESS_INFO[] rgAffectedApps, ref uint lpdwRebootReasons);

        /// <summary>
        /// Appends each non-empty stderr line plus a newline to the shared buffer, so stdout and
        /// stderr lines interleave in arrival order. Null or empty data, including the null that
        /// signals end of stream, is skipped. Any append exception is swallowed so the event
        /// handler never throws back into the process reader.
        /// </summary>
        private void Helper_ProcessEvent_ErrorDataReceived(object sender, DataReceivedEventArgs e)
        {
            if (g_sbRunProcessStdOutAndStdErr == null)
            {
                return;
            }

            try
            {
                if (!string.IsNullOrEmpty(e.Data))
                {
                    g_sbRunProcessStdOutAndStdErr.Append(e.Data + Environment.NewLine);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Same capture rule as the stderr handler, applied to standard output lines and written
        /// into the same buffer.
        /// </summary>
        private void Helper_ProcessEvent_OutputDataReceived(object sender, DataReceivedEventArgs e)
        {
            if (g_sbRunProcessStdOutAndStdErr == null)
            {
                return;
            }

            try
            {
                if (!string.IsNullOrEmpty(e.Data))
                {
                    g_sbRunProcessStdOutAndStdErr.Append(e.Data + Environment.NewLine);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Returns null for non-positive IDs without asking the OS. It also returns null when the
        /// process does not exist or cannot be opened, because GetProcessById's exception is
        /// swallowed.
        /// </summary>
        private Process Helper_GetProcessFromID(int iProcessID)
        {
            Process process = null;

            if (iProcessID <= 0)
            {
                return process;
            }

            try
            {
                process = Process.GetProcessById(iProcessID);
            }
            catch
            {
            }

            return process;
        }

        /// <summary>
        /// Tri-state bitness check. 0 means 32-bit: always on a 32-bit OS, or a WOW64 process on a
        /// 64-bit OS. 1 means native 64-bit, and -1 means undetermined because the process is null,
        /// its handle cannot be obtained, or the native query fails.
        /// </summary>
        private static int Helper_Is64bitProcess(Process process)
        {
            if (!Environment.Is64BitOperatingSystem)
            {
                return 0;
            }

            if (process == null)
            {
                return -1;
            }

            IntPtr processHandle;
            bool isWow64 = false;

            try
            {
                // Looks the process up again by ID to get a handle; an exited process or denied
                // access throws here and yields -1.
                processHandle = Process.GetProcessById(process.Id).Handle;
            }
            catch
            {
                return -1;
            }

            if (!Helper_NativeMethods.IsWow64Process(processHandle, out isWow64))
            {
                return -1;
            }

            if (isWow64)
            {
                return 0;
            }

            return 1;
        }

        /// <summary>
        /// Probes access by reading MainModule. Any exception, such as access denial or a bitness
        /// mismatch between the calling and target processes, yields false.
        /// </summary>
        private bool Helper_CanAccessModulesInfo(Process process)
        {
            if (process == null)
            {
                return false;
            }

            try
            {
                // Reading the property is the probe itself; the value is discarded.
                string moduleName = process.MainModule.ModuleName;
            }
            catch
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Cuts the input at its first NUL, turning a NUL-padded fixed-size buffer into an ordinary
        /// string. For example, "abc\0\0\0" becomes "abc", and null, empty or a string starting
        /// with NUL becomes "". The public methods in this file pass their string arguments through
        /// here before validating them.
        /// </summary>
        private string Helper_FixInstallShieldString(string strInstallShieldString)
        {
            if (string.IsNullOrEmpty(strInstallShieldString))
            {
                return "";
            }

            // Early exit for a leading NUL; the loop below would also produce an empty string, so
            // this only skips building one.
            if (strInstallShieldString[0] == '\0')
            {
                return "";
            }

            StringBuilder fixedString = new StringBuilder();
            foreach (char character in strInstallShieldString)
            {
                if (character == '\0')
                {
                    break;
                }

                fixedString.Append(character);
            }

            return fixedString.ToString();
        }

        /// <summary>
        /// Resolves the ProgID to a COM type and instantiates it, returning null with a reason in
        /// strErrorMsg on any failure. strErrorMsg is left untouched on success, so callers should
        /// test the return value rather than the message.
        /// </summary>
        private object Helper_CreateCOMObjInstance(string strProgID, ref string strErrorMsg)
        {
            dynamic comObject = null;

            if (string.IsNullOrEmpty(strProgID))
            {
                strErrorMsg = "Cannot create COM object instance: type ID is not specified.";
                return null;
            }

            Type comType = null;
            try
            {
                // GetTypeFromProgID returns null rather than throwing for an unregistered ProgID,
                // which is why both the null and exception paths are handled.
                comType = Type.GetTypeFromProgID(strProgID);
                if (comType == null)
                {
                    strErrorMsg = "Failed to create type object: unknown error.";
                    return null;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Failed to create type object: " + e.ToString();
                return null;
            }

            try
            {
                comObject = Activator.CreateInstance(comType);
                if (comObject == null)
                {
                    strErrorMsg = "Failed to create COM object instance: unknown error.";
                    return null;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Failed to create COM object instance: " + e.ToString();
                return null;
            }

            return comObject;
        }

        private Version Helper_GetOSVersion()
        {
            Version osVersion = new Version(5, 0, 0, 0);

            try
            {
                osVersion = Environment.OSVersion.Version;
            }
            catch
            {
            }

            return osVersion;
        }

        /// <summary>
        /// Returns 1 when WMI lists a Win32_QuickFixEngineering entry with exactly this HotFixID
        /// and 0 when it lists none. It returns -1 for an empty name or any WMI failure, including
        /// the 60-second connection timeout.
        /// </summary>
        public int OSIsHotfixInstalled(string strHotfixName)
        {
            string hotfixName = Helper_FixInstallShieldString(strHotfixName);
            if (string.IsNullOrEmpty(hotfixName))
            {
                return -1;
            }

            try
            {
                ConnectionOptions options = new ConnectionOptions();
                options.Timeout = new TimeSpan(0, 0, 60);

                // The path is the local machine's root\cimv2 namespace.
                ManagementScope scope = new ManagementScope("\\\\.\\root\\cimv2", options);
                // Escapes the name for a single-quoted WQL literal. Backslashes are doubled first
                // and then quotes are backslash-escaped, so KB'1 becomes KB\'1. Doing the quote
                // step first would double the backslash it had just added.
                string escapedName = hotfixName.Replace("\\", "\\\\").Replace("'", "\\'");
                ObjectQuery query = new ObjectQuery("SELECT * FROM Win32_QuickFixEngineering WHERE HotFixID='" + escapedName + "'");
                ManagementObjectSearcher searcher = new ManagementObjectSearcher(scope, query);
                ManagementObjectCollection hotfixes = searcher.Get();

                // A null result and an empty result both mean the hotfix is not installed.
                if (hotfixes == null)
                {
                    return 0;
                }

                if (hotfixes.Count == 0)
                {
                    return 0;
                }

                return 1;
            }
            catch (Exception)
            {
                return -1;
            }
        }

        /// <summary>
        /// Formats one certificate as CRLF-terminated key=value lines, starting with the
        /// caller-supplied location and store labels. strErrMsg doubles as a switch: if the caller
        /// passes null, nothing is recorded; otherwise it is reset to empty and then gets a line
        /// for each exception a formatting section catches, except a failed key lookup. Whatever
        /// was appended before an exception is still returned.
        /// </summary>
        private string Helper_PrintCertificateInfo(string strLocation, string strStore, X509Certificate2 cCertificate,
            bool bIncludeExtensionsInfo, ref string strErrMsg)
        {
            if (cCertificate == null)
            {
                if (strErrMsg != null)
                {
                    strErrMsg = "Input certificate object is null.";
                }
                return "";
            }

            if (strErrMsg != null)
            {
                strErrMsg = "";
            }

            StringBuilder info = new StringBuilder();

            try
            {
                info.AppendFormat("Location={0}\r\n", strLocation);
                info.AppendFormat("Store={0}\r\n", strStore);
                info.AppendFormat("SerialNumber={0}\r\n", cCertificate.GetSerialNumberString());
                info.AppendFormat("Archived={0}\r\n", cCertificate.Archived);
                info.AppendFormat("FriendlyName={0}\r\n", cCertificate.FriendlyName);
                info.AppendFormat("EffectiveDate={0}\r\n", cCertificate.GetEffectiveDateString());
                info.AppendFormat("ExpirationDate={0}\r\n", cCertificate.GetExpirationDateString());
                info.AppendFormat("Format={0}\r\n", cCertificate.GetFormat());
                info.AppendFormat("HashCode={0}\r\n", cCertificate.GetHashCode());
                info.AppendFormat("HashString={0}\r\n", cCertificate.GetCertHashString());

                // Each hash byte is written as two uppercase hex digits followed by a comma, so
                // bytes 0x0A and 0xFF give "0A,FF," with a trailing comma.
                info.Append("Hash=");
                foreach (byte hashByte in cCertificate.GetCertHash())
                {
                    info.AppendFormat("{0:X2},", hashByte);
                }
                info.Append("\r\n");

                info.AppendFormat("Issuer={0}\r\n", cCertificate.Issuer);
                info.AppendFormat("Subject={0}\r\n", cCertificate.Subject);
                info.AppendFormat("Version={0}\r\n", cCertificate.Version);
                info.AppendFormat("PublicKey={0}\r\n", cCertificate.GetPublicKeyString());
                info.AppendFormat("HasPrivateKey={0}\r\n", cCertificate.HasPrivateKey);
                // HasCngKey here and GetCngPrivateKey below are extension methods, called through
                // their full static class names.
                info.AppendFormat("HasCngKey={0}\r\n",
                    Security.Cryptography.X509Certificates.X509CertificateExtensionMethods.HasCngKey(cCertificate));
                info.AppendFormat("KeyAlgorithm={0}\r\n", cCertificate.GetKeyAlgorithm());
                info.AppendFormat("KeyAlgorithmParameters={0}\r\n", cCertificate.GetKeyAlgorithmParametersString());

                // The private-key block has its own try, so a failure here is written into both
                // the output and the message but does not stop the extension section.
                try
                {
                    CngKey privateKey = null;
                    try
                    {
                        // Any exception while fetching the key is treated as having no CNG key,
                        // which prints CngPrivateKeyObject=null.
                        privateKey = Security.Cryptography.X509Certificates.X509Certificate2ExtensionMethods.GetCngPrivateKey(cCertificate);
                    }
                    catch
                    {
                        privateKey = null;
                    }

                    if (privateKey == null)
                    {
                        info.Append("CngPrivateKeyObject=null\r\n");
                    }
                    else
                    {
                        info.AppendFormat("PrivateKey_Name={0}\r\n", privateKey.KeyName);
                        info.AppendFormat("PrivateKey_UniqueName={0}\r\n", privateKey.UniqueName);
                        info.AppendFormat("PrivateKey_HashCode={0}\r\n", privateKey.GetHashCode());
                        info.AppendFormat("PrivateKey_IsEphemeral={0}\r\n", privateKey.IsEphemeral);
                        info.AppendFormat("PrivateKey_IsMachineKey={0}\r\n", privateKey.IsMachineKey);
                        info.AppendFormat("PrivateKey_AlgorithmGroup={0}\r\n", privateKey.AlgorithmGroup);
                        info.AppendFormat("PrivateKey_Algorithm={0}\r\n", privateKey.Algorithm);
                        info.AppendFormat("PrivateKey_Size={0}\r\n", privateKey.KeySize);
                        info.AppendFormat("PrivateKey_ExportPolicy={0}\r\n", privateKey.ExportPolicy);
                        info.AppendFormat("PrivateKey_Usage={0}\r\n", privateKey.KeyUsage);
                        info.AppendFormat("PrivateKey_Provider={0}\r\n", privateKey.Provider);
                        info.AppendFormat("PrivateKey_UIPolicy={0}\r\n", privateKey.UIPolicy);
                    }
                }
                catch (Exception e)
                {
                    info.Append("PrivateKey_* print exception: " + e.ToString() + "\r\n");
                    if (strErrMsg != null)
                    {
                        strErrMsg = strErrMsg + "PrivateKey_* print exception: " + e.ToString() + "\r\n";
                    }
                }

                // Each extension gets a numbered prefix starting at 1, for example Extension2_OID
                // for the second. The index advances even when printing an extension throws, so
                // numbers always match positions, and a failed extension may leave only some of
                // its lines.
                if (bIncludeExtensionsInfo)
                {
                    if (cCertificate.Extensions == null)
                    {
                        info.Append("Extensions=null\r\n");
                    }
                    else
                    {
                        info.AppendFormat("ExtensionsCount={0}\r\n", cCertificate.Extensions.Count);

                        int extensionIndex = 1;
                        foreach (X509Extension extension in cCertificate.Extensions)
                        {
                            try
                            {
                                string prefix = "Extension" + extensionIndex;
                                info.AppendFormat(prefix + "_OID={0}\r\n", extension.Oid.ToString());
                                info.AppendFormat(prefix + "_OID.FriendlyName={0}\r\n", extension.Oid.FriendlyName);
                                info.AppendFormat(prefix + "_OID.Value={0}\r\n", extension.Oid.Value);
                                info.AppendFormat(prefix + "_Critical={0}\r\n", extension.Critical);
                                info.AppendFormat(prefix + "_Type={0}\r\n", extension.GetType().ToString());
                                info.AppendFormat(prefix + "_Format={0}\r\n", extension.Format(false));
                            }
                            catch (Exception e)
                            {
                                if (strErrMsg != null)
                                {
                                    strErrMsg = strErrMsg + "Print exception: " + e.ToString() + "\r\n";
                                }
                            }

                            extensionIndex++;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                if (strErrMsg != null)
                {
                    strErrMsg = strErrMsg + "Print exception: " + e.ToString() + "\r\n";
                }
            }

            return info.ToString();
        }

        /// <summary>
        /// Walks every StoreLocation and StoreName pair, skipping values whose enum name differs,
        /// case-insensitively, from a non-empty filter; an empty filter matches all. Each
        /// certificate goes into strInfo as a [Location|Store|Serial] header followed by the
        /// formatter's lines. Store-level and per-certificate failures are appended to strErrorMsg
        /// and the walk continues. Only an exception outside those handlers returns 2, with partial
        /// info; otherwise the method returns 0 and strErrorMsg ends with the count summary.
        /// </summary>
        public int OSCertificatesGetInfo(string strLocation, string strStore, long lIncludeArchived,
            ref string strInfo, ref string strErrorMsg)
        {
            int certificateCount = 0;
            string location = Helper_FixInstallShieldString(strLocation);
            string store = Helper_FixInstallShieldString(strStore);
            string printErrors = "";
            StringBuilder info = new StringBuilder();
            strErrorMsg = "";

            try
            {
                foreach (StoreLocation storeLocation in (StoreLocation[])Enum.GetValues(typeof(StoreLocation)))
                {
                    if (!string.IsNullOrEmpty(location) && string.Compare(storeLocation.ToString(), location, true) != 0)
                    {
                        continue;
                    }

                    foreach (StoreName storeName in (StoreName[])Enum.GetValues(typeof(StoreName)))
                    {
                        if (!string.IsNullOrEmpty(store) && string.Compare(storeName.ToString(), store, true) != 0)
                        {
                            continue;
                        }

                        X509Store certStore;
                        try
                        {
                            certStore = new X509Store(storeName, storeLocation);
                        }
                        catch (Exception e)
                        {
                            strErrorMsg = strErrorMsg + "Failed to create a certificate-store object (store name: '" +
                                storeName.ToString() + "', location: '" + storeLocation.ToString() + "'): " + e.ToString() + "\r\n";
                            continue;
                        }

                        try
                        {
                            // Only the value 1 includes archived certificates; any other value
                            // excludes them.
                            if (lIncludeArchived == 1)
                            {
                                // OpenExistingOnly makes a missing store throw instead of being
                                // created. The catch below reports it, and the loop moves on.
                                certStore.Open(OpenFlags.OpenExistingOnly | OpenFlags.IncludeArchived);
                            }
                            else
                            {
                                certStore.Open(OpenFlags.OpenExistingOnly);
                            }

                            foreach (X509Certificate2 certificate in certStore.Certificates)
                            {
                                // Counted before formatting, so the total includes certificates
                                // whose details failed to print.
                                certificateCount++;
                                try
                                {
                                    info.AppendFormat("[{0}|{1}|{2}]\r\n", storeLocation.ToString(), storeName.ToString(),
                                        certificate.GetSerialNumberString());
                                    info.Append(Helper_PrintCertificateInfo(storeLocation.ToString(), storeName.ToString(),
                                        certificate, true, ref printErrors));
                                }
                                catch (Exception e)
                                {
                                    strErrorMsg = strErrorMsg + "Failed to get certificate info (store: '" + certStore.Name +
                                        "', location: '" + certStore.Location + "'): " + e.ToString() + "\r\n";
                                }
                            }

                            certStore.Close();
                        }
                        catch (Exception e)
                        {
                            strErrorMsg = strErrorMsg + "Failed to open certificate store '" + certStore.Name +
                                "' (location: '" + certStore.Location + "'): " + e.ToString() + "\r\n";
                        }
                    }

                    Console.WriteLine();
                }
            }
            catch (Exception e)
            {
                strErrorMsg = strErrorMsg + "Exception occurred while browsing certificates: " + e.ToString();
                strInfo = info.ToString();
                return 2;
            }

            strInfo = info.ToString();

            // Exactly one gets singular wording: 1 gives "Found 1 certificate.", while 0 or 3 give
            // "Found 0 certificates." or "Found 3 certificates.".
            if (certificateCount == 1)
            {
                strErrorMsg = strErrorMsg + "Found 1 certificate.";
            }
            else
            {
                strErrorMsg = strErrorMsg + "Found " + certificateCount + " certificates.";
            }

            return 0;
        }

        /// <summary>
        /// Loads a certificate file, using the password only when it is non-empty after NUL
        /// trimming, and formats it with extensions. Returns 1 for a missing name or file, 2 when
        /// loading throws, 3 when the formatter recorded any error, 4 when it produced no text, and
        /// 0 on success.
        /// </summary>
        public int OSCertificateGetInfoFromCertFile(string strCertFile, string strPassword, ref string strInfo,
            ref string strErrorMsg)
        {
            string certFile = Helper_FixInstallShieldString(strCertFile);
            string password = Helper_FixInstallShieldString(strPassword);
            string printErrors = "";
            // strInfo is cleared first so that early failures never leave the caller's previous
            // value in place.
            strInfo = "";

            if (string.IsNullOrEmpty(certFile))
            {
                strErrorMsg = "Cannot get certificate info - certificate file must be specified.";
                return 1;
            }

            if (!File.Exists(certFile))
            {
                strErrorMsg = "Certificate file '" + certFile + "' was not found.";
                return 1;
            }

            try
            {
                X509Certificate2 certificate = null;
                if (string.IsNullOrEmpty(password))
                {
                    certificate = new X509Certificate2(certFile);
                }
                else
                {
                    certificate = new X509Certificate2(certFile, password);
                }

                // printErrors starts as empty rather than null, so the formatter records into it.
                // Any non-empty text afterwards means at least one exception was caught, and the
                // partial info is still left in strInfo.
                strInfo = Helper_PrintCertificateInfo(strCertFile, "", certificate, true, ref printErrors);

                if (!string.IsNullOrEmpty(printErrors))
                {
                    strErrorMsg = "Failed to get certificate info: " + printErrors;
                    return 3;
                }

                if (string.IsNullOrEmpty(strInfo))
                {
                    strErrorMsg = "Failed to get certificate info. Unknown error.";
                    return 4;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred: " + e.ToString();
                return 2;
            }

            strErrorMsg = strErrorMsg + "Successfully retrieved certificate info.";
            return 0;
        }

        /// <summary>
        /// Imports a certificate file into one named store. Inputs are checked in order (location,
        /// store, file), and each failure returns 1; a load failure returns 2 and a failed store
        /// write returns 3. When the existence check reports the same hash already present, the
        /// method returns 0 without touching the store. An undetermined check is noted in
        /// strErrorMsg, but the import proceeds.
        /// </summary>
        public int OSCertificateImportFromCertFile(string strLocation, string strStore, string strCertFile,
            string strPassword, ref string strErrorMsg)
        {
            int existsResult = 0;
            string location = Helper_FixInstallShieldString(strLocation);
            string store = Helper_FixInstallShieldString(strStore);
            string certFile = Helper_FixInstallShieldString(strCertFile);
            string password = Helper_FixInstallShieldString(strPassword);
            X509Certificate2 certificate = null;

            if (string.IsNullOrEmpty(location))
            {
                strErrorMsg = "Cannot import certificate from file - location must be specified.";
                return 1;
            }

            if (string.IsNullOrEmpty(store))
            {
                strErrorMsg = "Cannot import certificate from file - store must be specified.";
                return 1;
            }

            if (string.IsNullOrEmpty(certFile))
            {
                strErrorMsg = "Cannot import certificate from file - file must be specified.";
                return 1;
            }

            StoreLocation storeLocation;
            // Only LocalMachine and CurrentUser are accepted, compared case-insensitively.
            if (string.Compare(location, "LocalMachine", true) == 0)
            {
                storeLocation = StoreLocation.LocalMachine;
            }
            else if (string.Compare(location, "CurrentUser", true) == 0)
            {
                storeLocation = StoreLocation.CurrentUser;
            }
            else
            {
                strErrorMsg = "Certificate location must be one of: \"LocalMachine\" or \"CurrentUser\".";
                return 1;
            }

            StoreName storeName;
            if (string.Compare(store, "AddressBook", true) == 0)
            {
                storeName = StoreName.AddressBook;
            }
            else if (string.Compare(store, "AuthRoot", true) == 0)
            {
                storeName = StoreName.AuthRoot;
            }
            else if (string.Compare(store, "CertificateAuthority", true) == 0)
            {
                storeName = StoreName.CertificateAuthority;
            }
            else if (string.Compare(store, "Disallowed", true) == 0 || string.Compare(store, "Revoked", true) == 0)
            {
                storeName = StoreName.Disallowed;
            }
            else if (string.Compare(store, "My", true) == 0)
            {
                storeName = StoreName.My;
            }
            else if (string.Compare(store, "Root", true) == 0)
            {
                storeName = StoreName.Root;
            }
            else if (string.Compare(store, "TrustedPeople", true) == 0)
            {
                storeName = StoreName.TrustedPeople;
            }
            else if (string.Compare(store, "TrustedPublisher", true) == 0)
            {
                storeName = StoreName.TrustedPublisher;
            }
            else
            {
                strErrorMsg = "Certificate store must be one of: \"AddressBook\", \"AuthRoot\", \"CertificateAuthority\", \"Disallowed\", \"My\", \"Root\", \"TrustedPeople\" or \"TrustedPublisher\".";
                return 1;
            }

            // Cleared only after validation, because each validation failure sets its own message
            // and returns.
            strErrorMsg = "";

            try
            {
                // Without a password, the file is loaded plainly. With one, PersistKeySet keeps
                // the private key after the certificate object is released, so the imported store
                // entry stays usable. MachineKeySet puts the key in the machine key store when the
                // target is LocalMachine, so it is not tied to the current user's profile.
                if (string.IsNullOrEmpty(password))
                {
                    certificate = new X509Certificate2(certFile);
                }
                else
                {
                    X509KeyStorageFlags keyFlags = X509KeyStorageFlags.PersistKeySet;
                    if (storeLocation == StoreLocation.LocalMachine)
                    {
                        keyFlags |= X509KeyStorageFlags.MachineKeySet;
                    }
                    certificate = new X509Certificate2(certFile, password, keyFlags);
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Failed to load certificate info from the file: " + e.ToString();
                return 2;
            }

            string existsInfo = "";
            string existsError = "";
            // Looks in the target store for the certificate's hash string; a result of 1 means
            // found and 2 means the check itself failed.
            existsResult = OSCertificateExists(storeLocation.ToString(), storeName.ToString(), 1L, "",
                certificate.GetCertHashString(), 2L, ref existsInfo, ref existsError);

            if (existsResult == 1)
            {
                strErrorMsg = "Certificate with hash '" + certificate.GetCertHashString() + "' already exists in '" +
                    storeLocation.ToString() + "\\" + storeName.ToString() + "'.";
                return 0;
            }

            // An undetermined check falls through to the import, and its reason stays at the start
            // of the final message.
            if (existsResult == 2)
            {
                strErrorMsg = strErrorMsg + "Could not determine if certificate with hash '" + certificate.GetCertHashString() +
                    "' already exists in '" + storeLocation.ToString() + "\\" + storeName.ToString() + "': " + existsError + "\r\n";
            }

            try
            {
                X509Store certStore = new X509Store(storeName, storeLocation);
                // ReadWrite is required for Add. Without OpenExistingOnly, opening is allowed to
                // create the store if it does not yet exist.
                certStore.Open(OpenFlags.ReadWrite);
                certStore.Add(certificate);
                certStore.Close();
            }
            catch (Exception e)
            {
                strErrorMsg = strErrorMsg + "Failed to import the certificate to '" + storeLocation.ToString() + "\\" +
                    storeName.ToString() + "': " + e.ToString();
                return 3;
            }

            // The success text is appended after any undetermined-check note, so a return of 0 may
            // carry both.
            strErrorMsg = strErrorMsg + "Successfully imported the certificate to '" + storeLocation.ToString() + "\\" +
                storeName.ToString() + "'.";
            return 0;
        }
    }
}
