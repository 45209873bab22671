using System;
using System.Collections.Generic;
using System.Data;
using MySql.Data.MySqlClient;
using System.Linq;

namespace ValvoVex.DB
{
    internal class MySqlInitializerWorker : DatabaseInitializerWorker
    {
        private const string ANSI_CHARSET = "latin1";
        private const string ANSI_COLLATE = "latin1_swedish_ci";

        private const string UTF8_CHARSET = "utf8";
        private const string UTF8_COLLATE = "utf8_general_ci";

        #region Construction, Initialization

        public MySqlInitializerWorker(IDbConnection conn)
            : base(conn)
        { }

        #endregion

        #region DatabaseInitializerWorker Overrides

        /// <summary>
        /// Returns the type of database
        /// </summary>
        public override DatabaseType DatabaseType
        {
            get { return DatabaseType.MySql; }
        }

        /// <summary>
        /// Drops the specified table
        /// </summary>
        /// <param name="tablename">The name of the table to drop</param>
        /// <param name="ifExists">If true, no error if table does not exist</param>
        public override void DropTable(string tablename, bool ifExists)
        {
            string query = ifExists ? "DROP TABLE IF EXISTS {0}" : "DROP TABLE {0}";
            DoExecuteQuery(tablename, query, EscapeName(tablename));
        }

        /// <summary>
        /// Clears all rows from the specified table
        /// </summary>
        /// <param name="tablename">The name of the table to be cleared</param>
        public override void ClearTable(string tablename)
        {
            DoExecuteQuery(tablename, "TRUNCATE TABLE {0}", EscapeName(tablename));
        }

        public override void CreateTable(DbSchema.DbTable table)
        {
            DoExecuteQuery(table.TableName, MakeTableCreateStatement(table));
        }

        /// <summary>
        /// Updates the given table (oldtable) to match the given definition (newtable)
        /// </summary>
        /// <param name="oldtable">The current table that's defined in the database</param>
        /// <param name="newtable">The desired definition of how the table should look after any needed updates are made</param>
        /// <returns>True if the table needed to be updated, false if no changes were made</returns>
        public override bool UpdateTable(DbSchema.DbTable oldtable, DbSchema.DbTable newtable)
        {
            List<string> stmts = new List<string>();

            foreach (DbSchema.DbTableColumn newcol in newtable.Columns)
            {
                if (oldtable.Columns.Contains(newcol.Name))
                {
                    // check if old column definition needs to be updated
                    if (!oldtable.Columns.GetColumnByName(newcol.Name).Equals(newcol))
                        stmts.Add("MODIFY COLUMN " + MakeColumnDefinitionStatement(newcol));
                    // Existing columns are never dropped here; columns missing from newtable are
                    // left for DropTableElements.
                    continue;
                }

                // column does not exist so create it

                string stmt = "ADD COLUMN " + MakeColumnDefinitionStatement(newcol);

                if (newcol.AutoIncrement)
                {
                    // for auto-increment cols, include "PRIMARY KEY"
                    stmt += " PRIMARY KEY";

                    // also add primary key to indexes so that it's not seen as added later in this method
                    foreach (DbSchema.DbTableIndex ui in newtable.Indexes)
                    {
                        // Only a primary index whose first column is this new column is marked as
                        // existing, because the ADD COLUMN clause already declares it with PRIMARY
                        // KEY; adding it again later would make a second primary key in the same
                        // ALTER.
                        if (ui.IsPrimary && ui.Columns[0].ColumnName == newcol.Name)
                        {
                            // This adds to the caller's oldtable object, so the index list the
                            // caller passed in is changed by this call.
                            oldtable.Indexes.Add(ui);
                            break;
                        }
                    }
                }

                stmts.Add(stmt);
            }

            // process index changes
            foreach (DbSchema.DbTableIndex newindex in newtable.Indexes)
            {
                // MySQL always reports the primary key under the name PRIMARY, so the new index is
                // renamed to match before the name lookup; this renames the caller's newtable
                // index too.
                if (newindex.IsPrimary)
                    newindex.Name = "PRIMARY";

                if (oldtable.Indexes.Contains(newindex.Name))
                {
                    // check if index is different and needs to be changed
                    DbSchema.DbTableIndex oldindex = oldtable.Indexes.GetIndexByName(newindex.Name);
                    if (!oldindex.Equals(newindex))
                    {
                        // A primary key has no name that DROP KEY accepts, so it needs its own
                        // DROP PRIMARY KEY clause; the index is dropped and re-added in the same
                        // ALTER.
                        stmts.Add(oldindex.IsPrimary ? "DROP PRIMARY KEY" : "DROP KEY " + EscapeName(oldindex.Name));
                        stmts.Add("ADD " + MakeIndexDefinitionStatement(newindex));
                    }
                }
                else
                {
                    // add new index
                    stmts.Add("ADD " + MakeIndexDefinitionStatement(newindex));
                }
            }

            if (stmts.Count > 0)
            {
                ExecuteAlterTableStmts(oldtable.TableName, stmts);
                return true;
            }

            return false;
        }

