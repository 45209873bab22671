/*
 * Reads and registers Windows Task Scheduler tasks through the Microsoft.Win32.TaskScheduler
 * library, returning integer status codes from Defines together with a readable message in a ref
 * string. Each public method first passes its string arguments through
 * Helper_FixInstallShieldString, validates them, and normalizes the task folder so it begins and
 * ends with a backslash. Folder and name are then joined into one full task path. Lookup scans all
 * tasks and dumps the first match's properties and XML. Creation either registers caller-supplied
 * XML or builds a definition in code with a timed or boot trigger, applies a shared block of
 * settings, and registers it with empty, System or named-user credentials.
 */
using System;
using System.Management;
using System.Security.Principal;
using System.Security.AccessControl;

using Microsoft.Win32.TaskScheduler;
using System.IO;
using System.Text;
using System.Linq;

namespace Priveren.InstallUtilsNoUI
{
	public partial class OSUtils
	{
        #region Scheduled tasks

        /// <summary>
        /// Finds a task by its full path, comparing without regard to case across every task in
        /// ts.AllTasks. For the first match it fills strInfo with one Name=Value line per property,
        /// each ended by CRLF, and fills strXmlInfo with the task's XML. Returns INVALID_PARAM for
        /// an empty name, TASK_NOT_FOUND when nothing matches, UNEXPECTED on any exception, and
        /// otherwise SUCCESS. strErrorMsg is set on every path, including success.
        /// </summary>
        public int OSScheduledTaskGetInfo(string strTaskPath, string strTaskName, ref string strInfo, ref string strXmlInfo, ref string strErrorMsg)
        {
            // Set only inside the loop. The not-found check after the try relies on it staying
            // false when no task path matches.
            bool blnTaskFound = false;
            string strFixedTaskPath = Helper_FixInstallShieldString(strTaskPath);
            string strFixedTaskName = Helper_FixInstallShieldString(strTaskName);
            // Left null until a match is found, so the catch block can tell whether any partial
            // property text exists to append to the error message.
            StringBuilder sb = null;
            // The name is checked before the path is normalized: an empty path is allowed, an
            // empty name is not. On this early return strInfo and strXmlInfo are left exactly as
            // the caller passed them.
            if (string.IsNullOrEmpty(strFixedTaskName))
            {
                strErrorMsg = "The task name is not specified.";
                return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
            }

            // Normalizes the folder so that folder plus name forms a full task path. Example:
            // 'MyFolder' becomes '\MyFolder\', and with name 'Job' the lookup key is
            // '\MyFolder\Job'. An empty folder gives '\Job', and a folder already written as
            // '\MyFolder\' is left unchanged.
            if (string.IsNullOrEmpty(strFixedTaskPath))
            {
                strFixedTaskPath = @"\";
            }
            else
            {
                if (!strFixedTaskPath.StartsWith(@"\"))
                {
                    strFixedTaskPath = @"\" + strFixedTaskPath;
                }
                if (!strFixedTaskPath.EndsWith("\\"))
                {
                    strFixedTaskPath = strFixedTaskPath + "\\";
                }
            }

            // Cleared before the search, so a not-found result hands back empty strings rather
            // than whatever the caller passed in.
            strInfo = "";
            strXmlInfo = "";

            try
            {
                // The using block disposes the TaskService on every exit from the block, including
                // the break below and any exception.
                using (TaskService ts = new TaskService())
                {
                    // Every task is visited rather than opening the folder directly, and the loop
                    // stops at the first match.
                    foreach (Task t in ts.AllTasks)
                    {
                        // The third argument true makes the compare ignore case, so '\FOLDER\JOB'
                        // matches a task stored as '\Folder\Job'.
                        if (string.Compare(t.Path, strFixedTaskPath + strFixedTaskName, true) == 0)
                        {
                            blnTaskFound = true;

                            //enumerate properties
                            sb = new StringBuilder();
                            sb.AppendFormat("Name={0}\r\n", t.Name);
                            if (t.Path == null)
                            {
                                sb.Append("Path=null\r\n");
                            }
                            else
                            {
                                sb.AppendFormat("Path={0}\r\n", t.Path);
                            }

                            sb.AppendFormat("ReadOnly={0}\r\n", t.ReadOnly);
                            sb.AppendFormat("Enabled={0}\r\n", t.Enabled);
                            sb.AppendFormat("IsActive={0}\r\n", t.IsActive);
                            sb.AppendFormat("CurrentState={0}\r\n", t.State);

                            // Asks for run times from now through seven days ahead, with 0 as the
                            // count argument.
                            DateTime[] runTimes = t.GetRunTimes(DateTime.Now, DateTime.Now.AddDays(7), 0);
                            if (runTimes == null)
                            {
                                sb.Append("RunTimes=null\r\n");
                            }
                            else
                            {
                                // More than seven entries over seven days means the task fires
                                // more often than once a day on average. In that case the query is
                                // repeated over the next day only. Example: a task repeating
                                // hourly gives about 168 entries for the week and about 24 after
                                // this second call.
                                if (runTimes.Length > 7)
                                {
                                    // This is a "Once" scheduled task, which lacks proper xml properties. We'll read the next run
                                    // time directly from the task property GetRunTimes().
                                    runTimes = t.GetRunTimes(DateTime.Now, DateTime.Now.AddDays(1), 0);
                                }
                                // Needed again because the narrowed call above replaces runTimes
                                // and its result is checked on its own.
                                if (runTimes == null)
                                {
                                    sb.Append("RunTimes=null\r\n");
                                }
                                else
                                {
                                    // Each run time is followed by ', ', so the line ends with a
                                    // trailing comma and space before CRLF. An empty array yields
                                    // just 'RunTimes=' and CRLF.
                                    sb.Append("RunTimes=");
                                    foreach (DateTime rt in runTimes)
                                    {
                                        sb.AppendFormat("{0}, ", rt);
                                    }
                                    sb.Append("\r\n");
                                }
                            }
                            sb.AppendFormat("LastRunTime={0}\r\n", t.LastRunTime);
                            sb.AppendFormat("LastRunResult={0}\r\n", t.LastTaskResult);
                            sb.AppendFormat("NextRunTime={0}\r\n", t.NextRunTime);
                            sb.AppendFormat("NumberOfMissedRuns={0}\r\n", t.NumberOfMissedRuns);

                            // A null definition skips both Principal and Settings output, which is
                            // recorded as the single line Definition.Principal=null.
                            TaskDefinition td = t.Definition;
                            if (td == null)
                            {
                                sb.Append("Definition.Principal=null\r\n");
                            }
                            else
                            {
                                sb.AppendFormat("Definition.Principal.DisplayName={0}\r\n", td.Principal.DisplayName);
                                sb.AppendFormat("Definition.Principal.GroupId={0}\r\n", td.Principal.GroupId);
                                sb.AppendFormat("Definition.Principal.Id={0}\r\n", td.Principal.Id);
                                sb.AppendFormat("Definition.Principal.LogonType={0}\r\n", td.Principal.LogonType);
                                sb.AppendFormat("Definition.Principal.ProcessTokenSidType={0}\r\n", td.Principal.ProcessTokenSidType);
                                sb.AppendFormat("Definition.Principal.UserId={0}\r\n", td.Principal.UserId);

                                // Settings are null-checked separately from the definition, so a
                                // definition without settings still reports its principal lines.
                                if (td.Settings == null)
                                {
                                    sb.Append("Definition.Settings=null\r\n");
                                }
                                else
                                {
                                    sb.AppendFormat("Definition.Settings.AllowDemandStart={0}\r\n", td.Settings.AllowDemandStart);
                                    sb.AppendFormat("Definition.Settings.AllowHardTerminate={0}\r\n", td.Settings.AllowHardTerminate);
                                    sb.AppendFormat("Definition.Settings.DeleteExpiredTaskAfter={0}\r\n", td.Settings.DeleteExpiredTaskAfter);
                                    sb.AppendFormat("Definition.Settings.DisallowStartIfOnBatteries={0}\r\n", td.Settings.DisallowStartIfOnBatteries);
                                    sb.AppendFormat("Definition.Settings.DisallowStartOnRemoteAppSession={0}\r\n", td.Settings.DisallowStartOnRemoteAppSession);
                                    sb.AppendFormat("Definition.Settings.Enabled={0}\r\n", td.Settings.Enabled);
                                    sb.AppendFormat("Definition.Settings.ExecutionTimeLimit={0}\r\n", td.Settings.ExecutionTimeLimit);
                                    sb.AppendFormat("Definition.Settings.Hidden={0}\r\n", td.Settings.Hidden);
                                    sb.AppendFormat("Definition.Settings.RestartCount={0}\r\n", td.Settings.RestartCount);
                                    sb.AppendFormat("Definition.Settings.RestartInterval={0}\r\n", td.Settings.RestartInterval);
                                    sb.AppendFormat("Definition.Settings.RunOnlyIfIdle={0}\r\n", td.Settings.RunOnlyIfIdle);
                                    sb.AppendFormat("Definition.Settings.RunOnlyIfLoggedOn={0}\r\n", td.Settings.RunOnlyIfLoggedOn);
                                    sb.AppendFormat("Definition.Settings.RunOnlyIfNetworkAvailable={0}\r\n", td.Settings.RunOnlyIfNetworkAvailable);
                                    sb.AppendFormat("Definition.Settings.StartWhenAvailable={0}\r\n", td.Settings.StartWhenAvailable);
                                    sb.AppendFormat("Definition.Settings.StopIfGoingOnBatteries={0}\r\n", td.Settings.StopIfGoingOnBatteries);
                                    sb.AppendFormat("Definition.Settings.UseUnifiedSchedulingEngine={0}\r\n", td.Settings.UseUnifiedSchedulingEngine);
                                    sb.AppendFormat("Definition.Settings.Volatile={0}\r\n", td.Settings.Volatile);
                                    sb.AppendFormat("Definition.Settings.WakeToRun={0}\r\n", td.Settings.WakeToRun);
                                }
                            }
                            // Both outputs are written only for the matched task. The break then
                            // ends the scan, so later tasks are never compared.
                            strInfo = sb.ToString();
                            strXmlInfo = t.Xml;
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // ex.ToString() carries the exception type, message and stack trace into the
                // returned message.
                strErrorMsg = "Exception occurred: " + ex.ToString();

                // sb is non-null only once a task matched. This passes back the lines gathered up
                // to the failing property read, both in strInfo and appended to the error message.
                if (sb != null)
                {
                    strInfo = sb.ToString();
                    strErrorMsg += "\r\nTask info gathered before exception occurred:\r\n" + strInfo;
                }

                return Defines.INSTALLUTILSNOUI_ERROR_UNEXPECTED;
            }

            // Reached only when the try finished normally. A false flag here means the whole scan
            // ended without a match.
            if (!blnTaskFound)
            {
                strErrorMsg = "Scheduled task '" + strFixedTaskPath + strFixedTaskName + "' was not found.";
                return Defines.INSTALLUTILSNOUI_ERROR_TASK_NOT_FOUND;
            }

            // Success also sets strErrorMsg, so callers can log the message on every outcome.
            strErrorMsg = "Scheduled task '" + strFixedTaskPath + strFixedTaskName + "' was found.";
            return Defines.INSTALLUTILSNOUI_SUCCESS;
        }

        /// <summary>
        /// Registers a task from a complete XML definition under the normalized folder and name.
        /// Every registration uses TaskCreation.CreateOrUpdate, so an existing task at that path is
        /// updated rather than causing an error. The user argument selects among no user, the
        /// SYSTEM service account, or a named user logging on by password or interactive token.
        /// Returns INVALID_PARAM on bad input, TASK_CREATE_FAILED when registration returns null,
        /// UNEXPECTED on an exception, and otherwise SUCCESS.
        /// </summary>
        public int OSScheduledTaskCreateFromXML(
                    string strTaskPath,
                    string strTaskName,
                    string strTaskDefinitionXML,
                    string strWindowsUser,
                    string strPassword,
                    Int64 lRunOnlyWhenLoggedOn,
                    ref string strErrorMsg)
        {
            bool blnRunOnlyWhenLoggedOn = false;
            string strFixedTaskPath = Helper_FixInstallShieldString(strTaskPath);
            string strFixedTaskName = Helper_FixInstallShieldString(strTaskName);
            string strFixedTaskDefinitionXML = Helper_FixInstallShieldString(strTaskDefinitionXML);
            string strFixedWindowsUser = Helper_FixInstallShieldString(strWindowsUser);
            string strFixedPassword = Helper_FixInstallShieldString(strPassword);

            // Checks run in a fixed order: definition XML, then name, then password. The first one
            // that fails decides the message.
            if (string.IsNullOrEmpty(strFixedTaskDefinitionXML))
            {
                strErrorMsg = "The task definition is not specified.";
                return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
            }

            if (string.IsNullOrEmpty(strFixedTaskName))
            {
                strErrorMsg = "The task name is not specified.";
                return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
            }

            // A named user other than System, in any case, must come with a password, while an
            // empty user or 'system' needs none. Example: user 'svc' with an empty password is
            // rejected here before any Task Scheduler call.
            if (!string.IsNullOrEmpty(strFixedWindowsUser) && string.Compare(strFixedWindowsUser, "System", true) != 0 &&
                    string.IsNullOrEmpty(strFixedPassword))
            {
                strErrorMsg = "Password must be specified for user '" + strFixedWindowsUser + "'.";
                return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
            }

            // Only a value equal to INSTALLUTILSNOUI_HELPER_TREAT_AS_TRUE turns the flag on. Any
            // other number leaves it false, and the flag matters only in the named-user branch.
            if (lRunOnlyWhenLoggedOn == (Int64)Defines.INSTALLUTILSNOUI_HELPER_TREAT_AS_TRUE)
            {
                blnRunOnlyWhenLoggedOn = true;
            }
            else
            {
                blnRunOnlyWhenLoggedOn = false;
            }

            // Same folder normalization as in OSScheduledTaskGetInfo, so a path used to create a
            // task is found by that lookup.
            if (string.IsNullOrEmpty(strFixedTaskPath))
            {
                strFixedTaskPath = @"\";
            }
            else
            {
                if (!strFixedTaskPath.StartsWith(@"\"))
                {
                    strFixedTaskPath = @"\" + strFixedTaskPath;
                }
                if (!strFixedTaskPath.EndsWith("\\"))
                {
                    strFixedTaskPath = strFixedTaskPath + "\\";
                }
            }

            try
            {
                using (TaskService ts = new TaskService())
                {
                    Task t = null;
                    if (string.IsNullOrEmpty(strFixedWindowsUser))
                    {
                        // Seems like there's a bug in this version of TaskScheduler: in order to send
                        // null for username and password of the user, we're passing the TaskCreation regardless of
                        // what was specified. With TaskCreation.Create, Task is created, but user credentials
                        // are not saved.
                        t = ts.RootFolder.RegisterTask(strFixedTaskPath + strFixedTaskName,
                                            strFixedTaskDefinitionXML,
                                            TaskCreation.CreateOrUpdate, null, null,
                                            TaskLogonType.S4U, null);
                    }
                    else if (string.Compare(strFixedWindowsUser, "System", true) == 0)
                    {
                        // 'System' in any case registers under the SYSTEM service account with no
                        // password. The logged-on flag is not consulted here.
                        t = ts.RootFolder.RegisterTask(strFixedTaskPath + strFixedTaskName,
                                    strFixedTaskDefinitionXML, TaskCreation.CreateOrUpdate,
                                            "SYSTEM", null, TaskLogonType.ServiceAccount);
                    }
                    else
                    {
                        // A named user defaults to password logon. InteractiveToken replaces it
                        // when the caller asked to run only while that user is logged on.
                        TaskLogonType logonType = TaskLogonType.Password;
                        if (blnRunOnlyWhenLoggedOn)
                        {
                            logonType = TaskLogonType.InteractiveToken;
                        }
                        t = ts.RootFolder.RegisterTask(strFixedTaskPath + strFixedTaskName,
                                        strFixedTaskDefinitionXML, TaskCreation.CreateOrUpdate,
                                            strFixedWindowsUser, strFixedPassword, logonType, null);
                    }

                    // A null task returned without an exception is reported as a create failure,
                    // separate from the exception path below.
                    if (t == null)
                    {
                        strErrorMsg = "Failed to create the scheduled task: unknown error.";
                        return Defines.INSTALLUTILSNOUI_ERROR_TASK_CREATE_FAILED;
                    }
                }
            }
            catch (Exception ex)
            {
                // Any library or COM exception during connection or registration ends up here with
                // its full text.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return Defines.INSTALLUTILSNOUI_ERROR_UNEXPECTED;
            }

            strErrorMsg = "Successfully created the scheduled task.";
            return Defines.INSTALLUTILSNOUI_SUCCESS;
        }

        /// <summary>
        /// Builds a task in code that runs strFixedApp, with its arguments and start-in folder, on
        /// a MINUTE, HOURLY or DAILY schedule from a parsed local start date and time. It then
        /// registers the task with CreateOrUpdate, choosing credentials the same way as
        /// OSScheduledTaskCreateFromXML. Frequency and timeout strings are parsed to integers and
        /// clamped, and the WEEKLY, MONTHLY and unknown periods return before registration. Returns
        /// INVALID_PARAM for bad input, TASK_CREATE_FAILED when registration returns null,
        /// UNEXPECTED on exceptions, and otherwise SUCCESS.
        /// </summary>
        public int OSScheduledTaskCreate(
                    string strTaskPath,
                    string strTaskName,
                    string strTaskDescription,
                    string strApp,
                    string strArgs,
                    string strStartInDir,
                    string strWindowsUser,
                    string strPassword,
                    Int64 lRunOnlyWhenLoggedOn,
                    string strFrequencyPeriod,
                    string strFrequencyValue,
                    string strStartDate,
                    string strStartTime,
                    string strExecutionTimeout,
                    ref string strErrorMsg)
        {
            bool blnRunOnlyWhenLoggedOn = false;
            // The default of 1 is replaced by the parsed frequency. Parsing happens before the
            // period is examined, so the per-period caps are applied later, inside the trigger
            // branches.
            Int32 iFrequencyValue = 1;
            // 0 means no execution limit is set, and it stays 0 only when the timeout string is
            // empty.
            Int32 iExecutionTimeoutValue = 0;

            string strFixedTaskPath = Helper_FixInstallShieldString(strTaskPath);
            string strFixedTaskName = Helper_FixInstallShieldString(strTaskName);
            string strFixedTaskDescription = Helper_FixInstallShieldString(strTaskDescription);
            string strFixedApp = Helper_FixInstallShieldString(strApp);
            string strFixedArgs = Helper_FixInstallShieldString(strArgs);
            string strFixedStartInDir = Helper_FixInstallShieldString(strStartInDir);
            string strFixedWindowsUser = Helper_FixInstallShieldString(strWindowsUser);
            string strFixedPassword = Helper_FixInstallShieldString(strPassword);
            string strFixedFrequencyPeriod = Helper_FixInstallShieldString(strFrequencyPeriod);
            string strFixedFrequencyValue = Helper_FixInstallShieldString(strFrequencyValue);
            string strFixedStartDate = Helper_FixInstallShieldString(strStartDate);
            string strFixedStartTime = Helper_FixInstallShieldString(strStartTime);
            string strFixedExecutionTimeout = Helper_FixInstallShieldString(strExecutionTimeout);

            if (string.IsNullOrEmpty(strFixedTaskName))
            {
                strErrorMsg = "The task name is not specified.";
                return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
            }

            if (string.IsNullOrEmpty(strFixedApp))
            {
                strErrorMsg = "Application name is not specified.";
                return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
            }

            if (!string.IsNullOrEmpty(strFixedWindowsUser) && string.Compare(strFixedWindowsUser, "System", true) != 0 &&
                    string.IsNullOrEmpty(strFixedPassword))
            {
                strErrorMsg = "Password must be specified for user '" + strFixedWindowsUser + "'.";
                return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
            }

            // Both period and frequency are required even though only MINUTE, HOURLY and DAILY use
            // them. The period text itself is matched later.
            if (string.IsNullOrEmpty(strFixedFrequencyPeriod))
            {
                strErrorMsg = "Frequency period is not specified.";
                return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
            }

            if (string.IsNullOrEmpty(strFixedFrequencyValue))
            {
                strErrorMsg = "Frequency is not specified.";
                return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
            }

            try
            {
                // Convert.ToInt32 throws on non-numeric or out-of-range text, and the bare catch
                // turns that into INVALID_PARAM. Values below 1 become 1, so '0' or '-5' schedule
                // every single unit.
                iFrequencyValue = Convert.ToInt32(strFixedFrequencyValue);
                if (iFrequencyValue < 1)
                {
                    iFrequencyValue = 1;
                }
            }
            catch
            {
                strErrorMsg = "Could not convert frequency ('" + strFixedFrequencyValue + "') to a number.";
                return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
            }

            // A non-empty timeout is clamped to the range 1 to 86400 and later used as minutes.
            // Example: '0' becomes 1 minute, '100000' becomes 86400 minutes, and '90' becomes a
            // limit of 1 hour 30 minutes.
            if (!string.IsNullOrEmpty(strFixedExecutionTimeout))
            {
                try
                {
                    iExecutionTimeoutValue = Convert.ToInt32(strFixedExecutionTimeout);
                    if (iExecutionTimeoutValue < 1)
                    {
                        iExecutionTimeoutValue = 1;
                    }
                    if (iExecutionTimeoutValue > 86400)
                    {
                        iExecutionTimeoutValue = 86400;
                    }
                }
                catch
                {
                    strErrorMsg = "Could not convert execution timeout ('" + strFixedExecutionTimeout + "') to a number.";
                    return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
                }
            }

            if (string.IsNullOrEmpty(strFixedTaskPath))
            {
                strFixedTaskPath = @"\";
            }
            else
            {
                if (!strFixedTaskPath.StartsWith(@"\"))
                {
                    strFixedTaskPath = @"\" + strFixedTaskPath;
                }
                if (!strFixedTaskPath.EndsWith("\\"))
                {
                    strFixedTaskPath = strFixedTaskPath + "\\";
                }
            }

            if (lRunOnlyWhenLoggedOn == (Int64)Defines.INSTALLUTILSNOUI_HELPER_TREAT_AS_TRUE)
            {
                blnRunOnlyWhenLoggedOn = true;
            }
            else
            {
                blnRunOnlyWhenLoggedOn = false;
            }

            // Four cases, chosen by which of date and time are given. With neither, the start is
            // now, with its current seconds. Date only keeps the current hour and minute, time
            // only uses today's date, and both use the given values; these three set seconds to 0.
            DateTime dtStartDateTime = DateTime.Now;
            Int32 iYear = 0;
            Int32 iMonth = 0;
            Int32 iDay = 0;
            Int32 iHour = 0;
            Int32 iMinute = 0;
            if (string.IsNullOrEmpty(strFixedStartDate) && string.IsNullOrEmpty(strFixedStartTime))
            {
                // Triggering will start from moment in time of task creation
                dtStartDateTime = DateTime.Now;
            }
            else if (!string.IsNullOrEmpty(strFixedStartDate) && string.IsNullOrEmpty(strFixedStartTime))  // just the date
            {
                try
                {
                    // The date is split on '/' or '-' and read as month, day, year in that order,
                    // so MM/DD/YYYY and MM-DD-YYYY are both accepted. Text that does not split
                    // into exactly three pieces is rejected.
                    string[] aDatePieces = strFixedStartDate.Split('/', '-');
                    if (aDatePieces.Length != 3)
                    {
                        strErrorMsg = "Incorrect format of start date '" + strFixedStartDate + "'.";
                        return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
                    }

                    iDay = Convert.ToInt32(aDatePieces[1]);
                    iMonth = Convert.ToInt32(aDatePieces[0]);
                    iYear = Convert.ToInt32(aDatePieces[2]);

                    // The DateTime constructor throws for impossible values such as month 13 or
                    // day 31 in a 30-day month. The catch reports that as INVALID_PARAM together
                    // with the exception text.
                    dtStartDateTime = new DateTime(iYear, iMonth, iDay,
                            DateTime.Now.Hour, DateTime.Now.Minute, 0, DateTimeKind.Local);
                }
                catch (Exception ex)
                {
                    strErrorMsg = "Incorrect format of start date '" + strFixedStartDate + "': " + ex.ToString();
                    return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
                }
            }
            else if (string.IsNullOrEmpty(strFixedStartDate))  // just the time
            {
                try
                {
                    // The time must be exactly hour:minute in 24-hour numbers. '9:30' gives 09:30
                    // today, while '9:30:00' splits into three pieces and is rejected.
                    string[] aTimePieces = strFixedStartTime.Split(':');
                    if (aTimePieces.Length != 2)
                    {
                        strErrorMsg = "Incorrect format of start time '" + strFixedStartTime + "'.";
                        return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
                    }

                    iHour = Convert.ToInt32(aTimePieces[0]);
                    iMinute = Convert.ToInt32(aTimePieces[1]);

                    dtStartDateTime = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day,
                            iHour, iMinute, 0, DateTimeKind.Local);
                }
                catch (Exception ex)
                {
                    strErrorMsg = "Incorrect format of start time '" + strFixedStartTime + "': " + ex.ToString();
                    return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
                }
            }
            else
            {
                try
                {
                    // Same parsing rules as the separate date and time branches, except that these
                    // format messages leave out the offending input.
                    string[] aDatePieces = strFixedStartDate.Split('/', '-');
                    if (aDatePieces.Length != 3)
                    {
                        strErrorMsg = "Incorrect format of start date.";
                        return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
                    }

                    iDay = Convert.ToInt32(aDatePieces[1]);
                    iMonth = Convert.ToInt32(aDatePieces[0]);
                    iYear = Convert.ToInt32(aDatePieces[2]);

                    string[] aTimePieces = strFixedStartTime.Split(':');
                    if (aTimePieces.Length != 2)
                    {
                        strErrorMsg = "Incorrect format of start time.";
                        return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
                    }

                    iHour = Convert.ToInt32(aTimePieces[0]);
                    iMinute = Convert.ToInt32(aTimePieces[1]);

                    dtStartDateTime = new DateTime(iYear, iMonth, iDay,
                            iHour, iMinute, 0, DateTimeKind.Local);
                }
                catch (Exception ex)
                {
                    strErrorMsg = "Incorrect format of start date or time: " + ex.ToString();
                    return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
                }
            }

            // Read once and used both to raise the run level and to decide whether
            // DisallowStartOnRemoteAppSession is set.
            Version vOS = Helper_GetOSVersion();

            try
            {
                using (TaskService ts = new TaskService())
                {
                    // Everything from here until registration fills in this new definition.
                    TaskDefinition td = ts.NewTask();
                    // Version 6 and later get TaskRunLevel.Highest, and earlier versions keep the
                    // default run level.
                    if (vOS.Major >= 6)
                    {
                        // Run with highest privileges if UAC is on.
                        td.Principal.RunLevel = TaskRunLevel.Highest;
                    }
                    if (!string.IsNullOrEmpty(strFixedTaskDescription))
                    {
                        td.RegistrationInfo.Description = strFixedTaskDescription;
                    }

                    // Exactly one action is added: run strFixedApp with strFixedArgs in
                    // strFixedStartInDir.
                    td.Actions.Add(new ExecAction(strFixedApp, strFixedArgs, strFixedStartInDir));

                    // Period names are compared without regard to case, so 'minute' and 'Minute'
                    // also take this branch.
                    if (string.Compare(strFixedFrequencyPeriod, "MINUTE", true) == 0)
                    {
                        // Create a trigger that will fire at the specified frequency, relative to the starttime
                        TimeTrigger trigger = new TimeTrigger();
                        // The per-trigger limit uses the clamped timeout in minutes, and the
                        // task-wide setting further down gets the same value.
                        if (iExecutionTimeoutValue > 0)
                        {
                            trigger.ExecutionTimeLimit = TimeSpan.FromMinutes(iExecutionTimeoutValue);
                        }
                        // Example: a frequency of 2000 becomes 1439, so the interval is 23 hours
                        // 59 minutes.
                        if (iFrequencyValue > 1439)     // one day - 1
                        {
                            iFrequencyValue = 1439;
                        }
                        // Only the interval is set on this trigger's repetition, whereas the
                        // HOURLY branch also sets a 24-hour duration.
                        trigger.Repetition.Interval = TimeSpan.FromMinutes(iFrequencyValue);
                        trigger.StartBoundary = dtStartDateTime;
                        td.Triggers.Add(trigger);
                    }
                    else if (string.Compare(strFixedFrequencyPeriod, "HOURLY", true) == 0)
                    {
                        // We have to use a daily trigger because it's the only one that automatically repeats for set duration. Ugh.
                        DailyTrigger trigger = new DailyTrigger((short)1);
                        if (iExecutionTimeoutValue > 0)
                        {
                            trigger.ExecutionTimeLimit = TimeSpan.FromMinutes(iExecutionTimeoutValue);
                        }
                        // A one-day interval whose repetition runs every N hours for 24 hours
                        // yields a run every N hours, restarting each day at the start time.
                        // Example: frequency 6 with start 08:00 fires at 08:00, 14:00, 20:00 and
                        // 02:00 before the next daily start.
                        trigger.DaysInterval = 1;       // daily
                        // Capped at 23 hours so the interval stays shorter than the 24-hour
                        // duration; a frequency of 30 becomes 23.
                        if (iFrequencyValue > 23)
                        {
                            iFrequencyValue = 23;
                        }
                        trigger.Repetition.Interval = TimeSpan.FromHours(iFrequencyValue);
                        trigger.Repetition.Duration = TimeSpan.FromHours(24);
                        trigger.StartBoundary = dtStartDateTime;
                        td.Triggers.Add(trigger);
                    }
                    else if (string.Compare(strFixedFrequencyPeriod, "DAILY", true) == 0)
                    {
                        DailyTrigger trigger = new DailyTrigger((short)1);
                        if (iExecutionTimeoutValue > 0)
                        {
                            trigger.ExecutionTimeLimit = TimeSpan.FromMinutes(iExecutionTimeoutValue);
                        }
                        // Capped at 365 before the cast to short. A frequency of 2 runs every
                        // other day at the start time, and 400 becomes every 365 days.
                        if (iFrequencyValue > 365)
                        {
                            iFrequencyValue = 365;
                        }
                        trigger.DaysInterval = (short)iFrequencyValue;
                        trigger.StartBoundary = dtStartDateTime;
                        td.Triggers.Add(trigger);
                    }
                    else if (string.Compare(strFixedFrequencyPeriod, "WEEKLY", true) == 0)
                    {
                        // These periods return before any registration, and the using block still
                        // disposes the service on the way out.
                        strErrorMsg = "WEEKLY trigger is currently not supported.";
                        return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
                    }
                    else if (string.Compare(strFixedFrequencyPeriod, "MONTHLY", true) == 0)
                    {
                        strErrorMsg = "MONTHLY trigger is currently not supported.";
                        return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
                    }
                    else
                    {
                        strErrorMsg = "Unrecognized frequency period.";
                        return Defines.INSTALLUTILSNOUI_ERROR_TASK_NOT_FOUND;
                    }

                    // The task-wide limit is the same number of minutes as the trigger limit; new
                    // TimeSpan(0, 90, 0) normalizes to 1 hour 30 minutes.
                    if (iExecutionTimeoutValue > 0)
                    {
                        td.Settings.ExecutionTimeLimit = new TimeSpan(0, iExecutionTimeoutValue, 0);
                    }

                    // The settings block from here to registration matches the one in
                    // OSScheduledTaskCreate2, so a change to shared defaults has to be made in
                    // both to keep them matching.
                    td.Settings.Enabled = true;

                    //Make sure all tasks can be seen and stopped/re-started by the application.
                    td.Settings.Hidden = false;                          //Show all tasks created.
                    td.Settings.RunOnlyIfIdle = false;                   //Must be off to allow RunEx to work while the computer is busy.
                    if (vOS.Major > 6 || (vOS.Major == 6 && vOS.Minor > 0))
                    {
                        // Windows 2008 and Vista SP1
                        td.Settings.DisallowStartOnRemoteAppSession = false;
                    }

                    td.Settings.AllowHardTerminate = true;
                    td.Settings.AllowDemandStart = true;
                    td.Settings.DisallowStartIfOnBatteries = false;
                    td.Settings.WakeToRun = false;
                    td.Settings.StopIfGoingOnBatteries = false;
                    // IgnoreNew means that a trigger firing while an instance is still running
                    // does not start a second instance.
                    td.Settings.MultipleInstances = TaskInstancesPolicy.IgnoreNew;
                    td.Settings.RunOnlyIfNetworkAvailable = false;

                    Task t = null;
                    // With no user, the definition is registered through the overload with default
                    // arguments, unlike the XML method, which passes S4U explicitly.
                    if (string.IsNullOrEmpty(strFixedWindowsUser))
                    {
                        t = ts.RootFolder.RegisterTaskDefinition(strFixedTaskPath + strFixedTaskName, td);
                    }
                    else if (string.Compare(strFixedWindowsUser, "System", true) == 0)
                    {
                        t = ts.RootFolder.RegisterTaskDefinition(strFixedTaskPath + strFixedTaskName, td,
                                    TaskCreation.CreateOrUpdate, "SYSTEM", null, TaskLogonType.ServiceAccount);
                    }
                    else
                    {
                        TaskLogonType logonType = TaskLogonType.Password;
                        if (blnRunOnlyWhenLoggedOn)
                        {
                            logonType = TaskLogonType.InteractiveToken;
                        }
                        // The definition's principal gets the same logon type that the
                        // registration call passes, so the two agree.
                        td.Principal.LogonType = logonType;

                        t = ts.RootFolder.RegisterTaskDefinition(strFixedTaskPath + strFixedTaskName, td,
                                        TaskCreation.CreateOrUpdate, strFixedWindowsUser, strFixedPassword, logonType);
                    }
                    // As in the XML method, a null result without an exception is reported as a
                    // create failure.
                    if (t == null)
                    {
                        strErrorMsg = "Failed to create the scheduled task: unknown error.";
                        return Defines.INSTALLUTILSNOUI_ERROR_TASK_CREATE_FAILED;
                    }
                }
            }
            catch (Exception ex)
            {
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return Defines.INSTALLUTILSNOUI_ERROR_UNEXPECTED;
            }

            strErrorMsg = "Successfully created the scheduled task.";
            return Defines.INSTALLUTILSNOUI_SUCCESS;
        }

        /// <summary>
        /// Builds a task that runs strFixedApp three minutes after system boot, with an optional
        /// restart on failure and an optional execution limit in minutes. It registers the task
        /// with CreateOrUpdate under empty, System or named-user credentials, the same way as
        /// OSScheduledTaskCreate. Unlike that method it receives numeric limits directly and has no
        /// schedule, date or time to parse. Returns INVALID_PARAM, TASK_CREATE_FAILED, UNEXPECTED
        /// or SUCCESS, with strErrorMsg set on every path.
        /// </summary>
        public int OSScheduledTaskCreate2(
                    string strTaskPath,
                    string strTaskName,
                    string strTaskDescription,
                    string strApp,
                    string strArgs,
                    string strStartInDir,
                    string strWindowsUser,
                    string strPassword,
                    Int64 lRunOnlyWhenLoggedOn,
                    Int64 lRetryWaitPeriod,
                    Int64 lRetryMaxCount,
                    Int64 lExecutionTimeout,
                    ref string strErrorMsg)
        {
            bool blnRunOnlyWhenLoggedOn = false;

            string strFixedTaskPath = Helper_FixInstallShieldString(strTaskPath);
            string strFixedTaskName = Helper_FixInstallShieldString(strTaskName);
            string strFixedTaskDescription = Helper_FixInstallShieldString(strTaskDescription);
            string strFixedApp = Helper_FixInstallShieldString(strApp);
            string strFixedArgs = Helper_FixInstallShieldString(strArgs);
            string strFixedStartInDir = Helper_FixInstallShieldString(strStartInDir);
            string strFixedWindowsUser = Helper_FixInstallShieldString(strWindowsUser);
            string strFixedPassword = Helper_FixInstallShieldString(strPassword);

            if (string.IsNullOrEmpty(strFixedTaskName))
            {
                strErrorMsg = "The task name is not specified.";
                return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
            }

            if (string.IsNullOrEmpty(strFixedApp))
            {
                strErrorMsg = "Application name is not specified.";
                return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
            }

            // Same credential rule as the other create methods: a non-System user needs a
            // password.
            if (!string.IsNullOrEmpty(strFixedWindowsUser) && string.Compare(strFixedWindowsUser, "System", true) != 0 &&
                    string.IsNullOrEmpty(strFixedPassword))
            {
                strErrorMsg = "Password must be specified for user '" + strFixedWindowsUser + "'.";
                return Defines.INSTALLUTILSNOUI_ERROR_INVALID_PARAM;
            }

            if (string.IsNullOrEmpty(strFixedTaskPath))
            {
                strFixedTaskPath = @"\";
            }
            else
            {
                if (!strFixedTaskPath.StartsWith(@"\"))
                {
                    strFixedTaskPath = @"\" + strFixedTaskPath;
                }
                if (!strFixedTaskPath.EndsWith("\\"))
                {
                    strFixedTaskPath = strFixedTaskPath + "\\";
                }
            }

            // As elsewhere, only the exact TREAT_AS_TRUE value enables run-only-when-logged-on,
            // and only a named user uses it.
            if (lRunOnlyWhenLoggedOn == (Int64)Defines.INSTALLUTILSNOUI_HELPER_TREAT_AS_TRUE)
            {
                blnRunOnlyWhenLoggedOn = true;
            }
            else
            {
                blnRunOnlyWhenLoggedOn = false;
            }

            Version vOS = Helper_GetOSVersion();

            try
            {
                using (TaskService ts = new TaskService())
                {
                    TaskDefinition td = ts.NewTask();
                    if (!string.IsNullOrEmpty(strFixedTaskDescription))
                    {
                        td.RegistrationInfo.Description = strFixedTaskDescription;
                    }
                    if (vOS.Major >= 6)
                    {
                        // Run with highest privileges if UAC is on.
                        td.Principal.RunLevel = TaskRunLevel.Highest;
                    }

                    // The single trigger is a boot trigger. The registered task is held in t2
                    // further down because t already names this trigger.
                    BootTrigger t = new BootTrigger();
                    t.Delay = new TimeSpan(0, 3, 0);
                    td.Triggers.Add(t);
                    td.Actions.Add(new ExecAction(strFixedApp, strFixedArgs, strFixedStartInDir));

                    // A zero or negative timeout sets no limit. A positive value is cast to int
                    // and used as minutes, so 120 gives a 2-hour limit.
                    if (lExecutionTimeout > 0)
                    {
                        td.Settings.ExecutionTimeLimit = new TimeSpan(0, (int)lExecutionTimeout, 0);
                    }

                    // Restarts are configured only when a positive wait period is given, and the
                    // count is then at least 1. Example: wait 5 with max 0 gives a restart after 5
                    // minutes, tried once. A wait of 0 leaves both settings at their defaults
                    // whatever the count.
                    if (lRetryWaitPeriod > 0)
                    {
                        td.Settings.RestartInterval = new TimeSpan(0, (int)lRetryWaitPeriod, 0);
                        td.Settings.RestartCount = lRetryMaxCount < 1 ? 1 : (int)lRetryMaxCount;
                    }

                    td.Settings.Enabled = true;
                    td.Settings.Hidden = false;                  //Show all tasks created.
                    td.Settings.RunOnlyIfIdle = false;           //Must be off to allow RunEx to work while the computer is busy.
                    // Versions above 6.0, for example 6.1 or 10.0, take this branch, and 6.0
                    // itself does not.
                    if (vOS.Major > 6 || (vOS.Major == 6 && vOS.Minor > 0))
                    {
                        // Windows 2008 and Vista SP1
                        td.Settings.DisallowStartOnRemoteAppSession = false;
                    }

                    td.Settings.AllowHardTerminate = true;
                    td.Settings.AllowDemandStart = true;
                    td.Settings.DisallowStartIfOnBatteries = false;
                    td.Settings.WakeToRun = false;
                    td.Settings.StopIfGoingOnBatteries = false;
                    td.Settings.MultipleInstances = TaskInstancesPolicy.IgnoreNew;
                    td.Settings.RunOnlyIfNetworkAvailable = false;

                    Task t2 = null;
                    if (string.IsNullOrEmpty(strFixedWindowsUser))
                    {
                        t2 = ts.RootFolder.RegisterTaskDefinition(strFixedTaskPath + strFixedTaskName, td);
                    }
                    else if (string.Compare(strFixedWindowsUser, "System", true) == 0)
                    {
                        t2 = ts.RootFolder.RegisterTaskDefinition(strFixedTaskPath + strFixedTaskName, td,
                                            TaskCreation.CreateOrUpdate, "SYSTEM", null, TaskLogonType.ServiceAccount);
                    }
                    else
                    {
                        TaskLogonType logonType = TaskLogonType.Password;
                        if (blnRunOnlyWhenLoggedOn)
                        {
                            logonType = TaskLogonType.InteractiveToken;
                        }
                        td.Principal.LogonType = logonType;

                        t2 = ts.RootFolder.RegisterTaskDefinition(strFixedTaskPath + strFixedTaskName, td,
                                        TaskCreation.CreateOrUpdate, strFixedWindowsUser, strFixedPassword, logonType);
                    }
                    // A null task without an exception maps to TASK_CREATE_FAILED, and exceptions
                    // map to UNEXPECTED below.
                    if (t2 == null)
                    {
                        strErrorMsg = "Failed to create the scheduled task: unknown error.";
                        return Defines.INSTALLUTILSNOUI_ERROR_TASK_CREATE_FAILED;
                    }
                }
            }
            catch (Exception ex)
            {
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return Defines.INSTALLUTILSNOUI_ERROR_UNEXPECTED;
            }

            strErrorMsg = "Successfully created the scheduled task.";
            return Defines.INSTALLUTILSNOUI_SUCCESS;
        }
        #endregion Scheduled Task
    }
}
