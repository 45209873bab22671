/*
 * Helpers for an installer that stops running processes by name and talks to a COM update agent.
 * Process work goes name → Helper_GetProcessIds (pipe-joined IDs) → Helper_KillApp →
 * Helper_KillProcess for each ID, with an optional company-name check before each kill. The static
 * handlers take download events from the agent and write the shared static flags. They also send
 * pipe-delimited "Key=Value|" status strings to a progress window as WM_COPYDATA messages. Static
 * COM references are stacked so ReleaseFNCObjects can free them together.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using System.Diagnostics;
using FNCClient11Lib;

namespace Priveren.InstallUI {
    public class FNCClientUtils : DlgDownloadAndInstallConsts {

        #region Constants

        // fixed install-specific GUID
        const string FNC_AGENT_INSTALL_GUID = "1427BA23-628A-43FC-BA14-3EBF4A793049";

        #endregion Constants

        // Static members are 'eagerly initialized', that is,
        // immediately when class is loaded for the first time.
        // .NET guarantees thread safety for static initialization.
        private static readonly Stack<object> stackFNCObjectsToRelease = new Stack<object>();
        /// <summary>
        /// This is used only to send WM_COPYDATA to the progress window handle.
        /// </summary>
        [DllImport("user32.dll", EntryPoint = "SendMessage", SetLastError = true)]
        static extern int SendMessage(IntPtr hwnd, int wMsg, IntPtr wParam, IntPtr lParam);
        /// <summary>
        /// This is the target window for status messages. While it is IntPtr.Zero, progress updates
        /// are skipped and Helper_SendCopyDataMsgToWindow returns false.
        /// </summary>
        private static IntPtr intptrEvent_ProgressWnd;

        #region private helper methods

        /// <summary>
        /// Cuts the text at the first NUL, because strings from the installer can hold a fixed
        /// buffer padded with '\0'. For example, "notepad\0\0xyz" becomes "notepad". Null, empty or
        /// leading-NUL input gives "", so callers never get null back.
        /// </summary>
        private string Helper_FixInstallShieldString(string strInstallShieldString) {

            if (strInstallShieldString == null)
                return "";
            if (string.IsNullOrEmpty(strInstallShieldString))
                return "";
            if (strInstallShieldString[0] == '\0')
                return "";

            string strOutputString = "";
            System.Text.StringBuilder sbTemp = new System.Text.StringBuilder();
            foreach (char c in strInstallShieldString) {
                if (c == '\0')
                    break;
                sbTemp.AppendFormat("{0}", c);
            }
            strOutputString = sbTemp.ToString();
            return strOutputString;
        }

        /// <summary>
        /// Reading MainModule can throw when the caller may not inspect that process. Any exception
        /// here means false, and no company name check is made.
        /// </summary>
        private bool Helper_CanAccessModulesInfo(Process process) {
            if (process == null)
                return (false);
            try {
                string str = process.MainModule.ModuleName;
            }
            catch (Exception) {
                return (false);
            }
            return (true);
        }

        /// <summary>
        /// Returns 1 if no name is given, 2 if the process lookup throws, and otherwise 0, even
        /// when nothing matches. On success strIDs holds the IDs joined by '|', for example
        /// "1204|3388", or "" if none were found. strErrorMsg always gets a readable summary,
        /// failures and successes alike.
        /// </summary>
        private int Helper_GetProcessIds(string strName, ref string strIDs, ref string strErrorMsg) {

            int iRetCode = 0;
            int iSuccessCount = 0;
            int iErrorCount = 0;
            string strLocalName = "";
            string strFullIDString = "";

            strLocalName = Helper_FixInstallShieldString(strName);

            // initialize local vars
            strFullIDString = "";

            if (string.IsNullOrEmpty(strLocalName)) {
                strErrorMsg = "Process name is not specified.";
                return (1);
            }

            Process[] allProc = null;
            try {
                allProc = Process.GetProcessesByName(strLocalName);
            }
            catch (Exception e) {
                strErrorMsg = "Exception occurred while attempting to get process objects: " + e;
                return (2);
            }

            if (allProc == null) {
                strErrorMsg = "Did not find any processes named '" + strLocalName + "'.";
                strIDs = "";
                return (0);
            }
            if (allProc.Length == 0) {
                strErrorMsg = "Did not find any processes named '" + strLocalName + "'.";
                strIDs = "";
                return (0);
            }

            // initialize other local vars:
            iSuccessCount = 0;
            iErrorCount = 0;
            foreach (Process proc in allProc) {
                // This counts every process returned, before its Id is read, so a process whose Id
                // throws still adds to this count and to iErrorCount.
                ++iSuccessCount;
                try {
                    if (string.IsNullOrEmpty(strFullIDString)) {
                        strFullIDString = proc.Id.ToString();
                    }
                    else {
                        strFullIDString += "|" + proc.Id;
                    }
                }
                catch (Exception e) {
                    strErrorMsg = e.ToString();
                    ++iErrorCount;
                }
            }

            if (iSuccessCount == 0)
                strErrorMsg = "Did not find any matching processes.";
            else if (iSuccessCount == 1)
                strErrorMsg = "Found 1 matching process. Process ID: '" + strFullIDString + "'";
            else
                strErrorMsg = "Found " + iSuccessCount + " matching processes. Process IDs: '" + strFullIDString + "'";
            if (iErrorCount > 0)
                strErrorMsg = strErrorMsg + " (error count: " + iErrorCount + ")";
            // set outparams
            strIDs = strFullIDString;
            return (iRetCode);
        }

        /// <summary>
        /// Returns 1 for an ID that is not positive or when Kill throws. Returns 0 when the process
        /// is already gone, when its company name does not match, and on a successful kill, so
        /// callers must read strErrorMsg to tell these apart.
        /// </summary>
        private int Helper_KillProcess(long lProcessID, string strCompanyName, ref string strErrorMsg) {

            int iRetCode = 0;
            bool bCheckCompanyName = false;
            bool bVerifiedCompanyName = false;
            string strLocalName = "";

            strLocalName = Helper_FixInstallShieldString(strCompanyName);

            if (lProcessID <= 0) {
                strErrorMsg = "Cannot kill process: invalid process ID specified.";
                return 1;
            }

            Process process;
            try {
                // GetProcessById throws when no process has that ID. The catch below treats that
                // as "not running", which is not an error.
                process = Process.GetProcessById((int)lProcessID);
                if (process == null) {
                    strErrorMsg = "Process " + lProcessID + " is not running.";
                    return (0);
                }
            }
            catch {
                strErrorMsg = "Process " + lProcessID + " is not running.";
                return (0);
            }

            // initialize other local vars:
            bCheckCompanyName = false;
            bVerifiedCompanyName = false;

            // enforce company name check only if a valid company name is specified and
            // the Process object has sufficent privileges to access module (file) info
            // on process
            if (!string.IsNullOrEmpty(strLocalName)) {
                bCheckCompanyName = true;
                try {
                    if (Helper_CanAccessModulesInfo(process)) {
                        string strCompanyName1 = process.MainModule.FileVersionInfo.CompanyName;
                        // This is a substring match. The name "Acme" accepts a file version
                        // company "Acme Corp", while any other company leaves the process running.
                        if (strCompanyName1.IndexOf(strLocalName) < 0) {
                            // this process is not the one we are interested in, must be a different app
                            strErrorMsg = "Process " + lProcessID + " was not terminated. '" + strLocalName + "' was not found in process' file version info ('" + strCompanyName1 + "').";
                            return (0);
                        }
                        else {
                            bVerifiedCompanyName = true;
                        }
                    }
                }
                catch { }
            }

            // This point is reached unverified if module info could not be read or the check
            // threw. The empty catch above lets the kill go ahead in those cases.
            try {
                process.Kill();
            }
            catch (Exception e) {
                strErrorMsg = "Exception occurred when attempting to terminate process " + lProcessID + ": " + e;
                return (1);
            }
            if (bCheckCompanyName) {
                if (bVerifiedCompanyName) {
                    strErrorMsg = "Successfully terminated process " + lProcessID + ". (Company name was verified)";
                }
                else {
                    strErrorMsg = "Successfully terminated process " + lProcessID + ". (Company name was not verified)";
                }
            }
            else {
                strErrorMsg = "Successfully terminated process " + lProcessID + ".";
            }
            return (0);
        }

        /// <summary>
        /// Returns 1 if no app name is given, 2 if the process search fails, 3 if at least one kill
        /// failed, and 0 otherwise, including when no process was found. strErrorMsg collects one
        /// line per process, separated by CRLF.
        /// </summary>
        private int Helper_KillApp(string strApp, string strCompanyName, ref string strErrorMsg) {

            int iRetCode = 0;
            string strLocalApp = "";
            string strLocalCompanyName = "";
            string strIDs = "";
            string strLocalErrMsg = "";
            string[] arrayIDs;

            strLocalApp = Helper_FixInstallShieldString(strApp);
            strLocalCompanyName = Helper_FixInstallShieldString(strCompanyName);

            if (string.IsNullOrEmpty(strLocalApp)) {
                strErrorMsg = "Cannot kill app: app name is not specified.";
                return (1);
            }

            // get all process IDs for the app:
            strIDs = "";
            iRetCode = Helper_GetProcessIds(strApp, ref strIDs, ref strLocalErrMsg);
            if (iRetCode != 0) {
                strErrorMsg = "Failed to search for '" + strApp + "' processes: " + strLocalErrMsg;
                return (2);
            }
            if (string.IsNullOrEmpty(strIDs)) {
                strErrorMsg = "Did not find '" + strApp + "' process.";
                return (0);
            }

            // kill all process returned:
            iRetCode = 0; // none of the attempts to kill failed, yet
            strErrorMsg = "";
            // Empty pieces, such as from a trailing '|', are skipped in the loop below.
            arrayIDs = strIDs.Split(new char[] { '|' });
            strErrorMsg = "";
            foreach (string strID in arrayIDs) {
                if (string.IsNullOrEmpty(strID))
                    continue;
                // A failure does not stop the loop. The remaining IDs are still tried, and
                // iRetCode stays 3 once it is set.
                if (Helper_KillProcess(Convert.ToInt64(strID), strLocalCompanyName, ref strLocalErrMsg) != 0) {
                    // failed to kill one of the processes
                    if (strErrorMsg.Length > 0)
                        strErrorMsg = strErrorMsg + "\r\n";
                    strErrorMsg = strErrorMsg + "Failed to kill '" + strApp + "' process " + strID + ": " + strLocalErrMsg;
                    iRetCode = 3;
                }
                else {
                    if (strErrorMsg.Length > 0)
                        strErrorMsg = strErrorMsg + "\r\n";
                    strErrorMsg = strErrorMsg + "Successfully killed '" + strApp + "' - " + strLocalErrMsg;
                }
            }

            return iRetCode;
        }

        /// <summary>
        /// Objects come off in reverse push order and are fully released from COM. An exception
        /// stops the loop, and any objects still on the stack stay there. It is swallowed, so
        /// callers get no error.
        /// </summary>
        private static void ReleaseFNCObjects() {
            try {
                while (stackFNCObjectsToRelease.Count > 0) {
                    object obj = stackFNCObjectsToRelease.Pop();
                    if (obj != null) {
                        Marshal.FinalReleaseComObject(obj);
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Helper method used to send messages to progress window
        /// </summary>
        private static bool Helper_SendCopyDataMsgToWindow(IntPtr intptrWindow, string strMsg) {

            // The string is copied to unmanaged UTF-16 memory and wrapped in a structure placed in
            // a second block. That block's pointer goes as lParam of message 74 (WM_COPYDATA).
            // Both blocks are freed on both the success path and the exception path. Returns false
            // for a zero handle, an empty message or any exception.
            CopyDataStruct cds = new CopyDataStruct();
            IntPtr lParameter = IntPtr.Zero;

            if (intptrWindow == IntPtr.Zero)
                return false;
            if (string.IsNullOrEmpty(strMsg))
                return false;

            try {
                // copy data to cds
                cds.dwData = (IntPtr)25;
                // The byte count includes the terminating NUL. For "abc" it is 3*2+2 = 8 bytes.
                cds.cbData = strMsg.Length * sizeof(Char) + sizeof(Char);
                cds.lpData = Marshal.StringToHGlobalUni(strMsg);

                // convert cds to lParameter
                lParameter = Marshal.AllocHGlobal(Marshal.SizeOf(cds));
                Marshal.StructureToPtr(cds, lParameter, true);

                // send message (WM_COPYDATA)
                SendMessage(intptrWindow, 74, IntPtr.Zero, lParameter);

                // freeup memory:
                Marshal.FreeHGlobal(cds.lpData);
                // Zeroing the pointer after freeing keeps the catch block from freeing it a second
                // time.
                cds.lpData = IntPtr.Zero;
                Marshal.FreeHGlobal(lParameter);
            }
            catch {
                // Only blocks that were allocated before the failure are freed here.
                if (cds.lpData != IntPtr.Zero)
                    Marshal.FreeHGlobal(cds.lpData);
                if (lParameter != IntPtr.Zero)
                    Marshal.FreeHGlobal(lParameter);
                return false;
            }

            return true;
        }

        /// <summary>
        /// A helper function to read various notification properties
        /// </summary>
        private static string Helper_GetNotificationProperty(FNCClient11Lib.Notification nNotification,
                                                            FNCClient11Lib.NotificationProperty npProperty,
                                                            int iMaxLength,
                                                            string strNewLineReplace) {
            // A length that is zero or negative means the 4095-character cap. The value is cut to
            // the cap before newlines are replaced, so a replacement longer than one character can
            // make the result longer than iMaxLength. Blank values and any exception both give "".
            string strOutputProperty = "";
            const int iMaxStringLength = 4095;

            // INotification6 is what NotificationProperty was defined in

            // make sure max value is correct:
            if (iMaxLength <= 0)
                iMaxLength = iMaxStringLength;

            try {
                // get property
                strOutputProperty = ((FNCClient11Lib.INotification6)nNotification).GetProperty(npProperty);
                if (string.IsNullOrWhiteSpace(strOutputProperty))
                    return "";

                // truncate if too long
                if (strOutputProperty.Length > iMaxLength)
                    strOutputProperty = strOutputProperty.Substring(0, iMaxLength);

                // replace newlines
                if (!string.IsNullOrEmpty(strNewLineReplace)) {
                    // "\r\n" is replaced first so that a Windows line break becomes one
                    // replacement, not two. Lone "\r" and "\n" are handled afterwards.
                    strOutputProperty = strOutputProperty.Replace("\r\n", strNewLineReplace);
                    strOutputProperty = strOutputProperty.Replace("\r", strNewLineReplace);
                    strOutputProperty = strOutputProperty.Replace("\n", strNewLineReplace);
                }
            }
            catch (Exception e) {
                string str = e.ToString(); // shush the warning
                return ("");
            }

            return strOutputProperty;
        }

        #endregion private helper methods

        #region FNC event handlers

        /// <summary>
        /// Records that the download finished and its raw result. Exactly one of the successful,
        /// cancelled and failed flags is set: 0 means success, the one listed code means
        /// cancellation, and anything else means failure.
        /// </summary>
        private static void FNCNotificationEvent_DownloadComplete(int iRetCode) {
            bEvent_FNCNotificationDownloadFinished = true;
            lEvent_FNCNotificationDownloadResult = iRetCode;
            if (lEvent_FNCNotificationDownloadResult == 0) {
                bEvent_FNCNotificationDownloadSuccessful = true;
                bEvent_FNCNotificationDownloadCancelled = false;
                bEvent_FNCNotificationDownloadFailed = false;
            }
            else if (lEvent_FNCNotificationDownloadResult == -2147467260) {
                // This result code is treated as a user cancellation, not as a failure.
                bEvent_FNCNotificationDownloadSuccessful = false;
                bEvent_FNCNotificationDownloadCancelled = true;
                bEvent_FNCNotificationDownloadFailed = false;
            }
            else {
                bEvent_FNCNotificationDownloadSuccessful = false;
                bEvent_FNCNotificationDownloadCancelled = false;
                bEvent_FNCNotificationDownloadFailed = true;
            }
        }

        private static void FNCNotificationEvent_DownloadBegin() {
            bEvent_FNCNotificationDownloadStarted = true;
        }

        /// <summary>
        /// Each progress event first checks for the cancel file. If it exists, the cancel path runs
        /// and no progress is reported. Otherwise a progress message is sent only when the
        /// percentage differs from the last value seen.
        /// </summary>
        private static void FNCNotificationEvent_ProgressChanged(int iBytes, int iPercent, string strTransferRate, string strTimeRemaining) {

            string strMsg = "";
            string strPctComplete = "";

            // File.Exists returns false for the initial empty path, so cancellation can only be
            // detected once a path has been stored.
            if (File.Exists(lEvent_FNCFNCNotificationDownloadCancelFile)) {
                if (!bEvent_FNCNotificationDownloadCancelling) {
                    // send message to progress form to update caption to 'Canceling...'
                    strMsg = "StatusType=DownloadCancel|";
                    strMsg += "ProductID=" + strEvent_ProductID + "|";
                    strMsg += "DownloadCancelCaption=Cancelling|";
                    strMsg += "ProductDetailMsg=Received cancellation request...|";
                    Helper_SendCopyDataMsgToWindow(intptrEvent_ProgressWnd, strMsg);

                    // With no notification object there is nothing to cancel. The cancelling flag
                    // stays false, so each later event while the file exists sends these messages
                    // again.
                    if (m_oNotification == null) {
                        strMsg = "StatusType=DownloadCancel|";
                        strMsg += "ProductID=" + strEvent_ProductID + "|";
                        strMsg += "DownloadCancelCaption=Cancelling|";
                        strMsg += "ProductDetailMsg=Forcing cancellation...|";
                        Helper_SendCopyDataMsgToWindow(intptrEvent_ProgressWnd, strMsg);
                        return;
                    }

                    // Once the cancelling flag is set below, later events that see the cancel file
                    // return at once, so CancelUpdate is requested only once.
                    ++bEvent_FNCNotificationDownloadCancelCounter;

                    strMsg = "StatusType=DownloadCancel|";
                    strMsg += "ProductID=" + strEvent_ProductID + "|";
                    strMsg += "DownloadCancelCaption=Cancelling|";
                    strMsg += "ProductDetailMsg=Cancelling download...|";
                    Helper_SendCopyDataMsgToWindow(intptrEvent_ProgressWnd, strMsg);

                    // cancel the download
                    bEvent_FNCNotificationDownloadCancelling = true;
                    ((FNCClient11Lib.INotification6)m_oNotification).CancelUpdate();
                }
                return;
            }

            // only send progress change messages when the progress has changed
            if (iPercent == iEvent_CurProgress)
                return;

            // The raw value is stored before clamping. A repeated out-of-range value such as -1 is
            // therefore filtered out as unchanged.
            iEvent_CurProgress = iPercent;

            // A negative value is shown as 0 with unknown completion and time, and a value above
            // 100 is shown as 100. For example, 37 with "2 min" becomes
            // "DownloadProgress=37|ProductDetailMsg=37% complete\nTime remaining: 2 min|".
            if (iPercent < 0) {
                iPercent = 0;
                strPctComplete = "% complete: unknown";
                strTimeRemaining = "unknown";
            }
            else if (iPercent > 100) {
                iPercent = 100;
                strPctComplete = iPercent + "% complete";
            }
            else {
                strPctComplete = iPercent + "% complete";
            }

            try {
                if (intptrEvent_ProgressWnd != IntPtr.Zero) {
                    strMsg = "StatusType=DownloadProgress|";
                    strMsg += "ProductID=" + strEvent_ProductID + "|";
                    strMsg += "DownloadProgress=" + iPercent + "|";
                    strMsg += "ProductDetailMsg=" + strPctComplete;
                    if (string.IsNullOrEmpty(strTimeRemaining))
                        strMsg += "|";
                    else
                        strMsg += "\nTime remaining: " + strTimeRemaining + "|";
                    Helper_SendCopyDataMsgToWindow(intptrEvent_ProgressWnd, strMsg);
                }
            }
            catch { }
        }

        #endregion FNC event handlers

        #region event variables updated by event handlers
        /// <summary>
        /// These are static so that the static COM event handlers can write them. Their starting
        /// values mean no download has started, and a result of -1 means no result yet.
        /// </summary>
        private static bool bEvent_FNCNotificationDownloadStarted = false;
        private static bool bEvent_FNCNotificationDownloadFinished = false;
        private static bool bEvent_FNCNotificationDownloadSuccessful = false;
        private static bool bEvent_FNCNotificationDownloadCancelling = false;
        private static int bEvent_FNCNotificationDownloadCancelCounter = 0;
        private static bool bEvent_FNCNotificationDownloadCancelled = false;
        private static bool bEvent_FNCNotificationDownloadFailed = false;
        private static Int64 lEvent_FNCNotificationDownloadResult = -1;
        /// <summary>
        /// This is the path whose existence signals a cancel request during progress events. It
        /// starts empty.
        /// </summary>
        private static string lEvent_FNCFNCNotificationDownloadCancelFile = "";
        private static string strEvent_ProductID = "";
        /// <summary>
        /// Starts at -1 so that the first real percentage, even 0, always counts as a change.
        /// </summary>
        private static int iEvent_CurProgress = -1;
        #endregion event variables updated by event handlers

        #region class members

        // Keep FNCClient11Lib objects object alive --> static keyword
        private static USAgent m_oFNCAgent = null;
        private static NotificationCollection m_oNotifications = null;
        /// <summary>
        /// The progress handler uses this object to call CancelUpdate. While it is null, a cancel
        /// request can only be reported to the window, not carried out.
        /// </summary>
        private static Notification m_oNotification = null;

        #endregion class members
    }

}
