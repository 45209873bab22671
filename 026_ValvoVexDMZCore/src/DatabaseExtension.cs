/*
 * Builds provider-specific SQL text and ADO.NET objects for MySQL and SQL Server, starting from
 * query text written in MySQL syntax. QueryProvider maps a connection to its provider factory.
 * CreateCommand and CreateDataAdapter then pass the SQL through ConvertForSQLServer when the
 * connection is a SqlConnection, and attach dictionary parameters through AddParameters.
 * ConvertForSQLServer first lifts quoted literals out into {n} placeholders with
 * ExtractQueryInputs. It then rewrites functions, index hints, LIMIT, BIT_OR and CONCAT in the
 * remaining text, and finally formats the literals back in as N'...' strings. The other helpers
 * emit dialect-specific text for temp tables, named locks, connection strings and escaping, and
 * the static AutoConvertForSQLServer flag switches the rewriting off for every caller at once.
 */
using System.Collections.Generic;
using System.Data.Common;
using System.Data.SqlClient;
using System;
using System.Linq;
using MySql.Data.MySqlClient;
using System.Text.RegularExpressions;
using ValvoVex.DMZ.Core;
using System.Text;

namespace ValvoVex.DMZ.Core
{
    public static class DatabaseExtension
    {
        // True to automatically convert MySQL queries to SQL Server queries
        public static bool AutoConvertForSQLServer = true;

        /// <summary>
        /// For MySQL the template is first given a trailing semicolon if it lacks one, and then
        /// CharSet=utf8 is appended. Slots {0} to {3} then receive the escaped server, database,
        /// username and password in that order, so a template such as
        /// "Server={0};Database={1};Uid={2};Pwd={3}" with password a;b ends in Pwd="a;b".
        /// </summary>
        public static string CreateConnectionString(SIDBEngine engine, string connstrtemplate, string server,
            string database, string username, string password)
        {
            if(engine == SIDBEngine.MySQL)
            {
                if(!connstrtemplate.EndsWith(";")) connstrtemplate += ";";
                connstrtemplate += "CharSet=utf8;";
            }

            return string.Format(connstrtemplate,
                EscapeConnectionStringValue(server),
                EscapeConnectionStringValue(database),
                EscapeConnectionStringValue(username),
                EscapeConnectionStringValue(password));
        }

		/// <summary>
		/// Null or empty gives an empty string. A value containing a semicolon, either quote, or a
		/// leading or trailing space is wrapped in double quotes with inner double quotes doubled,
		/// e.g. ab"c becomes "ab""c". A value whose only special character is = is wrapped without
		/// doubling, and anything else is returned unchanged.
		/// </summary>
		public static string EscapeConnectionStringValue(string value)
        {
            if (value == null || value == string.Empty)
                return string.Empty;
            if (value.Contains(";") || value.Contains("'") || value.Contains("\"") || value.StartsWith(" ") || value.EndsWith(" "))
                return "\"" + value.Replace("\"", "\"\"") + "\"";
            if (value.Contains("="))
                return "\"" + value + "\"";
            return value;
        }

        /// <summary>
        /// The factory comes from the connection's runtime type, so a connection other than
        /// SqlConnection or MySqlConnection fails in QueryProvider before any SQL is touched. A
        /// commandTimeout of 0 is turned into 3600 seconds by the factory overload.
        /// </summary>
        public static DbCommand CreateCommand(this DbConnection conn, string sql, Dictionary<string, object> parameters, int commandTimeout = 0)
        {
            return CreateCommand(QueryProvider(conn), conn, sql, parameters, commandTimeout);
        }

        /// <summary>
        /// Dispatches like CreateCommand, but the adapter's select timeout is always 300 seconds,
        /// because the factory overload sets it there.
        /// </summary>
        public static DbDataAdapter CreateAdapter(this DbConnection conn, string sql, Dictionary<string, object> parameters)
        {
            return CreateDataAdapter(QueryProvider(conn), conn, sql, parameters);
        }

