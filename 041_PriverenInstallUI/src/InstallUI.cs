/* LANGUAGE="C#" */

using System;
using System.Web;
using System.Web.Services;
using System.IO;
using System.Text;
using System.Diagnostics;
using System.Security.Cryptography;
using System.Security.Principal;
using System.Net.NetworkInformation;
using System.Linq;
using System.ServiceModel;
using System.Security.Cryptography.X509Certificates;
using System.Runtime.InteropServices.ComTypes;
using System.Windows.Forms;
using Security.Cryptography.X509Certificates;


namespace Priveren.InstallUI {
	public class InstallUI {
        /// <summary>
        /// Shared buffer that collects the redirected standard output and standard error of the
        /// current RunProcess call. Both data handlers append to it under a lock on the builder
        /// itself. RunProcess creates it, or clears it, before a run that captures output. Because
        /// it is static, every InstallUI instance uses the same buffer.
        /// </summary>
        static System.Text.StringBuilder sbRunProcessStdOutAndStdErr = null;

        /// <summary>
        /// Truncates the input at its first NUL character, so "abc\0xyz" becomes "abc". It returns
        /// "" for null, for an empty string, or when the first character is NUL. The callers below
        /// pass every string argument through it before checking for emptiness.
        /// </summary>
        private static String Helper_FixInstallShieldString(String strInstallShieldString) {
            /* Make sure to proceed with empty string, even if input string is null/empty. */
            if (strInstallShieldString == null)         { return(""); }
            if (strInstallShieldString.Length == 0)     { return(""); }
            
            // A leading NUL means the buffer holds nothing useful, so the loop below is skipped.
            if (strInstallShieldString[0] == ((char)0)) { 
                return(""); 
            }

            System.Text.StringBuilder sb = new System.Text.StringBuilder();

            // The loop copies characters up to the first NUL and drops everything after it.
            foreach (char loopChar in strInstallShieldString) {
                if (loopChar == ((char)0)) { 
                    break; 
                }

                sb.AppendFormat("{0}", loopChar);
            }

            return(sb.ToString());
        }

		/// <summary>
		/// Sets a fixed success message and returns 0. The catch branch, which would return 1, only
		/// runs if that assignment throws.
		/// </summary>
		public int TestFunction(ref String strErrorMsg) {
			try {
                strErrorMsg = "Function successfully executed.";
			} catch (Exception exc) { 
                strErrorMsg = "Exception occurred: " + exc.ToString();
				return (int)1; 
			}

			return (int)0;
		}
		
		/// <summary>
		/// Static variant that returns 1 when the text is ASCII and 0 when it is not. It also
		/// returns 1 for empty input and when an exception is caught, so a caller cannot tell those
		/// cases apart from plain ASCII.
		/// </summary>
		public static int IUCS_StringIsASCII(string strStringToCheck) {
            int iRetVal = (int)0;

            /* Failure to convert input by InstallScript is just a possibility, but let's protect against it. */
            String strStringToCheckFixed = Helper_FixInstallShieldString(strStringToCheck);
            // Null, empty, or NUL-leading input counts as ASCII here, and the method returns
            // before the scan.
            if (String.IsNullOrEmpty(strStringToCheckFixed)) { return ((int)1); }

			bool bIsASCII = true;
			
			try {
                char[] chStringToCheck = strStringToCheckFixed.ToCharArray();
				for (int i = 0; i < chStringToCheck.Length; i++) {
                    // Any code unit above 127 ends the scan. For example, "héllo" stops at 'é'
                    // (233), bIsASCII becomes false, and the method returns 0.
                    if (chStringToCheck[i] > 127) {
                        bIsASCII = false;
                        break;
                    }
				}
			} catch {
				// The exception result is 1, the same value as the ASCII result.
				iRetVal = (int)1;
				goto FUNCTION_EXIT_POINT;
			}

            // A non-ASCII string skips this return and reaches the label with iRetVal still 0.
            if (bIsASCII == true) { return((int)1); /* ASCII */ }
			
		FUNCTION_EXIT_POINT:
            return iRetVal;
        }