        public override void DropTableElements(DbSchema.DbTable table,
            ICollection<DbSchema.DbTableElement> elements)
        {
            List<string> stmts = new List<string>();
            List<string> colstmts = new List<string>();

            foreach (DbSchema.DbTableElement el in elements)
            {
                if (el is DbSchema.DbTableColumn)
                    colstmts.Add(string.Format("DROP COLUMN {0}", EscapeName(el.Name)));
                else if (el is DbSchema.DbTableIndex)
                {
                    DbSchema.DbTableIndex ui = (DbSchema.DbTableIndex)el;
                    // The format string for a primary key has no {0}, so the escaped name is
                    // ignored in that case.
                    stmts.Add(string.Format(ui.IsPrimary ? "DROP PRIMARY KEY" : "DROP KEY {0}", EscapeName(ui.Name)));
                }
            }

            // Index drops go before column drops in the single ALTER, so an index is removed
            // before the columns it covers are dropped.
            List<string> allstmts = new List<string>();
            allstmts.AddRange(stmts);
            allstmts.AddRange(colstmts);

            if (allstmts.Count > 0)
                ExecuteAlterTableStmts(table.TableName, allstmts);
        }

        public override long CountTableRows(DbSchema.DbTable table, bool fast = false)
        {
            // The fast count reads the TABLE_ROWS statistic from INFORMATION_SCHEMA, which is not
            // an exact COUNT(*); the slow path scans the table.
            string query = fast
                ? $"SELECT TABLE_ROWS FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA='{EscapeLiteral(conn.Database)}' AND TABLE_NAME='{EscapeLiteral(table.TableName)}'"
                : $"SELECT COUNT(*) FROM {EscapeName(table.TableName)}";
            using (IDataReader dr = DoReadQuery(query))
            {
                if (dr.Read())
                    return dr.GetInt64(0);
            }
            // Returns 0 when no row comes back, for example when the table is not listed for this
            // database.
            return 0;
        }

        public override long GetDatabaseSize()
        {
            // -1 is returned when the schema has no tables, since GROUP BY then yields no row.
            long size = -1;

            IDataReader sizedr = DoReadQuery(
                "SELECT SUM(DATA_LENGTH + INDEX_LENGTH) AS DatabaseSize FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA='{0}' GROUP BY TABLE_SCHEMA",
                EscapeLiteral(conn.Database));
            if (sizedr.Read())
                size = sizedr.GetInt64(0);
            sizedr.Close();

            return size;
        }

        /// <summary>
        /// Applies the given schema version to the database
        /// </summary>
        /// <param name="schema">The schema used to retrieve the version from</param>
        public override void ApplySchemaVersion(DbSchema schema)
        {
            // The schema table is emptied first so that it holds a single version row after the
            // insert.
            ClearTable(DbSchema.DbSchemaTable.SchemaTableName);

            string query = string.Format("INSERT INTO {0} ({1}, {2}) VALUES ({3}, {4})",
                EscapeName(DbSchema.DbSchemaTable.SchemaTableName),
                    EscapeName(DbSchema.DbSchemaTable.VersionColumnName),
                    EscapeName(DbSchema.DbSchemaTable.LastUpdateColumnName),
                    schema.Version, "CURRENT_TIMESTAMP");
            DoExecuteQuery(DbSchema.DbSchemaTable.SchemaTableName, query);
        }

