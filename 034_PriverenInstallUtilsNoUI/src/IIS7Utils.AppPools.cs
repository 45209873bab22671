/*
 * Reads and changes IIS application pools through the ServerManager class of
 * Microsoft.Web.Administration, for callers that pass plain strings and get back an integer status
 * code plus a message in a ref string. Every public method first runs its string arguments through
 * Helper_FixInstallShieldString and rejects an empty pool name before touching IIS. Each call then
 * opens its own ServerManager and scans ApplicationPools for the named pool; IIS7AppPoolAdd
 * compares names with ==, and the other methods ignore case. Changes reach the configuration only
 * through CommitChanges on that same ServerManager, and the read-only methods never call it. Start
 * and stop issue the command and then poll State once a second until it changes or the timeout
 * runs out. Success is 0 in most methods, but in IIS7AppPoolGetState 0 means failure.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;
using System.Diagnostics;
using System.Security.Principal;
using System.Security.AccessControl;
using System.Web;
using System.Net.NetworkInformation;
using System.Management;
using System.Security.Cryptography;
using System.DirectoryServices;



using Microsoft.Web.Administration;

namespace Priveren.InstallUtilsNoUI
{
    public partial class IIS7Utils
    {

        #region IIS7 AppPool functions and methods
        //
        // gets IIS7 related properties
        // Keep in mind, there may be nested elements like:
        // processModel
        // Cpu
        //
        public int IIS7AppPoolGetInfo(string strAppPoolName, ref string strInfo, ref string strErrorMsg)
        {
            // Records whether any pool name matched; after the loop it decides between success (0)
            // and "not found" (3).
            bool bFound = false;
            int iResult = 0;
            // The normalized name is what gets checked for emptiness, matched against pool names
            // and echoed in messages.
            string strAppName = Helper_FixInstallShieldString(strAppPoolName);
            // Collects the whole report. On an exception outside the per-section handlers it is
            // still copied to strInfo, so the caller gets whatever was built up to that point.
            StringBuilder sbInfo = new StringBuilder();

            // A null or empty name returns 1 before any IIS access, and strInfo is left as the
            // caller passed it.
            if (string.IsNullOrEmpty(strAppName) == true)
            {
                strErrorMsg = "Cannot get application pool info. Application pool name is not specified.";
                return 1;
            }

            try
            {
                
                // Only properties are read here and CommitChanges is never called, so this method
                // does not change the configuration.
                ServerManager iisManager = new ServerManager();
                
                // The loop does not stop at the first match, so every pool whose name matches
                // appends its own block to the report.
                foreach (ApplicationPool appPool in iisManager.ApplicationPools)
                {
                    // string.Compare with ignoreCase true, so "defaultapppool" matches a pool
                    // named "DefaultAppPool".
                    if (string.Compare(appPool.Name, strAppName, true) == 0)
                    {
                        bFound = true;

                        // Report layout: the heading line has no indent, section names get one tab
                        // and their entries two or three tabs, and every line ends in CRLF.
                        sbInfo.AppendFormat("Application Pool '{0}' info:\r\n", appPool.Name);
                        sbInfo.AppendFormat("\tAuto start: '{0}'\r\n", appPool.AutoStart);
                        // A null runtime version prints as (null) without quotes. An empty string
                        // prints as '' so the two cases stay distinguishable.
                        if (appPool.ManagedRuntimeVersion == null)
                        {
                            sbInfo.AppendFormat("\tManaged runtime version: (null)\r\n");
                        }
                        else
                        {
                            sbInfo.AppendFormat("\tManaged runtime version: '{0}'\r\n", appPool.ManagedRuntimeVersion);
                        }
                        // Only the Classic and Integrated enum values get a name; any other value
                        // prints as unknown.
                        if (appPool.ManagedPipelineMode == ManagedPipelineMode.Classic)
                        {
                            sbInfo.AppendFormat("\tManaged pipeline mode: Classic\r\n");
                        }
                        else
                        {
                            if (appPool.ManagedPipelineMode == ManagedPipelineMode.Integrated)
                            {
                                sbInfo.AppendFormat("\tManaged pipeline mode: Integrated\r\n");
                            }
                            else
                            {
                                sbInfo.AppendFormat("\tManaged pipeline mode: unknown\r\n");
                            }
                        }
                        sbInfo.AppendFormat("\tEnable 32 bit apps on Win 64: '{0}'\r\n", appPool.Enable32BitAppOnWin64);
                        sbInfo.AppendFormat("\tQueue length: '{0}'\r\n", appPool.QueueLength);

                        // Each section has its own try/catch. An exception while reading one
                        // section adds an "Exception=" line and the report continues with the next
                        // section instead of ending the whole call.
                        sbInfo.Append("\tAttributes:\r\n");
                        try
                        {
                            // A null collection and an empty one produce the same "(No attributes
                            // defined)" line.
                            if (appPool.Attributes == null)
                            {
                                sbInfo.Append("\t\t(No attributes defined)\r\n");
                            }
                            else
                            {
                                if (appPool.Attributes.Count == 0)
                                {
                                    sbInfo.Append("\t\t(No attributes defined)\r\n");
                                }
                                else
                                {
                                    sbInfo.AppendFormat("\t\tAttribute count: {0}\r\n", appPool.Attributes.Count);
                                    // Enumeration is guarded separately from the count, so if the
                                    // third attribute throws, the lines for the first two stay in
                                    // the report, followed by the exception line.
                                    try
                                    {
                                        foreach (ConfigurationAttribute attr in appPool.Attributes)
                                        {
                                            // Helper_GetConfigAttributeNameAndValue turns one
                                            // attribute into a single text line, which is indented
                                            // two tabs and terminated here.
                                            sbInfo.AppendFormat("\t\t" + Helper_GetConfigAttributeNameAndValue(attr) + "\r\n");
                                        }
                                    }
                                    catch (Exception ex2)
                                    {
                                        sbInfo.AppendFormat("\t\tException={0}\r\n", ex2.Message);
                                    }
                                }
                            }
                        }
                        catch (Exception ex1)
                        {
                            sbInfo.AppendFormat("\t\tException={0}\r\n", ex1.Message);
                        }

                        // Same pattern as the attributes section, applied to the configuration
                        // methods the pool element exposes.
                        sbInfo.Append("\tMethods:\r\n");
                        try
                        {
                            if (appPool.Methods == null)
                            {
                                sbInfo.Append("\t\t(No methods defined)\r\n");
                            }
                            else
                            {
                                if (appPool.Methods.Count == 0)
                                {
                                    sbInfo.Append("\t\t(No methods defined)\r\n");
                                }
                                else
                                {
                                    sbInfo.AppendFormat("\t\tMethod count: {0}\r\n", appPool.Methods.Count);

                                    try
                                    {
                                        foreach (ConfigurationMethod m in appPool.Methods)
                                        {
                                            // Methods with a null Name are skipped silently, so
                                            // fewer lines may follow than the "Method count"
                                            // printed above.
                                            if (m.Name != null)
                                            {
                                                // m.GetType() gives the runtime type of the method
                                                // object, printed with its full namespace.
                                                sbInfo.AppendFormat("\t\tMethod name: '{0}', type: '{1}'\r\n", m.Name, m.GetType().ToString());
                                            }
                                        }
                                    }
                                    catch (Exception ex2)
                                    {
                                        sbInfo.AppendFormat("\t\tException={0}\r\n", ex2.Message);
                                    }
                                }
                            }
                        }
                        catch (Exception ex1)
                        {
                            sbInfo.AppendFormat("\t\tException={0}\r\n", ex1.Message);
                        }

                        // The ProcessModel child element gets its own attributes and methods
                        // sub-sections, each one tab deeper than the pool-level ones.
                        sbInfo.Append("\tProcess Model:\r\n");
                        try
                        {
                            if (appPool.ProcessModel == null)
                            {
                                sbInfo.Append("\t\t(Process Model not defined)\r\n");
                            }
                            else
                            {
                                sbInfo.Append("\t\tAttributes:\r\n");
                                try
                                {
                                    // As at pool level, a null collection and a zero count print
                                    // the same text.
                                    if (appPool.ProcessModel.Attributes == null)
                                    {
                                        sbInfo.Append("\t\t\t(no attributes defined)\r\n");
                                    }
                                    else
                                    {
                                        if (appPool.ProcessModel.Attributes.Count == 0)
                                        {
                                            sbInfo.Append("\t\t\t(no attributes defined)\r\n");
                                        }
                                        else
                                        {
                                            sbInfo.AppendFormat("\t\t\tAttribute count: {0}\r\n", appPool.ProcessModel.Attributes.Count);
                                            try
                                            {
                                                foreach (ConfigurationAttribute attr in appPool.ProcessModel.Attributes)
                                                {
                                                    sbInfo.AppendFormat("\t\t\t" + Helper_GetConfigAttributeNameAndValue(attr) + "\r\n");
                                                }
                                            }
                                            catch (Exception ex2)
                                            {
                                                sbInfo.AppendFormat("\t\t\tException={0}\r\n", ex2.Message);
                                            }
                                        }
                                    }
                                }
                                catch (Exception ex1)
                                {
                                    // Catches failures reading the ProcessModel attribute
                                    // collection itself. Failures during enumeration are handled
                                    // by the inner catch above.
                                    sbInfo.AppendFormat("\t\tException={0}\r\n", ex1.Message);
                                }

                                // Methods of ProcessModel are listed the same way as the pool's
                                // own methods, skipping unnamed ones.
                                sbInfo.Append("\t\tMethods:\r\n");
                                try
                                {
                                    if (appPool.ProcessModel.Methods == null)
                                    {
                                        sbInfo.Append("\t\t\t(no methods defined)\r\n");
                                    }
                                    else
                                    {
                                        if (appPool.ProcessModel.Methods.Count == 0)
                                        {
                                            sbInfo.Append("\t\t\t(no methods defined)\r\n");
                                        }
                                        else
                                        {
                                            sbInfo.AppendFormat("\t\t\tMethod count: {0}\r\n", appPool.ProcessModel.Methods.Count);
                                            try
                                            {
                                                // methods is a collection of ConfigurationMethod objects 
                                                foreach (ConfigurationMethod m in appPool.ProcessModel.Methods)
                                                {
                                                    // Unnamed methods are skipped here too, so listed
                                                    // lines can be fewer than the count.
                                                    if (m.Name != null)
                                                    {
                                                        sbInfo.AppendFormat("\t\t\tMethod name: '{0}', type: '{1}'\r\n", m.Name, m.GetType().ToString());
                                                    }
                                                }
                                            }
                                            catch (Exception ex2)
                                            {
                                                sbInfo.AppendFormat("\t\t\tException={0}\r\n", ex2.Message);
                                            }
                                        }
                                    }
                                }
                                catch (Exception ex1)
                                {
                                    sbInfo.AppendFormat("\t\tException={0}\r\n", ex1.Message);
                                }
                            }
                        }
                        catch (Exception ex1)
                        {
                            // Catches an exception from reading appPool.ProcessModel itself, which
                            // skips both ProcessModel sub-sections.
                            sbInfo.AppendFormat("\t\tException={0}\r\n", ex1.Message);
                        }

                        // WorkerProcesses holds the worker processes the library reports for the
                        // pool, with a process ID and attributes for each.
                        sbInfo.Append("\tWorker processes:\r\n");
                        try
                        {
                            if (appPool.WorkerProcesses == null)
                            {
                                sbInfo.Append("\t\t(No worker processes defined)\r\n");
                            }
                            else
                            {
                                if (appPool.WorkerProcesses.Count == 0)
                                {
                                    sbInfo.Append("\t\t(No worker processes defined)\r\n");
                                }
                                else
                                {
                                    // The count line is printed before enumeration, so it still
                                    // appears if reading an individual process later throws.
                                    sbInfo.AppendFormat("\t\tWorker process count: {0}\r\n", appPool.WorkerProcesses.Count);

                                    try
                                    {
                                        foreach (WorkerProcess wp in appPool.WorkerProcesses)
                                        {
                                            // A null AppPoolName prints as (null); otherwise the
                                            // name is quoted next to the process ID.
                                            if (wp.AppPoolName == null)
                                            {
                                                sbInfo.AppendFormat("\t\tProcess ID: '{0}', App Pool name: (null)\r\n", wp.ProcessId);
                                            }
                                            else
                                            {
                                                sbInfo.AppendFormat("\t\tProcess ID: '{0}', App Pool name: '{1}'\r\n", wp.ProcessId, wp.AppPoolName);
                                            }

                                            // Unlike the other attribute sections, no count line
                                            // is printed for a worker process's attributes.
                                            sbInfo.Append("\t\tWorker process attributes:\r\n");
                                            if (wp.Attributes == null)
                                            {
                                                sbInfo.Append("\t\t\t(no attributes defined)\r\n");
                                            }
                                            else
                                            {
                                                if (wp.Attributes.Count == 0)
                                                {
                                                    sbInfo.Append("\t\t\t(no attributes defined)\r\n");
                                                }
                                                else
                                                {
                                                    // An exception while enumerating one process's
                                                    // attributes is caught here, and the outer loop
                                                    // moves on to the next worker process.
                                                    try
                                                    {
                                                        foreach (ConfigurationAttribute a in wp.Attributes)
                                                        {
                                                            sbInfo.AppendFormat("\t\t\t" + Helper_GetConfigAttributeNameAndValue(a) + "\r\n");
                                                        }
                                                    }
                                                    catch (Exception ex2)
                                                    {
                                                        sbInfo.AppendFormat("\t\t\tException={0}\r\n", ex2.Message);
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    catch (Exception ex1)
                                    {
                                        // Catches exceptions outside the per-process attribute
                                        // loop, such as reading ProcessId. This ends the
                                        // worker-process listing at the failing process.
                                        sbInfo.AppendFormat("\t\tException={0}\r\n", ex1.Message);
                                    }
                                }
                            }
                        }
                        catch (Exception ex1)
                        {
                            sbInfo.AppendFormat("\t\tException={0}\r\n", ex1.Message);
                        }

                        // The last section walks the pool's nested configuration elements through
                        // a helper that returns one string per line.
                        sbInfo.Append("\tChild elements:\r\n");
                        try
                        {
                            if (appPool.ChildElements == null)
                            {
                                sbInfo.Append("\t\t(No configuration child elements defined)\r\n");
                            }
                            else
                            {
                                if (appPool.ChildElements.Count == 0)
                                {
                                    sbInfo.Append("\t\t(No configuration child elements defined)\r\n");
                                }
                                else
                                {
                                    try
                                    {
                                        // This header line uses one tab, the same indent as the
                                        // section headings, although it sits inside the child
                                        // elements section.
                                        sbInfo.AppendFormat("\tConfiguration Child Elements (count: {0}):\r\n", appPool.ChildElements.Count);

                                        // A fresh list is filled by
                                        // Helper_GetAllConfigElementsInfo through its ref
                                        // parameter, using the child elements and the pool name.
                                        List<string> strInfoCollection = new List<string>();
                                        Helper_GetAllConfigElementsInfo(appPool.ChildElements, appPool.Name, ref strInfoCollection);

                                        // Each collected string becomes its own report line,
                                        // indented two tabs.
                                        foreach (string strInfoTmp in strInfoCollection)
                                        {
                                            sbInfo.AppendFormat("\t\t{0}\r\n", strInfoTmp);
                                        }
                                    }
                                    catch (Exception ex2)
                                    {
                                        sbInfo.AppendFormat("\t\tException={0}\r\n", ex2.Message);
                                    }
                                }
                            }
                        }
                        catch (Exception ex1)
                        {
                            sbInfo.AppendFormat("\t\tException={0}\r\n", ex1.Message);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Reached for failures outside the per-section handlers, such as creating
                // ServerManager or enumerating ApplicationPools. Returns 2 with the partial report
                // and the full exception text, including the stack trace.
                strInfo = sbInfo.ToString();
                strErrorMsg = "Exception occurred: " + ex.ToString();

                return 2;
            }

            // If no pool matched, strInfo is not assigned and keeps the caller's value; only
            // strErrorMsg reports the miss, with code 3.
            if (bFound == true)
            {
                strInfo = sbInfo.ToString();
                iResult = 0;
            }
            else
            {
                // The message keeps a trailing space after the period, as the other "not found"
                // messages in this method do.
                strErrorMsg = "Application Pool '" + strAppName + "' was not found. ";
                iResult = 3;
            }

            return iResult;
        }

        //
        // sets IIS7 related properties
        // Keep in mind, there may be nested elements like:
        // processModel
        // Cpu
        //
        public int IIS7AppPoolSetAttribute(string strAppPoolName, string strSection, string strAttributeName, string strValue, ref string strErrorMsg)
        {
            // Set when a pool matches; it separates success (0) from "not found" (4) after the
            // loop.
            bool bFound = false;
            int iResult = 0;
            // All four arguments are normalized the same way. The section and attribute names are
            // then matched or passed on as normalized.
            string strAppName = Helper_FixInstallShieldString(strAppPoolName);
            string strSect = Helper_FixInstallShieldString(strSection);
            string strAttribute = Helper_FixInstallShieldString(strAttributeName);
            string strVal = Helper_FixInstallShieldString(strValue);


            // Pool name and attribute name are required and return 1 if empty. The value is not
            // checked, so an empty string can be written.
            if (string.IsNullOrEmpty(strAppName) == true)
            {
                strErrorMsg = "Cannot set application pool property. Application pool name is not specified.";
                return 1;
            }

            if (string.IsNullOrEmpty(strAttribute) == true)
            {
                strErrorMsg = "Cannot set application pool property. Property name is not specified.";
                return 1;
            }

            try
            {
                // Each call uses its own ServerManager, so the CommitChanges call below only saves
                // changes made through this instance.
                ServerManager iisManager = new ServerManager();

                foreach (ApplicationPool appPool in iisManager.ApplicationPools)
                {
                    // Case-insensitive match. The loop does not break, so any further matching
                    // pool would also be updated and committed.
                    if (string.Compare(appPool.Name, strAppName, true) == 0)
                    {
                        bFound = true;

                        // An empty section means the attribute is set directly on the pool
                        // element. For example, section "" with attribute "autoStart" and value
                        // "false" changes the pool's own autoStart setting.
                        if (strSect.Length == 0)
                        {
                            appPool.SetAttributeValue(strAttribute, strVal);
                        }
                        else if (String.Equals(strSect, "ProcessModel", StringComparison.OrdinalIgnoreCase) == true)
                        {
                            // Section "processmodel" in any letter case targets the pool's
                            // processModel child element instead of the pool itself.
                            appPool.ProcessModel.SetAttributeValue(strAttribute, strVal);
                        }
                        else if (String.Equals(strSect, "CPU", StringComparison.OrdinalIgnoreCase) == true)
                        {
                            // Section "cpu" in any letter case targets the pool's cpu child
                            // element.
                            appPool.Cpu.SetAttributeValue(strAttribute, strVal);
                        }
                        else
                        {
                            // Any other section name returns 2 without calling CommitChanges, so
                            // nothing is saved for this pool.
                            strErrorMsg = "Unsupported section '" + strSect + "'.";
                            return 2;
                        }


                        // Without this call the value set above would exist only in memory and be
                        // lost when iisManager goes out of scope.
                        iisManager.CommitChanges();
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception, including one from SetAttributeValue or CommitChanges, returns 3
                // with the full exception text.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 3;
            }


            if (bFound == true)
            {
                // On success strErrorMsg carries a confirmation message, not an error.
                strErrorMsg = "Property '" + strAttribute + "' has been updated.";
                iResult = 0;
            }
            else
            {
                // No pool matched, so nothing was set or committed; returns 4.
                strErrorMsg = "Did not update property '" + strAttribute + "'. Application Pool '" + strAppName + "' was not found. ";
                iResult = 4;
            }

            return iResult;
        }

        public int IIS7AppPoolAdd(string strAppPoolName, string strPipelineMode, string strRuntimeVersion, ref string strErrorMsg)
        {
            int iResult = 0;
            // The pipeline and version strings are normalized too, but only the pool name is
            // required.
            string strAppName = Helper_FixInstallShieldString(strAppPoolName);
            string strPipeline = Helper_FixInstallShieldString(strPipelineMode);
            string strVersion = Helper_FixInstallShieldString(strRuntimeVersion);

            // An empty name returns 1 before any IIS access.
            if (string.IsNullOrEmpty(strAppName) == true)
            {
                strErrorMsg = "Cannot add application pool: application pool name is not specified.";
                return 1;
            }

            try
            {
                // silently do nothing if application pool already exists
                ServerManager iisManager = new ServerManager();

                // This check uses ==, which is case-sensitive, while the other methods compare
                // ignoring case. A name that differs from an existing pool only in letter case is
                // not treated as existing here.
                foreach (ApplicationPool appPool in iisManager.ApplicationPools)
                {
                    if (appPool.Name == strAppName)
                    {
                        // An existing pool returns 0 with this message, and its pipeline mode and
                        // runtime version are left unchanged.
                        strErrorMsg = "Application pool '" + strAppName + "' already exists.";
                        return 0;
                    }
                }


                // CreateElement builds a new pool element that is not part of the collection until
                // it is added below.
                ApplicationPool myAppPool = iisManager.ApplicationPools.CreateElement();



                myAppPool.Name = strAppName;

                // Only "Classic" in any letter case selects Classic mode. Any other string,
                // including an empty one, gives Integrated.
                if (string.Compare(strPipeline, "Classic", true) == 0)
                {
                    myAppPool.ManagedPipelineMode = ManagedPipelineMode.Classic;
                }
                else
                {
                    myAppPool.ManagedPipelineMode = ManagedPipelineMode.Integrated;
                }

                // The runtime version is stored exactly as passed, with no check, so it may be an
                // empty string.
                myAppPool.ManagedRuntimeVersion = strVersion;

                // Adds the new element to the collection. This must happen before CommitChanges,
                // or the pool would not be written.
                iisManager.ApplicationPools.Add(myAppPool);

                // Writes the new pool to the IIS configuration.
                iisManager.CommitChanges();

                iResult = 0;
            }
            catch (Exception ex)
            {
                // Any failure while creating, adding or committing returns 2. Because
                // CommitChanges did not succeed, no pool is saved by this call.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 2;
            }

            // The success message ends with a trailing space, like this file's other "not found"
            // and "removed" messages.
            strErrorMsg = "Application Pool '" + strAppName + "' has been added. ";
            return iResult;
        }

        public int IIS7AppPoolRemove(string strAppPoolName, ref string strErrorMsg)
        {
            bool bFound = false;
            int iResult = 0;
            // The normalized name is used for both the empty check and the case-insensitive match.
            string strAppName = Helper_FixInstallShieldString(strAppPoolName);


            // An empty name returns 1 without creating a ServerManager.
            if (string.IsNullOrEmpty(strAppName) == true)
            {
                strErrorMsg = "Cannot remove application pool: application pool name is not specified.";
                return 1;
            }


            try
            {
                // The removal only takes effect when CommitChanges is called on this same
                // instance.
                ServerManager iisManager = new ServerManager();


                foreach (ApplicationPool appPool in iisManager.ApplicationPools)
                {
                    // Case-insensitive, so "MYPOOL" removes a pool named "MyPool".
                    if (string.Compare(appPool.Name, strAppName, true) == 0)
                    {
                        bFound = true;

                        // Leaving the loop right after Remove means enumeration does not continue
                        // over the collection just changed, and only the first matching pool is
                        // removed.
                        iisManager.ApplicationPools.Remove(appPool);
                        // no need to look further
                        break;
                    }
                }

                // CommitChanges runs only when a pool was actually removed. A missing pool leaves
                // the configuration untouched.
                if (bFound == true)
                {
                    iisManager.CommitChanges();
                }
            }
            catch (Exception ex)
            {
                // Failures from Remove or CommitChanges return 2.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 2;
            }

            if (bFound == true)
            {
                strErrorMsg = "Application Pool '" + strAppName + "' has been removed. ";
                iResult = 0;
            }
            else
            {
                // No pool matched; returns 3 and nothing was changed.
                strErrorMsg = "Application Pool '" + strAppName + "' was not found. ";
                iResult = 3;
            }

            return iResult;
        }

        //
        // returns 0 if there was an error
        // returns 1 if app pool is starting
        // returns 2 if pool is running
        // returns 3 if app pool is stopping
        // returns 4 if app pool is stopped
        // returns 5 if app pool is in unknown state
        //
        public int IIS7AppPoolGetState(string strAppPoolName, ref string strErrorMsg)
        {

            // Unlike the other methods, this one returns a state code rather than a status code,
            // and uses 0 for every failure.
            string strAppName = Helper_FixInstallShieldString(strAppPoolName);


            // An empty name returns 0, which here means error, not success as in the other
            // methods.
            if (string.IsNullOrEmpty(strAppName) == true)
            {
                strErrorMsg = "Cannot get application pool's state: application pool name is not specified.";
                return 0;
            }

            try
            {
                // Only State is read here, and nothing is committed.
                ServerManager iisManager = new ServerManager();
                
                foreach (ApplicationPool appPool in iisManager.ApplicationPools)
                {
                    if (string.Compare(appPool.Name, strAppName, true) == 0)
                    {
                        // Any exception while reading State is reported as unknown (5), not as an
                        // error (0), so a caller sees 5 rather than 0 in that case.
                        try
                        {
                            // Maps the four known states to codes 1 through 4 and sets a matching
                            // message. Any other value falls through to 5.
                            if (appPool.State == ObjectState.Starting)
                            {
                                strErrorMsg = "The application pool is starting.";
                                return 1;
                            }
                            else if (appPool.State == ObjectState.Started)
                            {
                                strErrorMsg = "The application pool is running.";
                                return 2;
                            }
                            else if (appPool.State == ObjectState.Stopping)
                            {
                                strErrorMsg = "The application pool is stopping.";
                                return 3;
                            }
                            else if (appPool.State == ObjectState.Stopped)
                            {
                                strErrorMsg = "The application pool is stopped.";
                                return 4;
                            }
                            else
                            {
                                strErrorMsg = "The application pool is in unknown state.";
                                return 5;
                            }
                        }
                        catch
                        {
                            // should not happen
                            strErrorMsg = "The application pool is in unknown state.";
                            return 5;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions outside the State read, such as from creating ServerManager, return
                // 0.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 0;
            }

            // "Not found" also returns 0, so a caller must read strErrorMsg to tell an empty name,
            // an exception and a missing pool apart.
            strErrorMsg = "Application Pool '" + strAppName + "' was not found.";
            return 0;
        }

        //
        // iTimeout indicates timeout in seconds to wait for the state to change. Minimum is 5 seconds.
        //
        public int IIS7AppPoolStart(string strAppPoolName, int iTimeout, ref string strErrorMsg)
        {
            // Set when a pool matches; if it stays false after the loop, the method returns 4.
            bool bFound = false;
            int iResult = 0;
            // Counts the one-second sleeps taken while polling and is reported in the success
            // message.
            int iCompletionTime = 0;
            string strAppName = Helper_FixInstallShieldString(strAppPoolName);


            // An empty name returns 1 before any IIS access.
            if (string.IsNullOrEmpty(strAppName) == true)
            {
                strErrorMsg = "Cannot start application pool: application pool name is not specified.";
                return 1;
            }

            try
            {
                ServerManager iisManager = new ServerManager();
                
                foreach (ApplicationPool appPool in iisManager.ApplicationPools)
                {
                    if (string.Compare(appPool.Name, strAppName, true) == 0)
                    {
                        bFound = true;

                        // A pool that is already starting or stopping is left alone, and the
                        // method returns 2 without calling Start.
                        if ((appPool.State == ObjectState.Starting) || (appPool.State == ObjectState.Stopping))
                        {
                            strErrorMsg = "The application pool cannot be started at this time. Another stop/start operation is in progress.";
                            return 2;
                        }
                        else if (appPool.State == ObjectState.Started)
                        {
                            // An already running pool returns 0 right away, with "is running"
                            // instead of the "has started" message.
                            strErrorMsg = "The application pool is running.";
                            return 0;
                        }

                        // Start only issues the command. The loop below polls State to see when
                        // the pool actually reaches Started.
                        appPool.Start();

                        iCompletionTime = 0;

                        // timeout is at least 5 seconds
                        if (iTimeout < 5)
                        {
                            // Timeouts below 5, including zero and negative values, are raised to
                            // 5.
                            iTimeout = 5;
                        }

                        // now wait for the application pool to start
                        while (iTimeout >= 0)
                        {

                            // The loop runs at most iTimeout + 1 times because it tests iTimeout
                            // >= 0. A timeout of 5 allows up to six one-second sleeps, about six
                            // seconds in total.
                            Thread.Sleep(1000);
                            iCompletionTime++;

                            // The check comes after the sleep, so the shortest possible wait is
                            // one second. If the pool reports Started on the second check,
                            // iCompletionTime is 2.
                            if (appPool.State == ObjectState.Started)
                            {
                                break;
                            }

                            iTimeout--;
                        }

                        // State is read again after the loop. If it is still not Started, the
                        // method returns 3, the same code it uses for an exception.
                        if (appPool.State != ObjectState.Started)
                        {
                            strErrorMsg = "Finished waiting for the application pool to start. Timeout expired.";
                            return 3;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions from Start, from reading State or from ServerManager also return 3.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 3;
            }

            if (bFound == true)
            {
                // Reached only when the pool reached Started inside the loop; reports the number
                // of seconds waited.
                strErrorMsg = "Application Pool '" + strAppName + "' has started. Waited " + iCompletionTime + " second(s).";
                iResult = 0;
            }
            else
            {
                // No pool matched, so Start was never called; returns 4.
                strErrorMsg = "Application Pool '" + strAppName + "' was not found.";
                iResult = 4;
            }

            return iResult;
        }

        //
        // iTimeout indicates timeout in seconds to wait for the state to change. Minimum is 5 seconds.
        //
        public int IIS7AppPoolStop(string strAppPoolName, int iTimeout, ref string strErrorMsg)
        {
            bool bFound = false;
            int iResult = 0;
            int iCompletionTime = 0;
            // Mirrors IIS7AppPoolStart: same codes, same timeout rules, but waiting for Stopped.
            string strAppName = Helper_FixInstallShieldString(strAppPoolName);


            // An empty name returns 1 before any IIS access.
            if (string.IsNullOrEmpty(strAppName) == true)
            {
                strErrorMsg = "Cannot stop application pool: application pool name is not specified.";
                return 1;
            }


            try
            {
                ServerManager iisManager = new ServerManager();
                
                foreach (ApplicationPool appPool in iisManager.ApplicationPools)
                {
                    if (string.Compare(appPool.Name, strAppName, true) == 0)
                    {
                        bFound = true;

                        // A pool in transition returns 2 without calling Stop.
                        if ((appPool.State == ObjectState.Starting) || (appPool.State == ObjectState.Stopping))
                        {
                            strErrorMsg = "The application pool cannot be stopped at this time. Another stop/start operation is in progress.";
                            return 2;
                        }
                        else if (appPool.State == ObjectState.Stopped)
                        {
                            // An already stopped pool returns 0 with "is stopped" rather than "has
                            // stopped", and Stop is not called.
                            strErrorMsg = "The application pool is stopped.";
                            return 0;
                        }


                        // Stop only requests the change. Completion is detected by the polling
                        // loop below.
                        appPool.Stop();

                        iCompletionTime = 0;

                        // timeout in seconds
                        if (iTimeout < 5)
                        {
                            // As in the start method, any timeout below 5 becomes 5, giving at
                            // most six polls.
                            iTimeout = 5;
                        }

                        // now wait for the application pool to stop
                        while (iTimeout >= 0)
                        {
                           
                            // Sleeping before each check means at least one second passes even if
                            // the pool stops at once.
                            Thread.Sleep(1000);
                            iCompletionTime++;

                            // Leaves the loop as soon as the pool reports Stopped, so
                            // iCompletionTime holds the seconds actually waited.
                            if (appPool.State == ObjectState.Stopped)
                            {
                                break;
                            }

                            iTimeout--;
                        }

                        // A pool still not Stopped after the last poll returns 3, the same code
                        // used for exceptions.
                        if (appPool.State != ObjectState.Stopped)
                        {
                            strErrorMsg = "Finished waiting for the application pool to stop. Timeout expired.";
                            return 3;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions from Stop, from reading State or from ServerManager return 3.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 3;
            }

            if (bFound == true)
            {
                // Reached only when the pool reached Stopped; reports the number of seconds
                // waited.
                strErrorMsg = "Application Pool '" + strAppName + "' has stopped. Waited " + iCompletionTime + " second(s).";
                iResult = 0;
            }
            else
            {
                // No pool matched; returns 4 and nothing was stopped.
                strErrorMsg = "Application Pool '" + strAppName + "' was not found.";
                iResult = 4;
            }

            return iResult;
        }

        //
        // Get application pool identity
        //
        public int IIS7AppPoolGetIdentity(string strAppPoolName, ref string strUser, ref string strPassword, ref string strErrorMsg)
        {

            // Set on a match; otherwise strUser and strPassword keep the caller's values and the
            // method returns 3.
            bool bFound = false;
            int iResult = 0;
            string strAppName = Helper_FixInstallShieldString(strAppPoolName);


            // An empty name returns 1, and both output strings stay unchanged.
            if (string.IsNullOrEmpty(strAppName) == true)
            {
                strErrorMsg = "Cannot get application pool identity. Application pool name is not specified.";
                return 1;
            }


            try
            {
                // Only reads ProcessModel, and nothing is committed.
                ServerManager iisManager = new ServerManager();
                
                foreach (ApplicationPool appPool in iisManager.ApplicationPools)
                {
                    if (string.Compare(appPool.Name, strAppName, true) == 0)
                    {
                        bFound = true;

                        // Built-in identity types map to fixed names that IIS7AppPoolSetIdentity
                        // also accepts. In these branches strPassword is not assigned and keeps
                        // the caller's value.
                        if (appPool.ProcessModel.IdentityType == ProcessModelIdentityType.ApplicationPoolIdentity)     // application pool identity
                        {
                            strUser = "ApplicationPoolIdentity";
                        }
                        else if (appPool.ProcessModel.IdentityType == ProcessModelIdentityType.LocalSystem)     // local system
                        {
                            strUser = "LocalSystem";
                        }
                        else if (appPool.ProcessModel.IdentityType == ProcessModelIdentityType.LocalService)     // local service
                        {
                            strUser = "LocalService";
                        }
                        else if (appPool.ProcessModel.IdentityType == ProcessModelIdentityType.NetworkService)     // network service
                        {
                            strUser = "NetworkService";
                        }
                        else
                        {
                            // SpecificUser
                            strUser = appPool.ProcessModel.UserName;
                            // Only this branch sets strPassword. It covers SpecificUser and any
                            // identity type not listed above, taking both the name and the
                            // password from ProcessModel.
                            strPassword = appPool.ProcessModel.Password;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception, such as one from reading ProcessModel, returns 2.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 2;
            }

            if (bFound == true)
            {
                // The message includes the user name but not the password.
                strErrorMsg = "Application Pool identity: '" + strUser + "'";
                iResult = 0;
            }
            else
            {
                strErrorMsg = "Application Pool '" + strAppName + "' was not found.";
                // No pool matched; returns 3 with both output strings left as the caller passed
                // them.
                iResult = 3;
            }

            return iResult;
        }

        //
        // Set application pool identity
        //
        public int IIS7AppPoolSetIdentity(string strAppPoolName, string strUser, string strPassword, ref string strErrorMsg)
        {

            bool bFound = false;
            int iResult = 0;
            // The password is normalized but not required, so an empty password can be stored for
            // a specific user.
            string strAppName = Helper_FixInstallShieldString(strAppPoolName);
            string strUserName = Helper_FixInstallShieldString(strUser);
            string strPwd = Helper_FixInstallShieldString(strPassword);

            // Both the pool name and the user name are required; either one empty returns 1.
            if (string.IsNullOrEmpty(strAppName) == true)
            {
                strErrorMsg = "Cannot set application pool identity. Application pool name is not specified.";
                return 1;
            }

            if (string.IsNullOrEmpty(strUserName) == true)
            {
                strErrorMsg = "Cannot set application pool identity. User name is not specified.";
                return 1;
            }


            try
            {
                // The identity change is saved only by the CommitChanges call below on this same
                // instance.
                ServerManager iisManager = new ServerManager();
                
                foreach (ApplicationPool appPool in iisManager.ApplicationPools)
                {
                    if (string.Compare(appPool.Name, strAppName, true) == 0)
                    {
                        bFound = true;

                        // The four built-in names are matched ignoring case. Each branch clears
                        // UserName and Password before setting the type, so no account from an
                        // earlier specific-user setting stays stored.
                        if (string.Compare(strUserName, "ApplicationPoolIdentity", true) == 0)
                        {
                            appPool.ProcessModel.UserName = "";
                            appPool.ProcessModel.Password = "";
                            appPool.ProcessModel.IdentityType = ProcessModelIdentityType.ApplicationPoolIdentity;
                        }
                        else if (string.Compare(strUserName, "LocalSystem", true) == 0)
                        {
                            appPool.ProcessModel.UserName = "";
                            appPool.ProcessModel.Password = "";
                            appPool.ProcessModel.IdentityType = ProcessModelIdentityType.LocalSystem;
                        }
                        else if (string.Compare(strUserName, "LocalService", true) == 0)
                        {
                            appPool.ProcessModel.UserName = "";
                            appPool.ProcessModel.Password = "";
                            appPool.ProcessModel.IdentityType = ProcessModelIdentityType.LocalService;
                        }
                        else if (string.Compare(strUserName, "NetworkService", true) == 0)
                        {
                            appPool.ProcessModel.UserName = "";
                            appPool.ProcessModel.Password = "";
                            appPool.ProcessModel.IdentityType = ProcessModelIdentityType.NetworkService;
                        }
                        else
                        {
                            // SpecificUser
                            appPool.ProcessModel.UserName = strUserName;
                            // Any user name other than the four built-in ones becomes a
                            // specific-user identity, stored with the given password.
                            appPool.ProcessModel.Password = strPwd;
                            appPool.ProcessModel.IdentityType = ProcessModelIdentityType.SpecificUser;
                        }
                    }


                    // This check sits inside the loop, so once a match sets bFound, CommitChanges
                    // runs for that pool and again for every pool enumerated after it.
                    if (bFound == true)
                    {
                        iisManager.CommitChanges();
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions from setting properties or committing return 2.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 2;
            }

            if (bFound == true)
            {
                // On success strErrorMsg holds a confirmation, without the user name.
                strErrorMsg = "Application Pool identity has been set.";
                iResult = 0;
            }
            else
            {
                // No pool matched; nothing was changed or committed, and the method returns 3.
                strErrorMsg = "Application Pool '" + strAppName + "' was not found.";
                iResult = 3;
            }

            return iResult;
        }

        //
        // Set application pool pipeline mode
        //
        public int IIS7AppPoolSetPipelineMode(string strAppPoolName, string strMode, ref string strErrorMsg)
        {

            bool bFound = false;
            int iResult = 0;
            string strAppName = Helper_FixInstallShieldString(strAppPoolName);
            // The mode string is normalized and must not be empty.
            string strMod = Helper_FixInstallShieldString(strMode);
            


            if (string.IsNullOrEmpty(strAppName) == true)
            {
                strErrorMsg = "Cannot set application pool pipeline mode. Application pool name is not specified.";
                return 1;
            }

            // An empty mode returns 1. Any non-empty value other than "Classic" still ends up as
            // Integrated, so "integrated", "int" or "abc" all select Integrated.
            if (string.IsNullOrEmpty(strMod) == true)
            {
                strErrorMsg = "Cannot set application pool pipeline mode. Mode is not specified.";
                return 1;
            }


            try
            {
                // The new mode is saved by the CommitChanges call inside the loop below.
                ServerManager iisManager = new ServerManager();
                
                foreach (ApplicationPool appPool in iisManager.ApplicationPools)
                {
                    if (string.Compare(appPool.Name, strAppName, true) == 0)
                    {
                        bFound = true;

                        // "Classic" is matched ignoring case, so "classic" also selects Classic
                        // mode.
                        if (string.Compare(strMod, "Classic", true) == 0)
                        {
                            appPool.ManagedPipelineMode = ManagedPipelineMode.Classic;
                        }
                        else
                        {
                            appPool.ManagedPipelineMode = ManagedPipelineMode.Integrated;
                        }
                    }

                    // As in IIS7AppPoolSetIdentity, this check is inside the loop, so
                    // CommitChanges also runs on each iteration after the match.
                    if (bFound == true)
                    {
                        iisManager.CommitChanges();
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions from setting the mode or committing return 2.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 2;
            }

            if (bFound == true)
            {
                strErrorMsg = "Application Pool pipeline mode has been set.";
                iResult = 0;
            }
            else
            {
                // No pool matched; returns 3 and nothing was committed.
                strErrorMsg = "Application Pool '" + strAppName + "' was not found.";
                iResult = 3;
            }

            return iResult;
        }

        //
        // Set application pool .NET version
        //
        public int IIS7AppPoolSetDotNetVersion(string strAppPoolName, string strDotNetVersion, ref string strErrorMsg)
        {

            bool bFound = false;
            int iResult = 0;
            string strAppName = Helper_FixInstallShieldString(strAppPoolName);
            // The version string is normalized and must not be empty, but its content is not
            // checked.
            string strDotNetVer = Helper_FixInstallShieldString(strDotNetVersion);



            if (string.IsNullOrEmpty(strAppName) == true)
            {
                strErrorMsg = "Cannot set application pool .NET version. Application pool name is not specified.";
                return 1;
            }

            // An empty version returns 1. Any other string, for example "v4.0", is stored as
            // given.
            if (string.IsNullOrEmpty(strDotNetVer) == true)
            {
                strErrorMsg = "Cannot set application pool .NET version. Version is not specified.";
                return 1;
            }


            try
            {
                // The change is saved only by the CommitChanges call on this instance.
                ServerManager iisManager = new ServerManager();
                
                foreach (ApplicationPool appPool in iisManager.ApplicationPools)
                {
                    if (string.Compare(appPool.Name, strAppName, true) == 0)
                    {
                        bFound = true;

                        // ManagedRuntimeVersion receives the normalized string unchanged.
                        appPool.ManagedRuntimeVersion = strDotNetVer;
                    }

                    // As in the other setters, the commit check is inside the loop and repeats for
                    // every pool enumerated after the match.
                    if (bFound == true)
                    {
                        iisManager.CommitChanges();
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions from setting the version or committing return 2.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 2;
            }

            if (bFound == true)
            {
                // The success message echoes the version exactly as stored.
                strErrorMsg = "Application Pool .NET version has been set to '" + strDotNetVer + "'.";
                iResult = 0;
            }
            else
            {
                // No pool matched; returns 3 and nothing was written.
                strErrorMsg = "Application Pool '" + strAppName + "' was not found.";
                iResult = 3;
            }

            return iResult;
        }

        
        #endregion
    }
}
