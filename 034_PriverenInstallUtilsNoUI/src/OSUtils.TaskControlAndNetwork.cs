/*
 * Wraps the Windows Task Scheduler, through the Microsoft.Win32.TaskScheduler library, to enable
 * or disable a scheduled task, add a repeating time trigger to it, or run it and optionally wait
 * for it to finish, and also dumps network interface details as text. Every method takes strings,
 * passes them through Helper_FixInstallShieldString, returns an integer status code and reports
 * details through a ref string. Each task method finds its task by a case-insensitive scan of all
 * task paths. The two editing methods save changes by re-registering the edited definition,
 * picking credentials by the task's logon type.
 */
using System;
using Microsoft.Win32;
using System.Security.Principal;
using System.IO;
using System.Text;
using System.Threading;
using Microsoft.Win32.TaskScheduler;
using System.Net.NetworkInformation;

namespace Priveren.InstallUtilsNoUI
{
    public partial class OSUtils
    {
        /// <summary>
        /// Enables (lEnable == 1) or disables (any other value) an existing task and reports
        /// through strErrorMsg. Returns 0 on success or when the task is already in the requested
        /// state, 1 when no name is given, 2 on an unexpected exception, 3 when the task is not
        /// found, 4 when it has no definition and 6 when re-registration fails. szUser is only
        /// compared against the task's principal to produce a warning. Registration uses the task's
        /// own UserId or GroupId, not szUser.
        /// </summary>
        public int OSScheduledTaskEnable(string strTaskPath,
                                         string strTaskName,
                                         long lEnable,
                                         string strUser,
                                         string strPassword,
                                         ref string strErrorMsg)
        {
            bool bFoundTask = false;
            bool bEnable = true;
            // All four inputs go through the helper before any check, so the emptiness checks
            // below test the helper's results rather than the raw arguments.
            string szTaskPath = Helper_FixInstallShieldString(strTaskPath);
            string szTaskName = Helper_FixInstallShieldString(strTaskName);
            string szUser = Helper_FixInstallShieldString(strUser);
            string szPassword = Helper_FixInstallShieldString(strPassword);

            // Returns before strErrorMsg is cleared, so this message replaces whatever the caller
            // passed in.
            if (string.IsNullOrEmpty(szTaskName))
            {
                strErrorMsg = "The task name is not specified.";
                return 1;
            }

            // Builds the folder part of the full path so that it always starts and ends with a
            // backslash. For example, "Foo" becomes "\Foo\", and with name "Bar" the lookup path
            // is "\Foo\Bar". An empty path means the root "\", giving "\Bar".
            if (string.IsNullOrEmpty(szTaskPath))
            {
                szTaskPath = "\\";
            }
            else
            {
                if (!szTaskPath.StartsWith("\\"))
                {
                    szTaskPath = "\\" + szTaskPath;
                }

                if (!szTaskPath.EndsWith("\\"))
                {
                    szTaskPath += "\\";
                }
            }

            // Only the value 1 enables; 0, 2 or any other number disables the task.
            if (lEnable == 1)
            {
                bEnable = true;
            }
            else
            {
                bEnable = false;
            }

            // Cleared here so that the user-mismatch warnings appended below end up at the front
            // of the final success or failure text.
            strErrorMsg = "";

            bFoundTask = false;
            try
            {
                // The TaskService is disposed at the end of the using block, including on every
                // early return inside it.
                using (Microsoft.Win32.TaskScheduler.TaskService ts = new Microsoft.Win32.TaskScheduler.TaskService())
                {
                    Microsoft.Win32.TaskScheduler.Task task = null;

                    // Takes the first task in ts.AllTasks whose Path equals the built path,
                    // ignoring case, so "\foo\bar" also matches "\Foo\Bar".
                    foreach (Microsoft.Win32.TaskScheduler.Task t in ts.AllTasks)
                    {
                        if (string.Compare(t.Path, szTaskPath + szTaskName, true) == 0)
                        {
                            bFoundTask = true;
                            task = t;
                            break;
                        }
                    }

                    // When no task matched, this block is skipped and control falls to the
                    // bFoundTask check after the try, which returns 3.
                    if (task != null)
                    {
                        // Nothing is re-registered when the state already matches. The method
                        // returns 0 with an explanatory message and leaves any credentials
                        // untouched.
                        if (task.Enabled == bEnable)
                        {
                            //NOP: Task is already enabled or disabled
                            //     as requested by the caller
                            if (bEnable)
                            {
                                strErrorMsg = "Scheduled task '" + szTaskPath + szTaskName + "' is already enabled.";
                            }
                            else
                            {
                                strErrorMsg = "Scheduled task '" + szTaskPath + szTaskName + "' is already disabled.";
                            }

                            return 0;   //Success
                        }

                        // The definition is edited in memory only; the change takes effect on the
                        // task only after RegisterTaskDefinition below succeeds.
                        TaskDefinition taskDefinition = task.Definition;

                        // Return code 4 means the task exists but its definition could not be
                        // read.
                        if (taskDefinition == null)
                        {
                            strErrorMsg = "Scheduled task '" + szTaskPath + szTaskName + "' does not have a valid definition.";
                            return 4;
                        }

                        //Check if requested username differs task context user/group
                        try
                        {
                            // For group principals the requested name is compared with GroupId,
                            // otherwise with UserId, both ignoring case. A mismatch only appends a
                            // warning and the update goes ahead. Any exception while reading the
                            // principal is swallowed by the empty catch below.
                            if (taskDefinition.Principal.LogonType == TaskLogonType.Group)
                            {
                                if (string.Compare(
                                        szUser,
                                        taskDefinition.Principal.GroupId,
                                        true) != 0)
                                {
                                    strErrorMsg = strErrorMsg +
                                                    "The specified context user/group ('" +
                                                    szUser + ") is different from the scheduled " +
                                                    "task's  currently defined context user/group ('" +
                                                    taskDefinition.Principal.GroupId + "').\r\n";
                                }
                            }
                            else
                            {
                                if (string.Compare(
                                        szUser,
                                        taskDefinition.Principal.UserId,
                                        true) != 0)
                                {
                                    strErrorMsg = strErrorMsg +
                                                    "The specified context user/group ('" +
                                                    szUser + ") is different from the scheduled " +
                                                    "task's  currently defined context user/group ('" +
                                                    taskDefinition.Principal.UserId + "').\r\n";
                                }
                            }
                        }
                        catch
                        { }

                        //Enable/Disable the task
                        taskDefinition.Settings.Enabled = bEnable;

                        // Receives the task returned by registration; a null result is treated as
                        // failure code 6.
                        Microsoft.Win32.TaskScheduler.Task t2 = null;

                        try
                        {
                            // Chooses the registration overload by logon type. ServiceAccount,
                            // None and S4U re-register without credentials. Group and the
                            // interactive types do the same when no password is given, otherwise
                            // they pass the existing principal and szPassword. Every other logon
                            // type always passes UserId and szPassword with TaskCreation.Update.
                            if (taskDefinition.Principal.LogonType == TaskLogonType.ServiceAccount ||
                                taskDefinition.Principal.LogonType == TaskLogonType.None)
                            {
                                // The full path "\Folder\Name" is passed to the root folder, so
                                // the task is written back to the folder it was found in.
                                t2 = ts.RootFolder.RegisterTaskDefinition(
                                        szTaskPath + szTaskName,
                                        taskDefinition);
                            }
                            else if (taskDefinition.Principal.LogonType == TaskLogonType.Group)
                            {
                                // With an empty password the group task is saved without
                                // credentials. Otherwise the task's current GroupId is paired with
                                // the supplied password.
                                if (string.IsNullOrEmpty(szPassword))
                                {
                                    t2 = ts.RootFolder.RegisterTaskDefinition(
                                            szTaskPath + szTaskName,
                                            taskDefinition);
                                }
                                else
                                {
                                    t2 = ts.RootFolder.RegisterTaskDefinition(
                                            szTaskPath + szTaskName,
                                            taskDefinition,
                                            TaskCreation.Update,
                                            taskDefinition.Principal.GroupId,
                                            szPassword,
                                            taskDefinition.Principal.LogonType,
                                            null);
                                }
                            }
                            else if (taskDefinition.Principal.LogonType == TaskLogonType.S4U)
                            {
                                // S4U principals are re-registered without a password on every
                                // call, even if szPassword is set.
                                t2 = ts.RootFolder.RegisterTaskDefinition(
                                        szTaskPath + szTaskName,
                                        taskDefinition);
                            }
                            else if (taskDefinition.Principal.LogonType == TaskLogonType.InteractiveToken ||
                                     taskDefinition.Principal.LogonType == TaskLogonType.InteractiveTokenOrPassword)
                            {
                                // Interactive logon types follow the same rule as groups, but use
                                // the principal's UserId.
                                if (string.IsNullOrEmpty(szPassword))
                                {
                                    t2 = ts.RootFolder.RegisterTaskDefinition(
                                            szTaskPath + szTaskName,
                                            taskDefinition);
                                }
                                else
                                {
                                    t2 = ts.RootFolder.RegisterTaskDefinition(
                                            szTaskPath + szTaskName,
                                            taskDefinition,
                                            TaskCreation.Update,
                                            taskDefinition.Principal.UserId,
                                            szPassword,
                                            taskDefinition.Principal.LogonType,
                                            null);
                                }
                            }
                            else
                            {
                                // The remaining logon types always pass the existing UserId and
                                // szPassword, even when szPassword is empty.
                                t2 = ts.RootFolder.RegisterTaskDefinition(
                                        szTaskPath + szTaskName,
                                        taskDefinition,
                                        TaskCreation.Update,
                                        taskDefinition.Principal.UserId,
                                        szPassword,
                                        taskDefinition.Principal.LogonType,
                                        null);
                            }

                            // A null result with no exception still yields code 6, and this text
                            // is appended after any user-mismatch warning.
                            if (t2 == null)
                            {
                                strErrorMsg = strErrorMsg +
                                                "Failed to update the scheduled task '" +
                                                szTaskPath + szTaskName + "': unknown error.";

                                return 6;
                            }
                        }
                        catch (Exception ex2)
                        {
                            // Registration exceptions, such as rejected credentials, are reported
                            // as code 6 with the full exception text, not as the generic code 2.
                            strErrorMsg = strErrorMsg +
                                            "Failed to update the scheduled task '" +
                                            szTaskPath + szTaskName + "':\r\n" +
                                            "Exception occurred: " +
                                            ex2.ToString();

                            return 6;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Catches failures outside registration, such as creating the TaskService or
                // enumerating tasks, and returns 2.
                strErrorMsg = strErrorMsg +
                            "Exception occurred: " + ex.ToString();
                return 2;
            }

            // Reached only when the scan found nothing, or after a successful update with
            // bFoundTask already true.
            if (!bFoundTask)
            {
                //Task was not found
                strErrorMsg = strErrorMsg + "Scheduled task '" + szTaskPath + szTaskName + "' was not found.";
                return 3;
            }

            // The success text is appended, so any user-mismatch warning stays in front of it.
            if (bEnable)
            {
                strErrorMsg = strErrorMsg + "Scheduled task '" + szTaskPath + szTaskName + "' has been enabled.";
            }
            else
            {
                strErrorMsg = strErrorMsg + "Scheduled task '" + szTaskPath + szTaskName + "' has been disabled.";
            }

            return 0;
        }

        /// <summary>
        /// Adds one repeating time-based trigger to an existing task and re-registers it. Frequency
        /// period MINUTE, HOURLY or DAILY, compared case-insensitively, selects the trigger type.
        /// The frequency value sets the interval, and the optional start date, start time and
        /// execution timeout tune it. Returns 0 on success or when a time trigger already exists
        /// and lAddOnlyIfNoTimeTrigger is 1. Returns 1 for invalid or unsupported input, 2 for
        /// unexpected exceptions, 3 when the task is not found, 4 when it has no definition and 6
        /// when registration fails.
        /// </summary>
        public int OSScheduledTaskAddTimeTrigger(string strTaskPath,
                                                 string strTaskName,
                                                 string strUser,
                                                 string strPassword,
                                                 string strFrequencyPeriod,
                                                 string strFrequencyValue,
                                                 string strStartDate,
                                                 string strStartTime,
                                                 string strExecutionTimeout,
                                                 long lAddOnlyIfNoTimeTrigger,
                                                 ref string strErrorMsg)
        {
            bool bAddOnlyIfNoTimeTrigger = false;
            int lFrequencyValue = 1;
            int lExecutionTimeout = 0;
            string szTaskPath = Helper_FixInstallShieldString(strTaskPath);
            string szTaskName = Helper_FixInstallShieldString(strTaskName);
            string szUser = Helper_FixInstallShieldString(strUser);
            string szPassword = Helper_FixInstallShieldString(strPassword);
            string szFrequencyPeriod = Helper_FixInstallShieldString(strFrequencyPeriod);
            string szFrequencyValue = Helper_FixInstallShieldString(strFrequencyValue);
            string szStartDate = Helper_FixInstallShieldString(strStartDate);
            string szStartTime = Helper_FixInstallShieldString(strStartTime);
            string szExecutionTimeout = Helper_FixInstallShieldString(strExecutionTimeout);

            // All argument validation happens before the Task Scheduler is opened, so bad input
            // never touches the task.
            if (string.IsNullOrEmpty(szTaskName))
            {
                strErrorMsg = "The task name is not specified.";
                return 1;
            }

            // Same path normalization as when enabling: "Foo" becomes "\Foo\", and an empty path
            // becomes the root "\".
            if (string.IsNullOrEmpty(szTaskPath))
            {
                szTaskPath = "\\";
            }
            else
            {
                if (!szTaskPath.StartsWith("\\"))
                {
                    szTaskPath = "\\" + szTaskPath;
                }

                if (!szTaskPath.EndsWith("\\"))
                {
                    szTaskPath += "\\";
                }
            }

            if (string.IsNullOrEmpty(szFrequencyPeriod))
            {
                strErrorMsg = "Frequency period is not specified.";
                return 1;
            }

            if (string.IsNullOrEmpty(szFrequencyValue))
            {
                strErrorMsg = "Frequency is not specified.";
                return 1;
            }

            try
            {
                // Values below 1 are raised to 1, so "0" and "-5" both give 1. Text such as "abc"
                // makes Convert.ToInt32 throw, which returns 1. The upper limit depends on the
                // period and is applied later.
                lFrequencyValue = Convert.ToInt32(szFrequencyValue);
                if (lFrequencyValue < 1)
                {
                    lFrequencyValue = 1;
                }
            }
            catch
            {
                strErrorMsg = "Could not convert frequency ('" + szFrequencyValue + "') to a number.";
                return 1;
            }

            // The timeout is optional; when empty it stays 0 and no ExecutionTimeLimit is set.
            // Otherwise it is clamped to 1..86400. It is applied as minutes below, so the cap
            // equals 60 days.
            if (!string.IsNullOrEmpty(szExecutionTimeout))
            {
                try
                {
                    lExecutionTimeout = Convert.ToInt32(szExecutionTimeout);

                    if (lExecutionTimeout < 1)
                    {
                        lExecutionTimeout = 1;
                    }

                    if (lExecutionTimeout > 86400)
                    {
                        lExecutionTimeout = 86400;
                    }
                }
                catch
                {
                    strErrorMsg = "Could not convert execution timeout ('" + szExecutionTimeout + "') to a number.";
                    return 1;
                }
            }

            // Every branch below either assigns this value or returns, so it is definitely set
            // when trigger building starts.
            DateTime dtStartDateAndTime;

            try
            {
                int nStartTime_Year = 0;
                int nStartTime_Month = 0;
                int nStartTime_Day = 0;
                int nStartHourValue = 0;
                int nStartMinuteValue = 0;

                if (string.IsNullOrEmpty(szStartDate))
                {
                    dtStartDateAndTime = new DateTime(2001, 1, 1, 0, 0, 0, DateTimeKind.Local);
                }
                else if (string.Compare(szStartDate, "now", true) == 0)
                {
                    if (string.IsNullOrEmpty(szStartTime))
                    {
                        dtStartDateAndTime = new DateTime(
                                                    DateTime.Now.Year,
                                                    DateTime.Now.Month,
                                                    DateTime.Now.Day,
                                                    0,
                                                    0,
                                                    0,
                                                    DateTimeKind.Local);
                    }
                    else if (string.Compare(szStartTime, "now", true) == 0)
                    {
                        // Unlike the other branches, this keeps the current seconds and fractions
                        // instead of zeroing them.
                        dtStartDateAndTime = DateTime.Now;
                    }
                    else
                    {
                        try
                        {
                            // The time must be exactly two colon-separated numbers. "7:30" gives
                            // 07:30, while "7:30:00" gives three tokens and returns 1.
                            string[] tokens = szStartTime.Split(':');

                            if (tokens.Length != 2)
                            {
                                strErrorMsg = "Incorrect format of start time '" + szStartTime + "'.";
                                return 1;
                            }

                            nStartHourValue = Convert.ToInt32(tokens[0]);
                            nStartMinuteValue = Convert.ToInt32(tokens[1]);

                            // An out-of-range hour or minute, for example "24:00", makes the
                            // DateTime constructor throw. The catch below turns that into return
                            // code 1.
                            dtStartDateAndTime = new DateTime(
                                                        DateTime.Now.Year,
                                                        DateTime.Now.Month,
                                                        DateTime.Now.Day,
                                                        nStartHourValue,
                                                        nStartMinuteValue,
                                                        0,
                                                        DateTimeKind.Local);
                        }
                        catch (Exception ex)
                        {
                            strErrorMsg = "Incorrect format of start time '" +
                                                szStartTime + "': " +
                                                ex.ToString();
                            return 1;
                        }
                    }
                }
                else
                {
                    try
                    {
                        // Any other date must be three numbers separated by '/' or '-', read in
                        // month, day, year order. A two-part date returns 1, and a non-numeric
                        // token throws and also returns 1.
                        string[] tokens = szStartDate.Split('/', '-');

                        if (tokens.Length != 3)
                        {
                            strErrorMsg = "Incorrect format of start date '" + szStartDate + "'.";
                            return 1;
                        }

                        nStartTime_Month = Convert.ToInt32(tokens[0]);
                        nStartTime_Day = Convert.ToInt32(tokens[1]);
                        nStartTime_Year = Convert.ToInt32(tokens[2]);
                    }
                    catch (Exception ex)
                    {
                        strErrorMsg = "Incorrect format of start date '" +
                                            szStartDate + "': " +
                                            ex.ToString();
                        return 1;
                    }

                    // This constructor sits outside the inner try blocks, so an impossible date
                    // such as month 13 is caught by the outer catch and returns 2 rather than 1.
                    if (string.IsNullOrEmpty(szStartTime))
                    {
                        dtStartDateAndTime = new DateTime(
                                                    nStartTime_Year,
                                                    nStartTime_Month,
                                                    nStartTime_Day,
                                                    0,
                                                    0,
                                                    0,
                                                    DateTimeKind.Local);
                    }
                    else if (string.Compare(szStartTime, "now", true) == 0)
                    {
                        // A time of "now" with an explicit date takes the current hour and minute
                        // and zeroes the seconds.
                        dtStartDateAndTime = new DateTime(
                                                    nStartTime_Year,
                                                    nStartTime_Month,
                                                    nStartTime_Day,
                                                    DateTime.Now.Hour,
                                                    DateTime.Now.Minute,
                                                    0,
                                                    DateTimeKind.Local);
                    }
                    else
                    {
                        try
                        {
                            // Same "H:M" parsing as for a "now" date, but combined with the parsed
                            // month, day and year.
                            string[] tokens = szStartTime.Split(':');

                            if (tokens.Length != 2)
                            {
                                strErrorMsg = "Incorrect format of start time '" + szStartTime + "'.";
                                return 1;
                            }

                            nStartHourValue = Convert.ToInt32(tokens[0]);
                            nStartMinuteValue = Convert.ToInt32(tokens[1]);

                            dtStartDateAndTime = new DateTime(
                                                        nStartTime_Year,
                                                        nStartTime_Month,
                                                        nStartTime_Day,
                                                        nStartHourValue,
                                                        nStartMinuteValue,
                                                        0,
                                                        DateTimeKind.Local);
                        }
                        catch (Exception ex)
                        {
                            strErrorMsg = "Incorrect format of start time '" +
                                                szStartTime + "': " +
                                                ex.ToString();
                            return 1;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                strErrorMsg = "Exception occurred: " +
                                ex.ToString();
                return 2;
            }

            // Only the value 1 enables the existing-trigger check; any other value always adds a
            // trigger.
            if (lAddOnlyIfNoTimeTrigger == 1)
            {
                bAddOnlyIfNoTimeTrigger = true;
            }
            else
            {
                bAddOnlyIfNoTimeTrigger = false;
            }

            try
            {
                Microsoft.Win32.TaskScheduler.Task task = null;

                using (Microsoft.Win32.TaskScheduler.TaskService ts = new Microsoft.Win32.TaskScheduler.TaskService())
                {
                    foreach (Microsoft.Win32.TaskScheduler.Task t in ts.AllTasks)
                    {
                        if (string.Compare(t.Path, szTaskPath + szTaskName, true) == 0)
                        {
                            task = t;
                            break;
                        }
                    }

                    // Task lookup is the same case-insensitive full-path scan as when enabling; no
                    // match returns 3.
                    if (task == null)
                    {
                        strErrorMsg = "Scheduled task '" + szTaskPath + szTaskName + "' was not found.";
                        return 3;
                    }

                    TaskDefinition taskDefinition = task.Definition;

                    if (taskDefinition == null)
                    {
                        strErrorMsg = "Scheduled task '" + szTaskPath + szTaskName + "' does not have a valid definition.";
                        return 4;
                    }

                    // Only TimeTrigger and DailyTrigger count as existing time triggers; tasks
                    // with only other trigger types still get a new one. When one is found the
                    // method returns 0 and changes nothing.
                    if (bAddOnlyIfNoTimeTrigger)
                    {
                        foreach (Microsoft.Win32.TaskScheduler.Trigger trig in taskDefinition.Triggers)
                        {
                            if ((trig is TimeTrigger) || (trig is DailyTrigger))
                            {
                                strErrorMsg = "A time trigger is already defined. Not adding a new one.";
                                return 0;   //ACTION SUCCESSFUL
                            }
                        }
                    }

                    // Each supported period builds one trigger and adds it to the in-memory
                    // definition. Nothing is saved until the registration step after this chain.
                    if (string.Compare(szFrequencyPeriod, "MINUTE", true) == 0)
                    {
                        TimeTrigger tt = new TimeTrigger();

                        // The timeout is treated as minutes for every trigger type.
                        if (lExecutionTimeout > 0)
                        {
                            tt.ExecutionTimeLimit = TimeSpan.FromMinutes((double)lExecutionTimeout);
                        }

                        // Caps the interval at 1439 minutes, one minute short of a whole day.
                        if (lFrequencyValue > 1439)
                        {
                            lFrequencyValue = 1439;
                        }

                        tt.Repetition.Interval = TimeSpan.FromMinutes((double)lFrequencyValue);

                        // StartBoundary is assigned only when a start date was given. With an
                        // empty date the trigger keeps whatever start boundary the library gave
                        // it, and the start time is ignored.
                        if (!string.IsNullOrEmpty(szStartDate))
                        {
                            tt.StartBoundary = dtStartDateAndTime;
                        }

                        taskDefinition.Triggers.Add(tt);
                    }
                    else if (string.Compare(szFrequencyPeriod, "HOURLY", true) == 0)
                    {
                        // HOURLY is a daily trigger that runs every day and repeats every N hours
                        // for 24 hours. With N = 6 it runs at the start time and again 6, 12 and
                        // 18 hours later each day.
                        DailyTrigger dailyTrigger = new DailyTrigger(1);

                        if (lExecutionTimeout > 0)
                        {
                            dailyTrigger.ExecutionTimeLimit = TimeSpan.FromMinutes((double)lExecutionTimeout);
                        }

                        dailyTrigger.DaysInterval = 1;

                        // Caps the hourly interval at 23 so it stays shorter than the 24-hour
                        // repetition duration.
                        if (lFrequencyValue > 23)
                        {
                            lFrequencyValue = 23;
                        }

                        dailyTrigger.Repetition.Interval = TimeSpan.FromHours((double)lFrequencyValue);
                        dailyTrigger.Repetition.Duration = TimeSpan.FromHours(24.0);

                        if (!string.IsNullOrEmpty(szStartDate))
                        {
                            dailyTrigger.StartBoundary = dtStartDateAndTime;
                        }

                        taskDefinition.Triggers.Add(dailyTrigger);
                    }
                    else if (string.Compare(szFrequencyPeriod, "DAILY", true) == 0)
                    {
                        DailyTrigger dailyTrigger = new DailyTrigger(1);

                        if (lExecutionTimeout > 0)
                        {
                            dailyTrigger.ExecutionTimeLimit = TimeSpan.FromMinutes((double)lExecutionTimeout);
                        }

                        // Caps at 365 days, which also keeps the value within the short range used
                        // by DaysInterval.
                        if (lFrequencyValue > 365)
                        {
                            lFrequencyValue = 365;
                        }

                        dailyTrigger.DaysInterval = (short)lFrequencyValue;

                        if (!string.IsNullOrEmpty(szStartDate))
                        {
                            dailyTrigger.StartBoundary = dtStartDateAndTime;
                        }

                        taskDefinition.Triggers.Add(dailyTrigger);
                    }
                    else if (string.Compare(szFrequencyPeriod, "WEEKLY", true) == 0)
                    {
                        // WEEKLY and MONTHLY return 1 before any trigger is added or registered,
                        // so the task is left unchanged.
                        strErrorMsg = "WEEKLY trigger is currently not supported.";
                        return 1;
                    }
                    else if (string.Compare(szFrequencyPeriod, "MONTHLY", true) == 0)
                    {
                        strErrorMsg = "MONTHLY trigger is currently not supported.";
                        return 1;
                    }
                    else
                    {
                        // Any other period text also returns 1 without touching the task.
                        strErrorMsg = "Unrecognized frequency period.";
                        return 1;
                    }

                    // Registration follows the same logon-type rules as when enabling. Credentials
                    // come from the task's existing principal plus szPassword, and strUser is not
                    // used anywhere in this method.
                    Microsoft.Win32.TaskScheduler.Task t2 = null;

                    try
                    {
                        if (taskDefinition.Principal.LogonType == TaskLogonType.ServiceAccount ||
                            taskDefinition.Principal.LogonType == TaskLogonType.None)
                        {
                            t2 = ts.RootFolder.RegisterTaskDefinition(
                                    szTaskPath + szTaskName,
                                    taskDefinition);
                        }
                        else if (taskDefinition.Principal.LogonType == TaskLogonType.Group)
                        {
                            if (string.IsNullOrEmpty(szPassword))
                            {
                                t2 = ts.RootFolder.RegisterTaskDefinition(
                                        szTaskPath + szTaskName,
                                        taskDefinition);
                            }
                            else
                            {
                                t2 = ts.RootFolder.RegisterTaskDefinition(
                                        szTaskPath + szTaskName,
                                        taskDefinition,
                                        TaskCreation.Update,
                                        taskDefinition.Principal.GroupId,
                                        szPassword,
                                        taskDefinition.Principal.LogonType,
                                        null);
                            }
                        }
                        else if (taskDefinition.Principal.LogonType == TaskLogonType.S4U)
                        {
                            t2 = ts.RootFolder.RegisterTaskDefinition(
                                    szTaskPath + szTaskName,
                                    taskDefinition);
                        }
                        else if (taskDefinition.Principal.LogonType == TaskLogonType.InteractiveToken ||
                                    taskDefinition.Principal.LogonType == TaskLogonType.InteractiveTokenOrPassword)
                        {
                            if (string.IsNullOrEmpty(szPassword))
                            {
                                t2 = ts.RootFolder.RegisterTaskDefinition(
                                        szTaskPath + szTaskName,
                                        taskDefinition);
                            }
                            else
                            {
                                t2 = ts.RootFolder.RegisterTaskDefinition(
                                        szTaskPath + szTaskName,
                                        taskDefinition,
                                        TaskCreation.Update,
                                        taskDefinition.Principal.UserId,
                                        szPassword,
                                        taskDefinition.Principal.LogonType,
                                        null);
                            }
                        }
                        else
                        {
                            t2 = ts.RootFolder.RegisterTaskDefinition(
                                    szTaskPath + szTaskName,
                                    taskDefinition,
                                    TaskCreation.Update,
                                    taskDefinition.Principal.UserId,
                                    szPassword,
                                    taskDefinition.Principal.LogonType,
                                    null);
                        }

                        // At this point strErrorMsg can hold only the caller's incoming text,
                        // since no earlier step in this path assigns it, so the failure text is
                        // appended to that.
                        if (t2 == null)
                        {
                            strErrorMsg = strErrorMsg +
                                            "Failed to update the scheduled task '" +
                                            szTaskPath + szTaskName + "': unknown error.";
                            return 6;
                        }
                    }
                    catch (Exception ex2)
                    {
                        // Registration exceptions return 6 with the exception text; the trigger
                        // added in memory is discarded with the definition.
                        strErrorMsg = strErrorMsg +
                                        "Failed to update the scheduled task '" +
                                        szTaskPath + szTaskName + "':\r\n" +
                                        "Exception occurred: " +
                                        ex2.ToString();

                        return 6;
                    }
                }
            }
            catch (Exception ex)
            {
                // Unlike the inner handler, this replaces strErrorMsg instead of appending to it.
                strErrorMsg = "Exception occurred: "  +
                                ex.ToString();
                return 2;
            }

            // The success message replaces any earlier text.
            strErrorMsg = "New time trigger has been added to scheduled task '" + szTaskPath + szTaskName + "'.";
            return 0;
        }
        
        /// <summary>
        /// Starts an existing, non-disabled task. When lWait is 2 it returns right after starting
        /// it. Otherwise it polls the task state once per second in two phases: first for Queued or
        /// Running, then for Ready. It then reports the wait time and LastTaskResult. Returns 0 on
        /// success, including a wait timeout. Returns 1 with no name, 2 on an unexpected exception,
        /// 3 when the task is not found, 4 when it is disabled and 5 when it could not be started.
        /// </summary>
        public int OSScheduledTaskRun(string strTaskPath,
                                      string strTaskName,
                                      long lWait,
                                      long lTimeout,
                                      ref string strErrorMsg)
        {
            bool bWait = true;
            int elapsedTimeSecs = 0;
            string szTaskPath = Helper_FixInstallShieldString(strTaskPath);
            string szTaskName = Helper_FixInstallShieldString(strTaskName);

            if (string.IsNullOrEmpty(szTaskName))
            {
                strErrorMsg = "Scheduled task name is not specified.";
                return 1;
            }

            strErrorMsg = "";

            // Only 2 turns waiting off; 1, 0 and any other value wait for completion.
            if (lWait == 1)
            {
                bWait = true;
            }
            else if (lWait == 2)
            {
                bWait = false;
            }
            else
            {
                bWait = true;
            }

            // lTimeout is the number of one-second polls allowed while waiting for Ready, clamped
            // to 5..86400. For example, 3 becomes 5 and 100000 becomes 86400.
            if (lTimeout < 5)
            {
                lTimeout = 5;
            }

            if (lTimeout > 86400)
            {
                lTimeout = 86400;
            }

            if (string.IsNullOrEmpty(szTaskPath))
            {
                szTaskPath = "\\";
            }
            else
            {
                if (!szTaskPath.StartsWith("\\"))
                {
                    szTaskPath = "\\" + szTaskPath;
                }

                if (!szTaskPath.EndsWith("\\"))
                {
                    szTaskPath += "\\";
                }
            }
            
            try
            {
                TaskState taskState = 0;
                int numWhile = 0;

                using (Microsoft.Win32.TaskScheduler.TaskService ts = new Microsoft.Win32.TaskScheduler.TaskService())
                {
                    Microsoft.Win32.TaskScheduler.Task task = null;

                    foreach (Microsoft.Win32.TaskScheduler.Task t in ts.AllTasks)
                    {
                        if (string.Compare(t.Path, szTaskPath + szTaskName, true) == 0)
                        {
                            task = t;
                            break;
                        }
                    }

                    // Lookup uses the same case-insensitive full-path match as the other task
                    // methods; not found returns 3.
                    if (task == null)
                    {
                        strErrorMsg = "Scheduled task '" + szTaskPath + szTaskName + "' was not found.";
                        return 3;
                    }

                    // A disabled task is refused with code 4 before any attempt to run it.
                    if (task.State == TaskState.Disabled)
                    {
                        strErrorMsg = "Scheduled task '" + szTaskPath + szTaskName + "' is disabled and cannot be run at this time.";
                        return 4;
                    }
                    
                    //RUN THE TASK
                    try
                    {
                        // Task.Run starts the task; both a null result and an exception are
                        // reported as code 5.
                        Microsoft.Win32.TaskScheduler.RunningTask runningTask = task.Run();

                        if (runningTask == null)
                        {
                            strErrorMsg = "Failed to run the task.";
                            return 5;
                        }
                    }
                    catch (Exception ex)
                    {
                        strErrorMsg = "Failed to run the task: " + ex.ToString();
                        return 5;
                    }
                    
                    // In no-wait mode the method returns 0 as soon as the run request succeeds,
                    // without observing the task's state.
                    if (!bWait)
                    {
                        //Don't wait while it finishes running; it will run until completion.
                        strErrorMsg = "Successfully started scheduled task '" + szTaskPath + szTaskName + "'.";
                        return 0;
                    }

                    // Base message for the waiting path; the wait reports below are appended to
                    // it.
                    strErrorMsg = "Successfully ran scheduled task '" + szTaskName + "'.";

                    
                    //WAIT UNTIL THE TASK CHANGES STATE TO 'QUEUED' OR 'RUNNING'
                    taskState = TaskState.Unknown;
                    // Phase one allows up to 10 extra one-second polls after the initial
                    // one-second sleep, so it lasts at most about 11 seconds.
                    numWhile = 10;

                    // Starts at 1 to count the sleep on the next line.
                    elapsedTimeSecs = 1;

                    System.Threading.Thread.Sleep(1000);

                    try
                    {
                        taskState = task.State;
                        // A task that finishes within the first second is already back to Ready,
                        // never shows Queued or Running, and uses up all 10 polls. The loop then
                        // breaks silently and waiting continues with phase two.
                        while (taskState != TaskState.Queued && taskState != TaskState.Running)
                        {
                            if (numWhile > 0)
                            {
                                System.Threading.Thread.Sleep(1000);

                                numWhile--;
                                elapsedTimeSecs++;

                                taskState = task.State;
                            }
                            else
                            {
                                break;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Exceptions while polling are appended to the message and do not stop the
                        // method; it goes on to the Ready phase.
                        strErrorMsg = strErrorMsg + "\r\n" + "Exception occurred while waiting for Queued/Running state: " +
                            ex.ToString();
                    }
                    
                    // Example: a task that finishes before the first poll leaves elapsedTimeSecs
                    // at 11 here (1 initial plus 10 polls).
                    strErrorMsg = strErrorMsg +
                                    "\r\n" +
                                    "Waited " + elapsedTimeSecs + " second(s) for " +
                                    "the task to change state to 'queued' or 'running'.";

                    
                    //WAIT UNTIL THE TASK CHANGES STATE TO 'READY'

                    ++elapsedTimeSecs;
                    // This one-second sleep is the one counted by the increment just above it.
                    System.Threading.Thread.Sleep(1000);

                    try
                    {
                        taskState = task.State;
                        // Waits for Ready, spending one unit of lTimeout per second. Continuing
                        // the quick-task example, Ready is seen at once, so the total reported is
                        // 12 seconds.
                        while (taskState != TaskState.Ready)
                        {
                            if (lTimeout > 0)
                            {
                                System.Threading.Thread.Sleep(1000);

                                lTimeout--;
                                elapsedTimeSecs++;

                                taskState = task.State;
                            }
                            else
                            {
                                // A timeout appends a message but still returns 0, and
                                // LastTaskResult is not reported in this case.
                                strErrorMsg = strErrorMsg + "\r\n" + "Waiting for the task to change state to 'ready' timed out. Total wait time: " +
                                    elapsedTimeSecs + " seconds.";
                                return 0;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // An exception while polling for Ready is appended, and the final report
                        // below is still written.
                        strErrorMsg = strErrorMsg + "\r\n" + "Exception occurred while waiting for Ready state: " +
                            ex.ToString();
                    }

                    // LastTaskResult is read after the wait loop, either once Ready was seen or
                    // after a polling exception.
                    strErrorMsg = strErrorMsg +
                                    "\r\n" +
                                    "Waited " + elapsedTimeSecs + " second(s) for " +
                                    "the task to finish running." +
                                    "\r\n" +
                                    "Run result: " + task.LastTaskResult;
                }
            }
            catch (Exception ex)
            {
                strErrorMsg = strErrorMsg +
                            "Exception occurred: "  +
                            ex.ToString();
                // Code 2 covers exceptions outside the inner handlers, such as opening the
                // TaskService or enumerating tasks.
                return 2;
            }

            return 0;
        }

        /// <summary>
        /// Describes every network interface as INI-style text in strInfo, one "[Interface N]"
        /// section per interface numbered from 1, with Key=Value lines separated by CRLF. Returns 0
        /// on success and 1 on any exception. On failure strInfo stays empty, and the text gathered
        /// so far is appended to strErrorMsg.
        /// </summary>
        public int OSGetNetworkInterfacesInfo(ref string strInfo, ref string strErrorMsg)
        {
            StringBuilder strb = null;
            
            // strInfo is cleared up front; strErrorMsg is left untouched on success.
            strInfo = "";

            try
            {
                // With no interfaces the loop never runs, strInfo becomes empty and the method
                // still returns 0.
                NetworkInterface[] allInterfaces = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces();
                int nInterfaceNumber = 0;

                strb = new StringBuilder();
                nInterfaceNumber = 1;

                foreach (NetworkInterface nic in allInterfaces)
                {
                    // Each section starts with a header such as "[Interface 1]" followed by fixed
                    // keys in a fixed order.
                    strb.AppendFormat("[Interface {0}]\r\n", nInterfaceNumber);
                    strb.AppendFormat("Name={0}\r\n", nic.Name);
                    strb.AppendFormat("Type={0}\r\n", nic.NetworkInterfaceType.ToString());
                    strb.AppendFormat("ID={0}\r\n", nic.Id);
                    strb.AppendFormat("Description={0}\r\n", nic.Description);
                    strb.AppendFormat("PhysicalAddress={0}\r\n", nic.GetPhysicalAddress().ToString());
                    strb.AppendFormat("IsReceiveOnly={0}\r\n", nic.IsReceiveOnly);
                    strb.AppendFormat("OperationalStatus={0}\r\n", nic.OperationalStatus.ToString());
                    strb.AppendFormat("Speed={0}\r\n", nic.Speed);
                    strb.AppendFormat("SupportsMulticast={0}\r\n", nic.SupportsMulticast);
                    strb.AppendFormat("SupportsIPv4={0}\r\n", nic.Supports(NetworkInterfaceComponent.IPv4));
                    strb.AppendFormat("SupportsIPv6={0}\r\n", nic.Supports(NetworkInterfaceComponent.IPv6));
                    
                    IPInterfaceProperties ipProperties = nic.GetIPProperties();
                    
                    // A null property object is reported as "IPProperties=null" and the IPv4 and
                    // IPv6 lines are then omitted.
                    if (ipProperties == null)
                    {
                        strb.Append("IPProperties=null\r\n");
                    }
                    else
                    {
                        // IPv4 properties are requested only when the interface reports IPv4
                        // support; otherwise "IPv4Properties=null" is written.
                        IPv4InterfaceProperties ipv4Properties = nic.Supports(NetworkInterfaceComponent.IPv4) ? ipProperties.GetIPv4Properties() : null;
                    
                        if (ipv4Properties == null)
                        {
                            strb.Append("IPv4Properties=null\r\n");
                        }
                        else
                        {
                            strb.AppendFormat("IPv4Properties.Index={0}\r\n", ipv4Properties.Index);
                            strb.AppendFormat("IPv4Properties.AutomaticPrivateAddressingEnabled={0}\r\n", ipv4Properties.IsAutomaticPrivateAddressingEnabled);
                            strb.AppendFormat("IPv4Properties.AutomaticPrivateAddressingActive={0}\r\n", ipv4Properties.IsAutomaticPrivateAddressingActive);
                            strb.AppendFormat("IPv4Properties.DhcpEnabled={0}\r\n", ipv4Properties.IsDhcpEnabled);
                            strb.AppendFormat("IPv4Properties.UsesWins={0}\r\n", ipv4Properties.UsesWins);
                            strb.AppendFormat("IPv4Properties.ForwardingEnabled={0}\r\n", ipv4Properties.IsForwardingEnabled);
                            strb.AppendFormat("IPv4Properties.MaxTransmissionUnit={0}\r\n", ipv4Properties.Mtu);
                        }

                        // The IPv6 block follows the same rule and writes only the index and MTU.
                        IPv6InterfaceProperties ipv6Properties = nic.Supports(NetworkInterfaceComponent.IPv6) ? ipProperties.GetIPv6Properties() : null;
                    
                        if (ipv6Properties == null)
                        {
                            strb.Append("IPv6Properties=null\r\n");
                        }
                        else
                        {
                            strb.AppendFormat("IPv6Properties.Index={0}\r\n", ipv6Properties.Index);
                            strb.AppendFormat("IPv6Properties.MaxTransmissionUnit={0}\r\n", ipv6Properties.Mtu);
                        }
                    }

                    // The counter advances after each interface, so section numbers follow the
                    // order returned by GetAllNetworkInterfaces.
                    ++nInterfaceNumber;
                }

                // strInfo is set only after every interface has been written, so a failure partway
                // leaves it empty.
                strInfo = strb.ToString();
            }
            catch (Exception ex)
            {
                strErrorMsg = "Exception occurred: " + ex.ToString() + "\r\n";

                // strb is null only if the exception came before the builder was created;
                // otherwise the partial text is included.
                if (strb != null)
                {
                    strErrorMsg = strErrorMsg + "Info gathered until exception occurred:\r\n" + strb.ToString();
                }

                // Any exception, whether from enumeration or a single property read, stops the
                // whole dump and returns 1.
                return 1;
            }

            return 0;
        }
    }
}
