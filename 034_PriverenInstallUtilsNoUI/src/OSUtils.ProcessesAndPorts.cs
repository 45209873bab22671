using System;
using System.Diagnostics;
using System.DirectoryServices;
using System.DirectoryServices.AccountManagement;
using System.DirectoryServices.Protocols;
using System.IO;
using System.Runtime.InteropServices;
using System.ComponentModel;
using System.Text;
using Microsoft.Win32;
using Microsoft.Win32.TaskScheduler;
using Microsoft.Web.Administration;

namespace Priveren.InstallUtilsNoUI
{
    public partial class OSUtils
    {
        /// <summary>
        /// Gets information about all currently running processes.
        /// </summary>
        /// <param name="strOutputFile">Output file. All processes' info will be saved in this file.</param>
        /// <param name="strErrorMsg">This variable is filled with information about an error
        /// that occurred (if any).</param>
        /// <returns>0 if successful; 1 otherwise (invalid output file specified); 2 otherwise
        /// (could not get processes' info); 3 otherwise (could not open output file for writing)</returns>
        public int OSGetAllProcessesInfo(string strOutputFile, ref string strErrorMsg)
        {
            string strFixedOutputFile = Helper_FixInstallShieldString(strOutputFile);
            TextWriter tw;
            Process[] processArray = null;

            if (string.IsNullOrEmpty(strFixedOutputFile))
            {
                strErrorMsg = "Output file is not specified.";
                return 1;
            }

            // Get the array of Process objects
            try
            {
                processArray = Process.GetProcesses();
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred while attempting to get process objects: " + e.ToString();
                return 2;
            }
            if (processArray == null)
            {
                strErrorMsg = "Could not get process objects.";
                return 2;
            }
            // Try to open output file for writing
            try
            {
                // StreamWriter replaces any existing file at this path.
                tw = new StreamWriter(strFixedOutputFile);
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred while attempting to open output file for writing: " + e.ToString();
                return 3;
            }
            // Find out whether calling process is 64-bit or not
            if (Environment.Is64BitProcess)
            {
                // Calling process is 64-bit
                tw.WriteLine("Calling process 32-bit/64-bit: 64-bit");
            }
            else
            {
                // Calling process is not 64-bit
                tw.WriteLine("Calling process 32-bit/64-bit: 32-bit");
            }

            // Write some stuff
            tw.WriteLine("Process count: " + processArray.Length);
            int eCount = 0;
            foreach (Process p in processArray)
            {
                try
                {
                    if (p.Id == 0)
                    {
                        // skip [System Idle Process]
                        continue;
                    }

                    tw.WriteLine("----------------------------------------------------");
                    tw.WriteLine("Process.ID: " + p.Id);
                    tw.WriteLine("Process.ProcessName: '" + p.ProcessName + "'");
                    // StartTime can throw for processes this one may not open. The exception then
                    // ends this process's entry early: the lines already written stay in the file,
                    // and eCount goes up.
                    tw.WriteLine("Process.StartTime: '" + p.StartTime + "'");
                    tw.WriteLine("Process.StartInfo.FileName: '" + p.StartInfo.FileName + "'");
                    tw.WriteLine("Process.StartInfo.Arguments: '" + p.StartInfo.Arguments + "'");
                    tw.WriteLine("Process.StartInfo.WorkingDirectory: '" + p.StartInfo.WorkingDirectory + "'");
                    tw.WriteLine("Process.Threads.Count: '" + p.Threads.Count + "'");

                    // Ok, here we have a problem!
                    // p.MainModule and p.Modules are inaccessible properties if a 64-bit OS
                    // runs a 32-bit process and tries to access another 64-bit process
                    // (or if the OS is 64-bit and the IU process is 32-bit and the other process is 64-bit)
                    bool bCheckModules = false;
                    if (Environment.Is64BitOperatingSystem == false)
                    {
                        // OS is not 64-bit, access modules for sure
                        bCheckModules = true;
                    }
                    else
                    {
                        // OS is 64-bit, test matching is needed
                        bool bProcessIs64Bit = false;
                        // Only results below 0, exactly 0 and exactly 1 write a bitness line. Any
                        // other value writes none.
                        Int32 nProcessIsWow64 = Helper_Is64bitProcess(p);

                        if (nProcessIsWow64 < 0)
                        {
                            tw.WriteLine("32-bit/64-bit: could not determine");
                            bProcessIs64Bit = !Environment.Is64BitProcess;
                        }

                        if (nProcessIsWow64 == 0)
                        {
                            tw.WriteLine("32-bit/64-bit: 32-bit");
                            bProcessIs64Bit = false;
                        }

                        if (nProcessIsWow64 == 1)
                        {
                            tw.WriteLine("32-bit/64-bit: 64-bit");
                            bProcessIs64Bit = true;
                        }

                        // If both are 32-bit, or both are 64-bit, try to check modules
                        bCheckModules = (bProcessIs64Bit == Environment.Is64BitProcess);

                        bCheckModules = Helper_CanAccessModulesInfo(p);
                    }

                    if (bCheckModules == false)
                    {
                        // When modules are not read, the entry holds only the fields above plus
                        // this note.
                        tw.WriteLine("Did not access modules info.");
                    }
                    else
                    {
                        // Normal ending
                        tw.WriteLine("Process.MainModule.ModuleName: '" + p.MainModule.ModuleName + "'");
                        tw.WriteLine("Process.MainModule.FileName: '" + p.MainModule.FileName + "'");
                        tw.WriteLine("Process.MainModule.FileVersionInfo.InternalName: '" + p.MainModule.FileVersionInfo.InternalName + "'");
                        tw.WriteLine("Process.MainModule.FileVersionInfo.CompanyName: '" + p.MainModule.FileVersionInfo.CompanyName + "'");
                        tw.WriteLine("Process.MainModule.FileVersionInfo.FileName: '" + p.MainModule.FileVersionInfo.FileName + "'");
                        tw.WriteLine("Process.MainModule.FileVersionInfo.FileVersion: '" + p.MainModule.FileVersionInfo.FileVersion + "'");
                        tw.WriteLine("Process.MainModule.FileVersionInfo.ProductVersion: '" + p.MainModule.FileVersionInfo.ProductVersion + "'");
                        tw.WriteLine("Process.MainModule.FileVersionInfo.ProductName: '" + p.MainModule.FileVersionInfo.ProductName + "'");
                        tw.WriteLine("Process.Modules.Count: " + p.Modules.Count);
                        foreach (ProcessModule pm in p.Modules)
                        {
                            // A module whose name cannot be read is listed as "<null>", and the
                            // loop goes on to the next module.
                            try
                            {
                                tw.WriteLine("\tModule.ModuleName: '" + pm.ModuleName + "'");
                            }
                            catch
                            {
                                tw.WriteLine("\tModule.ModuleName: <null>");
                            }
                        }
                    }

                    tw.WriteLine("");
                }
                catch (Exception e)
                {
                    // Text from the partly written entry stays above this line, so one entry can
                    // end in an exception instead of a blank line.
                    tw.WriteLine("Exception occurred while accessing process info: " + e.ToString());
                    eCount++;
                }
            }
            // Write footer
            tw.WriteLine("");
            tw.WriteLine("--- End -------------------------------------------------");
            tw.Close();
            // The error count goes out through strErrorMsg even on success. It counts processes
            // whose entries ended in an exception.
            strErrorMsg = "Saved processes info in '" + strFixedOutputFile + "'. Error count: " + eCount;
            return 0;
        }

