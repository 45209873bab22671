/*
 * Checks whether an existing database can move to a new schema and returns the problems found as
 * one flat string. A factory loads a connection provider from a DLL chosen by application kind.
 * DbCheck uses that provider to connect, loads the new schema from XML and the current schema from
 * the database, then runs a truncation check and a change count against a threshold. Each finding
 * becomes a DbCheckIssue, and all are joined into comma-separated "Status|Type|Details" entries.
 * Debug logging happens only while a check runs with a log path set.
 */
using System;
using System.Collections.Generic;
using System.IO;
using ValvoVex;
using ValvoVex.DB;

namespace InstDBCheck
{
	public enum Application
	{
		Transfer,
		Automation
	}

	public class DatabaseSettingsFactory
	{
		public static IDatabaseConnectionProvider GetDatabaseSettingsLoader(Application application)
		{
			// Transfer maps to "DMZ" and any other value to "Automation", so Transfer loads
			// "ValvoVex.DMZ.DatabaseConnectionProvider.dll".
			var arch = (application == Application.Transfer) ? "DMZ" : "Automation";

			var dllName = string.Concat("ValvoVex.", arch, ".DatabaseConnectionProvider.dll");
			// The name is relative, so it is looked up in the current working directory.
			if (File.Exists(dllName))
			{
				try
				{
					System.Reflection.Assembly a = System.Reflection.Assembly.LoadFrom(dllName);
					// Creates the first type in the assembly that implements the interface,
					// through its parameterless constructor; if no type matches, First throws and
					// the catch wraps it.
					return (IDatabaseConnectionProvider)(Activator.CreateInstance(System.Linq.Enumerable.First<Type>(a.GetTypes(), type => typeof(IDatabaseConnectionProvider).IsAssignableFrom(type))));
				}
				catch (Exception ex)
				{
					throw new Exception($"Could not load {dllName}", ex);
				}
			}

			// Both load failures reach CheckCurrentDatabase's catch, and since their messages hold
			// no credential phrase they are reported as ErrorCheckingDatabase.
			throw new Exception($"Could not load {dllName}");
		}
	}

	public enum DbCheckIssueStatus
	{
		Info,
		Warning,
		Error
	}

	public enum DbCheckIssueType
	{
		Credentials,
		TruncationRequired,
		ManyChangesRequired,
		FreeSpaceRequired,
		ErrorCheckingDatabase
	}

	public class DbCheckIssue
	{
		public DbCheckIssueStatus Status { get; internal set; }
		public DbCheckIssueType Type { get; internal set; }
		/// <summary>
		/// Only exception-based issues set this; other issues print an empty third field.
		/// </summary>
		public string Details { get; internal set; }
	}

	public interface IDatabaseConnectionProvider
	{
		System.Data.IDbConnection GetDatabaseConnection();
		StreamWriter DebugLogWriter { get; set; }
	}

	public class DbCheck
	{
		/// <summary>
		/// An environment value that parses as an integer replaces this during each check.
		/// </summary>
		public void SetLargeDatabaseChangeCount(int value)
		{
			largeDatabaseChangeCount = value;
		}

		public void SetDebugLogFilepath(string filepath)
		{
			debugLogFilepath = filepath;
		}

		const string ENV_LARGE_DATABASE_CHANGE_COUNT = "MIT_LARGEDATABASECHANGECOUNT";

		int largeDatabaseChangeCount = 10000000;

		string debugLogFilepath = String.Empty;
		

		/// <summary>
		/// Shared with debugLog; it is non-null only between opening at the start of a check and
		/// the finally block.
		/// </summary>
		StreamWriter debugLogWriter;

