/*
 * Opens a Transfer database connection from system settings, optionally first sending trace-level
 * logging to a supplied writer, and throws if connecting fails.
 */
using System;
using System.Data;
using System.IO;
using InstDBCheck;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.DatabaseConnectionLoader
{
	public class TransferDatabaseConnectionProvider : IDatabaseConnectionProvider
	{
		public StreamWriter DebugLogWriter { get; set; }

		public IDbConnection GetDatabaseConnection()
		{
			if (DebugLogWriter != null)
			{
				var logger = new SimpleLogger(DebugLogWriter) {Level = LogLev.Trace};
				logger.SetStandardPrefixes();
				// Replaces the shared static logger, so the change outlasts this call and affects
				// every later user of LogUtility.
				LogUtility.Logger = logger;
			}

			var dbConn = new DbConn(SystemSettings.DatabaseSettings());
			if (false == dbConn.Connect())
			{
				throw new Exception("Unable to connect to Transfer Database");
			}

			return dbConn.TrueConnection;
		}
	}
}