        /// <summary>
        /// Search for processes that reside in a specified DLL.
        /// </summary>
        /// <param name="strDLL">The file to look for in current processes.</param>
        /// <param name="strProcessInfo">This variable is filled with process IDs, names, start
        /// times, and other information if any processes are found; empty string if none are
        /// found.</param>
        /// <param name="strErrorMsg">This variable is filled with information about an error
        /// that occurred (if any).</param>
        /// <returns>0 if successful (may return 0 with error message); 1 otherwise (DLL not
        /// specified); 2 otherwise (could not get processes' info).</returns>
        public int OSFindProcessesUsingDLL(string strDLL, ref string strProcessInfo, ref string strErrorMsg)
        {
            bool bHasFolder = false;
            int nMatchCount = 0;
            string strFixedDLL = Helper_FixInstallShieldString(strDLL);
            Process[] processArray = null;

            // Both outputs start empty because the loop below only appends to them.
            strErrorMsg = "";
            strProcessInfo = "";
            if (string.IsNullOrEmpty(strFixedDLL))
            {
                strErrorMsg = "Cannot search for processes: DLL is not specified.";
                return 1;
            }

            // Was a long filename path specified?
            if (strFixedDLL.IndexOf('\\') > 0)
            {
                bHasFolder = true;
            }

            // Get the array of Process objects
            try
            {
                processArray = Process.GetProcesses();
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred while attempting to get process objects: " + e.ToString();
                return 2;
            }
            if (processArray == null)
            {
                strErrorMsg = "Could not get process objects.";
                return 2;
            }

            foreach (Process p in processArray)
            {
                try
                {
                    if (p.Id == 0)
                    {
                        // Skip [System Idle Process]
                        continue;
                    }

                    // Ok, here we have a problem!
                    // p.MainModule and p.Modules are inaccessible properties if a 64-bit OS
                    // runs a 32-bit process and tries to access another 64-bit process
                    // (or if the OS is 64-bit and the IU process is 32-bit and the other process is 64-bit)
                    bool bCheckModules = false;
                    if (Environment.Is64BitOperatingSystem == false)
                    {
                        // OS is not 64-bit, access modules for sure
                        bCheckModules = true;
                    }
                    else
                    {
                        // OS is 64-bit
                        bCheckModules = Helper_CanAccessModulesInfo(p);
                    }
                    if (bCheckModules)
                    {
                        // Normal ending
                        ProcessModuleCollection processModules = null;
                        try
                        {
                            // Reading Modules can throw when access is denied or the process has
                            // exited. Such processes are skipped without any message.
                            processModules = p.Modules;
                        }
                        catch
                        {
                            continue;
                        }
                        if (processModules == null)
                        {
                            continue;
                        }

                        // Go through process' modules (there is a module for the exucutable and each
                        // of the .DLL files that the process loaded
                        foreach (ProcessModule pm in processModules)
                        {
                            string strProcessExeFilename = "";
                            try
                            {
                                strProcessExeFilename = pm.FileName;
                                if (string.IsNullOrEmpty(strProcessExeFilename))
                                {
                                    strErrorMsg = strErrorMsg + "Could not get module file.\r\n";
                                    continue;
                                }
                            }
                            catch (Exception e)
                            {
                                strErrorMsg = strErrorMsg + "Could not get module file: " + e.ToString() + "\r\n";
                                continue;
                            }

                            string strLongFilename = "";
                            try
                            {
                                // FullName turns the module path into an absolute path before
                                // comparing. A path FileInfo rejects lands in the catch, and the
                                // module is skipped.
                                strLongFilename = (new System.IO.FileInfo(strProcessExeFilename)).FullName;
                                if (string.IsNullOrEmpty(strLongFilename))
                                {
                                    strErrorMsg = strErrorMsg + "Could not convert '" + strProcessExeFilename +
                                        "' to long filename format.\r\n";
                                    continue;
                                }
                            }
                            catch (Exception e)
                            {
                                strErrorMsg = strErrorMsg + "Could not convert to long filename format: " +
                                    e.ToString() + "\r\n";
                                continue;
                            }

                            // If a long filename was specified, check if it matches
                            bool bFoundMatch = false;
                            // Without a path, the match is an ordinal, case-insensitive test on
                            // the end of the module's full path.
                            if (bHasFolder)
                            {
                                // With a path, the module's full path must equal the given value
                                // as a whole, ignoring case. The value must therefore be a full
                                // absolute path.
                                if (string.Compare(strLongFilename, strFixedDLL, true) == 0)
                                {
                                    // This is a match
                                    nMatchCount++;
                                    bFoundMatch = true;
                                }
                            }
                            else
                            {
                                // Check if strLongFilename ends with given file name
                                if (strLongFilename.EndsWith(strFixedDLL, StringComparison.OrdinalIgnoreCase))
                                {
                                    // This is a match
                                    nMatchCount++;
                                    bFoundMatch = true;
                                }
                            }

                            if (bFoundMatch == true)
                            {
                                // Match found, add data to output
                                StringBuilder sbFoundMatchInfo = new StringBuilder();
                                // The bracketed number counts matches across all processes,
                                // starting at 1.
                                sbFoundMatchInfo.AppendFormat("[{0}]\r\n", nMatchCount);
                                try
                                {
                                    // The details written belong to the process's main executable,
                                    // not to the matched DLL. Each field is read in its own try,
                                    // so one unreadable field only writes "<null>".
                                    sbFoundMatchInfo.AppendFormat("ModuleName={0}\r\n", p.MainModule.ModuleName);
                                }
                                catch
                                {
                                    sbFoundMatchInfo.AppendFormat("ModuleName=<null>\r\n");
                                }
                                try
                                {
                                    sbFoundMatchInfo.AppendFormat("FileName={0}\r\n", p.MainModule.FileName);
                                }
                                catch
                                {
                                    sbFoundMatchInfo.AppendFormat("FileName=<null>\r\n");
                                }
                                try
                                {
                                    sbFoundMatchInfo.AppendFormat("FileVersionInfo.InternalName={0}\r\n", p.MainModule.FileVersionInfo.InternalName);
                                }
                                catch
                                {
                                    sbFoundMatchInfo.AppendFormat("FileVersionInfo.InternalName=<null>\r\n");
                                }
                                try
                                {
                                    sbFoundMatchInfo.AppendFormat("FileVersionInfo.CompanyName={0}\r\n", p.MainModule.FileVersionInfo.CompanyName);
                                }
                                catch
                                {
                                    sbFoundMatchInfo.AppendFormat("FileVersionInfo.CompanyName=<null>\r\n");
                                }
                                try
                                {
                                    sbFoundMatchInfo.AppendFormat("FileVersionInfo.FileName={0}\r\n", p.MainModule.FileVersionInfo.FileName);
                                }
                                catch
                                {
                                    sbFoundMatchInfo.AppendFormat("FileVersionInfo.FileName=<null>\r\n");
                                }
                                try
                                {
                                    sbFoundMatchInfo.AppendFormat("FileVersionInfo.FileVersion={0}\r\n", p.MainModule.FileVersionInfo.FileVersion);
                                }
                                catch
                                {
                                    sbFoundMatchInfo.AppendFormat("FileVersionInfo.FileVersion=<null>\r\n");
                                }
                                try
                                {
                                    sbFoundMatchInfo.AppendFormat("FileVersionInfo.ProductVersion={0}\r\n", p.MainModule.FileVersionInfo.ProductVersion);
                                }
                                catch
                                {
                                    sbFoundMatchInfo.AppendFormat("FileVersionInfo.ProductVersion=<null>\r\n");
                                }
                                try
                                {
                                    sbFoundMatchInfo.AppendFormat("FileVersionInfo.ProductName={0}\r\n", p.MainModule.FileVersionInfo.ProductName);
                                }
                                catch
                                {
                                    sbFoundMatchInfo.AppendFormat("FileVersionInfo.ProductName=<null>\r\n");
                                }

                                // A process can add more than one block if several of its modules
                                // match.
                                strProcessInfo = strProcessInfo + sbFoundMatchInfo.ToString();
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    strErrorMsg = strErrorMsg + "Exception while processing process object: " + e.ToString() +
                        "\r\n";
                }
            }

            if (nMatchCount == 1)
            {
                strErrorMsg = "Found 1 process.";
            }
            else
            {
                strErrorMsg = "Found " + nMatchCount + " processes.";
            }
            return 0;
        }

        /// <summary>
        /// Search for processes with a given name.
        /// </summary>
        /// <param name="strName">Process name (e.g. notepad). See remarks.</param>
        /// <param name="strIDs">This variable is filled with a '|'-delimited list of process IDs for
        /// each matching process.</param>
        /// <param name="strErrorMsg">This variable is filled with information about an error
        /// that occurred (if any).</param>
        /// <returns>0 if successful (may return 0 with error message); 1 otherwise (process name not
        /// specified); 2 otherwise (could not get processes' info).</returns>
        public int OSGetProcessIds(string strName, ref string strIDs, ref string strErrorMsg)
        {
            int nMatchCount = 0;
            int nErrorCount = 0;
            string strFixedName = Helper_FixInstallShieldString(strName);
            string strReturnIDs = "";
            Process[] pArray = null;

            if (string.IsNullOrEmpty(strFixedName))
            {
                strErrorMsg = "Process name is not specified.";
                return 1;
            }

            // Get the array of Process objects
            try
            {
                // The name is matched without its extension, e.g. "notepad" and not "notepad.exe".
                pArray = Process.GetProcessesByName(strFixedName);
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred while attempting to get process objects: " + e.ToString();
                return 2;
            }
            if (pArray == null)
            {
                strErrorMsg = "Did not find any processes named '" + strFixedName + "'.";
                strIDs = "";
                return 0;
            }
            // No matches is still a success: return 0 with an empty strIDs, which OSKillApp reads
            // as nothing to kill.
            if (pArray.Length == 0)
            {
                strErrorMsg = "Did not find any processes named '" + strFixedName + "'.";
                strIDs = "";
                return 0;
            }

            // Go through process array (see remarks on .GetProcessesByName()) and find matching processes
            nMatchCount = 0;
            nErrorCount = 0;
            foreach (Process p in pArray)
            {
                // GetProcessesByName() is supposed to return processes with name matching strFixedName,
                // so every returned process counts as a match; only the process ID is read here.
                nMatchCount++;
                // The count is raised before the ID is read. A process whose ID cannot be read
                // therefore still counts as a match, but no ID is added to the list.
                try
                {
                    if (string.IsNullOrEmpty(strReturnIDs))
                    {
                        strReturnIDs = p.Id.ToString();
                    }
                    else
                    {
                        // IDs are joined with '|', e.g. "1204|3308", with no separator before the
                        // first.
                        strReturnIDs = strReturnIDs + "|" + p.Id;
                    }
                }
                catch (Exception e)
                {
                    // Only the last exception text is kept here, and the summary below replaces
                    // it. The error count appended afterwards is what survives.
                    strErrorMsg = e.ToString();
                    nErrorCount++;
                }
            }

            if (nMatchCount == 0)
            {
                strErrorMsg = "Did not find any matching processes.";
            }
            else if (nMatchCount == 1)
            {
                strErrorMsg = "Found 1 matching process. Process ID: '" + strReturnIDs + "'";
            }
            else
            {
                strErrorMsg = "Found " + nMatchCount + " matching processes. Process IDs: '" + strReturnIDs + "'";
            }
            if (nErrorCount > 0)
            {
                strErrorMsg = strErrorMsg + " (error count: " + nErrorCount + ")";
            }
            strIDs = strReturnIDs;
            return 0;
        }

        /// <summary>
        /// Kill the specified process if specified company name matches or no company name was specified.
        /// </summary>
        /// <param name="lProcessID">Process ID of process to look for. Not -1.</param>
        /// <param name="strCompanyName">Expect this company name in file version info</param>
        /// <param name="strErrorMsg">This parameter is filled with error or success message once
        /// function returns.</param>
        /// <returns>0 if successful (may return 0 with error message); 1 otherwise</returns>
        public int OSKillProcess(long lProcessID, string strCompanyName, ref string strErrorMsg)
        {
            bool bCompanyVerificationRequested = false;
            bool bCompanyVerificationPerformed = false;
            string strFixedCompanyName = Helper_FixInstallShieldString(strCompanyName);
            Process p;

            // Zero (System Idle Process) and negative IDs are rejected before any lookup.
            if (lProcessID <= 0)
            {
                strErrorMsg = "Cannot kill process: invalid process ID specified.";
                return 1;
            }
            // Get a process object of specified ID 
            try
            {
                // GetProcessById throws rather than returning null when no such process exists.
                // Both cases are reported as "not running" with return 0, so a process that has
                // already gone counts as success for OSKillApp.
                p = Process.GetProcessById((int)lProcessID);
                if (p == null)
                {
                    strErrorMsg = "Process " + lProcessID + " is not running.";
                    return 0;
                }
            }
            catch
            {
                strErrorMsg = "Process " + lProcessID + " is not running.";
                return 0;
            }

            // Both flags start false so the final message reflects only what happened in this
            // call.
            bCompanyVerificationRequested = false;
            bCompanyVerificationPerformed = false;

            // Was company name verification requested?
            if (string.IsNullOrEmpty(strFixedCompanyName) == false)
            {
                bCompanyVerificationRequested = true;
                try
                {
                    // Ok, here we have a problem!
                    // p.MainModule and p.Modules are inaccessible properties if a 64-bit OS
                    // runs a 32-bit process and tries to access another 64-bit process
                    // (or if the OS is 64-bit and the IU process is 32-bit and the other process is 64-bit)
                    if (Helper_CanAccessModulesInfo(p))
                    {
                        string strFileVersionInfoCompanyName = p.MainModule.FileVersionInfo.CompanyName;
                        // IndexOf is a case-sensitive substring test. The expected name only has
                        // to appear somewhere inside the CompanyName text, with matching case.
                        if (strFileVersionInfoCompanyName.IndexOf(strFixedCompanyName) < 0)
                        {
                            strErrorMsg = "Process " + lProcessID + " was not terminated. '" + strFixedCompanyName +
                                "' was not found in process' file version info ('" + strFileVersionInfoCompanyName + "').";
                            return 0;
                        }
                        bCompanyVerificationPerformed = true;
                    }
                }
                catch
                {
                    // This should not happen, but just in case. The company name stays
                    // unverified and the code will attempt to kill the process.
                }
            }

            // No company name requested, or a matching company name was found --kill the process
            try
            {
                // Kill requests termination and returns without waiting for the process to exit.
                // It throws if access is denied or the process has already exited, and both cases
                // are reported as return 1.
                p.Kill();
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when attempting to terminate process " + lProcessID + ": " +
                    e.ToString();
                return 1;
            }

            if (bCompanyVerificationRequested)
            {
                if (bCompanyVerificationPerformed)
                {
                    strErrorMsg = "Successfully terminated process " + lProcessID + ". (Company name was verified)";
                }
                else
                {
                    strErrorMsg = "Successfully terminated process " + lProcessID + ". (Company name was not verified)";
                }
            }
            else
            {
                strErrorMsg = "Successfully terminated process " + lProcessID + ".";
            }
            return 0;
        }

        /// <summary>
        /// Kill all running instances of an application if specified company name matches
        /// or no company name was specified.
        /// </summary>
        /// <param name="strApp">Application name, e.g. 'notepad' (see remarks)</param>
        /// <param name="strCompanyName">Expect this company name in file version info</param>
        /// <param name="strErrorMsg">This parameter is filled with error or success message once
        /// function returns.</param>
        /// <returns>0 if successful (or no process found); 1 otherwise (app name not specified);
        /// 2 otherwise (could not search for processes); 3 otherwise (could not kill a process)</returns>
        public int OSKillApp(string strApp, string strCompanyName, ref string strErrorMsg)
        {
            string strFixedApp = Helper_FixInstallShieldString(strApp);
            string strFixedCompanyName = Helper_FixInstallShieldString(strCompanyName);
            string strErrorMsgInternal = "";

            // The check uses the fixed value, so an input that fixes to empty is refused before
            // any search.
            if (string.IsNullOrEmpty(strFixedApp))
            {
                strErrorMsg = "Cannot kill app: app name is not specified.";
                return 1;
            }

            // Get application's process IDs
            string strIDs = "";
            if (OSGetProcessIds(strApp, ref strIDs, ref strErrorMsgInternal) != 0)
            {
                strErrorMsg = "Failed to search for '" + strApp + "' processes: " + strErrorMsgInternal;
                return 2;
            }
            // An empty list with a 0 result from OSGetProcessIds means no matching process, which
            // is not an error.
            if (string.IsNullOrEmpty(strIDs))
            {
                strErrorMsg = "Did not find '" + strApp + "' process.";
                return 0;
            }

            // Try to kill the process(es)
            int nRet = 0;
            strErrorMsg = "";
            // strIDs is the '|' list from OSGetProcessIds, e.g. "1204|3308" becomes two IDs. Empty
            // pieces are skipped below.
            string[] saIDs = strIDs.Split(new char[] { '|' });
            strErrorMsg = "";
            foreach (string strID in saIDs)
            {
                if (string.IsNullOrEmpty(strID) == false)
                {
                    if (OSKillProcess(Convert.ToInt64(strID), strFixedCompanyName, ref strErrorMsgInternal) != 0)
                    {
                        if (strErrorMsg.Length > 0)
                        {
                            strErrorMsg = strErrorMsg + "\r\n";
                        }
                        strErrorMsg = strErrorMsg + "Failed to kill '" + strApp + "' process " + strID + ": " +
                            strErrorMsgInternal;
                        // Once any kill fails, 3 is kept as the result even if later IDs succeed.
                        // The loop still tries every ID.
                        nRet = 3;
                    }
                    else
                    {
                        if (strErrorMsg.Length > 0)
                        {
                            strErrorMsg = strErrorMsg + "\r\n";
                        }
                        // This branch also covers IDs that exited before the kill, because
                        // OSKillProcess returns 0 for them.
                        strErrorMsg = strErrorMsg + "Successfully killed '" + strApp + "' - " + strErrorMsgInternal;
                    }
                }
            }
            return nRet;
        }

        /// <summary>
        /// Use Windows Restart Manager (Windows Server 2008 or later) to get information about
        /// process(es) that lock a file.
        /// </summary>
        /// <param name="strUsedFile">File that may be locked by one or more processes.</param>
        /// <param name="strOutputInfo">Filled with each process' Process object properties.</param>
        /// <param name="strErrorMsg">Filled with additiona information (if any).</param>
        /// <returns>0 if successful; greater than 0 otherwise.</returns>
        public int OSGetProcessesLockingFile(string strUsedFile, ref string strOutputInfo, ref string strErrorMsg)
        {
            int nRmRet = -1;
            string strFixedUsedFile = Helper_FixInstallShieldString(strUsedFile);

            // Restart Manager is used only from major version 6 onward. Earlier systems are
            // refused before any session is started.
            if (Helper_GetOSVersion().Major < 6)
            {
                strErrorMsg = "Cannot get processes info: this feature is not supported on Windows Server 2003.";
                return 1;
            }

            if (string.IsNullOrEmpty(strFixedUsedFile))
            {
                strErrorMsg = "Cannot get processes info: file to look for is not specified.";
                return 1;
            }

            // Create and initialize output data
            strOutputInfo = "";

            // RmStartSession
            uint dwSession = 0;
            try
            {
                // The session key is a new GUID in "N" form (32 hex digits, no dashes). A nonzero
                // result is a Win32 error code, and no session exists to end.
                nRmRet = RmStartSession(out dwSession, 0, Guid.NewGuid().ToString("N"));
                if (nRmRet != 0)
                {
                    strErrorMsg = "Cannot get processes info: could not start a Restart Manager session.";
                    return 2;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when attempting to start a Restart Manager session: " + e.ToString();
                return 3;
            }

            try
            {
                // RmRegisterResources
                string[] rgsFileNames = new string[1];
                rgsFileNames[0] = strFixedUsedFile;
                // Only one file is registered, with no processes or services, so the list below
                // covers just this file.
                nRmRet = RmRegisterResources(dwSession, (UInt32)rgsFileNames.Length, rgsFileNames, 0, null, 0, null);
                if (nRmRet != 0)
                {
                    // Very unlikely the above Windows API would fail, but if it does, skip all of
                    // the below code.
                    RmEndSession(dwSession);
                    strErrorMsg = "Failed to register the file with Restart Manager";
                    return 4;
                }

                // "If RmGetList returns the error code ERROR_MORE_DATA, the pnProcInfo parameter is set
                //  to indicate the number of elements required to return the complete RM_PROCESS_INFO array.
                //  The client should allocate memory for the pnProcInfo elements of RM_PROCESS_INFO, and
                //  then call RmGetList again."
                // First call "primes" the loop below.
                uint dwAffectedProcessArraySize = 0;
                uint dwAffectedProcessCount = 0;
                uint lpdwRestartRebootReasons = 0;
                nRmRet = RmGetList(dwSession, out dwAffectedProcessArraySize, ref dwAffectedProcessCount,
                    null, ref lpdwRestartRebootReasons);
                // 234 is ERROR_MORE_DATA: at least one process holds the file, and
                // dwAffectedProcessArraySize now holds the number of entries needed. Any other
                // nonzero value is a failure handled in the last branch.
                if (nRmRet == 234)
                {
                    // Actual data is needed
                    RM_PROCESS_INFO[] rgAffectedApps = new RM_PROCESS_INFO[dwAffectedProcessArraySize];
                    // The count passed in is the capacity of the array. RmGetList replaces it with
                    // the number of entries it filled, and the loop below relies on that number.
                    dwAffectedProcessCount = (uint)rgAffectedApps.Length;
                    nRmRet = RmGetList(dwSession, out dwAffectedProcessArraySize, ref dwAffectedProcessCount,
                        rgAffectedApps, ref lpdwRestartRebootReasons);
                    // If another process locks the file between the two calls, this call can
                    // return 234 again. That case is reported as failure 5.
                    if (nRmRet != 0)
                    {
                        RmEndSession(dwSession);
                        strErrorMsg = "Failed to get processes info from Restart Manager.";
                        return 5;
                    }
                    strErrorMsg = "Number of processes locking the file: " + dwAffectedProcessCount;
                    // This uses the filled count, not the array length, because RmGetList may fill
                    // fewer entries than were allocated.
                    for (int i=0; i<dwAffectedProcessCount; i++)
                    {
                        strOutputInfo = strOutputInfo + "[" + (i + 1) + "]\r\n";
                        // Get Process objects for each process and fetch some info
                        try
                        {
                            // The process may have exited since RmGetList ran. The exception then
                            // lands in the catch below, leaving the "[n]" header with only the
                            // error line under it.
                            Process p = Process.GetProcessById(rgAffectedApps[i].Process.dwProcessId);
                            strOutputInfo = strOutputInfo + "Process.ID=" + p.Id + "\r\n";
                            strOutputInfo = strOutputInfo + "Process.StartInfo.FileName=" + p.StartInfo.FileName + "\r\n";

                            // Can the process' module collection be accessed? (32-bit or 64-bit OS?)
                            bool bCheckModules = false;
                            if (Environment.Is64BitOperatingSystem == false)
                            {
                                // OS is not 64-bit, access modules for sure
                                bCheckModules = true;
                            }
                            else
                            {
                                // OS is 64-bit
                                bCheckModules = Helper_CanAccessModulesInfo(p);
                            }

                            if (bCheckModules)
                            {
                                // Normal ending
                                strOutputInfo = strOutputInfo + "Process.MainModule.ModuleName=" + p.MainModule.ModuleName + "\r\n";
                                strOutputInfo = strOutputInfo + "Process.MainModule.FileName=" + p.MainModule.FileName + "\r\n";
                                strOutputInfo = strOutputInfo + "Process.MainModule.FileVersionInfo.InternalName=" + p.MainModule.FileVersionInfo.InternalName + "\r\n";
                                strOutputInfo = strOutputInfo + "Process.MainModule.FileVersionInfo.CompanyName=" + p.MainModule.FileVersionInfo.CompanyName + "\r\n";
                                strOutputInfo = strOutputInfo + "Process.MainModule.FileVersionInfo.FileName=" + p.MainModule.FileVersionInfo.FileName + "\r\n";
                                strOutputInfo = strOutputInfo + "Process.MainModule.FileVersionInfo.FileVersion=" + p.MainModule.FileVersionInfo.FileVersion + "\r\n";
                                strOutputInfo = strOutputInfo + "Process.MainModule.FileVersionInfo.ProductVersion=" + p.MainModule.FileVersionInfo.ProductVersion + "\r\n";
                                strOutputInfo = strOutputInfo + "Process.MainModule.FileVersionInfo.ProductName=" + p.MainModule.FileVersionInfo.ProductName + "\r\n";
                                strOutputInfo = strOutputInfo + "Process.Modules.Count=" + p.Modules.Count + "\r\n";
                            }
                        }
                        catch
                        {
                            strOutputInfo = strOutputInfo + "(error while getting process info)\r\n";
                        }
                    }
                }
                else if (nRmRet == 0)
                {
                    // Successful call, but:
                    //   "If the pnProcInfo parameter in both the pnProcInfoNeeded and pnProcInfo parameters
                    //    is set to 0, the system restart is not required to release the file specified by
                    //    pszFile."
                    RmEndSession(dwSession);
                    // A zero result on the first call means no process holds the file.
                    // strOutputInfo stays empty and the method returns 0.
                    strErrorMsg = "Restart Manager did not return any data.";
                    return 0;
                }
                else
                {
                    // Unsuccessful call. Start building output message.
                    strErrorMsg = "Failed to get the size of return data from Restart Manager. ";
                    if (nRmRet == (int)MRM_ERROR_CODES.ERROR_INVALID_HANDLE)
                    {
                        strErrorMsg = strErrorMsg + "Invalid Restart Manager handle.";
                    }
                    else if (nRmRet == (int)MRM_ERROR_CODES.ERROR_OUTOFMEMORY)
                    {
                        strErrorMsg = strErrorMsg + "A Restart Manager operation could not complete because not enough memory was available.";
                    }
                    else if (nRmRet == (int)MRM_ERROR_CODES.ERROR_WRITE_FAULT)
                    {
                        strErrorMsg = strErrorMsg + "An operation was unable to read or write to the registry.";
                    }
                    else if (nRmRet == (int)MRM_ERROR_CODES.ERROR_BAD_ARGUMENTS)
                    {
                        strErrorMsg = strErrorMsg + "One or more arguments are not correct.";
                    }
                    else if (nRmRet == (int)MRM_ERROR_CODES.ERROR_CANCELLED)
                    {
                        strErrorMsg = strErrorMsg + "The operation was canceled by user.";
                    }
                    else if (nRmRet == (int)MRM_ERROR_CODES.ERROR_SEM_TIMEOUT)
                    {
                        strErrorMsg = strErrorMsg + "A Restart Manager function could not obtain a Registry write mutex in the allotted time. A system restart is recommended because further use of the Restart Manager is likely to fail.";
                    }
                    else
                    {
                        // unknown error
                        try
                        {
                            // Win32Exception looks up the system message text for the code. The
                            // empty catch keeps that lookup from replacing the return value below.
                            strErrorMsg = strErrorMsg + new System.ComponentModel.Win32Exception(nRmRet).Message;
                        }
                        catch { }
                    }
                    RmEndSession(dwSession);
                    // Return 4 is shared with a failed registration, so the message text is what
                    // tells the two apart.
                    return 4;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred while getting processes info: " + e.ToString();
                return 3;
            }
            finally
            {
                // Clean up Restart Manager
                RmEndSession(dwSession);
            }
            // This is reached only after the ERROR_MORE_DATA branch has filled strOutputInfo.
            // Every other path returns inside the try, and the finally block ends the session for
            // all of them.
            return 0;
        }

        /// <summary>
        /// Use netstat.exe (Windows executable) to get a list of open ports and corresponding processes.
        /// </summary>
        /// <param name="strPortsInfo">Filled with "property=value" pairs delimited by '|'.
        /// Each read line ends with CRLF ("\r\n").</param>
        /// <param name="strErrorMsg">Filled with additiona information (if any).</param>
        /// <returns>0 if successful; greater than 0 otherwise.</returns>
        public int OSGetPortsInfo(ref string strPortsInfo, ref string strErrorMsg)
        {
            // The timeout is in seconds. 30 becomes 30000 ms in WaitForExit below, and running
            // past it returns 2.
            int nTimeoutSeconds = 30;
            int nLinesRead = 0;
            strPortsInfo = "";
            strErrorMsg = "";
            try
            {
                // Starter code from Helper_RunProcess(),
                // stripped of unnecessary (here) code
                using (Process p = new Process())
                {
                    p.StartInfo.FileName = "netstat.exe";
                    // -a lists all connections and listening ports, -n keeps addresses and ports
                    // numeric, and -o adds the owning PID as the last column.
                    p.StartInfo.Arguments = "-a -n -o";
                    // Redirecting the standard streams requires UseShellExecute to be false.
                    p.StartInfo.UseShellExecute = false;
                    p.StartInfo.ErrorDialog = false;

                    /* This prevents a window from appearing (cmd.exe or cscript.exe) */
                    p.StartInfo.CreateNoWindow = true;

                    p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;

                    p.StartInfo.RedirectStandardInput = false;
                    p.StartInfo.RedirectStandardOutput = true;
                    p.OutputDataReceived += new
                        DataReceivedEventHandler(Helper_ProcessEvent_OutputDataReceived);
                    p.StartInfo.RedirectStandardError = true;
                    p.ErrorDataReceived += new
                        DataReceivedEventHandler(Helper_ProcessEvent_ErrorDataReceived);

                    // This shared buffer is what gets read at the end. It is cleared before Start
                    // so text from an earlier run does not mix into this one.
                    if (g_sbRunProcessStdOutAndStdErr == null)
                    {
                        g_sbRunProcessStdOutAndStdErr = new StringBuilder();
                    }
                    else
                    {
                        g_sbRunProcessStdOutAndStdErr.Clear();
                    }

                    // Asynchronous reading may begin only after Start, because BeginOutputReadLine
                    // and BeginErrorReadLine throw for a process not yet started.
                    p.Start();
                    if (p.StartInfo.RedirectStandardOutput)
                    {
                        p.BeginOutputReadLine();
                    }
                    if (p.StartInfo.RedirectStandardError)
                    {
                        p.BeginErrorReadLine();
                    }

                    // Give 30 seconds for process to exit
                    p.WaitForExit(nTimeoutSeconds * 1000);
                    if (p.HasExited == false)
                    {
                        strErrorMsg = "Waiting for Netstat.exe to exit timed out.";
                        return 2;
                    }
                    if (p.ExitCode != 0)
                    {
                        strErrorMsg = "Netstat.exe returned error code " + p.ExitCode + ".";
                        return 3;
                    }

                    // ** End of copied code (except for A) **

                    // A) Get output, manipulate it, return result because this is what we want from this function
                    if (g_sbRunProcessStdOutAndStdErr == null)
                    {
                        strErrorMsg = "Failed to capture Netstat.exe output.";
                        return 4;
                    }
                    string strNetstatOutput = g_sbRunProcessStdOutAndStdErr.ToString();
                    nLinesRead = 0;
                    strPortsInfo = "";
                    foreach (string line in System.Text.RegularExpressions.Regex.Split(strNetstatOutput, "\r\n"))
                    {
                        try
                        {
                            if (line.Length > 0)
                            {
                                // Every non-empty line counts here, including headers and rows
                                // that are later skipped.
                                nLinesRead++;
                                string[] line_split = System.Text.RegularExpressions.Regex.Split(line, @"\s+");
                                // Five elements is the fewest a UDP row produces. Shorter lines
                                // are ignored without any message.
                                if (line_split.Length > 4)
                                {
                                    // parse the line
                                    if ((line_split[1].Equals(NET_FW_IP_PROTOCOL_UDP_NAME)) ||
                                        (line_split[1].Equals(NET_FW_IP_PROTOCOL_TCP_NAME)))
                                    {
                                        // IPv6 local addresses arrive bracketed, e.g. "[::]:135".
                                        // Replacing the bracketed part gives "X.X.X.X:135", so the
                                        // ':' split below yields the port at index 1 instead of
                                        // cutting inside the address. The same marker is what
                                        // flags the row as IPv6.
                                        string strLocalPort = System.Text.RegularExpressions.Regex.Replace(line_split[2], @"\[(.*?)\]", "X.X.X.X");
                                        string strProtocol = line_split[1];
                                        string strIPver = NET_FW_IP_VERSION_V4_NAME;
                                        if (strLocalPort.Contains("X.X.X.X"))
                                        {
                                            strIPver = NET_FW_IP_VERSION_V6_NAME;
                                        }
                                        string strPortNumber = strLocalPort.Split(new char[]{':'})[1];
                                        string strState = "N/A";
                                        // Only TCP rows have a state column; UDP rows keep "N/A".
                                        if (line_split[1] == NET_FW_IP_PROTOCOL_TCP_NAME)
                                        {
                                            strState = line_split[4];
                                        }
                                        int nPIDindex = 5;
                                        if (line_split[1] == NET_FW_IP_PROTOCOL_UDP_NAME)
                                        {
                                            // NETSTAT.EXE does not return a "UDP State" field, unlike TCP
                                            nPIDindex = 4;
                                        }
                                        string strProcessName = "";
                                        Process pNetstat = null;
                                        // PID 0 rows are recorded with "0" as the process name,
                                        // and no lookup is made.
                                        if (line_split[nPIDindex] == "0")
                                        {
                                            // This is the [System Process]
                                            strProcessName = "0";
                                        }
                                        else
                                        {
                                            // When Helper_GetProcessFromID returns null, the
                                            // Process field stays empty and the row is still
                                            // written.
                                            pNetstat = Helper_GetProcessFromID(Convert.ToInt32(line_split[nPIDindex]));
                                            if (pNetstat != null)
                                            {
                                                strProcessName = pNetstat.ProcessName;
                                            }
                                        }
                                        // Each row becomes one line, such as
                                        // "Protocol=TCP|IPversion=<version
                                        // name>|PortNumber=135|State=LISTENING|Process=svchost".
                                        strPortsInfo = strPortsInfo + "Protocol=" + strProtocol + "|IPversion=" +
                                            strIPver + "|PortNumber=" + strPortNumber + "|State=" + strState +
                                            "|Process=" + strProcessName + "\r\n";
                                    }
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            // A row that fails to parse adds a message, and the remaining rows are
                            // still read. The method still returns 0.
                            strErrorMsg = strErrorMsg + "Parsing exception: " + e.ToString() + "\r\n";
                        }
                    }
                } // using (Process p = new Process())
            }
            catch (Exception e)
            {
                strErrorMsg = strErrorMsg + "Exception occurred while getting ports info: " + e.ToString();
                return 1;
            }

            return 0;
        }

        /// <summary>
        /// Search in the task scheduler for a task with a given path (e.g. \Subfolder1\Subfolder2\ or \)
        /// and target task name.
        /// </summary>
        /// <param name="strTaskPath">Case insensitive path to task in the task scheduler. Specify
        /// an empty string or "\" for root folder.</param>
        /// <param name="strTaskName">Case insensitive task name.</param>
        /// <param name="strErrorMsg">This variable is filled with status or error message.</param>
        /// <returns>1 if task exists; 0 if task does not exists; -1 otherwise (invalid input or error)</returns>
        public int OSScheduledTaskExists(string strTaskPath, string strTaskName, ref string strErrorMsg)
        {
            bool bMatch = false;
            string strFixedTaskPath = Helper_FixInstallShieldString(strTaskPath);
            string strFixedTaskName = Helper_FixInstallShieldString(strTaskName);

            // The name is required; the path may be empty and then means the root folder.
            if (string.IsNullOrEmpty(strFixedTaskName))
            {
                strErrorMsg = "The task name is not specified.";
                return -1;
            }
            // Target task path can start with \, can end with \ or can be a/b/c
            if (string.IsNullOrEmpty(strFixedTaskPath))
            {
                strFixedTaskPath = "\\";
            }
            else
            {
                // Both steps bring the path to "\...\" form, e.g. "a\b" becomes "\a\b\" and "\a"
                // becomes "\a\". An empty path became "\" above.
                if (strFixedTaskPath.StartsWith("\\") == false)
                {
                    strFixedTaskPath = "\\" + strFixedTaskPath;
                }
                if (strFixedTaskPath.EndsWith("\\") == false)
                {
                    strFixedTaskPath = strFixedTaskPath + "\\";
                }
            }

            try
            {
                // A failure to connect to the Task Scheduler or to enumerate tasks returns -1, not
                // 0.
                using (TaskService ts = new TaskService())
                {
                    // AllTasks walks every folder, so the whole library is scanned until the first
                    // match.
                    foreach (Task t in ts.AllTasks)
                    {
                        // Task.Path is the folder path plus the name, e.g. "\a\b\MyTask", so the
                        // normalized folder and the name are joined and compared ignoring case.
                        if (string.Compare(t.Path, strFixedTaskPath + strFixedTaskName, true) == 0)
                        {
                            bMatch = true;
                            break;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred: " + e.ToString();
                return -1;
            }

            if (bMatch)
            {
                strErrorMsg = "Scheduled task '" + strFixedTaskPath + strFixedTaskName + "' was found.";
                return 1;
            }
            else
            {
                strErrorMsg = "Scheduled task '" + strFixedTaskPath + strFixedTaskName + "' was not found.";
                return 0;
            }
        }
    } // class
} // namespace
