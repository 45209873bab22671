using System;
using System.ServiceProcess;
using ValvoVex.DMZ.Core.Win32;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Starts and stops the product's services and scheduled tasks. A service that is not
    /// installed on this host is skipped.
    /// </summary>
    public static class DMZManagementUtility
    {
        /// <summary>
        /// The services of the product, in the order they are started; they are stopped in the
        /// reverse order.
        /// </summary>
        private static readonly DMZServices[] ProductServices =
        {
            DMZServices.ValvoVexKeyManagementService,
            DMZServices.XferStatusService,
            DMZServices.ValvoVexDMZHelper,
            DMZServices.ValvoVexSysStat,
            DMZServices.ValvoVexDMZFTP,
            DMZServices.ValvoVexDMZSSH,
            DMZServices.MIMobile,
            DMZServices.GatewayTunnelService,
            DMZServices.ValvoVexDMZHA,
            DMZServices.W3SVC,
        };

        private static readonly TimeSpan StatusTimeout = TimeSpan.FromSeconds(60);

        /// <summary>
        /// The Windows service name of the service.
        /// </summary>
        public static string GetServiceName(DMZServices service)
        {
            switch (service)
            {
                case DMZServices.ValvoVexKeyManagementService: return "ValvoVexKeyManagementService";
                case DMZServices.ValvoVexDMZHA: return "ValvoVexDMZHA";
                case DMZServices.ValvoVexDMZHelper: return "ValvoVexDMZHelper";
                case DMZServices.ValvoVexSysStat: return "ValvoVexSysStat";
                case DMZServices.MIMobile: return "MIMobile";
                case DMZServices.ValvoVexDMZSSH: return "ValvoVexDMZSSH";
                case DMZServices.ValvoVexDMZFTP: return "ValvoVexDMZFTP";
                case DMZServices.W3SVC: return "W3SVC";
                case DMZServices.MySQL: return "MySQL";
                case DMZServices.XferStatusService: return "XferStatusService";
                case DMZServices.GatewayTunnelService: return "GatewayTunnelService";
                case DMZServices.Schedule: return "Schedule";
                default: throw new ArgumentOutOfRangeException(nameof(service), service, "Unknown service");
            }
        }

        public static void StartService(DMZServices service)
        {
            using (ServiceController controller = ServiceUtility.QueryServiceByName(GetServiceName(service)))
            {
                if (controller == null)
                {
                    LogUtility.Log(LogLev.MoreDebug, "DMZManagementUtility.StartService: " + GetServiceName(service) + " is not installed here");
                    return;
                }
                if (controller.Status != ServiceControllerStatus.Running && controller.Status != ServiceControllerStatus.StartPending)
                    controller.Start();
                controller.WaitForStatus(ServiceControllerStatus.Running, StatusTimeout);
            }
        }

        public static void StartService(DMZServices[] services)
        {
            foreach (DMZServices service in services)
                StartService(service);
        }

        public static void StopService(DMZServices service)
        {
            using (ServiceController controller = ServiceUtility.QueryServiceByName(GetServiceName(service)))
            {
                if (controller == null)
                {
                    LogUtility.Log(LogLev.MoreDebug, "DMZManagementUtility.StopService: " + GetServiceName(service) + " is not installed here");
                    return;
                }
                if (controller.Status != ServiceControllerStatus.Stopped && controller.Status != ServiceControllerStatus.StopPending)
                    controller.Stop();
                controller.WaitForStatus(ServiceControllerStatus.Stopped, StatusTimeout);
            }
        }

        public static void StopService(DMZServices[] services)
        {
            foreach (DMZServices service in services)
                StopService(service);
        }

        /// <summary>
        /// Stops the product: its scheduled tasks, its services and, if asked, MySQL.
        /// </summary>
        public static void StopDMZ(bool includeMySql)
        {
            DisableScheduledTasks();
            for (int i = ProductServices.Length - 1; i >= 0; i--)
                StopService(ProductServices[i]);
            if (includeMySql)
                StopService(DMZServices.MySQL);
        }

        /// <summary>
        /// Starts the product: MySQL if asked, its services and its scheduled tasks.
        /// </summary>
        public static void StartDMZ(bool includeMySql)
        {
            if (includeMySql)
                StartService(DMZServices.MySQL);
            StartService(ProductServices);
            EnableScheduledTasks();
        }

        public static void EnableScheduledTasks()
        {
            SchedulerUtility.SetTasksEnabled(SchedulerUtility.ProductTasks, true);
        }

        public static void DisableScheduledTasks()
        {
            SchedulerUtility.SetTasksEnabled(SchedulerUtility.ProductTasks, false);
        }

        /// <summary>
        /// Sets how the service starts. Returns false when it could not be set.
        /// </summary>
        public static bool ChangeServiceStartMode(DMZServices service, ServiceUtility.ServiceStartMode mode)
        {
            return ServiceUtility.SetServiceStartMode(GetServiceName(service), mode);
        }
    }
}
