/*
 * Presents one DataRow as DataField values, taking column names from its DataTable. A lookup by
 * name reads the row directly. A lookup by index pairs the column's name with the row's value.
 * Each instance stays bound to the row it was built with.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace ValvoVex.DMZ.Core.Data
{
  public class DataTableFieldCollection : IDataFieldCollection
  {
    private readonly DataTable _datatable;
    private readonly DataRow _datarow;

    internal DataTableFieldCollection(DataTable DataTable, DataRow DataRow)
    {
      _datatable = DataTable;
      _datarow = DataRow;
    }

    public DataField this[string FieldName] => new DataField(FieldName, _datarow[FieldName]);

    public DataField this[int index] => new DataField(_datatable.Columns[index].ColumnName, _datarow[index]);

    public int Count => _datatable.Columns.Count;

    /// <summary>
    /// Exact, case-sensitive match on ColumnName.
    /// </summary>
    public bool HasField(string FieldName)
    {
      return Enumerable.Range(0, Count).Any(i => string.Equals(FieldName, _datatable.Columns[i].ColumnName));
    }

    /// <summary>
    /// Yields one new DataField per column, in column order.
    /// </summary>
    public IEnumerator<DataField> GetEnumerator()
    {
      for (int i = 0; i < Count; i++)
      {
        yield return this[i];
      }
    }

    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
    {
      return GetEnumerator();
    }
  }
}
