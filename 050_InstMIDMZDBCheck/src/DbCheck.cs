/*
 * Checks whether the live database can move to a schema loaded from an XML file, and reports
 * problems as issues instead of throwing. CheckCurrentDatabase connects with the system settings
 * and reads the current schema. It then runs a truncation check and a change-count comparison
 * through DatabaseChecker, and any failure becomes an issue entry. The setters only take effect if
 * called before CheckCurrentDatabase. The debug writer lives for one check only: it is opened at
 * the start and closed in the finally block.
 */
using System;
using System.Collections.Generic;
using ValvoVex.DB;
using ValvoVex.DMZ.Core;
using System.IO;

namespace InstMIDMZDBCheck
{
	public class DbCheck
	{
		/// <summary>
		/// When this variable parses as an int, it replaces the threshold for this call and every
		/// later one, overriding SetLargeDatabaseChangeCount.
		/// </summary>
		private const string ENV_LARGE_DATABASE_CHANGE_COUNT = "MIT_LARGEDATABASECHANGECOUNT";

		public void SetLargeDatabaseChangeCount(int value)
		{
			largeDatabaseChangeCount = value;
		}

		public void SetDebugLogFilepath(string filepath)
		{
			debugLogFilepath = filepath;
		}

		/// <summary>
		/// Returns an empty string when nothing is found. Otherwise, a large change count on SQL
		/// Server yields "Warning|ManyChangesRequired|,Warning|FreeSpaceRequired|", because a null
		/// Details formats as empty.
		/// </summary>
		public string CheckCurrentDatabase(string newSchemaFilepath)
		{
			List<DbCheckIssue> dbCheckIssues = new List<DbCheckIssue>();

			try
			{
				if (!string.IsNullOrEmpty(debugLogFilepath))
				{
					debugLogWriter = new StreamWriter(debugLogFilepath);
				}

				var settings = SystemSettings.DatabaseSettings();
				debugLog("Got database access settings OK");

				using (DbConn db = new DbConn(settings))
				{
					string error_string = string.Empty;
					if (!db.Connect(out error_string))
					{
						throw new ApplicationException("Unable to connect to the database: " + error_string);
					}
					debugLog("Connected to database OK");

					DbSchema newSchema = DbSchema.LoadFromXMLFile(newSchemaFilepath);
					debugLog("Loaded new schema OK");

					DbSchema currentSchema = new DatabaseInitializer(db.TrueConnection).GetSchemaDefinition();
					debugLog("Loaded current schema OK");

					DatabaseChecker checker = new DatabaseChecker(db.TrueConnection);
					checker.DbStatementEvent += (sender, args) =>
					{
						debugLog(args.Statement);
					};

					checker.DbStatementCompleteEvent += (sender, args) =>
					{
						debugLog("Query completed");
					};

					debugLog("Beginning database checks");
					try
					{
						debugLog("Checking for truncation required");
						// Any exception from this check, not only a length problem, is recorded as
						// TruncationRequired, and the remaining checks still run.
						checker.CheckDatabaseDataLengthsFast(newSchema, currentSchema);
					}
					catch (Exception)
					{
						dbCheckIssues.Add(new DbCheckIssue()
						{
							Status = DbCheckIssueStatus.Error,
							Type = DbCheckIssueType.TruncationRequired
						});
					}

					long change_count = checker.GetDatabaseChangeCount(newSchema, currentSchema);
					debugLog("Calculated change count: {0}", change_count);

					int env_change_count;
					if (Int32.TryParse(Environment.GetEnvironmentVariable(ENV_LARGE_DATABASE_CHANGE_COUNT), out env_change_count))
					{
						largeDatabaseChangeCount = env_change_count;
					}
					debugLog("Comparing with large database change count threshold {0}", largeDatabaseChangeCount);

					// The comparison is inclusive, so with the default 10000000, exactly 10000000
					// changes already raise the warning.
					if (change_count >= largeDatabaseChangeCount)
					{
						dbCheckIssues.Add(new DbCheckIssue()
						{
							Status = DbCheckIssueStatus.Warning,
							Type = DbCheckIssueType.ManyChangesRequired
						});

						if (checker.GetDatabaseType().Equals(DatabaseType.SqlServer))
						{
							dbCheckIssues.Add(new DbCheckIssue()
							{
								Status = DbCheckIssueStatus.Warning,
								Type = DbCheckIssueType.FreeSpaceRequired
							});
                        }
					}

					debugLog("Checks completed successfully");
				}
			}
			catch (Exception ex)
			{
				debugLog("Exception while executing checks: {0}", ex.Message);
				debugLog(ex.StackTrace);

				// A failure in connecting, loading a schema or counting changes ends all further
				// checks, and the exception message is kept in Details.
				dbCheckIssues.Add(new DbCheckIssue()
				{
					Status = DbCheckIssueStatus.Error,
					Type = DbCheckIssueType.ErrorCheckingDatabase,
					Details = ex.Message
				});
			}
			finally
			{
				// Resetting to null stops debugLog from writing after the check and lets the next
				// call open a fresh file.
				if (debugLogWriter != null)
				{
					debugLogWriter.Close();
					debugLogWriter = null;
				}
			}

			return string.Join(",", dbCheckIssues.ConvertAll(r => string.Format("{0}|{1}|{2}", r.Status, r.Type, r.Details)));
		}

		private void debugLog(string msgfmt, params object[] objs)
		{
			if (debugLogWriter != null)
			{
				// The timestamp is joined to the format string itself, so msgfmt is still expanded
				// with objs.
				debugLogWriter.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") + ": " + msgfmt, objs);
				debugLogWriter.Flush();
			}
		}

		private int largeDatabaseChangeCount = 10000000;
		private string debugLogFilepath = string.Empty;
		private System.IO.StreamWriter debugLogWriter;
	}
}
