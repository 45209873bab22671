/*
 * Wraps one ADO.NET connection that a subclass opens, and runs SQL text against it. The ODBC, SQL
 * Server, PostgreSQL or MySQL command and adapter classes are chosen from the runtime type of that
 * connection. Every query method first passes its SQL and values through PrepSQL, which turns each
 * value into literal text and puts it in place of a {n} placeholder. BuildCmd or a data adapter
 * then runs the finished text. Subclasses must set m_wsconn in Connect before any query, and
 * Dispose closes the connection and clears the field.
 */
using Priveren.Common.Util;
using Npgsql;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.Odbc;
using System.Data.SqlClient;
using System.Text.RegularExpressions;

using MySql.Data.MySqlClient;

namespace Priveren.Common.Database
{
    public abstract class IpsConnection : IDisposable
    {
        /// <summary>
        /// Its concrete type decides the escaping and the command and adapter classes used below.
        /// It is null before Connect and after Dispose.
        /// </summary>
        protected DbConnection m_wsconn = null;

        /// <summary>
        /// Until this assigns m_wsconn, every type check fails, so BuildCmd and GetDataSet throw
        /// SimpleException.
        /// </summary>
        public abstract void Connect();
        public string PrepSQL(string sql, params object[] sqlvalues)
        {
            // Holds the literal text for each value, at the same index as its {n} placeholder.
            string[] realvals = new string[sqlvalues.Length];
            for (int x = 0; x < sqlvalues.Length; x++)
            {
                object val = sqlvalues[x];
                // A null value becomes the bare word NULL. Other values use the invariant culture,
                // so 1.5 stays "1.5" and never becomes "1,5".
                string realval = val == null ? "NULL" : Convert.ToString(val, System.Globalization.CultureInfo.InvariantCulture);
                if (val is string)
                {
                    // Escaping depends on the connection type, and only SQL Server leaves
                    // backslashes as they are. For example, O'Brien becomes 'O''Brien' on every
                    // type.
                    if (m_wsconn is OdbcConnection)
                    {
                        // Backslashes get converted to double backslashes AND single quotes are converted to double single quotes.
                        realval = ((string)val).Replace("\\", "\\\\").Replace("'", "''");
                    }
                    else if (m_wsconn is NpgsqlConnection)
                    {
                        // Backslashes get converted to double backslashes AND single quotes are converted to double single quotes.
                        realval = ((string)val).Replace("\\", "\\\\").Replace("'", "''");
                    }
                    else if (m_wsconn is MySqlConnection)
                    {
                        // Backslashes get converted to double backslashes AND single quotes are converted to double single quotes.
                        realval = ((string)val).Replace("\\", "\\\\").Replace("'", "''");
                    }
                    else if (m_wsconn is SqlConnection)
                    {
                        // Single quotes are converted to double single quotes.
                        realval = ((string)val).Replace("'", "''");
                    }
                    else
                        throw new SimpleException("Invalid database type for WS_FTP");

                    // Quotes are added after escaping, so they are not doubled themselves.
                    realval = "'" + realval + "'";
                }
                else if (val is DateTime)
                {
                    DateTime date = (DateTime)val;
                    // Written as year-month-day hour:minute:second with zero padding. Milliseconds
                    // and DateTimeKind are dropped.
                    realval = "'" + date.Year.ToString() + "-" + date.Month.ToString().PadLeft(2, '0') + "-" + date.Day.ToString().PadLeft(2, '0') +
                        " " + date.Hour.ToString().PadLeft(2, '0') + ":" + date.Minute.ToString().PadLeft(2, '0') + ":" + date.Second.ToString().PadLeft(2, '0') + "'";
                }
                realvals[x] = realval;
            }
            // With no values, placeholders are left in the SQL exactly as written.
            if (realvals.Length == 0)
                return sql;
            return Regex.Replace(sql, @"\{\d+\}", m =>
            {
                int idx;
                // Out-of-range indexes stay literal. The equality check also keeps forms like {01}
                // literal, because 1 prints back as {1}. Digit strings too large for int fail
                // TryParse and stay too. With two values, "{0},{1},{2}" has only its first two
                // replaced.
                if (int.TryParse(m.Value.Substring(1, m.Value.Length - 2), out idx)
                    && idx < realvals.Length
                    && m.Value == "{" + idx.ToString() + "}")
                    return realvals[idx];
                return m.Value;
            });
        }

        public DbCommand BuildCmd(string sql, params object[] sqlvalues)
        {
            sql = PrepSQL(sql, sqlvalues);
            // The command is bound to the existing connection, which must already be open.
            if (m_wsconn is OdbcConnection)
                return new OdbcCommand(sql, (OdbcConnection)m_wsconn);
            else if (m_wsconn is SqlConnection)
                return new SqlCommand(sql, (SqlConnection)m_wsconn);
            else if (m_wsconn is NpgsqlConnection)
                return new NpgsqlCommand(sql, (NpgsqlConnection)m_wsconn);
            else if (m_wsconn is MySqlConnection)
                return new MySqlCommand(sql, (MySqlConnection)m_wsconn);
            else
                throw new SimpleException("Invalid database type for WS_FTP");
        }

        public object ExecuteScalar(string sql, params object[] sqlvalues)
        {
            DbCommand cmd = BuildCmd(sql, sqlvalues);
            return cmd.ExecuteScalar();
        }