		/// <summary>
		/// Instance variant of the check with the same 1 (ASCII or empty) and 0 (non-ASCII)
		/// results. It returns 2 on an exception and puts the exception text in strErrorMsg.
		/// strErrorMsg is left untouched on every other path.
		/// </summary>
		public int IUCS_StringIsASCII(string strStringToCheck, ref String strErrorMsg) {
            int iRetVal = (int)0;

            /* Failure to convert input by InstallScript is just a possibility, but let's protect against it. */
            String strStringToCheckFixed = Helper_FixInstallShieldString(strStringToCheck);
            // As in the static variant, empty input after NUL truncation is reported as ASCII.
            if (String.IsNullOrEmpty(strStringToCheckFixed)) { return ((int)1); }
			
			bool bIsASCII = true;

			try {
                char[] chStringToCheck = strStringToCheckFixed.ToCharArray();
				for (int i = 0; i < chStringToCheck.Length; i++) {
                    if (chStringToCheck[i] > 127) {
                        bIsASCII = false;
                        break;
                    }
				}
			} catch (Exception exc) {
                strErrorMsg = exc.ToString();
				// Unlike the static variant, an exception yields a distinct code, 2.
				iRetVal = (int)2;
				goto FUNCTION_EXIT_POINT;
			}

            // Only a fully scanned, all-ASCII string reaches this return; a non-ASCII string falls
            // through to the label with iRetVal 0.
            if (bIsASCII == true) { return((int)1); /* ASCII */ }
			
		FUNCTION_EXIT_POINT:
            return iRetVal;
		}

        /// <summary>
        /// Returns a copy of the input that keeps only code units 0–127, so "naïve" becomes "nave".
        /// This method does not truncate at NUL, because NUL is 0 and is kept. Any exception is
        /// swallowed, and whatever was built so far is returned.
        /// </summary>
        public static string IUCS_RemoveNonASCIICharsFromString(string strString) {
            // Null and empty input both give "".
            if (String.IsNullOrEmpty(strString)) { return (""); }

            StringBuilder sb = new System.Text.StringBuilder();
            
            try {
                char[] chStringToCheck = strString.ToCharArray();
                for (int i = 0; i < chStringToCheck.Length; i++) {
                    // The test uses <= 127 so that exactly the characters IUCS_StringIsASCII
                    // accepts are kept.
                    if (chStringToCheck[i] <= 127) {
                        sb.Append(chStringToCheck[i]);
                    }
                }
			
            } catch {
            }

            return sb.ToString();
        }

