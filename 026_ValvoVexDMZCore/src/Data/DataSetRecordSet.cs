/*
 * Presents the first table of a DataSet as a cursor-style record set. The move methods only change
 * a row index, and GetCurrentRow then rebuilds Fields and the BOF/EOF flags from that index.
 */
using System.Data;

namespace ValvoVex.DMZ.Core.Data
{
  public class DataSetRecordSet : BaseRecordSet
  {
    private readonly DataTable _datatable;
    private int _currentRowIdx;

    internal DataSetRecordSet(string Query, DataSet DataSet)
      : base(Query)
    {
      // A null DataSet or one with no tables gives an empty record set, with both BOF and EOF true
      // and Fields never assigned.
      if (DataSet?.Tables.Count > 0)
      {
        _datatable = DataSet.Tables[0];
        if (_datatable.Rows.Count > 0)
        {
          _currentRowIdx = 0;
          GetCurrentRow();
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

    public override int RecordCount => _datatable?.Rows.Count ?? 0;

    public override bool HasRecordCount => true;

    public override void MoveFirst()
    {
      _currentRowIdx = 0;
      GetCurrentRow();
    }

    public override void MoveLast()
    {
      _currentRowIdx = _datatable?.Rows.Count - 1 ?? 0;
      GetCurrentRow();
    }

    public override void MoveNext()
    {
      // With three rows, index 2 fails 2 < 2, so EOF is set while Fields stays on the last row.
      if (_currentRowIdx < _datatable?.Rows.Count - 1)
      {
        _currentRowIdx++;
        GetCurrentRow();
      }
      else
      {
        EOF = true;
      }
    }

    public override void MovePrevious()
    {
      // At the first row the index stays 0, and GetCurrentRow reasserts BOF.
      if (_currentRowIdx > 0)
        _currentRowIdx--;
      GetCurrentRow();
    }

    private void GetCurrentRow()
    {
      // A null or empty table leaves Fields and the flags untouched.
      if (_datatable?.Rows.Count > 0)
      {
        var row = _datatable.Rows[_currentRowIdx];
        Fields = new DataTableFieldCollection(_datatable, row);
        BOF = (_currentRowIdx == 0);
        EOF = false;
      }
    }
  }
}
