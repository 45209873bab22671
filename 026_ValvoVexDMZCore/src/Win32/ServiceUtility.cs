using System;
using System.Linq;
using System.Management;
using System.ServiceProcess;

namespace ValvoVex.DMZ.Core.Win32
{
    /// <summary>
    /// Queries and controls Windows services. Where the service control manager is absent (Mono
    /// on Linux), no service is found.
    /// </summary>
    public static class ServiceUtility
    {
        public enum ServiceStartMode
        {
            Unknown,
            Automatic,
            Manual,
            Disabled
        }

        /// <summary>
        /// How long WaitForServiceStatus waits.
        /// </summary>
        private static readonly TimeSpan StatusTimeout = TimeSpan.FromSeconds(60);

        /// <summary>
        /// The service of that name, or null when there is none.
        /// </summary>
        public static ServiceController QueryServiceByName(string serviceName)
        {
            try
            {
                return ServiceController.GetServices()
                    .FirstOrDefault(s => string.Equals(s.ServiceName, serviceName, StringComparison.OrdinalIgnoreCase));
            }
            catch (Exception)
            {
                return null;
            }
        }

        public static bool IsServiceRunning(string serviceName)
        {
            using (ServiceController service = QueryServiceByName(serviceName))
                return IsServiceRunning(service);
        }

        public static bool IsServiceRunning(ServiceController service)
        {
            if (service == null)
                return false;
            service.Refresh();
            return service.Status == ServiceControllerStatus.Running;
        }

        public static void WaitForServiceStatus(ServiceController service, ServiceControllerStatus status)
        {
            try
            {
                service.WaitForStatus(status, StatusTimeout);
            }
            catch (System.ServiceProcess.TimeoutException)
            {
                // the caller checks the status itself
            }
        }

        /// <summary>
        /// The start mode of the service, read through WMI; Unknown when it cannot be read.
        /// </summary>
        public static ServiceStartMode GetServiceStartMode(string serviceName)
        {
            try
            {
                using (var service = new ManagementObject("Win32_Service.Name='" + serviceName.Replace("'", "\\'") + "'"))
                {
                    string mode = Convert.ToString(service["StartMode"]);
                    if (string.Equals(mode, "Auto", StringComparison.OrdinalIgnoreCase)) return ServiceStartMode.Automatic;
                    if (string.Equals(mode, "Manual", StringComparison.OrdinalIgnoreCase)) return ServiceStartMode.Manual;
                    if (string.Equals(mode, "Disabled", StringComparison.OrdinalIgnoreCase)) return ServiceStartMode.Disabled;
                }
            }
            catch (Exception)
            {
            }
            return ServiceStartMode.Unknown;
        }

        /// <summary>
        /// Sets the start mode of the service through WMI. Returns false when it could not be set.
        /// </summary>
        public static bool SetServiceStartMode(string serviceName, ServiceStartMode mode)
        {
            string wmiMode = mode == ServiceStartMode.Automatic ? "Automatic" : mode.ToString();
            try
            {
                using (var service = new ManagementObject("Win32_Service.Name='" + serviceName.Replace("'", "\\'") + "'"))
                {
                    object result = service.InvokeMethod("ChangeStartMode", new object[] { wmiMode });
                    return Convert.ToInt32(result) == 0;
                }
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