        /// <summary>
        /// Starts a program and optionally waits for it. The integer flags iWait and iShow count as
        /// true only when they equal 1. Results: 0 success, 1 no program given, 2 setup error, 3
        /// bad user format, 4 start failed, 5 wait error, 6 timed out, 7 exit code unreadable. The
        /// exit code comes back in iRetCode, and a status or error text in strErrorMsg.
        /// </summary>
        public int RunProcess(String strApp, String strArgs, int iWait, int iTimeout, int iShow, String strWorkingDir, String strStdOutFile, String strWinUser, String strPassword, ref int iRetCode, ref String strErrorMsg) {
            /* Prepare variables. */
            bool bWait = (iWait == 1) ? true : false;
            bool bShow = (iShow == 1) ? true : false;
            // Every string argument is cut at its first NUL before use. As a result, empty working
            // directory, output file, or user values are treated as not given.
            String strTheApp = Helper_FixInstallShieldString(strApp);
            String strTheArgs = Helper_FixInstallShieldString(strArgs);
            String strTheWorkingDir = Helper_FixInstallShieldString(strWorkingDir);
            String strTheStdOutFile = Helper_FixInstallShieldString(strStdOutFile);
            String strTheWinUser = Helper_FixInstallShieldString(strWinUser);
            String strThePassword = Helper_FixInstallShieldString(strPassword);

            Process pProcess = null;

            // This check runs after NUL truncation, so an application name that starts with NUL is
            // also rejected with code 1.
            if (String.IsNullOrEmpty(strTheApp)) { strErrorMsg = "Application to run is not specified."; return ((int)1); }

            try {
                /* Create the process object. */
                pProcess = new System.Diagnostics.Process();

                /* Prepare the name of the app to run. */
                pProcess.StartInfo.FileName = strTheApp;

                /* Prepare process' command-line args. */
                pProcess.StartInfo.Arguments = strTheArgs;

                /* Since we're (possible) redirecting STDOUT AND specifying a domain-username AND a password, this MUST be set to false. */
                pProcess.StartInfo.UseShellExecute = false;

                /* Sometimes we don't want the error dialog... */
                pProcess.StartInfo.ErrorDialog = false;

                /* Set process' startup window dimensions. */
                if (bShow == true) {
                    // Shown mode gives a normal window.
                    pProcess.StartInfo.CreateNoWindow = false;
                    pProcess.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Normal;
                } else {
                    // Hidden mode asks for no console window and a hidden window style.
                    pProcess.StartInfo.CreateNoWindow = true;
                    pProcess.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
                }

                /* Set process' working-directory, but only if it is specified. */
                if (String.IsNullOrEmpty(strTheWorkingDir) == false) {
                    // When no working directory is given, the Process class default is kept.
                    pProcess.StartInfo.WorkingDirectory = strTheWorkingDir;
                }

                /* Process' standard output should be redirected into a file ... */
                if (String.IsNullOrEmpty(strTheStdOutFile) == false & bWait) {
                    // Output is captured only when an output file is named and iWait is 1, because
                    // the file is written after the process exits. Standard output and standard
                    // error go into the same shared buffer in the order their lines arrive.
                    pProcess.StartInfo.RedirectStandardOutput = true;
                    pProcess.OutputDataReceived += new DataReceivedEventHandler(pProcess_OutputDataReceived);
                    pProcess.StartInfo.RedirectStandardError = true;
                    pProcess.ErrorDataReceived += new DataReceivedEventHandler(pProcess_ErrorDataReceived);
                    // Only standard output is decoded as UTF-8; standard error keeps its default
                    // encoding.
                    pProcess.StartInfo.StandardOutputEncoding = System.Text.Encoding.UTF8;

                    // Text from an earlier run is discarded here, so the output file receives only
                    // this run's text.
                    if (sbRunProcessStdOutAndStdErr == null) {
                        sbRunProcessStdOutAndStdErr = new System.Text.StringBuilder();
                    } else {
                        sbRunProcessStdOutAndStdErr.Clear();
                    }
                }

                if (String.IsNullOrEmpty(strTheWinUser) == false) {
                    if (strTheWinUser.Contains('\\')) {
                        String[] strWinUserTokens = strTheWinUser.Split('\\');
                        
                        // More than one backslash, as in "a\b\c", gives three tokens, and the
                        // method returns 3 before starting anything.
                        if (strWinUserTokens.Length != 2) { 
                            strErrorMsg = "Incorrect format of Windows username.";
                            return ((int)3);
                        }

                        pProcess.StartInfo.Domain = strWinUserTokens[0];
                        pProcess.StartInfo.UserName = strWinUserTokens[1];
                    } else {
                        pProcess.StartInfo.UserName = strTheWinUser;
                    }

                    // The password is copied character by character into a SecureString. An empty
                    // password gives an empty SecureString. A password is set only when a user
                    // name is given.
                    System.Security.SecureString sscPassword = new System.Security.SecureString();

                    foreach (char singleChar in strThePassword) {
                        sscPassword.AppendChar(singleChar);
                    }

                    // Because UseShellExecute is false, these credentials are honoured by
                    // Process.Start.
                    pProcess.StartInfo.Password = sscPassword;
                }
            } catch (Exception exc) {
                strErrorMsg = "Exception occurred while setting process start info: " + exc.ToString();
                return ((int)2);
            }

            try {
                // Errors from a missing program, bad credentials, or an invalid working directory
                // surface here as code 4.
                pProcess.Start();
            } catch (Exception exc) {
                strErrorMsg = "Failed to start the process: " + exc.ToString();
                // The Process object is closed on every early return after it has been started or
                // has failed to start.
                pProcess.Close();
                return ((int)4);
            }

            // In no-wait mode the call returns 0 immediately. No exit code is read, and no output
            // is captured because redirection was not enabled.
            if (bWait == false) { 
                strErrorMsg = "Successfully started the process."; 
                pProcess.Close();

                return ((int)0);
            }

            // Asynchronous reading begins only after Start; the data handlers then fill the shared
            // buffer line by line.
            if (pProcess.StartInfo.RedirectStandardOutput) { pProcess.BeginOutputReadLine(); }
            if (pProcess.StartInfo.RedirectStandardError) { pProcess.BeginErrorReadLine(); }

            try {
                // A timeout of 0 means wait without limit.
                if (iTimeout == 0) {
                    pProcess.WaitForExit();
                } else {
                    // The timeout is in seconds and is clamped to the range 5–86400. For example,
                    // 2 becomes 5, giving a 5000 ms wait, and 100000 becomes 86400, giving
                    // 86,400,000 ms.
                    if (iTimeout < 5) { iTimeout = 5; }                       /* Smallest possible timeout: 5 seconds. */
                    if (iTimeout > (86400)) { iTimeout = (86400); }     /* Max.: 1 day. */
                
                    // When the timed wait succeeds, the parameterless WaitForExit is called as
                    // well. It waits for the asynchronous output readers to finish, so the buffer
                    // is complete before it is written. If the timed wait returns false, execution
                    // continues, and the HasExited check below reports the timeout.
                    if (pProcess.WaitForExit(iTimeout * 1000)) { pProcess.WaitForExit(); }
                }
            } catch (Exception exc) {
                strErrorMsg = "Exception occurred while waiting for the process to exit: " + exc.ToString();
                pProcess.Close();

                return ((int)5);
            }

            // From here on, strErrorMsg is rebuilt from an empty string, and each later message is
            // appended to it.
            strErrorMsg = "";

            // Output is saved even on the timeout path, so the file gets whatever was captured up
            // to that point.
            if ((pProcess.StartInfo.RedirectStandardOutput) || (pProcess.StartInfo.RedirectStandardError)) {
                if (sbRunProcessStdOutAndStdErr == null) {
                    strErrorMsg += "Failed to capture standard output." + System.Environment.NewLine;
                } else {
                    try {
                        // The file is opened in append mode, so text from earlier runs stays in
                        // the file and this run's text is added after it. A write failure only
                        // adds a note to strErrorMsg and does not change the return code.
                        System.IO.StreamWriter swFile_StdOut = new System.IO.StreamWriter(strTheStdOutFile, true);
                        swFile_StdOut.AutoFlush = true;

                        // The lock matches the one taken by the data handlers, so the snapshot is
                        // taken while no line is being appended.
                        lock (sbRunProcessStdOutAndStdErr) { swFile_StdOut.Write(sbRunProcessStdOutAndStdErr.ToString()); }

                        swFile_StdOut.Close();
                    } catch (Exception exc) {
                        strErrorMsg += "Failed to save standard output to '" + strTheStdOutFile + "': " + exc.ToString() + System.Environment.NewLine;
                    }
                }
            }

            try {
                // When the timed wait ran out, the process has not exited. The method returns 6,
                // and no exit code is read.
                if (pProcess.HasExited == false) {
                    strErrorMsg += "Waiting for the process to exit timed out.";
                    pProcess.Close();

                    return ((int)6);
                }
            
                // An exception here, for example if the exit code is not available, is reported as
                // 7.
                iRetCode = pProcess.ExitCode;
            } catch (Exception exc) {
                strErrorMsg += "Failed to get exit code: " + exc.ToString();
                pProcess.Close();
                
                return ((int)7);
            }

            // The run time stays zero if the start or exit time cannot be read, and in that case
            // the run time is left out of the message.
            TimeSpan tsRunTime = new TimeSpan(0, 0, 0);

            try {
                // ExitTime minus StartTime gives the wall-clock run time of the process.
                tsRunTime = pProcess.ExitTime - pProcess.StartTime;
            } catch { }

            strErrorMsg += "The process returned " + iRetCode + ". ";

            // Durations under 2000 ms are reported in milliseconds, and longer ones in whole
            // seconds. For example, 1500 ms gives "Run time: 1500 milliseconds.", while 2750 ms
            // gives "Run time: 2 seconds." because the cast truncates.
            if (tsRunTime.TotalMilliseconds > 0) {
                if (tsRunTime.TotalMilliseconds < 2000) {
                    strErrorMsg += "Run time: " + (int)tsRunTime.TotalMilliseconds + " milliseconds. ";
                } else {
                    strErrorMsg += "Run time: " + (int)tsRunTime.TotalSeconds + " seconds. ";
                }
            }

            pProcess.Close();

            return ((int)0);
		}

