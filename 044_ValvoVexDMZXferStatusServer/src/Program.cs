/*
 * Entry point for the transfer status service. With -createperfcounters it only defines the
 * performance counter categories and exits. With no arguments it runs XferStatusService, as a
 * Windows service or directly in an interactive session. Any other argument traces an error and
 * exits.
 */
using System;
using System.Diagnostics;
using System.ServiceProcess;
using System.Threading;
using ValvoVex.DMZ.XferStatusServer.PerfCounters;

namespace ValvoVex.DMZ.XferStatusServer
{
    public static class Program
    {
        private enum StartupType
        {
            CreatePerfCounters,
            Normal,
            BadCmdLine
        }


		/// <summary>
		/// Starts each service without the service control manager by invoking the protected
		/// ServiceBase.OnStart through reflection with an empty argument array. It then sleeps
		/// 600000 ms (10 minutes) per service to keep the process alive before returning.
		/// </summary>
		private static void RunInteractive(ServiceBase[] servicesToRun) {

			var methodInfo = typeof(ServiceBase).GetMethod("OnStart", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
			foreach (var service in servicesToRun) {
				methodInfo.Invoke(service, new object[] { new string[] { } }); // pass empty args[]

				Thread.Sleep(10 * 60 * 1000);
			}
		}

        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        public static void Main(string[] args)
        {
            StartupType startupType = StartupType.Normal;
            string errStr = "";
            // -createperfcounters wins wherever it appears because it overrides any earlier
            // BadCmdLine and breaks the loop; e.g. {"-x", "-createperfcounters"} creates counters,
            // {"-x"} is BadCmdLine, and no arguments keep Normal.
            foreach (string s in args)
            {
                if ("-createperfcounters" == s)
                {
                    startupType = StartupType.CreatePerfCounters;
                    break;
                }
                else
                {
                    startupType = StartupType.BadCmdLine;
                    errStr = "Unrecognized command line argument: " + s;
                }
            }

            switch(startupType)
            {
                case StartupType.CreatePerfCounters:
                    PerfCtrs.CreateCounters();
                    return;
                case StartupType.Normal:
                    // Run
                    ServiceBase[] ServicesToRun = new ServiceBase[]
                      {
                        new XferStatusService()
                      };
					if (Environment.UserInteractive) {
						RunInteractive(ServicesToRun);
						return;
					}
                    ServiceBase.Run(ServicesToRun);
                    return;
                case StartupType.BadCmdLine:
                    Trace.WriteLine(errStr);
                    return;
                default:
                    return;
            }
        }
    }
}