        /// <summary>
        /// A null connection throws ArgumentNullException, and any type other than the two
        /// recognised ones throws NotImplementedException.
        /// </summary>
        public static DbProviderFactory QueryProvider(DbConnection conn)
        {
            if (conn == null)
                throw new ArgumentNullException("conn");
            if (conn is SqlConnection)
                return SqlClientFactory.Instance;
            if (conn is MySqlConnection)
                return MySqlClientFactory.Instance;
            throw new NotImplementedException("Unknown connection type " + conn.GetType().Name);
        }

        /// <summary>
        /// MySQL gets CREATE TEMPORARY TABLE IF NOT EXISTS with the modifier appended. SQL Server
        /// checks tempdb through OBJECT_ID and creates a #-prefixed table, ignoring the modifier.
        /// Any other connection type yields an empty string, and name and tabledef are inserted as
        /// given.
        /// </summary>
        public static string CreateTempTableSQL(DbConnection conn, string name, string tabledef, string modifier)
        {
            string query = string.Empty;

            if (conn is MySqlConnection)
            {
                query = string.Format("CREATE TEMPORARY TABLE IF NOT EXISTS {0} {1} {2};", name, tabledef, modifier);
            }
            else if (conn is SqlConnection)
            {
                query = string.Format("IF (OBJECT_ID('tempdb..#{0}') IS NULL) CREATE TABLE #{0} {1}", name, tabledef);
            }

            return query;
        }

        /// <summary>
        /// Mirrors CreateTempTableSQL: the SQL Server form checks tempdb for the #-prefixed name
        /// before dropping, and an unrecognised connection yields an empty string.
        /// </summary>
        public static string DropTempTableSQL(DbConnection conn, string name)
        {
            string query = string.Empty;

            if (conn is MySqlConnection)
            {
                query = string.Format("DROP TABLE IF EXISTS {0};", name);
            }
            else if (conn is SqlConnection)
            {
                query = string.Format("IF (OBJECT_ID('tempdb..#{0}') IS NOT NULL) DROP TABLE #{0}", name);
            }

            return query;
        }