        /// <summary>
        /// Returns a DbSchema object containing the schema information retrieved from the database connection.  Table
        /// names, column names, types, default values, etc. are populated in the DbSchema object.
        /// </summary>
        /// <returns>A DbSchema object</returns>
        public override DbSchema GetSchemaFromConnection()
        {
            DbSchema retschema = new DbSchema();
            retschema.Name = conn.Database;
            // Version defaults to 1 when the schema table cannot be read; a MySqlException from
            // that query is swallowed below.
            retschema.Version = 1;

            IDataReader dr;
            string query = string.Format("SELECT {0} FROM {1}", EscapeName(DbSchema.DbSchemaTable.VersionColumnName), EscapeName(DbSchema.DbSchemaTable.SchemaTableName));
            try
            {
                dr = DoReadQuery(query);
                // If the schema table has several rows, the last one read wins.
                while (dr.Read())
                {
                    // The version column may be a smallint or an int, and GetInt32 on a smallint
                    // field would fail, so the field type picks the getter.
                    TypeCode typecode = Type.GetTypeCode(dr.GetFieldType(0));
                    if (typecode == TypeCode.Int16)
                        retschema.Version = Convert.ToInt32(dr.GetInt16(0));
                    else
                        retschema.Version = dr.GetInt32(0);
                }
                dr.Close();
            }
            catch (MySqlException) { }

            // Only base tables are read, so views are never part of the returned schema.
            query = $"SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA='{EscapeLiteral(retschema.Name)}' AND TABLE_TYPE = 'BASE TABLE'";
            dr = DoReadQuery(query);
            while (dr.Read())
                retschema.Tables.Add(dr.GetString(0));
            dr.Close();

            foreach (DbSchema.DbTable ti in retschema.Tables)
            {
                query = $"SELECT COLUMN_NAME,DATA_TYPE,CHARACTER_MAXIMUM_LENGTH,IS_NULLABLE,COLUMN_DEFAULT,EXTRA,CHARACTER_SET_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA='{EscapeLiteral(retschema.Name)}' AND TABLE_NAME='{EscapeLiteral(ti.TableName)}'";
                dr = DoReadQuery(query);
                while (dr.Read())
                {
                    DbSchema.DbTableColumn tempcol = new DbSchema.DbTableColumn(dr.GetString(0));
                    // The character set decides between VARCHAR and NVARCHAR, and between TEXT and
                    // NTEXT; columns with no character set pass an empty string.
                    tempcol.ColumnType = GetDataTypeEnumFromString(dr.GetString(1), dr.IsDBNull(6) ? string.Empty : dr.GetString(6));
                    tempcol.AllowNull = dr.GetString(3) == "YES";
                    // MariaDB reports "no default" as the text NULL and string defaults in quotes.
                    tempcol.DefaultValue = dr.IsDBNull(4) || dr.GetString(4) == "NULL" ? null : dr.GetString(4).Trim('\'');
                    tempcol.AutoIncrement = dr.GetString(5).Contains("auto_increment");
                    if (!dr.IsDBNull(2))
                        tempcol.CharLen = dr.GetInt32(2);
                    ti.Columns.Add(tempcol);
                }
                dr.Close();

                // Rows are ordered by index name and then by position, so all columns of one index
                // arrive in a row and keep their order; the loop relies on this to group them.
                query = $"SELECT INDEX_NAME,COLUMN_NAME,SUB_PART,NON_UNIQUE FROM INFORMATION_SCHEMA.STATISTICS WHERE TABLE_SCHEMA='{EscapeLiteral(retschema.Name)}' AND TABLE_NAME='{EscapeLiteral(ti.TableName)}' ORDER BY INDEX_NAME,SEQ_IN_INDEX";
                dr = DoReadQuery(query);
                DbSchema.DbTableIndex tempindex = null;
                while (dr.Read())
                {
                    // A new index starts each time the name changes; the last one is added after
                    // the loop.
                    if (tempindex == null)
                        tempindex = new DbSchema.DbTableIndex(dr.GetString(0));
                    else if (tempindex.Name != dr.GetString(0))
                    {
                        ti.Indexes.Add(tempindex);
                        tempindex = new DbSchema.DbTableIndex(dr.GetString(0));
                    }

                    if (dr.IsDBNull(2))
                        tempindex.Columns.Add(dr.GetString(1));
                    else
                        tempindex.Columns.Add(dr.GetString(1), dr.GetInt32(2));
                    // NON_UNIQUE is "0" for unique indexes; it is set on every row, but all rows
                    // of one index have the same value.
                    tempindex.IsUnique = dr.GetString(3) == "0";
                    tempindex.IsPrimary = tempindex.Name == "PRIMARY";
                }
                dr.Close();

                if (tempindex != null)
                    ti.Indexes.Add(tempindex);
            }

            return retschema;
        }

