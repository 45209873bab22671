/*
 * Opens a database connection from a settings dictionary. The Engine setting picks the ADO.NET
 * provider factory. Each present OptionA, OptionB, OptionC or OptionN value is a connection-string
 * template, filled with the Server, Database, User and Password settings through
 * DatabaseExtension.CreateConnectionString. The public MakeConnection stores the settings in
 * m_settings and collects the options in that fixed order. The private overload reads the retry
 * settings from the same field and tries each option in turn, repeating the whole sequence with
 * pauses. The first option that opens wins.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Reflection;
using System.Threading;
using InstDBCheck;
using MySql.Data.MySqlClient;

namespace ValvoVex.Automation.DatabaseConnectionProvider
{
    public class ConnectionManager : IDisposable
    {
        /// <summary>
        /// Parsed from the "Engine" setting in the constructor; it selects both the provider
        /// factory and the MySQL-specific template handling in CreateConnectionString.
        /// </summary>
        public SIDBEngine Engine;

        private Dictionary<string, string> m_settings;

        // Default number of retries if make connection fails
        private const int DefaultRetryCount = 2;
        // Default number of milliseconds before retrying make connection
        private const int DefaultRetryPause = 750;

        private Logger Logger { get; set; }

        public DbProviderFactory ProviderFactory
        {
            get
            {
                // Only SQL Server and MySQL map to a factory; any other engine yields null, and
                // CreateConnection then fails inside the try block, where it is logged like any
                // other failed option.
                if (Engine == SIDBEngine.SQLServer)
                    return SqlClientFactory.Instance;
                else if (Engine == SIDBEngine.MySQL)
                    return MySqlClientFactory.Instance;
                return null;
            }
        }

        protected string ProviderName = "TechBase";

        public ConnectionManager(Dictionary<string, string> settings, Logger logger)
        {
            ProviderName = "MelreRia.MySQL";
            if (settings == null)
                return;
            m_settings = settings;
            Engine = SIDBEngine.Unknown;
            // The settings must contain an "Engine" key, or the indexer throws
            // KeyNotFoundException before anything else is stored.
            Enum.TryParse(settings["Engine"], out Engine);
            this.Logger = logger;
        }

        // Make a connection based on the keys in settings. Try OptionA or OptionB or OptionC or OptionN.
        public bool MakeConnection(ref DbConnection conn, Dictionary<string, string> settings)
        {
            var options = new List<string>();

            // The private overload reads RetryCount, RetryPause and the Server, Database, User and
            // Password keys from this field, so it is replaced before the options are tried.
            m_settings = settings;

            // Keys whose value is null count as absent, and the order of these checks sets the
            // order in which options are tried.
            if (SettingExistsAndIsNotNull(m_settings, "OptionA"))
                options.Add("OptionA");
            if (SettingExistsAndIsNotNull(m_settings, "OptionB"))
                options.Add("OptionB");
            if (SettingExistsAndIsNotNull(m_settings, "OptionC"))
                options.Add("OptionC");
            if (SettingExistsAndIsNotNull(m_settings, "OptionN"))
                options.Add("OptionN");

            return MakeConnection(ref conn, options);
        }

        private bool SettingExistsAndIsNotNull(Dictionary<string, string> settings, string settingKey)
        {
            string settingValue;
            if (!settings.TryGetValue(settingKey, out settingValue))
                return false;
            return settingValue != null;
        }

        /// <summary>
        /// Connects to the database with the given options.
        /// </summary>
        /// <param name="conn">Output parameter for connection if successful</param>
        /// <param name="options">List of connection options to include</param>
        /// <returns>True if connection successful, false otherwise</returns>
        private bool MakeConnection(ref DbConnection conn, List<String> options)
        {
            // Missing or null values fall back to the defaults; a non-numeric value makes
            // Convert.ToInt32 throw FormatException before any attempt.
            int RetryCount = SettingExistsAndIsNotNull(m_settings, "RetryCount") ? Convert.ToInt32(m_settings["RetryCount"]) : DefaultRetryCount;
            int RetryPause = SettingExistsAndIsNotNull(m_settings, "RetryPause") ? Convert.ToInt32(m_settings["RetryPause"]) : DefaultRetryPause;

            if (options.Count == 0)
            {
                if (Logger != null)
                    Logger.Log(LogLev.Error, "MelreRia.DbConn:MakeConnection Missing connection string options");
                return false;
            }

            // RetryCount counts extra passes: with the default of 2 the loop runs passes 0, 1 and
            // 2, so two options give up to six open attempts.
            for (int Attempt = 0; Attempt <= RetryCount; Attempt++)
            {
                // Pause between attempts
                if (Attempt > 0)
                {
                    if (Logger != null)
                        Logger.Log(LogLev.MoreDebug, "MelreRia.DbConn:MakeConnection Trying connection sequence again, attempt " + (Attempt + 1) + ".");
                }


                // Loop through connection options from .ini and try to connect.
                for (int i = 0; i < options.Count; i++)
                {
                    string option = options[i];
                    if (m_settings.ContainsKey(option))
                    {
                        // Server, Database, User and Password must all be present, or the indexer
                        // throws outside the try block and no later option is tried.
                        var connstr = DatabaseExtension.CreateConnectionString(
                            Engine, m_settings[option], m_settings["Server"], m_settings["Database"],
                            m_settings["User"], m_settings["Password"]);

                        // A failed open is logged and the next option is tried; only the failure
                        // of the last option on the final pass is rethrown, e.g. with RetryCount 2
                        // and two options, the second option on pass 2.
                        try
                        {
                            conn = DatabaseExtension.CreateConnection(ProviderFactory, connstr);
                            // The connection is assigned to the ref parameter before Open, so
                            // after a failure conn still refers to the last unopened connection.
                            conn.Open();
                            return true;
                        }
                        catch (Exception e)
                        {
                            if (Logger != null)
                            {
                                Logger.Log(LogLev.Error, "MelreRia.DbConn:MakeConnection Could not open connection using '" + option + "'");
                                Logger.Log(LogLev.Error, "MelreRia.DbConn:MakeConnection", e);
                                // The password argument is replaced by a placeholder, so this
                                // debug line never contains the configured password.
                                Logger.Log(LogLev.AllDebug, "MelreRia.DbConn:MakeConnection Failed with connection string: " + DatabaseExtension.CreateConnectionString(
                                    Engine, m_settings[option], m_settings["Server"],
                                    m_settings["Database"], m_settings["User"], "<password>"));
                            }

                            // If there are no other connection options or retries remaining throw the last error occurred
                            if (Attempt + 1 > RetryCount && i + 1 == options.Count)
                                throw;
                        }

                        // A 10 ms pause separates options within a pass, while RetryPause
                        // milliseconds separate whole passes.
                        Thread.Sleep(10);
                    }
                }

                // Sleep before retry
                Thread.Sleep(RetryPause);
            }

            return false;
        }

        public void Dispose()
        {
        }
    }
}
