/*
 * Abstract base for cursor-style recordsets: it keeps the query text, and subclasses set the BOF
 * and EOF flags and the current-row Fields while moving. The name indexer forwards to Fields.
 * Dispose runs CleanUp at most once.
 */
using System;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;

namespace ValvoVex.DMZ.Core.Data
{
  public abstract class BaseRecordSet : IRecordset, IDisposable
  {
    private bool disposedValue;
    protected BaseRecordSet(string Query)
    {
      this.Query = Query;
    }

    public abstract int RecordCount { get; }

    public abstract bool HasRecordCount { get; }

    public abstract void MoveFirst();
    public abstract void MoveLast();
    public abstract void MoveNext();
    public abstract void MovePrevious();

    /// <summary>
    /// Returns null while Fields has not been set, for example before any row has been loaded.
    /// </summary>
    public DataField this[string FieldName] => Fields?[FieldName];

    public string Query { get; }
    public bool BOF { get; protected set; }
    public bool EOF { get; protected set; }
    public IDataFieldCollection Fields { get; protected set; }

    public virtual void CleanUp() { }

    #region Dispose Pattern
    protected virtual void Dispose(bool disposing)
    {
      // This guard makes repeated Dispose calls run CleanUp only the first time.
      if (!disposedValue)
      {
        if (disposing)
        {
          CleanUp();
        }

        disposedValue = true;
      }
    }

    // This code added to correctly implement the disposable pattern.
    public void Dispose()
    {
      // Do not change this code. Put cleanup code in Dispose(bool disposing) above.
      Dispose(true);
    }
    #endregion
  }
}