        public override IDataReader GetRecordsExceedingDataLength(DbSchema.DbTable table, DbSchema.DbTableColumn column, int maxlen)
        {
            // CHAR_LENGTH counts characters, so multibyte UTF-8 values are measured by character
            // count.
            return DoReadQuery("SELECT * FROM {0} WHERE CHAR_LENGTH({1}) > {2}",
                EscapeName(table.TableName),
                EscapeName(column.Name),
                maxlen.ToString());
        }

        /// <summary>
        /// Determines if there are any rows in the table where the data length of the specified column exceeds the given maximum length
        /// </summary>
        /// <param name="table">The table containing the data to check</param>
        /// <param name="column">The column containing the data to check</param>
        /// <param name="maxlen">The maximum length allowed</param>
        /// <returns>True if the data in any row in the table with specified column exceeds the maximum length</returns>
        public override bool AnyRecordsExceedDataLength(DbSchema.DbTable table, DbSchema.DbTableColumn column, int maxlen)
        {
            // LIMIT 1 stops at the first matching row, since only existence is needed.
            using (IDataReader dr = DoReadQuery("SELECT 1 FROM {0} WHERE CHAR_LENGTH({1}) > {2} LIMIT 1", EscapeName(table.TableName), EscapeName(column.Name), maxlen))
            {
                return dr.Read();
            }
        }

        public override bool TruncateColumnData(DbSchema.DbTable table, DbSchema.DbTableColumn column, string recordid, string columnvalue, int maxlen)
        {
            // SUBSTRING in MySQL is 1-based; with maxlen 10 it keeps characters 1 to 10.
            string updatequery = string.Format("UPDATE {0} SET {1}=SUBSTRING({1}, 1, {2}) WHERE ", EscapeName(table.TableName), EscapeName(column.Name), maxlen);
            // With no record id, rows are matched by the full column value, so every row holding
            // that same value is trimmed.
            if (!string.IsNullOrEmpty(recordid))
                updatequery += string.Format("ID='{0}'", EscapeLiteral(recordid));
            else
                updatequery += string.Format("{0}='{1}'", EscapeName(column.Name), EscapeLiteral(columnvalue));

            // Returns true only if at least one row was changed.
            return DoExecuteQuery(table.TableName, updatequery) > 0;
        }

        public override void RunPrePopulateActions(DbSchema schema)
        {
            ApplyCharset(schema);
        }

        public override void RunPreUpdateActions(DbSchema schema)
        {
            ApplyCharset(schema);
        }

        /// <summary>
        /// Runs the given SQL script
        /// </summary>
        /// <param name="statements">The script of SQL statements to run</param>
        /// <returns>The number of rows effected</returns>
        public override int RunSqlScript(string statements)
        {
            OnDbExecute(string.Empty, statements);

            // When doexec is false, the script is only reported through OnDbExecute and 0 is
            // returned.
            if (doexec)
            {
                MySqlScript script = new MySqlScript((MySqlConnection)conn);
                script.Query = statements;
                // set delimiter even though we don't expect scripts to have delimiters (in case one does)
                script.Delimiter = "$$";
                try
                {
                    int res = script.Execute();
                    OnDbExecuteComplete(string.Empty, statements);
                    return res;
                }
                catch (MySqlException ex)
                {
                    // The original exception is not kept as the inner exception; only its message
                    // is carried.
                    throw new ApplicationException("Error running SQL script: " + ex.Message);
                }
            }

            return 0;
        }