        /// <summary>
        /// Handler for redirected standard error lines; it appends each line with a newline to the
        /// shared buffer. It does nothing if the buffer has not been created.
        /// </summary>
        private void pProcess_ErrorDataReceived(object sender, DataReceivedEventArgs e) {
            if (sbRunProcessStdOutAndStdErr == null) { return; }
            
            try {
                // A null Data marks the end of the stream, and empty lines are also skipped, so
                // blank lines in the output are lost.
                if (String.IsNullOrEmpty(e.Data) == false) {
                    lock (sbRunProcessStdOutAndStdErr) { sbRunProcessStdOutAndStdErr.Append(e.Data + System.Environment.NewLine); }
                }
            } catch { }
            
            return;
        }

        /// <summary>
        /// Handler for standard output; it appends to the same buffer in the same way as the error
        /// handler, so the two streams are interleaved.
        /// </summary>
        private void pProcess_OutputDataReceived(object sender, DataReceivedEventArgs e) {
            if (sbRunProcessStdOutAndStdErr == null) { return; }

            try {
                if (String.IsNullOrEmpty(e.Data) == false) {
                    lock (sbRunProcessStdOutAndStdErr) { sbRunProcessStdOutAndStdErr.Append(e.Data + System.Environment.NewLine); }
                }
            } catch { }

            return;
        }

