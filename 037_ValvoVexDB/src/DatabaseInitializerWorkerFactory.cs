/*
 * Chooses the worker implementation from the connection's runtime type: MySQL and SQL Server
 * connections get their matching workers, and any other type makes GetWorkerInstance throw
 * ArgumentException naming that type. Both methods are virtual, so a subclass can recognise
 * further connection types.
 */
using System;
using System.Data;
using MySql.Data.MySqlClient;
using System.Data.SqlClient;

namespace ValvoVex.DB
{
    public class DatabaseInitializerWorkerFactory : IDatabaseInitializerWorkerFactory
    {
        protected IDbConnection dbconn;

        /// <summary>
        /// The checks use is, so subclasses of these connection classes also match.
        /// </summary>
        protected virtual DatabaseType GetDatabaseType()
        {
            if (dbconn is MySqlConnection)
            {
                return DatabaseType.MySql;
            }
            if (dbconn is SqlConnection)
            {
                return DatabaseType.SqlServer;
            }
            return DatabaseType.Unknown;
        }

        public DatabaseInitializerWorkerFactory(IDbConnection dbconnection)
        {
            dbconn = dbconnection;
        }

        public virtual IDatabaseInitializerWorker GetWorkerInstance()
        {
            switch (GetDatabaseType())
            {
                case DatabaseType.MySql:
                    return new MySqlInitializerWorker(dbconn);
                case DatabaseType.SqlServer:
                    return new SqlServerInitializerWorker(dbconn);
                default:
                    throw new ArgumentException(string.Format("Unsupported database connection type '{0}'", dbconn.GetType().Name));
            }
        }
    }
}