        private void ApplyCharset(DbSchema schema)
        {
            if (string.IsNullOrEmpty(schema.Charset))
                return;

            string charset = null;
            string collate = null;

            // Only utf8 (in any letter case) changes the database; any other charset value is
            // ignored.
            string lcharset = schema.Charset.ToLower();
            if (lcharset == UTF8_CHARSET)
            {
                charset = UTF8_CHARSET;
                collate = UTF8_COLLATE;
            }
            // if we have a valid character set, update database settings
            if (!string.IsNullOrEmpty(charset))
            {
                DoExecuteQuery(string.Empty, "ALTER DATABASE {0} DEFAULT CHARACTER SET {1} DEFAULT COLLATE {2}",
                    EscapeName(conn.Database), charset, collate);
            }
        }
        #endregion DatabaseInitializerWorker Overrides

        #region Private Methods

        /// <summary>
        /// Surrounds a table or column name with backticks so that it is not seen as a reserved word
        /// and may contain spaces
        /// </summary>
        /// <param name="name">The table or column name to protect</param>
        /// <returns>The protected table or column name</returns>
        private static string EscapeName(string name)
        {
            // A backtick inside the name is doubled, as MySQL requires inside a quoted identifier;
            // a null name gives an empty quoted name.
            return "`" + name?.Replace("`", "``") + "`";
        }

        /// <summary>
        /// Escapes a value for use inside a quoted SQL string literal
        /// </summary>
        /// <param name="value">The value to escape</param>
        /// <returns>The escaped value</returns>
        private static string EscapeLiteral(string value)
        {
            // Null stays null, so a literal built from it becomes an empty string inside the
            // quotes.
            return value == null ? null : MySqlHelper.EscapeString(value);
        }

        /// <summary>
        /// Converts a string containing a data type into the corresponding enum value
        /// </summary>
        /// <param name="typestr">The type string, e.g. "bigint"</param>
        /// <param name="charset">The character set</param>
        /// <returns>The enum value that corresponds to the type</returns>
        private static DbSchema.DbTableColumnType GetDataTypeEnumFromString(string typestr, string charset)
        {
            switch (typestr)
            {
                // types that we don't care about
                case "date":
                // These types map to UNKNOWN rather than causing a failure.
                case "tinytext":
                    return DbSchema.DbTableColumnType.UNKNOWN;

                case "varchar":
                    // Only the exact lower-case "utf8" character set counts as Unicode; utf8mb4 or
                    // any other set maps to the plain types.
                    if (charset == UTF8_CHARSET)
                        return DbSchema.DbTableColumnType.NVARCHAR;
                    else
                        return DbSchema.DbTableColumnType.VARCHAR;

                case "text":
                    if (charset == UTF8_CHARSET)
                        return DbSchema.DbTableColumnType.NTEXT;
                    else
                        return DbSchema.DbTableColumnType.TEXT;

                default:
                    break;
            }

            try
            {
                // Any other type name must match an enum member, ignoring case, or an
                // ApplicationException is thrown.
                return (DbSchema.DbTableColumnType)Enum.Parse(typeof(DbSchema.DbTableColumnType), typestr, true);
            }
            catch
            {
                throw new ApplicationException(string.Format("Unable to convert database type string '{0}' to data type.", typestr));
            }
        }

        /// <summary>
        /// Returns a string containing the given data type and character length in the format used by the database when specifying the
        /// data type of a column
        /// </summary>
        /// <param name="type">The data type enum value</param>
        /// <param name="charlen">The character length, if the data type involves a character length</param>
        /// <returns>A string appropriate to the database containing the data type and length</returns>
        private static string GetDataTypeStringFromEnumAndSize(DbSchema.DbTableColumnType type, int charlen)
        {
            switch (type)
            {
                // check that char length is set for char types
                case DbSchema.DbTableColumnType.VARCHAR:
                    // VARCHAR is limited to 1 to 8000 characters and NVARCHAR to 1 to 4000; a
                    // length outside these ranges throws.
                    if (charlen <= 0 || charlen > 8000)
                        throw new ApplicationException("Invalid length value for varchar column '" + charlen + "'");
                    return string.Format("varchar({0}) CHARACTER SET {1} COLLATE {2}", charlen, ANSI_CHARSET, ANSI_COLLATE);
                case DbSchema.DbTableColumnType.NVARCHAR:
                    if (charlen <= 0 || charlen > 4000)
                        throw new ApplicationException("Invalid length value for nvarchar column '" + charlen + "'");
                    return string.Format("varchar({0}) CHARACTER SET {1} COLLATE {2}", charlen, UTF8_CHARSET, UTF8_COLLATE);

                case DbSchema.DbTableColumnType.TEXT:
                    return string.Format("text CHARACTER SET {0} COLLATE {1}", ANSI_CHARSET, ANSI_COLLATE);
                case DbSchema.DbTableColumnType.NTEXT:
                    return string.Format("text CHARACTER SET {0} COLLATE {1}", UTF8_CHARSET, UTF8_COLLATE);

                default:
                    break;
            }

            string enumname = Enum.GetName(typeof(DbSchema.DbTableColumnType), type);
            if (string.IsNullOrEmpty(enumname))
                throw new ApplicationException("Unknown enum value '" + type + "'");

            // assume enum matches DB string type unless handled above
            return enumname.ToLower();
        }

