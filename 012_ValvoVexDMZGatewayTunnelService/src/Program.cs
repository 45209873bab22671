using System.ServiceProcess;

namespace ValvoVex.DMZ.GatewayTunnelService
{
    internal static class Program
    {
        /// <summary>
        ///     The main entry point for the application.
        /// </summary>
        static void Main()
        {
            // Only this one service is hosted in the process.
            ServiceBase.Run(new ServiceBase[] { new GatewayTunnelService() });
        }
    }
}
