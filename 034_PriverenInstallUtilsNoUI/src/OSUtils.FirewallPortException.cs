/*
 * Removes a globally open port exception from the current Windows Firewall profile through the
 * firewall COM object model, reached by late binding on dynamic values. The port and protocol are
 * validated first, then the code walks from the manager object to LocalPolicy to CurrentProfile,
 * and each step that fails gets its own return code. The profile's GloballyOpenPorts collection is
 * scanned for a port and protocol match before removal, then scanned again afterwards to confirm
 * the entry is gone. strErrorMsg collects a running log of every step, so callers get a trace even
 * when the result is 0.
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.DirectoryServices;
using System.Management;
using System.Net.NetworkInformation;
using System.Security.AccessControl;
using System.Security.Principal;
namespace Priveren.InstallUtilsNoUI {
    /// <summary>
    /// Windows-specific OS utilities routines.
    /// </summary>
    public partial class OSUtils {
        /// <summary>
        /// Removes given port exception from Windows Firewall.
        /// </summary>
        /// <param name="strPort">Port number.</param>
        /// <param name="strProtocol">Protocol.</param>
        /// <param name="strErrorMsg">Error message, if any.</param>
        /// <returns>1 if incorrect arguments provided; 2 if exception occurred; 4 if failed to create manager object; 5 if failed to create policy object; 6 if failed to create current profile object; 7 if failed to browse globally open ports; 8 if port exception was not removed; 9 if port exception was not found after removal; 0 if success.</returns>
        public int OSWinFirewallRemovePortException(
        string strPort,
        string strProtocol,
        ref string strErrorMsg)
        {
            int iPort;
            int iPortProtocol;
            int iNumOpenPorts;
            // Both arguments pass through Helper_FixInstallShieldString, and all validation below
            // runs on its results.
            string strTmpPort = Helper_FixInstallShieldString(strPort);
            string strTmpProtocol = Helper_FixInstallShieldString(strProtocol);
            string strProgID;

            iNumOpenPorts = 0;

            // Validate input.
            if (String.IsNullOrEmpty(strTmpPort))
            {
                // Validation failures replace any existing text in strErrorMsg, while the later
                // steps append to it.
                strErrorMsg = "Port is not specified.";
                return 1;
            }

            try
            {
                // Convert.ToInt32 throws on non-numeric text or on values outside the int range,
                // and the catch maps both cases to return code 1. For example, "8080" becomes
                // 8080, while "80a" returns 1.
                iPort = Convert.ToInt32(strTmpPort);
            }
            catch
            {
                strErrorMsg = "Invalid port.";
                return 1;
            }

            // The third argument makes the comparison case-insensitive, so "tcp" and "Udp" are
            // accepted. A null protocol matches neither name and ends at the "Unrecognized
            // protocol" branch.
            if (String.Compare(strTmpProtocol, NET_FW_IP_PROTOCOL_TCP_NAME, true) == 0)
            {
                // 6 is TCP's IP protocol number, which is the value the firewall's Protocol
                // property reports for TCP entries.
                iPortProtocol = 6;
            }
            else if (String.Compare(strTmpProtocol, NET_FW_IP_PROTOCOL_UDP_NAME, true) == 0)
            {
                iPortProtocol = NET_FW_IP_PROTOCOL_UDP;
            }
            else
            {
                strErrorMsg = "Unrecognized protocol. Must be 'TCP' or 'UDP'.";
                return 1;
            }

            // Work from here.
            strErrorMsg = "Removing " + strTmpProtocol + " port " + strTmpPort + " exception...\r\n";

            // The outer catch handles anything the inner blocks do not catch and returns 2 with
            // the full exception text.
            try
            {
                // The firewall objects are dynamic, so member names such as LocalPolicy are
                // resolved at run time. A missing member throws there and is caught by the
                // surrounding handler.
                dynamic manager = null;
                strProgID = "";
                try
                {
                    // The catch turns a thrown exception into null, so a failed creation and a
                    // null result both end in return code 4. The helper fills strProgID by
                    // reference, and that value is added to the message.
                    manager = Helper_CreateCOMObjInstance(cstrProgIDFirewallManager, ref strProgID);
                }
                catch
                {
                    manager = null;
                }

                if (manager == null)
                {
                    strErrorMsg += "Failed to create HNetCfg.FwMgr object: " + strProgID + "\r\n";
                    return 4;
                }

                dynamic policy = null;
                strProgID = "";
                try
                {
                    // A throw or a null here leads to return code 5.
                    policy = manager.LocalPolicy;
                }
                catch
                {
                    policy = null;
                }

                if (policy == null)
                {
                    strErrorMsg += "Failed to create policy object: " + strProgID + "\r\n";
                    return 5;
                }

                dynamic profile = null;
                try
                {
                    // A throw or a null here leads to return code 6.
                    profile = policy.CurrentProfile;
                }
                catch
                {
                    profile = null;
                }

                if (profile == null)
                {
                    strErrorMsg += "Failed to create current profile object: " + strProgID + "\r\n";
                    return 6;
                }

                // Browse global open ports to detect if port exception exists.
                try
                {
                    iNumOpenPorts = 0;
                    // This first pass only counts entries for the log. The search is a second
                    // enumeration of the same collection.
                    foreach (dynamic fseo in profile.GloballyOpenPorts)
                    {
                        iNumOpenPorts++;
                    }

                    // manager.CurrentProfileType is read inside this try block, so a failure to
                    // read it also returns 7.
                    strErrorMsg += "Number of globally open ports in current profile (type = " + manager.CurrentProfileType + "): " + iNumOpenPorts + "\r\n";

                    bool bPortWasFound = false;
                    foreach (dynamic port in profile.GloballyOpenPorts)
                    {
                        string strName;
                        int iCurPort;
                        int iCurProtocol;

                        strName = port.Name;
                        iCurPort = port.Port;
                        iCurProtocol = port.Protocol;

                        // Both values must match, so a TCP 8080 entry does not match a UDP 8080
                        // request. The loop does not break, so each matching entry logs its own
                        // "Found" line.
                        if (iCurPort == iPort && iCurProtocol == iPortProtocol)
                        {
                            strErrorMsg += "Found " + strTmpProtocol + " port " + iPort + " exception.\r\n";
                            bPortWasFound = true;
                        }
                    }

                    if (!bPortWasFound)
                    {
                        strErrorMsg += "Did not find " + strTmpProtocol + " port " + iPort + " in globally open ports list. No port exception to remove.\r\n";
                        // If the exception is not present, the method returns success without
                        // calling Remove.
                        return 0;
                    }
                }
                catch (Exception ex)
                {
                    strErrorMsg += "Failed to browse globally open ports in current profile: " + ex + "\r\n";
                    return 7;
                }

                // Remove port exception.
                try
                {
                    strErrorMsg += "Removing the exception...\r\n";
                    // Remove identifies the entry by port number and protocol number only.
                    profile.GloballyOpenPorts.Remove(iPort, iPortProtocol);
                }
                catch (Exception ex)
                {
                    strErrorMsg += "Failed to remove the port exception: " + ex + "\r\n";
                    return 8;
                }

                // Verify port removal.
                try
                {
                    iNumOpenPorts = 0;
                    // This re-reads GloballyOpenPorts from the same profile object to see the
                    // state after removal.
                    foreach (dynamic fseo in profile.GloballyOpenPorts)
                    {
                        iNumOpenPorts++;
                    }

                    strErrorMsg += "Number of globally open ports in current profile after removal: " + iNumOpenPorts + "\r\n";

                    bool bPortWasFound = false;
                    foreach (dynamic port in profile.GloballyOpenPorts)
                    {
                        string strName;
                        int iCurPort;
                        int iCurProtocol;

                        strName = port.Name;
                        iCurPort = port.Port;
                        iCurProtocol = port.Protocol;

                        if (iCurPort == iPort && iCurProtocol == iPortProtocol)
                        {
                            strErrorMsg += "Found " + strTmpProtocol + " port " + iPort + " exception.\r\n";
                            bPortWasFound = true;
                        }
                    }

                    if (bPortWasFound)
                    {
                        strErrorMsg += "Failed to remove " + strTmpProtocol + " port " + iPort + " exception. Unknown error.\r\n";
                        // If the entry is still listed after Remove returned without throwing, the
                        // method returns code 9.
                        return 9;
                    }
                }
                catch (Exception ex)
                {
                    // By this point Remove has already returned without throwing, so a failure
                    // during the check is logged and reported as success.
                    strErrorMsg += "Failed to verify port exception removal: " + ex + "\r\n";
                    strErrorMsg += "Assuming success.\r\n";
                    return 0;
                }
            }
            catch (Exception ex)
            {
                strErrorMsg += "Exception occurred: " + ex.ToString();
                return 2;
            }

            // This line is reached only when the removal ran and the verification scan no longer
            // finds the entry.
            strErrorMsg += "Successfully removed " + strTmpProtocol + " port " + iPort + " exception.\r\n";
            return 0;
        }
    }
}