        /// <summary>
        /// Fills strInfo with "key=value" lines separated by CRLF that describe the process's entry
        /// assembly. Returns 0 on success, 2 when there is no entry assembly, and 1 on any
        /// exception. strInfo is set only on success.
        /// </summary>
        public int GetEntryAssemblyInfo(ref String strInfo, ref String strErrorMsg) {
            try {
                System.Reflection.Assembly entryAssembly = System.Reflection.Assembly.GetEntryAssembly();
                
                // GetEntryAssembly returns null when the runtime was started from unmanaged code.
                // This case is reported as 2 rather than as an exception.
                if (entryAssembly == null) {
                    strErrorMsg = "Could not get entry assembly info.";

                    return (2);
                }

                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                
                sb.AppendFormat("FullName={0}\r\n", entryAssembly.FullName);
                sb.AppendFormat("Location={0}\r\n", entryAssembly.Location);
                // ToString is called on EntryPoint directly, so a null entry point throws and the
                // method returns 1.
                sb.AppendFormat("EntryPoint={0}\r\n", entryAssembly.EntryPoint.ToString());
                sb.AppendFormat("AssemblyName={0}\r\n", entryAssembly.GetName().Name);
                sb.AppendFormat("AssemblyFullName={0}\r\n", entryAssembly.GetName().FullName);
                sb.AppendFormat("AssemblyVersion={0}\r\n", entryAssembly.GetName().Version);

                strInfo = sb.ToString();
            } catch (Exception exc) {
                strErrorMsg = "Exception occurred while attempting to get entry assembly info: " + exc.ToString();

                return (1);
            }

            return (0);
        }

