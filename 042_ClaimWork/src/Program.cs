using System;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

namespace ClaimWork {
    class Program {
        static void Main(string[] args) {
            Console.OutputEncoding = System.Text.Encoding.UTF8;

            // Attach logging
            var logger = new SimpleLogger(Console.Out, Console.Out, new DefaultDateTimeProvider());
            logger.SetStandardPrefixes();
            LogUtility.Logger = logger;

            // Get log settings.
            var selLogSettings = new DefaultConfigurationProvider().GetConfiguration<DebugLogSettings>();

            // Set initial log debug level.
            logger.Level = (LogLev)selLogSettings.DebugLevel;

            // Crack command line arguments
            var cmd = ArgumentUtility.ParseArguments(args);

            // Check required parameters
            if (cmd["task"] == null) {
                logger.Error("Missing task name, please provide the task parameter: /task=Name");
                Environment.Exit(1);
            }
            if (cmd["period"] == null || !NumberUtility.IsInt32(cmd["period"])) {
                logger.Error("Missing period, please provide the period parameter: /period=N");
                Environment.Exit(1);
            }

            // Ensure scheduled tasks are enabled
            string runScheduledTasks = RegUtility.GetSILRegValueDef("RunScheduledTasks", "1");
            if (runScheduledTasks == "1") {
                // Which node is this
                string nodeID = RegUtility.GetSILRegValueDef("Resil", "DMZNode", "0");

                // Set period to 0 based
                int period = Convert.ToInt32(cmd["period"]) - 1;

                // Open database
                var sel = SystemSettings.DatabaseSettings();
                using (var db = new DbConn(sel)) {
                    if (db.Connect()) {
                        string taskName = cmd["task"].Replace("'", "''");
                        string sqlClaim = db.BuildSPCall("ips_ClaimSchedWork", string.Format("'{0}',{1},{2}", taskName, nodeID, period));
                        int result = 1 - db.ReadValueAsInt(sqlClaim, null);

                        // Give feedback
                        logger.Info("Claim Work Result: " + result);

                        // Done with database
                        db.Disconnect();

                        // Return the result
                        Environment.Exit(result);
                    }
                    else {
                        logger.Error("Failed to connect to database");
                        Environment.Exit(1);
                    }
                }
            }
            else {
                logger.Info("Scheduled tasks have been disabled");
                Environment.Exit(1);
            }
        }
    }
}
