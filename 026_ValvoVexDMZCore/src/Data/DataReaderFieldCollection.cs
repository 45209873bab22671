/*
 * Exposes the current row of a live IDataReader as DataField values. Nothing is copied, so every
 * lookup reads whatever row the reader is on at that moment, not the row it was on when the
 * collection was created.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace ValvoVex.DMZ.Core.Data
{
  public class DataReaderFieldCollection : IDataFieldCollection
  {
    private readonly IDataReader _datareader;

    internal DataReaderFieldCollection(IDataReader DataReader)
    {
      _datareader = DataReader;
    }

    public DataField this[string FieldName] => new DataField(FieldName, _datareader[FieldName]);

    public DataField this[int index] => new DataField(_datareader.GetName(index), _datareader.GetValue(index));

    public int Count => _datareader.FieldCount;

    public bool HasField(string FieldName)
    {
      // Exact, case-sensitive string.Equals over the reader's column names; returns false when
      // there are no columns.
      return Enumerable.Range(0, Count).Any(i => string.Equals(FieldName, _datareader.GetName(i)));
    }

    /// <summary>
    /// Each step builds a new DataField by column index from 0 up to FieldCount.
    /// </summary>
    public IEnumerator<DataField> GetEnumerator()
    {
      for (int i = 0; i < Count; i++)
      {
        yield return this[i];
      }
    }

    IEnumerator IEnumerable.GetEnumerator()
    {
      return GetEnumerator();
    }  
  }
}