        /// <summary>
        /// Formats one certificate as "key=value" lines separated by CRLF: identity, dates, hash,
        /// key details, CNG private-key properties, and optionally each extension. Errors are
        /// appended to strErrMsg only when it is non-null. Partial text built before an error is
        /// still returned.
        /// </summary>
        private String Helper_PrintCertificateInfo(String strLocation, String strStore, X509Certificate2 xCertificate, bool bIncludeExtensionsInfo, ref String strErrMsg) {
            // A null certificate gives "" and an error text. Otherwise strErrMsg is reset to "" so
            // that later errors are appended to a clean value.
            if (xCertificate == null) { if (strErrMsg != null) { strErrMsg = "Input certificate object is null."; } return(""); }
            if (strErrMsg != null) { strErrMsg = ""; }

            System.Text.StringBuilder sb = new System.Text.StringBuilder();

            try {
                sb.AppendFormat("Location={0}\r\n", strLocation);
                sb.AppendFormat("Store={0}\r\n", strStore);
                sb.AppendFormat("SerialNumber={0}\r\n", xCertificate.GetSerialNumberString());
                sb.AppendFormat("Archived={0}\r\n", xCertificate.Archived);
                sb.AppendFormat("FriendlyName={0}\r\n", xCertificate.FriendlyName);
                sb.AppendFormat("EffectiveDate={0}\r\n", xCertificate.GetEffectiveDateString());
                sb.AppendFormat("ExpirationDate={0}\r\n", xCertificate.GetExpirationDateString());
                sb.AppendFormat("Format={0}\r\n", xCertificate.GetFormat());
                sb.AppendFormat("HashCode={0}\r\n", xCertificate.GetHashCode());
                sb.AppendFormat("HashString={0}\r\n", xCertificate.GetCertHashString());
                sb.Append("Hash=");

                // The hash is also written as hex bytes, each followed by a comma. For example,
                // bytes 0xAB 0x01 give "AB,01,", ending with a trailing comma.
                foreach (byte singleByte in xCertificate.GetCertHash()) {
                    sb.AppendFormat("{0:X2},", singleByte);
                }

                sb.Append("\r\n");

                sb.AppendFormat("Issuer={0}\r\n", xCertificate.Issuer);
                sb.AppendFormat("Subject={0}\r\n", xCertificate.Subject);
                sb.AppendFormat("Version={0}\r\n", xCertificate.Version);
                sb.AppendFormat("PublicKey={0}\r\n", xCertificate.GetPublicKeyString());
                sb.AppendFormat("HasPrivateKey={0}\r\n", xCertificate.HasPrivateKey);
                sb.AppendFormat("HasCngKey={0}\r\n", xCertificate.HasCngKey());
                sb.AppendFormat("KeyAlgorithm={0}\r\n", xCertificate.GetKeyAlgorithm());
                sb.AppendFormat("KeyAlgorithmParameters={0}\r\n", xCertificate.GetKeyAlgorithmParametersString());

                /* Private-key object. */
                try {
                    // Private-key output has its own try block, so a failure here is written into
                    // the text and the method carries on with the extensions.
                    System.Security.Cryptography.CngKey cngKey = null;

                    /* Attempt. */
                    try {
                        // Failing to get the key is treated the same as having no key, and the
                        // output shows "CngPrivateKeyObject=null".
                        cngKey = xCertificate.GetCngPrivateKey();
                    } catch {
                        cngKey = null;
                    }
                    
                    if (cngKey == null) {
                        sb.Append("CngPrivateKeyObject=null\r\n");
                    } else {
                        sb.AppendFormat("PrivateKey_Name={0}\r\n", cngKey.KeyName);
                        sb.AppendFormat("PrivateKey_UniqueName={0}\r\n", cngKey.UniqueName);
                        sb.AppendFormat("PrivateKey_HashCode={0}\r\n", cngKey.GetHashCode());
                        sb.AppendFormat("PrivateKey_IsEphemeral={0}\r\n", cngKey.IsEphemeral);
                        sb.AppendFormat("PrivateKey_IsMachineKey={0}\r\n", cngKey.IsMachineKey);
                        sb.AppendFormat("PrivateKey_AlgorithmGroup={0}\r\n", cngKey.AlgorithmGroup);
                        sb.AppendFormat("PrivateKey_Algorithm={0}\r\n", cngKey.Algorithm);
                        sb.AppendFormat("PrivateKey_Size={0}\r\n", cngKey.KeySize);
                        sb.AppendFormat("PrivateKey_ExportPolicy={0}\r\n", cngKey.ExportPolicy);
                        sb.AppendFormat("PrivateKey_Usage={0}\r\n", cngKey.KeyUsage);
                        sb.AppendFormat("PrivateKey_Provider={0}\r\n", cngKey.Provider);
                        sb.AppendFormat("PrivateKey_UIPolicy={0}\r\n", cngKey.UIPolicy);
                    }
                } catch (Exception exc) {
                    sb.Append("PrivateKey_* print exception: " + exc.ToString() + "\r\n");
                    if (strErrMsg != null) { strErrMsg += "PrivateKey_* print exception: " + exc.ToString() + "\r\n"; }
                }
                
                // Extension output is controlled by the caller's flag.
                if (bIncludeExtensionsInfo == true) {
                    if (xCertificate.Extensions == null) {
                        sb.Append("Extensions=null\r\n");
                    } else {
                        sb.AppendFormat("ExtensionsCount={0}\r\n", xCertificate.Extensions.Count);
                        // Extension numbering starts at 1, producing keys such as "Extension1_OID"
                        // and "Extension2_Critical".
                        int extensionIndex = 1;

                        foreach (X509Extension loopExtension in xCertificate.Extensions) {
                            try {
                                sb.AppendFormat("Extension" + extensionIndex + "_OID={0}\r\n", loopExtension.Oid.ToString());
                                sb.AppendFormat("Extension" + extensionIndex + "_OID.FriendlyName={0}\r\n", loopExtension.Oid.FriendlyName);
                                sb.AppendFormat("Extension" + extensionIndex + "_OID.Value={0}\r\n", loopExtension.Oid.Value);
                                sb.AppendFormat("Extension" + extensionIndex + "_Critical={0}\r\n", loopExtension.Critical);
                                sb.AppendFormat("Extension" + extensionIndex + "_Type={0}\r\n", loopExtension.GetType().ToString());
                                sb.AppendFormat("Extension" + extensionIndex + "_Format={0}\r\n", loopExtension.Format(false));
                            } catch (Exception exc) {
                                if (strErrMsg != null) { strErrMsg += "Print exception: " + exc.ToString() + "\r\n"; }
                            }

                            // The index advances even when printing an extension failed. Numbers
                            // therefore follow each extension's position, and a failed one leaves
                            // a gap.
                            extensionIndex += 1;
                        }
                    }
                }
            } catch (Exception exc) {
                if (strErrMsg != null) { strErrMsg += "Print exception: " + exc.ToString() + "\r\n"; }
            }

            return sb.ToString();
        }