        /// <summary>
        /// Returns the SQL statement required to create a database table, based on the column and index definitions stored in the given table object
        /// </summary>
        /// <param name="table">The table to produce a "CREATE TABLE" statement for</param>
        /// <returns>A string containing the "CREATE TABLE" statement that can be used to create the given table in the database</returns>
        private static string MakeTableCreateStatement(DbSchema.DbTable table)
        {
            List<string> stmtparts = new List<string>();
            stmtparts.AddRange(table.Columns.Select(tc => MakeColumnDefinitionStatement(tc)));
            stmtparts.AddRange(table.Indexes.Select(ti => MakeIndexDefinitionStatement(ti)));

            // Every table is created with the MyISAM engine.
            return string.Format("CREATE TABLE {0} ({1}) ENGINE=MyISAM", EscapeName(table.TableName), JoinForSQL(stmtparts));
        }

        /// <summary>
        /// Returns the SQL statement component for defining a particular column (used with CREATE TABLE and ALTER TABLE)
        /// </summary>
        /// <param name="column">The column to produce the SQL definition statement for</param>
        /// <returns>The SQL statement substring used to define the given column</returns>
        private static string MakeColumnDefinitionStatement(DbSchema.DbTableColumn column)
        {
            string stmt = EscapeName(column.Name) + " " + GetDataTypeStringFromEnumAndSize(column.ColumnType, column.CharLen);

            if (!column.AllowNull)
                stmt += " NOT NULL";
            // The default is always written as a quoted string, so numeric defaults are quoted
            // too.
            if (column.DefaultValue != null)
                stmt += " DEFAULT '" + EscapeLiteral(column.DefaultValue) + "'";
            if (column.AutoIncrement)
                stmt += " auto_increment";

            return stmt;
        }

        /// <summary>
        /// Returns the SQL statement component for defining an index (used with CREATE TABLE and ALTER TABLE)
        /// </summary>
        /// <param name="index">The index to produce the SQL statement component for</param>
        /// <returns>The SQL statement component used to define the given index</returns>
        private static string MakeIndexDefinitionStatement(DbSchema.DbTableIndex index)
        {
            string stmt;

            List<string> columns = new List<string>();

            if (index.IsPrimary)
                stmt = "PRIMARY KEY ";
            else
            {
                stmt = "KEY ";
                if (index.IsUnique)
                    stmt = "UNIQUE KEY ";

                // Only non-primary keys carry a name; a primary key takes none.
                stmt += EscapeName(index.Name) + " ";
            }

            foreach (DbSchema.DbTableIndexColumn col in index.Columns)
            {
                // Index column names are backtick-quoted here, like column names elsewhere.
                string pcol = EscapeName(col.ColumnName);
                // A positive SubPart adds a prefix length, for example name(20) to index only the
                // first 20 characters.
                if (col.SubPart > 0)
                    pcol += "(" + col.SubPart + ")";
                columns.Add(pcol);
            }

            stmt += "(" + string.Join(",", columns.ToArray()) + ")";

            return stmt;
        }

        private void ExecuteAlterTableStmts(string tableName, IEnumerable<string> stmts)
        {
            // All clauses are joined into one ALTER TABLE, so they are applied together in a
            // single statement.
            DoExecuteQuery(tableName, "ALTER TABLE {0}{1}{2}", EscapeName(tableName), Environment.NewLine, string.Join("," + Environment.NewLine, stmts));
        }

        #endregion Private Methods
    }
}