		public string CheckCurrentDatabase(string newSchemaFilepath, Application application)
		{

			List<DbCheckIssue> issues = new List<DbCheckIssue>();

			try
			{
				IDatabaseConnectionProvider ldr = DatabaseSettingsFactory.GetDatabaseSettingsLoader(application);

				debugLog("Loaded settings Loader: " + ldr.GetType().FullName);

				if (!string.IsNullOrEmpty(debugLogFilepath))
				{
					// Opening the writer overwrites any existing file at that path.
					debugLogWriter = new StreamWriter(debugLogFilepath);
					ldr.DebugLogWriter = debugLogWriter;
				}

				using (var conn = ldr.GetDatabaseConnection())
				{
					debugLog("Connected to database OK");

					var newSchemaDef = DbSchema.LoadFromXMLFile(newSchemaFilepath);

					debugLog("Loaded new schema OK");

					var currentSchemaDef = new DatabaseInitializer(conn).GetSchemaDefinition();

					debugLog("Loaded current schema OK");

					var checker = new DatabaseChecker(conn);
					checker.DbStatementEvent += (sender, args) => debugLog(args.Statement);
					checker.DbStatementCompleteEvent += (sender, args) => debugLog("Query completed");

					debugLog("Beginning database checks");

					try
					{
						debugLog("Checking for truncation required");
						// Any exception here is recorded as a TruncationRequired error, and the
						// checks continue.
						checker.CheckDatabaseDataLengthsFast(newSchemaDef, currentSchemaDef);
					}
					catch (Exception)
					{
						issues.Add(new DbCheckIssue() { Status = DbCheckIssueStatus.Error, Type = DbCheckIssueType.TruncationRequired });
					}

					long changeCount = checker.GetDatabaseChangeCount(newSchemaDef, currentSchemaDef);

					debugLog("Calculated change count: {0}", changeCount);

					// Environment variable to specify what the large database change count threshold is
					// Useful for testing FreeSpaceRequired on smaller databases
					if (Int32.TryParse(Environment.GetEnvironmentVariable(ENV_LARGE_DATABASE_CHANGE_COUNT), out int configuredValue))
					{
						// Stored in the field, so the override also stays in effect for later
						// calls on this instance.
						largeDatabaseChangeCount = configuredValue;
					}

					debugLog("Comparing with large database change count threshold {0}", largeDatabaseChangeCount);

					// Uses >=, so exactly 10,000,000 changes under the default threshold already
					// raises the warning.
					if (changeCount >= largeDatabaseChangeCount)
					{
						issues.Add(new DbCheckIssue() { Status = DbCheckIssueStatus.Warning, Type = DbCheckIssueType.ManyChangesRequired });

						if (checker.GetDatabaseType().Equals(DatabaseType.SqlServer))
						{
							issues.Add(new DbCheckIssue() { Status = DbCheckIssueStatus.Warning, Type = DbCheckIssueType.FreeSpaceRequired });
						}
					}

					debugLog("Checks completed successfully");
				}
			}
			catch (Exception ex)
			{
				debugLog("Exception while executing checks: {0}", ex.Message);
				debugLog(ex.StackTrace);

				// Any other failure, including provider loading, ends the checks; issues added
				// earlier are kept. Newlines are stripped so the details stay on one line of
				// output.
				issues.Add(new DbCheckIssue()
				{
					Status = DbCheckIssueStatus.Error,
					Type = IsCredentialError(ex) ? DbCheckIssueType.Credentials : DbCheckIssueType.ErrorCheckingDatabase,
					Details = ex.Message.Replace("\r", string.Empty).Replace("\n", string.Empty)
				});
			}
			finally { 
				if (debugLogWriter != null)
				{
					debugLogWriter.Close();
					debugLogWriter = null;
				}
			}

			// For example "Warning|ManyChangesRequired|,Warning|FreeSpaceRequired|"; with no
			// issues the result is an empty string.
			return string.Join(",", issues.ConvertAll(r => string.Format("{0}|{1}|{2}", r.Status, r.Type, r.Details)));
		}

		static bool IsCredentialError(Exception ex)
		{
			// Lowercasing makes the phrase match case-insensitive.
			return ex.Message.ToLower().Contains("login failed") ||
				ex.Message.ToLower().Contains("access denied");
		}

		void debugLog(string msgfmt, params object[] objs)
		{
			if (debugLogWriter != null)
			{
				// Each line gets a timestamp prefix and is flushed right away, so the file is
				// complete up to any failure.
				debugLogWriter.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") + ": " + msgfmt, objs);
				debugLogWriter.Flush();
			}
		}

	}
}