        /// <summary>
        /// Searches certificate stores for a certificate whose subject or SHA-1 hash string
        /// matches, ignoring case. An empty location or store name means every StoreLocation or
        /// StoreName value. Returns 1 when at least one match is found. Returns 0 when none is
        /// found and there were no failures. Returns 2 for missing criteria, or when nothing was
        /// found and some store could not be searched. strCertInfo holds the text of the last
        /// match.
        /// </summary>
        public int CertificateExists(String strLocation, String strStore, long lIncludeArchived, String strCertSubject, String strCertHash, long lIncludeCertExtensionsInfo, ref String strCertInfo, ref String strErrorMsg) {
            bool bIncludeCertExtensions = false;
            int iCertificatesFound = 0;
            int iFailures = 0;
            String strLocation_Fixed = Helper_FixInstallShieldString(strLocation);
            String strStore_Fixed = Helper_FixInstallShieldString(strStore);
            String strCertSubject_Fixed = Helper_FixInstallShieldString(strCertSubject);
            String strCertHash_Fixed = Helper_FixInstallShieldString(strCertHash);

            String strCertPrintErrMsg = "";

            /* Check input. */
            if ((String.IsNullOrEmpty(strCertSubject_Fixed)) && (String.IsNullOrEmpty(strCertHash_Fixed))) { strErrorMsg = "Cannot check if certificate exists - certificate name or hash must be specified."; return ((int)2); }
            // Extension details are included only when lIncludeCertExtensionsInfo is exactly 1.
            // Archived certificates are likewise included only when lIncludeArchived is exactly 1.
            if (lIncludeCertExtensionsInfo == 1) { bIncludeCertExtensions = true; }

            strCertInfo = "";
            strErrorMsg = "";

            try {
                /* Loop through all possible locations. */
                foreach (StoreLocation storeLocationEnum in (StoreLocation[])(Enum.GetValues(typeof(StoreLocation)))) {
                    // The location filter compares enum names without regard to case, so
                    // "localmachine" selects StoreLocation.LocalMachine.
                    if ((String.IsNullOrEmpty(strLocation_Fixed)) || (String.Compare(storeLocationEnum.ToString(), strLocation_Fixed, true) == 0)) {
                        /* Loop through all possible certificate-stores. */
                        foreach (StoreName storeNameEnum in (StoreName[])(Enum.GetValues(typeof(StoreName)))) {

                            // The store name is matched the same way against StoreName values, for
                            // example "my" matches My.
                            if ((String.IsNullOrEmpty(strStore_Fixed)) || (String.Compare(storeNameEnum.ToString(), strStore_Fixed, true) == 0)) {
                                X509Store xStore = null;

                                try {
                                    xStore = new X509Store(storeNameEnum, storeLocationEnum);

                                    /* Make sure that xStore is properly initialized. */
                                    if (xStore == null) {
                                        strErrorMsg += "Failed to create a certificate-store object (store name: '" + storeNameEnum.ToString() + "', location: '" + storeLocationEnum.ToString() + "')\r\n";
                                        iFailures++;
                                        continue;
                                    }
                                } catch (Exception exc) {
                                    strErrorMsg += "Failed to create a certificate-store object (store name: '" + storeNameEnum.ToString() + "', location: '" + storeLocationEnum.ToString() + "'): " + exc.ToString() + "\r\n";
                                    iFailures++;
                                    continue;
                                }

                                try {
                                    if (lIncludeArchived == 1) {
                                        // OpenExistingOnly makes opening a store that does not
                                        // exist throw. That store then counts as a failure, so a
                                        // search over all stores that finds nothing can return 2.
                                        xStore.Open(OpenFlags.OpenExistingOnly | OpenFlags.IncludeArchived);
                                    } else {
                                        xStore.Open(OpenFlags.OpenExistingOnly);
                                    }

                                    // Every certificate in each selected store is checked, so the
                                    // same certificate in several stores is counted once per
                                    // store.
                                    foreach (X509Certificate2 loopCert in xStore.Certificates) {
                                        try {
                                            bool bMatch = false;

                                            // The subject must match the whole string, ignoring
                                            // case, such as "CN=Test, O=Example". Partial names do
                                            // not match.
                                            if ((String.IsNullOrEmpty(strCertSubject_Fixed) == false) && (String.Compare(strCertSubject_Fixed, loopCert.Subject, true) == 0)) {
                                                bMatch = true;
                                            }

                                            // Either criterion alone is enough for a match; both
                                            // are checked independently.
                                            if ((String.IsNullOrEmpty(strCertHash_Fixed) == false) && (String.Compare(strCertHash_Fixed, loopCert.GetCertHashString(), true) == 0)) {
                                                bMatch = true;
                                            }

                                            if (bMatch == true) {
                                                iCertificatesFound++;
                                                // Each match overwrites strCertInfo, so after
                                                // several matches only the last certificate's text
                                                // remains, while iCertificatesFound counts all of
                                                // them.
                                                strCertInfo = Helper_PrintCertificateInfo(storeLocationEnum.ToString(), storeNameEnum.ToString(), loopCert, bIncludeCertExtensions, ref strCertPrintErrMsg);
                                            }

                                        } catch (Exception exc) {
                                            strErrorMsg += "Failed to get certificate info (store: '" + xStore.Name + "', location: '" + xStore.Location + "'): " + exc.ToString() + "\r\n";
                                            iFailures++;
                                        }
                                    }
                                    xStore.Close();
                                } catch (Exception exc) {
                                    strErrorMsg += "Failed to open certificate store '" + xStore.Name + "' (location: '" + xStore.Location + "'): " + exc.ToString() + "\r\n";
                                    iFailures++;
                                }
                            }
                        }
                    }
                }
            } catch (Exception exc) {
                strErrorMsg += "Exception occurred while searching for certificate: " + exc.ToString();
                iFailures++;
            }

            // The count summary is appended after any failure messages already collected in
            // strErrorMsg.
            if (iCertificatesFound == 0) {
                strErrorMsg += "Found 0 certificates.";
                if (iFailures > 0) { return ((int)2); }

                return ((int)0);                        /* Success. */
            }

            // Any non-zero count returns 1, even if some stores failed to open.
            if (iCertificatesFound == 1) {
                strErrorMsg += "Found 1 certificate.";
            } else {
                strErrorMsg += "Found " + iCertificatesFound + " certificates.";
            }

            return ((int)1);                            /* Success. */
        }
        
	}

    /// <summary>
    /// Wraps a raw window handle in the IWin32Window interface, so that the handle can be passed
    /// where Windows Forms expects an owner window.
    /// </summary>
    public class Win32Window : IWin32Window {
        private IntPtr handle;
        public Win32Window(IntPtr handle) { this.handle = handle; }

        public IntPtr Handle { get { return handle; } }
    }
}