        /// <summary>
        /// Get and Lock a Named Mutex
        /// Uses MySQL: http://dev.mysql.com/doc/refman/5.0/en/miscellaneous-functions.html#function_get-lock
        ///       SQL Server: http://msdn.microsoft.com/en-us/library/ms189823.aspx
        /// </summary>
        /// <param name="conn">database connection, must be open</param>
        /// <param name="name">name of lock</param>
        /// <param name="timeout">lock timeout in seconds</param>
        /// <returns></returns>
        public static string GetLockSQL(DbConnection conn, string name, int timeout)
        {
            string query = string.Empty;

            if (conn is MySqlConnection)
            {
                // GET_LOCK takes its timeout in seconds and returns 1 when the lock is obtained.
                // The name is escaped with MySQL rules, and a null name becomes an empty string
                // before escaping.
                query = string.Format("SELECT GET_LOCK('{0}', {1}) As GotLock;", EscapeValue(MySqlClientFactory.Instance, name ?? string.Empty), timeout);
            }
            else if (conn is SqlConnection)
            {
                // sp_getapplock takes milliseconds, hence timeout * 1000 (10 becomes 10000).
                // Non-negative return codes mean the lock was granted, so the CASE maps them to 1,
                // and both dialects return a GotLock column that is 1 on success.
                query = string.Format(
                     @"DECLARE @Result int
EXEC @Result = sp_getapplock '{0}', 'Exclusive', 'Session', '{1}'
SELECT (CASE WHEN @Result >= 0 THEN 1 ELSE 0 END) AS GotLock", EscapeValue(SqlClientFactory.Instance, name ?? string.Empty), timeout * 1000);

            }

            return query;
        }

        public static string TestLockSQL(DbConnection conn, string name)
        {
            string query = string.Empty;

            if (conn is MySqlConnection)
            {
                // Both branches return a LockIsFree column, from IS_FREE_LOCK on MySQL and from
                // APPLOCK_TEST with the same Exclusive/Session mode used by GetLockSQL on SQL
                // Server.
                query = string.Format("SELECT IS_FREE_LOCK('{0}') As LockIsFree;", EscapeValue(MySqlClientFactory.Instance, name ?? string.Empty));
            }
            else if (conn is SqlConnection)
            {
                // http://msdn.microsoft.com/en-us/library/ms180048.aspx
                query = string.Format("SELECT APPLOCK_TEST('public', '{0}', 'Exclusive', 'Session') As LockIsFree;", EscapeValue(SqlClientFactory.Instance, name ?? string.Empty));
            }

            return query;
        }

        /// <summary>
        /// Release a locked Mutex
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="name"></param>
        /// <returns></returns>
        public static string ReleaseLockSQL(DbConnection conn, string name)
        {
            string query = string.Empty;

            if (conn is MySqlConnection)
            {
                query = string.Format("SELECT RELEASE_LOCK('{0}') As ReleasedLock;", EscapeValue(MySqlClientFactory.Instance, name ?? string.Empty));
            }
            else if (conn is SqlConnection)
            {
                // Like GetLockSQL, the stored procedure's return code is folded into a
                // ReleasedLock column of 1 for non-negative results and 0 otherwise.
                query = string.Format(@"DECLARE @Result int
EXEC @Result = sp_releaseapplock '{0}', 'Session'
SELECT (CASE WHEN @Result >= 0 THEN 1 ELSE 0 END) AS ReleasedLock", EscapeValue(SqlClientFactory.Instance, name ?? string.Empty));
            }

            return query;
        }

        /// <summary>
        /// The MySQL branch executes immediately through CreateCommand, so the connection must
        /// already be open. SQL Server connections are left untouched.
        /// </summary>
        public static void Init(DbConnection conn)
        {
            if (conn is MySqlConnection)
            {
                CreateCommand(conn, "SET SQL_BIG_SELECTS=1;", null).ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Only creates the connection and assigns the connection string, without opening it.
        /// </summary>
        public static DbConnection CreateConnection(DbProviderFactory pf, string connstr)
        {
            DbConnection conn = pf.CreateConnection();
            conn.ConnectionString = connstr;
            return conn;
        }

        /// <summary>
        /// Generates an SQL expression that performs a bitwise OR aggregation over a expression.
        /// </summary>
        /// <param name="expr">The expression to perform the aggregation over.</param>
        /// <returns>An SQL expression that performs a bitwise OR aggregation over a expression</returns>
        /// Source: https://blogs.msdn.microsoft.com/sqlcat/2010/11/10/implementing-missing-aggregate-functions-in-windowing-queries-on-sql-server-2005-and-2008/
        public static string CreateBitOrForExpression(string expr)
        {
            // Builds 30 terms, MAX(expr & 1) + MAX(expr & 2) + ... + MAX(expr & 536870912). Each
            // MAX yields that bit's value if any row has the bit set, and summing distinct powers
            // of two equals their OR. For rows 5 and 3 the terms give 1 + 2 + 4 = 7 = 5 | 3. Bits
            // from 30 upward are not covered, and expr is repeated verbatim in every term.
            List<string> params_ = new List<string>();
            int current = 1;

            foreach (int i in Enumerable.Range(0, 30))
            {
                params_.Add(String.Format("MAX({0} & {1})", expr, current));
                // current doubles after each use, so the 30 iterations use 2^0 through 2^29.
                current *= 2;
            }

            return String.Join(" + ", params_);
        }

        // Parses and and convert all instances of the BIT_OR(EXPR) operator to a manual aggregation
        private static string HandleBitOr(string sql)
        {
            string str = "BIT_OR(";
            int start = 0;

            while (true)
            {
                // The search is case-insensitive and starts at start, so later matches are
                // searched for after each rewrite.
                int index1 = sql.IndexOf(str, start, StringComparison.CurrentCultureIgnoreCase);

                if (index1 < 0)
                    break;

                int index2 = -1;
                // depth counts parentheses so that the matching close of BIT_OR( is found even
                // with nested calls. Quotes are not considered here because ConvertForSQLServer
                // has already replaced literals with placeholders.
                int depth = 1;
                for (int i = index1 + str.Length; i < sql.Length; i++)
                {
                    if (sql[i] == '(')
                        depth++;
                    else if (sql[i] == ')' && --depth == 0)
                    {
                        index2 = i;
                        break;
                    }
                }

                // With no matching close parenthesis, the rest of the text is left as it is.
                if (index2 < 0)
                    break;

                string expr = sql.Substring(index1 + str.Length, index2 - index1 - str.Length);

                string A = sql.Substring(0, index1);
                // B begins at the closing parenthesis of the BIT_OR call, and that parenthesis
                // ends up closing the "(" that opens the replacement.
                string B = sql.Substring(index2);

                // SELECT BIT_OR(x) FROM t becomes SELECT (CASE WHEN MAX(x) IS NULL THEN 0 ELSE
                // (MAX(x & 1) + ...) END) FROM t. The CASE returns 0 when the group has no
                // non-null values.
                sql = A + "(" + "CASE WHEN MAX(" + expr + ") IS NULL THEN 0 ELSE (" + DatabaseExtension.CreateBitOrForExpression(expr) + ") END" + B;

                start = index2 + 1;
            }

            return sql;
        }

        /// <summary>
        /// Does SQL Server compatibility conversion for MySQL queries on-the-spot
        /// NOTE: (20-10-2016) Optimized the process to be simpler, by extracting string input
        /// in separate areas, hinting all wrong operators, twisting and finally reintegrating the 
        /// queries for the SP.
        /// </summary>
        /// <param name="sql"></param>
        /// <returns></returns>
        /// 
        public static string ConvertForSQLServer(string sql)
        {
            // Trimming happens even when conversion is switched off, and the later StartsWith
            // checks rely on it.
            sql = sql.Trim();

            if (!AutoConvertForSQLServer)
                return sql;

            string[] inputs;

            // After this call sql holds {0}, {1}, ... in place of every quoted literal, so none of
            // the replacements below can alter text inside a string.
            ExtractQueryInputs(ref sql, out inputs);

            LogUtility.Log(LogLev.AllDebug, "ValvoVexTech.DatabaseExtension.ConvertForSQLServer: Extracted query to convert: " + sql);

            // Add N to input, to make it a unicode string
            inputs = inputs.Select(input => ToUnicodeLiteral(input)).ToArray();

            // Convert named functions to use DBO schema
            sql = Regex.Replace(sql, @"ips_(?<funcname>\w+)\(", "dbo.ips_${funcname}(", RegexOptions.IgnoreCase);

            // Convert operators
            sql = sql.CaseInsensitiveReplace("CURDATE(", "dbo.ips_CURDATE(");
            // DATE_FORMAT( must be rewritten before the FORMAT( rule below, or FORMAT( would match
            // inside it first. The regex above has already prefixed existing ips_ calls with dbo.,
            // and the names inserted here already carry dbo., so they are not prefixed twice.
            sql = sql.CaseInsensitiveReplace("DATE_FORMAT(", "dbo.ips_FORMAT_DATE(");
            sql = sql.CaseInsensitiveReplace("DAYOFMONTH(", "DAY(");
            sql = sql.CaseInsensitiveReplace("TIMESTAMPADD(", "DATEADD(");
            // TIMESTAMPADD/DATEADD and TIMESTAMPDIFF/DATEDIFF take their unit and arguments in the
            // same order, so only the name changes.
            sql = sql.CaseInsensitiveReplace("TIMESTAMPDIFF(", "DATEDIFF(");
            sql = sql.CaseInsensitiveReplace("FORMAT(", "dbo.ips_FORMAT_NUM(");
            sql = sql.CaseInsensitiveReplace("LAST_INSERT_ID()", "@@IDENTITY");
            sql = sql.CaseInsensitiveReplace("LCASE(", "LOWER(");
            sql = sql.CaseInsensitiveReplace("LPAD(", "dbo.ips_LPAD(");
            sql = sql.CaseInsensitiveReplace("SUBSTRING_INDEX(", "dbo.ips_SUBSTRING_INDEX(");
            // Runs after the function renames, so the expression copied into each MAX term already
            // uses the converted names.
            sql = HandleBitOr(sql);
            sql = sql.CaseInsensitiveReplace("TO_DAYS(", "dbo.ips_TO_DAYS(");
            // Only the name and opening parenthesis are replaced, so WEEK(d) becomes
            // DATEPART(week,d) and HOUR(d) becomes DATEPART(hour,d).
            sql = sql.CaseInsensitiveReplace("WEEK(", "DATEPART(week,");
            sql = sql.CaseInsensitiveReplace("HOUR(", "DATEPART(hour,");

            sql = sql.CaseInsensitiveReplace("CURRENT_TIMESTAMP", "GETDATE()");
            sql = sql.CaseInsensitiveReplace(" AS SIGNED)", " AS INTEGER)");

            // Remove MySQL index operators (FORCE INDEX, USE INDEX)
            int useind = sql.IndexOf("USE INDEX");
            // The search is case-sensitive and handles only the first hint. Everything from USE
            // INDEX through the next ")" is cut, so FROM t USE INDEX (ix) WHERE becomes FROM t
            // WHERE.
            if (useind > 0)
            {
                int useind_end = sql.IndexOf(")", useind);
                if (useind_end > 0)
                {
                    sql = sql.Substring(0, useind) + sql.Substring(useind_end + 1);
                }
            }
            int forceind = sql.IndexOf("FORCE INDEX");
            if (forceind > 0)
            {
                int forceind_end = sql.IndexOf(")", forceind);
                if (forceind_end > 0)
                {
                    sql = sql.Substring(0, forceind) + sql.Substring(forceind_end + 1);
                }
            }

            // Only statements that begin exactly with "SELECT " are rewritten, and only the first
            // LIMIT in the text is used.
            if (sql.StartsWith("SELECT ")) // only handle as SELECT TOP (needs to be rethought if UNION's are used)
            {
                int limpos = sql.IndexOf("LIMIT");
                if (limpos > 0)
                {
                    // limpos + 6 skips "LIMIT" and the following space, leaving the count or the
                    // "offset, count" pair.
                    string limcount = sql.Substring(limpos + 6);
                    if (limcount.EndsWith(";"))
                    {
                        limcount = limcount.Substring(0, limcount.Length - 1);
                    }
                    sql = sql.Substring(0, limpos);
                    int comma = limcount.IndexOf(',');
                    // LIMIT 20, 10 becomes OFFSET 20 ROWS FETCH NEXT 10 ROWS ONLY. OFFSET/FETCH
                    // needs an ORDER BY in SQL Server, so ORDER BY (SELECT NULL) is added when
                    // none is present.
                    if (comma >= 0)
                        sql = sql + (sql.IndexOf("ORDER BY", StringComparison.OrdinalIgnoreCase) >= 0 ? "" : "ORDER BY (SELECT NULL) ")
                            + "OFFSET " + limcount.Substring(0, comma).Trim() + " ROWS FETCH NEXT " + limcount.Substring(comma + 1).Trim() + " ROWS ONLY";
                    else
                        sql = "SELECT TOP " + limcount + sql.Substring(6);
                }
            }

            if (sql.StartsWith("DELETE ")) // only handle as DELETE TOP (needs to be rethought if UNION's are used)
            {
                int limpos = sql.IndexOf("LIMIT");
                if (limpos > 0)
                {
                    string limcount = sql.Substring(limpos + 6);
                    if (limcount.EndsWith(";"))
                    {
                        limcount = limcount.Substring(0, limcount.Length - 1);
                    }
                    sql = sql.Substring(0, limpos);
                    // DELETE FROM t WHERE x = 1 LIMIT 5 becomes DELETE TOP(5) FROM t WHERE x = 1
                    // with a trailing space.
                    sql = "DELETE TOP(" + limcount + ")" + sql.Substring(6);
                }
            }

            // http://dev.mysql.com/doc/refman/5.0/en/string-functions.html#function_concat (concat(x, y, ..))
            // http://technet.microsoft.com/en-us/library/hh231515.aspx (+ operator, only works for strings)
            // http://stackoverflow.com/questions/5552219/what-is-the-mysql-equivalent-of-sql-servers-isnull-function (IFNULL -> ISNULL)
            int startConcat = sql.IndexOf("CONCAT(");
            int lastConcatPos = -1;
            while (startConcat != -1)
            {
                startConcat += 7;
                lastConcatPos = -1;
                bool inStr = false;
                // numParams is the parenthesis depth, starting at 1 inside CONCAT(. Commas count
                // as argument separators only at depth 1 outside quotes, and the scan stops at the
                // ")" that brings the depth to 0.
                int numParams = 1;
                int countParams = 0;
                for (int i = startConcat; i < sql.Length; i++)
                {
                    if (!inStr && sql[i] == ')')
                    {
                        numParams--;
                    }
                    if (!inStr && sql[i] == '(')
                    {
                        numParams++;
                    }
                    if (numParams == 0)
                    {
                        lastConcatPos = i;
                        break;
                    }
                    if (!inStr && numParams == 1 && sql[i] == ',')
                    {
                        countParams++;
                    }
                    if (sql[i] == '\'')
                    {
                        inStr = !inStr;
                    }
                }

                // An empty CONCAT() has no argument text and is left unchanged.
                if (lastConcatPos > startConcat)
                {
                    string oldConcat = sql.Substring(startConcat, lastConcatPos - startConcat);
                    // Pads the call to nine arguments. CONCAT(a, b) has one top-level comma, so
                    // seven empty strings are appended, and a call with nine or more arguments
                    // gets no padding.
                    for (int j = countParams; j < 8; j++)
                    {
                        oldConcat += ",''";
                    }
                    sql = sql.Substring(0, startConcat - 7) + "dbo.ips_CONCAT(" + oldConcat + ")" + sql.Substring(lastConcatPos + 1);
                }

                // startConcat + 3 lies past the CONCAT inside the just-inserted dbo.ips_CONCAT(,
                // which starts at startConcat + 1, so the rewritten call is not matched again.
                startConcat = sql.IndexOf("CONCAT", startConcat + 3);
            }

            LogUtility.Log(LogLev.AllDebug, "ValvoVexTech.DatabaseExtension.ConvertForSQLServer: Converted extracted query: " + sql);

            // Puts each extracted literal back into its {n} placeholder in its N'...' form.
            var finalQuery = String.Format(sql, inputs);

            LogUtility.Log(LogLev.AllDebug, "ValvoVexTech.DatabaseExtension.ConvertForSQLServer: Final query: " + finalQuery);

            return finalQuery;
        }

        // Builds an N'...' literal, turning a double-quoted MySQL literal into a single-quoted one
        private static string ToUnicodeLiteral(string input)
        {
            // Single-quoted bodies are kept and only prefixed with N. A double-quoted body has its
            // doubled double quotes undone and its single quotes doubled, so "it's" becomes
            // N'it''s'.
            string body = input.StartsWith("N") ? input.Substring(1) : input;
            if (body.StartsWith("\""))
                body = "'" + body.Substring(1, body.Length - 2).Replace("\"\"", "\"").Replace("'", "''") + "'";
            return "N" + body;
        }

        /// <summary>
        /// Outside a literal, characters are copied to the query text. A quote, or N directly
        /// followed by a quote, starts a literal that is collected whole and replaced by the next
        /// {n} placeholder. For example, a = 'x''y' AND b = N"z" becomes a = {0} AND b = {1} with
        /// inputs 'x''y' and N"z". A literal still open at the end of the text is added to neither
        /// output.
        /// </summary>
        private static void ExtractQueryInputs(ref string Query, out string[] Inputs) {
            var extractedQuery = new StringBuilder(Query.Length);
            var extractedInputs = new List<string>();

            char quoteType = ' ';
            StringBuilder currentQuote = null;

            int placeHolderIndex = 0;
            bool lastChar = false;

            char c;
            char[] QUOTE_CHARS = { '"', '\'' };

            var chars = Query.ToCharArray();
            for (int index = 0; index < chars.Length; index++) {
                c = chars[index];

                // Flag if its the last fragment
                lastChar = (index == chars.Length - 1);

                // If NOT building a quote
                if (currentQuote == null) {
                    if (QUOTE_CHARS.Contains(c)) {
                        quoteType = c; // Set the initial quote delimiter

                        currentQuote = new StringBuilder();
                        currentQuote.Append(c); // Append initial char
                    }
                    else if (c == 'N' && !lastChar && QUOTE_CHARS.Contains(chars[index + 1])) {
                        quoteType = chars[index + 1]; // Use the next char as the quote type

                        currentQuote = new StringBuilder();
                        currentQuote.Append(c); // Append initial char 'N'
                        currentQuote.Append(quoteType); // Append the next char, which is the quoting char

                        index++; // Skip the next char since we handled it
                    }
                    else {
                        extractedQuery.Append(c);
                    }
                }
                else {
                    // MySQL style backslash escape: keep the escaped char inside the literal,
                    // an escaped quote char is written as a doubled quote char
                    if (c == '\\' && !lastChar) {
                        // Inside a literal, a backslash-escaped quote of the same kind is stored
                        // as a doubled quote, so "say \"hi\"" becomes "say ""hi""". Any other
                        // escape pair is kept as written.
                        char next = chars[index + 1];
                        if (next == quoteType) {
                            currentQuote.Append(quoteType);
                            currentQuote.Append(quoteType);
                        }
                        else {
                            currentQuote.Append(c);
                            currentQuote.Append(next);
                        }
                        index++; // Skip next char since it belongs to the escape
                        continue;
                    }

                    currentQuote.Append(c);

                    if (c == quoteType) {
                        // Check if the input has an escape, 2 of the same quote char togegher ( Ex:  "abc""def" = abc_FULL_QUOTE_def )
                        if ( !lastChar && chars[index + 1] == quoteType) {
                            // Append as there is an escape :)
                            currentQuote.Append(c);
                            index++; // Skip next char since its technically a escaped quote char
                        }
                        else {
                            // Replace with {N} so it can be formatted inside the new query
                            extractedQuery.Append($"{{{placeHolderIndex}}}");
                            placeHolderIndex++;
                            extractedInputs.Add(currentQuote.ToString());
                            currentQuote = null;
                        }
                    }
               }
            }

            // Set the out and ref parameters
            Query = extractedQuery.ToString();
            Inputs = extractedInputs.ToArray();
        }

        public static DbCommand CreateCommand(DbProviderFactory pf, DbConnection conn, string sql, Dictionary<string, object> parameters, int commandTimeout)
        {
            if (conn is SqlConnection) {
                sql = DatabaseExtension.ConvertForSQLServer(sql);
            }

            DbCommand cmd = pf.CreateCommand();
            // A timeout of 0 means the default of 3600 seconds, and any other value is used as
            // given.
            cmd.CommandTimeout = commandTimeout == 0 ? 3600 : commandTimeout;
            cmd.Connection = conn;
            cmd.CommandText = sql;
            AddParameters(pf, cmd.Parameters, parameters);
            return cmd;
        }

        public static DbDataAdapter CreateDataAdapter(DbProviderFactory pf, DbConnection conn, string sql, Dictionary<string, object> parameters)
        {
            if (conn is SqlConnection) {
                sql = DatabaseExtension.ConvertForSQLServer(sql);
            }

            DbDataAdapter adapter;
            // The adapter type follows the factory, and the connection is cast to the matching
            // type, so a factory that does not match the connection fails with an
            // InvalidCastException.
            if (pf is SqlClientFactory)
                adapter = new SqlDataAdapter(sql, (SqlConnection)conn);
            else if (pf is MySqlClientFactory)
                adapter = new MySqlDataAdapter(sql, (MySqlConnection)conn);
            else
                throw UnsupportedDatabaseProviderFactoryException(pf);
            adapter.SelectCommand.CommandTimeout = 300;
            AddParameters(pf, adapter.SelectCommand.Parameters, parameters);
            return adapter;
        }

        /// <summary>
        /// Wraps the name in backticks for MySQL and brackets for SQL Server. The name itself is
        /// inserted as given.
        /// </summary>
        public static string EscapeName(DbProviderFactory factory, string name)
        {
            if (factory is MySqlClientFactory)
                return "`" + name + "`";
            if (factory is SqlClientFactory)
                return "[" + name + "]";
            throw UnsupportedDatabaseProviderFactoryException(factory);
        }

        public static string EscapeValue(DbProviderFactory factory, string val)
        {
            // Backslashes are doubled before quotes are escaped. The reverse order would double
            // the backslash just added for each quote. For example, a\b becomes a\\b and it's
            // becomes it\'s, while SQL Server only doubles single quotes.
            if (factory is MySqlClientFactory)
                return val.Replace(@"\", @"\\").Replace("'", @"\'");
            if (factory is SqlClientFactory)
                return val.Replace("'", "''");
            throw UnsupportedDatabaseProviderFactoryException(factory);
        }

        public static string FormatTempTableName(DbProviderFactory factory, string name)
        {
            if (factory is MySqlClientFactory)
                return name;
            // The # prefix matches the names used by CreateTempTableSQL and DropTempTableSQL.
            if (factory is SqlClientFactory)
                return "#" + name;
            throw UnsupportedDatabaseProviderFactoryException(factory);
        }

        public static string FormatParameterName(DbProviderFactory factory, string name)
        {
            if (factory is MySqlClientFactory)
                return "@" + name;
            if (factory is SqlClientFactory)
                return "@" + name;
            throw UnsupportedDatabaseProviderFactoryException(factory);
        }

        /// <summary>
        /// Builds the provider's own parameter class, with the name prefixed by
        /// FormatParameterName.
        /// </summary>
        private static DbParameter CreateParameter(DbProviderFactory factory, string name, object value)
        {
            if (factory is MySqlClientFactory)
                return new MySqlParameter(FormatParameterName(factory, name), value);
            if (factory is SqlClientFactory)
                return new SqlParameter(FormatParameterName(factory, name), value);
            throw UnsupportedDatabaseProviderFactoryException(factory);
        }

        private static void AddParameters(DbProviderFactory factory, DbParameterCollection parameterCollection, Dictionary<string, object> parameters)
        {
            // A null or empty dictionary adds no parameters.
            if (parameters != null && parameters.Count > 0)
                parameterCollection.AddRange(parameters.Select(kvp => CreateParameter(factory, kvp.Key, kvp.Value)).ToArray());
        }

        private static NotSupportedException UnsupportedDatabaseProviderFactoryException(DbProviderFactory factory)
        {
            return new NotSupportedException("Unsupported database provider factory '" + factory.GetType().Name);
        }
    }
}
