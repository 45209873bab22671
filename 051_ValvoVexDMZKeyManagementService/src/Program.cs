using System.ServiceProcess;

namespace ValvoVex.DMZ.KeyManagementService
{
    internal static class Program
    {
        /// <summary>
        /// Runs the service (under the service control manager or mono-service).
        /// </summary>
        private static void Main()
        {
            ServiceBase.Run(new KeyManagementService());
        }
    }
}
