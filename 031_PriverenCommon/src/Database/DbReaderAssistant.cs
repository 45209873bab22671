/*
 * Wraps a data reader and reads named columns of the current row as typed values, returning a
 * caller-supplied default when the value is null or DBNull. Read must have returned true before
 * any getter is used. Dispose closes the reader.
 */
using System;
using System.Data.Common;

namespace Priveren.Common.Database
{
    public class DbReaderAssistant : IDisposable
    {
        private DbDataReader m_reader;

        public DbReaderAssistant(DbDataReader rdr)
        {
            m_reader = rdr;
        }
        public bool Read() { return m_reader.Read(); }
        public string GetString(string name) { return GetString(name, null); }
        /// <summary>
        /// Values that are not strings are converted with ToString, so an int column holding 42
        /// yields "42". The one-argument overload uses null as the default.
        /// </summary>
        public string GetString(string name, string defaultval)
        {
            object val = m_reader[name];
            if (val == null)
                return defaultval;
            if (val is DBNull)
                return defaultval;
            if (!(val is string))
                return val.ToString();
            return (string)val;
        }
        /// <summary>
        /// Only DateTime values are accepted. Any other non-null type throws SimpleException
        /// instead of being converted.
        /// </summary>
        public DateTime GetDate(string name, DateTime defaultval)
        {
            object val = m_reader[name];
            if (val == null)
                return defaultval;
            if (val is DBNull)
                return defaultval;
            if (!(val is DateTime))
                throw new Util.SimpleException("Invalid data type cast.");
            return (DateTime)val;
        }
        /// <summary>
        /// Booleans map to 0 for false and 1 for true. Any other type, such as long or decimal,
        /// throws even when the value would fit in an int.
        /// </summary>
        public int GetInt(string name, int defaultval)
        {
            object val = m_reader[name];
            if (val == null)
                return defaultval;
            if (val is DBNull)
                return defaultval;
            if (val is bool)
                return ((bool)val) == false ? 0 : 1;
            if (!(val is int))
                throw new Util.SimpleException("Invalid data type cast.");
            return (int)val;
        }
        /// <summary>
        /// A float is widened to double. Integer and decimal columns throw rather than being
        /// converted.
        /// </summary>
        public double GetDouble(string name, double defaultval)
        {
            object val = m_reader[name];
            if (val == null)
                return defaultval;
            if (val is DBNull)
                return defaultval;
            if (!(val is double) && !(val is float))
                throw new Util.SimpleException("Invalid data type cast.");
            if (val is float)
                return (float)val;
            return (double)val;
        }
        /// <summary>
        /// Nulling the field after Close makes a second Dispose do nothing.
        /// </summary>
        public virtual void Dispose()
        {
            if (m_reader != null)
            {
                m_reader.Close();
                m_reader = null;
            }
        }
    }
}
