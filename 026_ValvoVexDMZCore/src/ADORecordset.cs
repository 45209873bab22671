using System;
using System.Data;
using System.Data.SqlClient;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// ADORecordset is an implementation of the IRecordset interface that is used
    /// internally within various ValvoVexTech types to assist with retrieval and
    /// evaluation of data read from the configured database.
    /// </summary>
    public class ADORecordset : IRecordset, IDisposable
    {
        /// <summary>
        /// For use only by PowerBuilder ADO.Net wrappers.
        /// Wraps around m_conn
        /// </summary>
        public System.Object CursorLocation;
        /// <summary>
        /// For use only by PowerBuilder ADO.Net wrappers.
        /// Enables a pseudo PB ADO.Net connection to be deferenced from the ADO.Net recordset
        /// </summary>
        public System.Object ActiveConnection;
        /// <summary>
        /// Data reader for the current data set being traversed by the recordset.
        /// Access to this property is provided only because it is used by several .Net
        /// components internal to the ValvoVex.DMZ.Component assembly.  It is sensitive to
        /// how the recordset was opened (as to whether it was to be cached in a dataset
        /// or accessed directly in a forward-only manner).
        /// </summary>
        public IDataReader DR;
        /// <summary>
        /// The dataset into which the data has been read, if the data was to be cached
        /// into a dataset.
        /// </summary>
        public DataSet DS;
        /// <summary>
        /// The server-side DataTable into which the queried data has been cached (if
        /// the user has opted for this).
        /// </summary>
        public DataTable DT;

        /// <summary>
        /// Set by Dispose so that CleanUp runs at most once through it.
        /// </summary>
        private bool m_is_disposed = false;

        /// <summary>
        /// Internal flag indicating whether there is a RecordCount that
        /// is valid for this instance of ADORecordset.
        /// </summary>
        protected bool m_RecordCountValid = false;
        /// <summary>
        /// Internal variable containing the actual record count, if valid
        /// </summary>
        protected int m_RecordCount = 0;
        /// <summary>
        /// Internal variable containing the current DataSet row that is pointed to
        /// or BOF/EOF and a datatable was used as backing store.
        /// </summary>
        protected int m_CurrentDSRecord = 0;
        /// <summary>
        /// Internal variable containing the current DataRow
        /// </summary>
        protected DataRow m_DTRow;
        private DbConn m_conn;
        /// <summary>
        /// Internal variable containing the current ADOFields collection
        /// </summary>
        private ADOFields m_Fields;

        /// <summary>
        /// Returns an ADOFields object which represents the column values
        /// from the data read by this recordset.
        /// </summary>
        public IDataFieldCollection Fields
        {
            get
            {
                return m_Fields;
            }
        }

        /// <summary>
        /// Provides access to an ADOField instance which represents this recordset's
        /// view of the database value for the field named in the FieldName argument.
        /// This is the same as calling Fields[FieldName]
        /// </summary>
        /// <param name="FieldName"></param>
        /// <returns></returns>
        public DataField this[string FieldName]
        {
            get
            {
                return Fields[FieldName];
            }
        }



        /// <summary>
        /// Query is a property that returns the query text used to open
        /// the present recordset.  If the recordset was not opened using a
        /// query, then an empty string value is returned.
        /// </summary>
        public string Query { get; private set; } = string.Empty;

        /// <summary>
        /// Returns the record count for the recordset.  Use only if
        /// HasRecordCount returns true.
        /// </summary>
        public int RecordCount
        {
            get
            {
                // In table mode the count is the DataTable's row count. In reader mode it is the
                // number of rows read, valid only once the end was reached or the result was
                // empty.
                if (m_RecordCountValid)
                {
                    //if we have fetched ahead SQL code, the record count is in one pass data only.
                    if (DT != null)
                    {
                        return DT.Rows.Count;
                    }

                    return m_RecordCount;
                }
                else
                {
                    throw new Exception("ValvoVexTech.ADORecordset.RecordCount not valid in this context!");

                }
            }

        }

        /// <summary>
        /// Accessor indicates whether a record count is available.  While data readers
        /// can be opened which do not have a valid record count, other uses of this
        /// class can cache the values to do the record counting back in the data reader
        /// opening step (i.e. specify EarlyRecordCount as true in the Open call).  For
        /// example, reading a single value from a query, the record count should always
        /// be known.
        /// </summary>
        public bool HasRecordCount
        {
            get
            { return m_RecordCountValid; }
        }



        /// <summary>
        /// Returns true if the recordset is EOF, or, if the was empty on opening,
        /// so as to indicate there is no data anchored by the recordset.
        /// </summary>
        public bool EOF { get; private set; } = true;

        /// <summary>
        /// Returns true if the recordset is at BOF, or, if the was empty on opening,
        /// so as to indicate there is no data anchored by the recordset.
        /// </summary>
        public bool BOF { get; private set; } = true;

        /// <summary>
        /// When true, the data reader is closed as soon as the end of the
        /// result set has been reached.
        /// </summary>
        public bool AutoClose = true;

        /// <summary>
        /// Open cause the internal DataReader to open the indicated query,
        /// and provide for evaluation of that data.  Upon completion, the
        /// recordset position will be the first element, or, BOF and EOF
        /// will both be true if no data was available for the result set
        /// of the query evaluation.
        /// </summary>
        /// <param name="MyQuery"></param>
        /// <param name="Reason"></param>
        public void Open(string MyQuery, out string Reason)
        {
            Open(MyQuery, out Reason, false);
        }

        /// <summary>
        /// Open causes the internal DataReader object to open the indicated query,
        /// and provide for evaluation of that data.  Upon completion, the
        /// recordset position will be the first element, or, BOF and EOF
        /// will both be true if no data was available for the result set
        /// of the query evaluation.
        /// </summary>
        /// <param name="MyQuery"></param>
        /// <param name="Reason"></param>
        /// <param name="EarlyRecordCount"></param>
        public void Open(string MyQuery, out string Reason, bool EarlyRecordCount)
        {
            // Reason starts empty and is replaced by whatever the read call sets.
            Reason = string.Empty;
            Query = MyQuery;

            bool retry;
            int retryCount = 0;

            // A deadlock is retried, for three attempts in all, with a pause before the second and
            // before the third.
            do
            {
                retryCount++;
                retry = false;

                try
                {
                    // All state is reset at the start of each attempt, so a retry does not see
                    // data from the failed one.
                    DS = null;
                    DT = null;
                    DR = null;
                    m_DTRow = null;
                    m_RecordCount = 0;
                    m_RecordCountValid = false;
                    if (EarlyRecordCount)
                    {
                        // Table mode knows its count up front, so the flag is set even if the read
                        // fails. RecordCount then gives 0 when there is no table.
                        m_RecordCountValid = true;
                        m_CurrentDSRecord = 0;
                        DS = m_conn.DoRead_DS(MyQuery, null, out Reason);
                        if (DS != null)
                        {
                            // need to ensure at least one table is in the dataset.
                            if (DS.Tables.Count > 0)
                            {
                                DT = DS.Tables[0];
                                // get the record count from the table size.
                                if (DT.Rows.Count > 0)
                                {
                                    // The first row becomes current, and both BOF and EOF are
                                    // false.
                                    m_DTRow = DT.Rows[m_CurrentDSRecord];
                                    m_Fields = new ADOFields(ref DT, ref m_DTRow);
                                    BOF = false;
                                    EOF = false;
                                }
                                else
                                {
                                    BOF = true;
                                    EOF = true;
                                }
                            }
                            else
                            {
                                BOF = true;
                                EOF = true;
                            }
                        }
                        else
                        {
                            BOF = true;
                            EOF = true;
                        }
                    }
                    else
                    {
                        DR = m_conn.DoRead_DR(MyQuery, null, out Reason, 0);
                        // check for failure.
                        if (DR != null)
                        {
                            m_Fields = new ADOFields(ref DR);
                            // Reading one row here leaves the reader on the first record.
                            if (DR.Read())
                            {
                                m_RecordCount += 1;
                                // In reader mode BOF stays true on the first row, and MoveNext
                                // never clears it.
                                BOF = true;
                                EOF = false;
                            }
                            else
                            {
                                // An empty result is complete, so the count of 0 is known.
                                if (AutoClose)
                                {
                                    DR.Close();
                                }

                                BOF = true;
                                EOF = true;
                                m_RecordCount = 0;
                                m_RecordCountValid = true;
                            }
                        }
                        // if failure.. we have a zero-record recordset!
                        else
                        {
                            // A null reader is treated as an empty result with a known count of
                            // zero.
                            BOF = true;
                            EOF = true;
                            m_RecordCount = 0;
                            m_RecordCountValid = true;
                        }
                    }
                }
                catch (SqlException se)
                {
                    // retryCount is 1 on the first attempt, so only attempts 1 and 2 may retry.
                    if (DbConn.IsSqlDeadlockException(se) && retryCount < 3)
                    {
                        try
                        {
                            // The reader is closed before the next attempt replaces DR. Errors
                            // while closing are ignored so that the original exception is the one
                            // handled.
                            if (DR != null && !(DR.IsClosed))
                            {
                                DR.Close();
                            }
                        }
                        catch (Exception)
                        {
                        }

                        DbConn.PauseBeforeDatabaseRetry();
                        retry = true;
                    }
                    else
                    {
                        try
                        {
                            if (DR != null && !(DR.IsClosed))
                            {
                                DR.Close();
                            }
                        }
                        catch (Exception)
                        {
                        }

                        throw se;
                    }
                }
                catch (Exception e)
                {
                    // This general handler must follow the SqlException one, because C# rejects a
                    // broader catch placed first.
                    try
                    {
                        if (DR != null && !(DR.IsClosed))
                        {
                            DR.Close();
                        }
                    }
                    catch (Exception)
                    {
                    }

                    throw e;
                }
            }
            while (retry);
        }

        /// <summary>
        /// MoveFirst is used to move the position of the recordset.  In a Open call with method set to
        /// the default (server-side DataSet caching), this would be the position of the first record.
        /// In an Open call with the read to a data reader version being invoked, it is illegal to use
        /// this call.
        /// </summary>
        public void MoveFirst()
        {
            // Open sets this flag up front only in table mode. Reader mode sets it once the reader
            // is exhausted or empty.
            if (m_RecordCountValid)
            {
                // An empty table leaves the position and flags unchanged.
                if (DT.Rows.Count > 0)
                {
                    m_CurrentDSRecord = 0;
                    m_DTRow = DT.Rows[m_CurrentDSRecord];
                    m_Fields.ChangeDTRow(ref m_DTRow);
                    EOF = false;
                    BOF = false;
                }
            }
            else
            {
                throw new Exception("ValvoVexTech.ADORecordset.MoveFirst not valid in this context!");
            }
        }

        /// <summary>
        /// MoveNext is used to move the position of the recordset to the next element of the
        /// result set for the query.  If, after this movement, the position is beyond the last
        /// element of the recordset, the EOF flag is set to true.  If already EOF and this
        /// method is invoked, then a runtime error will occur, as the recordset has no next
        /// record.
        /// </summary>
        public void MoveNext()
        {
            int retryCount = 0;

            bool retry;
            do
            {
                retryCount++;
                retry = false;
                try
                {
                    // The reader takes precedence, and the table is used only when DR is null.
                    if (DR != null)
                    {
                        // Reading past the end sets EOF and fixes the count. With AutoClose, a
                        // further MoveNext reads a closed reader and throws.
                        if (DR.Read())
                        {
                            m_RecordCount += 1;
                            EOF = false;
                        }
                        else
                        {
                            EOF = true;
                            if (AutoClose)
                            {
                                DR.Close();
                            }

                            m_RecordCountValid = true;
                        }

                    }
                    else if (m_CurrentDSRecord < DT.Rows.Count - 1)
                    {
                        // The position advances only while a later row exists. On the last row EOF
                        // is set and the index stays put.
                        m_CurrentDSRecord++;
                        m_DTRow = DT.Rows[m_CurrentDSRecord];
                        m_Fields.ChangeDTRow(ref m_DTRow);
                        EOF = false;
                        BOF = false;
                    }
                    else
                    {
                        EOF = true;
                    }
                }
                catch (SqlException se)
                {
                    // A deadlock repeats the same Read, up to three attempts in all, as in Open.
                    if (DbConn.IsSqlDeadlockException(se) && retryCount < 3)
                    {
                        DbConn.PauseBeforeDatabaseRetry();
                        retry = true;
                    }
                    else
                    {
                        throw se;
                    }
                }
                catch (Exception e)
                {
                    throw e;
                }
            }
            while (retry);
        }

        /// <summary>
        /// MovePrevious is used to move the position of the recordset to the previous element of the
        /// result set for the query.  If, after this movement, the position is before the first
        /// element of the recordset, the BOF flag is set to true.  If already BOF and this
        /// method is invoked, then the behavior is similar to MoveFirst.
        /// </summary>
        public void MovePrevious()
        {
            if (m_RecordCountValid)
            {
                // On the first row only BOF is set, and the current row does not change.
                if (m_CurrentDSRecord > 0)
                {
                    m_CurrentDSRecord--;
                    m_DTRow = DT.Rows[m_CurrentDSRecord];
                    m_Fields.ChangeDTRow(ref m_DTRow);
                    EOF = false;
                }
                else
                {
                    BOF = true;
                }
            }
            else
            {
                throw new Exception("ValvoVexTech.ADORecordset.MovePrevious not valid in this context!");
            }
        }

        /// <summary>
        /// MoveLast is used to move the position of the recordset.  In a Open call with method set to
        /// the default (server-side DataSet caching), this would be the position of the last record.
        /// In an Open call with the read to a data reader version being invoked, it is illegal to use
        /// this call.
        /// </summary>
        public void MoveLast()
        {
            if (m_RecordCountValid)
            {
                if (DT.Rows.Count > 0)
                {
                    m_CurrentDSRecord = DT.Rows.Count - 1;
                    m_DTRow = DT.Rows[m_CurrentDSRecord];
                    m_Fields.ChangeDTRow(ref m_DTRow);
                    EOF = false;
                    BOF = false;
                }
            }
            else
            {
                throw new Exception("ValvoVexTech.ADORecordset.MoveLast not valid in this context!");
            }
        }

        /// <summary>
        /// In the event that the query performed resulted in multiple result sets being returned,
        /// this method can be used to move the position of the recordset to the first element in
        /// each result set.
        /// </summary>
        /// <returns>Returns true in the event that another result set was available, else false.</returns>
        public bool MoveNextResultSet()
        {
            // This requires a reader; DR is null in table mode.
            bool b = !DR.IsClosed && DR.NextResult();
            m_RecordCount = 0;
            // The count is reset for the new result and stays valid only if that result turns out
            // empty.
            m_RecordCountValid = true;
            BOF = false;
            EOF = false;
            if (!b) return false;
            if (DR.Read())
            {
                m_RecordCount += 1;
                // More rows may follow, so the count is not yet known.
                m_RecordCountValid = false;
                BOF = true;
            }
            else
            {
                if (AutoClose)
                {
                    DR.Close();
                }

                BOF = true;
                EOF = true;
            }

            return true;
        }

        /// <summary>
        /// Constructor.  This method will require that an open ValvoVexTech.MySQL object instance be
        /// passed in to provide the database access component from which to query and
        /// retrieve the data managed by the recordset being constructed.
        /// </summary>
        /// <param name="EstablishedConn"></param>
        public ADORecordset(DbConn EstablishedConn)
        {
            m_conn = EstablishedConn;
            // The constructor throws here, so no instance with a null connection is ever returned.
            if (m_conn == null)
            {
                throw new Exception("ValvoVexTech.ADORecordSet Initialization Error: Referenced ValvoVexTech.MySQL object is null!");
            }
        }
        /// <summary>
        /// CleanUp is used on connections generated by ValvoVexTech.MySQL.DoRead_DR calls where the
        /// number of results which can be returned by any combination of WHERE conditions cannot
        /// be bounded.  Although dot-Net should perform garbage collection of such readers,
        /// and invokes close when such are collected, there is no guarantee when or how often such
        /// collection will occur.  Accordingly, there are cases in which such non-deterministic
        /// dropping of database connections should not be utilized, whereas the CleanUp method
        /// will ensure deterministic drop of the reader.
        /// </summary>
        public void CleanUp()
        {
            if (DR != null)
            {
                // DR is cleared so that later CleanUp or Dispose calls do nothing.
                DR.Close();
                DR = null;
            }
        }

        /// <summary>
        /// Dispose implementation to avoid stray database handles.
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            if (!m_is_disposed)
            {
                CleanUp();
            }
            m_is_disposed = true;
        }

        public void Dispose()
        {
            Dispose(true);
            // Cleanup is done, so the finalizer does not need to run.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Destructor.  This just invokes CleanUp.
        /// </summary>
        ~ADORecordset()
        {
            // This runs only if Dispose was not called.
            Dispose(false);
        }
    }
}
