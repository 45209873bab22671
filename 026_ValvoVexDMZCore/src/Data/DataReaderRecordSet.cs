/*
 * Forward-only recordset over an IDataReader. The constructor reads the first row at once, so EOF
 * is known before the caller moves. MoveNext reads one more row and counts it. The total count
 * becomes readable only after EOF. Backward moves throw. With AutoClose, the reader closes as soon
 * as Read returns false; otherwise it stays open until CleanUp closes it.
 */
using System;
using System.Data;

namespace ValvoVex.DMZ.Core.Data
{
  public class DataReaderRecordSet : BaseRecordSet
  {
    private IDataReader _datareader;
    private int _recordCount;
    private readonly bool _autoClose;

    internal DataReaderRecordSet(string Query, IDataReader DataReader, bool AutoClose)
      : base(Query)
    {
      _datareader = DataReader;
      _autoClose = AutoClose;
      if (_datareader != null)
      {
        BOF = true;
        // An empty result gives Read false here, so BOF and EOF are both true, the count stays 0
        // and Fields stays null.
        EOF = !ReadNext();
      }
      else
      {
        BOF = true;
        EOF = true;
      }
    }

    public override int RecordCount
    {
      get
      {
        // The count is final only at the end. For example, 3 rows read and a fourth Read returning
        // false gives RecordCount 3.
        if (EOF)
          return _recordCount;
        throw new ApplicationException("RecordCount cannot be accessed until EOF is reached.");
      }
    }

    public override bool HasRecordCount => EOF;

    public override void CleanUp()
    {
      if (_datareader != null)
      {
        _datareader.Close();
        _datareader = null;
      }
    }

    public override void MoveFirst()
    {
      throw new NotSupportedException("This recordset is forward-only.");
    }

    public override void MoveLast()
    {
      throw new NotSupportedException("This recordset is forward-only.");
    }

    public override void MoveNext()
    {
      if (!EOF)
      {
        BOF = false;
        EOF = !ReadNext();
      }
    }

    public override void MovePrevious()
    {
      throw new NotSupportedException("This recordset is forward-only.");
    }

    private bool ReadNext()
    {
      // Read is passed to DbConn.ExecuteSqlActionWithRetry, and its boolean result decides the
      // step. Earlier Fields instances wrap the same reader, so they also show the new row.
      if (DbConn.ExecuteSqlActionWithRetry(_datareader.Read))
      {
        _recordCount++;
        Fields = new DataReaderFieldCollection(_datareader);
        return true;
      }

      // Without AutoClose the reader stays open after the last row, and Dispose closes it through
      // CleanUp.
      if (_autoClose)
        _datareader.Close();
      return false;
    }
  }
}
