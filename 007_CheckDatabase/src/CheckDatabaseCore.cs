using System;
using System.IO;
using ValvoVex.DB;
using static ValvoVex.DB.DbSchema;
using ValvoVex.DMZ.Core;

namespace CheckDatabase
{
	/// <summary>
	/// Single shared instance; constructing it reads settings and the schema file, and throws if
	/// the file is absent.
	/// </summary>
	class CheckDatabaseCore
	{
		public static CheckDatabaseCore Instance = new CheckDatabaseCore();

		public event EventHandler<TableColumnCheckEventArgs> TableColumnCheckEvent;
		public event EventHandler<DataLengthExceedsLimitEventArgs> DataLengthExceedsLimitEvent;

		protected SILDictionary<string,string> m_settings;
		protected DbSchema m_newschema;
		protected DatabaseChecker m_checker;


		public CheckDatabaseCore()
		{
			// Load the settings and schema
			m_settings = SystemSettings.DatabaseSettings();
			// Resolved against the current directory, not the executable's folder, so launching
			// from elsewhere fails.
			string schemafile = Path.Combine( Environment.CurrentDirectory, "DatabaseSchema.xml" );
			if (!File.Exists(schemafile))
			{
				throw new ApplicationException("Unable to locate database schema file");
			}

			// Load it up
			m_newschema = DbSchema.LoadFromXMLFile( schemafile );
		}


		// ---------------------------------------------------------------------------
		// CheckLongDatabaseRecords()
		//
		// Checks whether the data in the database fits within the column lengths
		// of the standard schema.
		// ---------------------------------------------------------------------------
		public bool CheckLongDatabaseRecords()
		{
			// Create the checker
			InitChecker();

			return m_checker.CheckDatabaseDataLengths( m_newschema );
		}


		public void CheckLongDatabaseRecordsFast()
		{
			// Create the checker
			InitChecker();

			m_checker.CheckDatabaseDataLengthsFast( m_newschema );
		}


		/// <summary>
		/// Returns the number of columns in our schema
		/// </summary>
		/// <returns></returns>
		public int GetSchemaColumnCount()
		{
			// Count the columns
			int colcount = 0;
			foreach( DbTable table in m_newschema.Tables )
			{
				colcount += table.Columns.Count;
			}

			return colcount;
		}


		/// <summary>
		/// Requires a prior check call, since only InitChecker creates the checker.
		/// </summary>
		public bool FixLongDatabaseRecord( DbTable table, DbTableColumn column, string recordid, string columnvalue, int maxlen )
		{
			return m_checker.FixDatabaseDataLength( table, column, recordid, columnvalue, maxlen );
		}


		protected void InitChecker()
		{
			// One connection and checker are reused for the life of the instance; later calls skip
			// the connect.
			if( m_checker == null )
			{
				DbConn conn = new DbConn( m_settings );
				string dberror;
				if (!conn.Connect(out dberror))
				{
					throw new ApplicationException( "Unable to connect to the database: " + dberror );
				}

				// Hook up our event handlers
				m_checker = new DatabaseChecker( conn.TrueConnection );
				// Forwards checker events to this class's subscribers, so listeners attach here
				// without needing the checker; nothing is raised when no one subscribes.
				m_checker.TableColumnCheckEvent += (s,e) => { if( TableColumnCheckEvent != null ) TableColumnCheckEvent( s, e ); };
				m_checker.DataLengthExceedsLimitEvent += (s,e) => { if( DataLengthExceedsLimitEvent != null ) DataLengthExceedsLimitEvent( s, e ); };
			}
		}
	}
}