        public string ExecuteScalarAsString(string sql, params object[] sqlvalues)
        {
            DbCommand cmd = BuildCmd(sql, sqlvalues);
            object val = cmd.ExecuteScalar();
            // A DBNull result reaches ToString, which also gives an empty string.
            if (val == null)
                return "";
            return val.ToString();
        }

        public long ExecuteScalarAsLong(string sql, params object[] sqlvalues)
        {
            DbCommand cmd = BuildCmd(sql, sqlvalues);
            object val = cmd.ExecuteScalar();
            // Only Int32 and Int64 results are accepted. Null, DBNull, decimal or short results
            // throw.
            if (val is Int32)
                return (int)val;
            if (val is Int64)
                return (long)val;
            throw new SimpleException("Invalid return type for casting to long.");
        }

        public int ExecuteNonQuery(string sql, params object[] sqlvalues)
        {
            DbCommand cmd = BuildCmd(sql, sqlvalues);
            return cmd.ExecuteNonQuery();
        }

        public IDataReader GetReader(string sql, params object[] sqlvalues)
        {
            DbCommand cmd = BuildCmd(sql, sqlvalues);
            // SequentialAccess means callers must read columns left to right. The caller owns the
            // returned reader and must dispose it.
            return cmd.ExecuteReader(CommandBehavior.SequentialAccess);
        }

        public DbReaderAssistant GetAssistedReader(string sql, params object[] sqlvalues)
        {
            DbCommand cmd = BuildCmd(sql, sqlvalues);
            DbDataReader rdr = cmd.ExecuteReader(CommandBehavior.SequentialAccess);
            return new DbReaderAssistant(rdr);
        }

        public DataSet GetDataSet(string sql, params object[] sqlvalues)
        {
            sql = PrepSQL(sql, sqlvalues);
            DbDataAdapter da = null;
            if (m_wsconn is OdbcConnection)
                da = new OdbcDataAdapter(sql, (OdbcConnection)m_wsconn);
            else if (m_wsconn is SqlConnection)
                da = new SqlDataAdapter(sql, (SqlConnection)m_wsconn);
            else if (m_wsconn is NpgsqlConnection)
                da = new NpgsqlDataAdapter(sql, (NpgsqlConnection)m_wsconn);
            else if (m_wsconn is MySqlConnection)
                da = new MySqlDataAdapter(sql, (MySqlConnection)m_wsconn);
            else
                throw new SimpleException("Invalid database type for WS_FTP");
            DataSet ds = new DataSet();
            // Fill runs the query and loads every result set into tables of the new DataSet.
            da.Fill(ds);
            return ds;
        }

        public List<int> GetListOfInt(string sql, params object[] sqlvalues)
        {
            List<int> retval = new List<int>();
            using (IDataReader rdr = GetReader(sql, sqlvalues))
            {
                while (rdr.Read())
                    retval.Add(rdr.GetInt32(0));
            }
            return retval;
        }

        public List<string> GetListOfString(string sql, params object[] sqlvalues)
        {
            List<string> retval = new List<string>();
            using (IDataReader rdr = GetReader(sql, sqlvalues))
            {
                while (rdr.Read())
                {
                    object val = rdr.GetValue(0);
                    // Null rows are skipped, so the list can be shorter than the row count.
                    if (val != null && val != DBNull.Value)
                        retval.Add(val.ToString());
                }
            }
            return retval;
        }

        public string ListDelimited(string sql, string delim, params object[] sqlvalues)
        {
            List<string> list = GetListOfString(sql, sqlvalues);
            // A null delimiter falls back to a comma, while an empty one joins values with nothing
            // between them.
            string separator = delim ?? ",";
            string ret = string.Empty;
            foreach (string x in list)
                ret += x + separator;
            // Cuts the trailing separator. Rows a and b with "; " give "a; b; ", which becomes "a;
            // b". No rows gives an empty string.
            if (ret.Length > 0)
                ret = ret.Substring(0, ret.Length - separator.Length);
            return ret;
        }

        // By default, queries return only the first row in the result.
        // If you want only the last row, use "ORDER BY column DESC" in your sql.
        // The returned dictionary is of column/value pairs. It will contain NO keys if there are no results.
        // The dictionary must be checked for the desired key/value pair.
        // A NULL or DBNULL value is dropped from the dictionary.
        public IpsDictionary<string, string> GetDict(string sql, params object[] sqlvalues)
        {
            IpsDictionary<string, string> dict = new IpsDictionary<string, string>(null);
            using (IDataReader rdr = GetReader(sql, sqlvalues))
            {
                // Only the first row is read. If two columns share a name, the later value
                // overwrites the earlier one.
                if (rdr.Read())
                    for (int x = 0; x < rdr.FieldCount; x++)
                    {
                        string name = rdr.GetName(x);
                        object val = rdr.GetValue(x);
                        if (val != null && val != DBNull.Value)
                            dict[name] = val.ToString();
                    }
            }
            return dict;
        }

        public virtual void Dispose()
        {
            // A second call finds null and does nothing. Subclasses can override this to release
            // more.
            if (m_wsconn != null)
            {
                m_wsconn.Close();
                m_wsconn = null;
            }
        }
    }
}
