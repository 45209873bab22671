/*
 * Looks up Windows services by name and stops, starts, restarts or reconfigures them. Status
 * changes go through ServiceController and wait up to three minutes for the target state, while
 * account and start-mode settings are changed through the WMI Win32_Service class. Each string
 * overload resolves the name with QueryServiceByName and passes the controller, or null, to the
 * controller overload, which returns false for null.
 */
using ValvoVex.DMZ.Core.Win32;
using System;
using System.Management;
using System.ServiceProcess;

namespace Priveren.Common.Util
{
    /// <summary>
    /// Summary description for WinServices.
    /// </summary>
    public static class WinServices
    {
        public static ServiceController QueryServiceByName(string name)
        {
            // The match is an exact, case-sensitive comparison on the service name, not the
            // display name; a missing service gives null.
            foreach (ServiceController controller in ServiceController.GetServices())
                if (controller.ServiceName == name)
                    return controller;
            return null;
        }

        public static bool ServiceExists(string name)
        {
            return (QueryServiceByName(name) != null);
        }

        public static bool IsServiceRunning(string name)
        {
            ServiceController svc = QueryServiceByName(name);
            if (svc == null)
                return false;
            // Any state other than Stopped and StopPending counts as running, including Paused and
            // StartPending.
            return svc.Status != ServiceControllerStatus.Stopped && svc.Status != ServiceControllerStatus.StopPending;
        }

        public static bool StopService(string name)
        {
            return StopService(QueryServiceByName(name));
        }

        /// <summary>
        /// Stop a service given the service controller, return true
        /// if the service is stopped after this call.
        /// </summary>
        public static bool StopService(ServiceController con)
        {
            if (con == null)
                return false;
            
            // Stop is sent only to a service that is not already stopping, but the wait below runs
            // in every case.
            if (con.Status != ServiceControllerStatus.Stopped && con.Status != ServiceControllerStatus.StopPending)
            {
                con.Stop();
            }
            // If three minutes pass first, WaitForStatus throws
            // System.ServiceProcess.TimeoutException instead of this method returning false.
            con.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromMinutes(3));
            return con.Status == ServiceControllerStatus.Stopped;
        }

        /// <summary>
        /// The member names matter: GetServiceStartMode parses WMI's StartMode text into them, and
        /// ChangeServiceStartMode passes their names to WMI.
        /// </summary>
        public enum ServiceStartMode
        {
            Automatic = 0,
            Manual = 1,
            Disabled = 2
        }

        public static bool StartService(string name)
        {
            return StartService(QueryServiceByName(name));
        }

        /// <summary>
        /// Start a service given the service controller, return true if the
        /// service was started by this function.
        /// </summary>
        public static bool StartService(ServiceController con)
        {
            if (con == null)
                return false;

            if (con.Status == ServiceControllerStatus.StopPending)
                // Wait up to 3 minutes for stopped
                con.WaitForStatus(ServiceControllerStatus.Stopped,TimeSpan.FromMinutes(3));

            // A service that is already running or paused is left as it is and the method returns
            // false, since only a start made here counts.
            if (con.Status == ServiceControllerStatus.Stopped)
            {
                con.Start();
                con.WaitForStatus(ServiceControllerStatus.Running,TimeSpan.FromMinutes(3));
                return con.Status == ServiceControllerStatus.Running;
            }
            return false;
        }

        public static bool RestartService(string name)
        {
            return RestartService(QueryServiceByName(name));
        }

        /// <summary>
        /// Restart a service.
        /// </summary>
        public static bool RestartService(ServiceController con)
        {
            if (con == null)
                return false;
            // Start is attempted only after a successful stop, so a service that fails to stop is
            // not restarted.
            return StopService(con) && StartService(con);
        }

        public static bool ChangeServiceAccount(string name, string account, string password)
        {
            return ChangeServiceAccount(name, account, password, true);
        }

        public static bool ChangeServiceAccount(string name, string account, string password, bool restart)
        {
            bool success = false;
            ServiceController con = QueryServiceByName(name);
            if (con == null)
                return success;

            // Make the service ACCOUNT valid.
            // Otherwise the user won't be able to log
            // into the service.
            if (LsaUtility.SetRight(account,"SeServiceLogonRight") != 0)
                return success;

            // No "\" assumes local machine.
            if (!account.Contains(@"\"))
                account = @".\"+account;

            // Win32_Service.Change takes 11 arguments; index 6 is the start account and index 7
            // its password, and the null entries leave the other settings unchanged. A return of 0
            // means success.
            using (ManagementObject wmiService = new ManagementObject(new ManagementPath(String.Format("Win32_Service.Name='{0}'",name))))
            {
                object[] args = new object[11];
                args[6] = account;
                args[7] = password;
                if ((uint)wmiService.InvokeMethod("Change", args) == 0)
                    success = true;
            }

            // Restart is on by default through the shorter overload, and a failed restart reports
            // false even when the account change succeeded.
            if (restart && !RestartService(con))
                success = false;

            return success;
        }

        public static ServiceStartMode GetServiceStartMode(string name)
        {
            // A service that does not exist reports Disabled.
            ServiceStartMode mode = ServiceStartMode.Disabled;
            if (!ServiceExists(name))
                return mode;

            using (ManagementObject wmiService = new ManagementObject(new ManagementPath(String.Format("Win32_Service.Name='{0}'",name))))
            {
                string value = wmiService.Properties["StartMode"].Value.ToString();
                try
                {
                    // Enum.Parse is case-sensitive, so only exact member names parse; any text
                    // other than those and the fallback keeps Disabled.
                    mode = (ServiceStartMode)Enum.Parse(typeof(ServiceStartMode),value);
                }
                catch
                {
                    // WMI will report "Auto" for Automatic, so check for that.
                    if (value == "Auto")
                        mode = ServiceStartMode.Automatic;
                }
            }

            return mode;
        }

        public static bool ChangeServiceStartMode(string name, ServiceStartMode startmode)
        {
            if (!ServiceExists(name))
                return false;

            using (ManagementObject wmiService = new ManagementObject(new ManagementPath(String.Format("Win32_Service.Name='{0}'",name))))
            {
                object[] args = new object[1];
                // The enum name, such as Automatic, is the string passed to ChangeStartMode, and a
                // return of 0 means WMI applied it.
                args[0] = Enum.GetName(typeof(ServiceStartMode),startmode);
                if ((uint)wmiService.InvokeMethod("ChangeStartMode", args) == 0)
                    return true;
            }

            return false;
        }
    }
}
