using System;
using System.Data.Common;
using System.Data.SqlClient;
using InstDBCheck;

namespace ValvoVex.Automation.DatabaseConnectionProvider
{
    public static class DatabaseExtension
    {
        public static bool AutoConvertForSQLServer = true;

        public static string CreateConnectionString(SIDBEngine engine, string connstrtemplate, string server, string database, string username, string password)
        {
            if (engine == SIDBEngine.MySQL)
            {
                if (!connstrtemplate.EndsWith(";"))
                    connstrtemplate = connstrtemplate + ";";

                // 2015-07-20: Believe this is set by default at the driver level, but adding it here anyway for consistency.
                connstrtemplate = connstrtemplate + "CharSet=utf8;";
            }
            return string.Format(connstrtemplate, EscapeConnectionStringValue(server), EscapeConnectionStringValue(database), EscapeConnectionStringValue(username), EscapeConnectionStringValue(password));
        }

        /// <summary>
        /// Escapes a string that will be used as a value when creating a connection string. Escapes both semicolon/equal signs, and wraps
        /// the value with appropriate quotation marks.
        /// 
        /// Use this method when setting any user-defined property in a connection string.
        /// </summary>
        /// <param name="value">The value to escape.</param>
        /// <returns>A properly escaped and quoted value.</returns>
        /// <example>
        /// var cs = "server=" + EscapeConnectionStringValue("localhost") + ";database=" + EscapeConnectionStringValue("sales;archive") +
        ///          ";user id=" + EscapeConnectionStringValue("appuser") + ";password=" + EscapeConnectionStringValue("f@ncy \"p@ss;=");
        /// </example>
        public static string EscapeConnectionStringValue(String value)
        {
            if (value == null || value == String.Empty)
                return String.Empty;

            if (value.Contains(";") || value.Contains("'") || value.Contains("\"") || value.StartsWith(" ") || value.EndsWith(" "))
                return "\"" + value.Replace("\"", "\"\"") + "\"";

            if (value.Contains("="))
                return "\"" + value + "\"";

            return value;
        }

        public static DbConnection CreateConnection(DbProviderFactory pf, string connstr)
        {
            var conn = pf.CreateConnection();
            conn.ConnectionString = connstr;
            return conn;
        }
    }
}
