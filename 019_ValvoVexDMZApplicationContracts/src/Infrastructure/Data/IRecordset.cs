/*
 * Cursor-style access to a query's rows: BOF and EOF mark the ends, the Move methods step through
 * rows, and fields are read by name. HasRecordCount tells whether RecordCount is known. The type
 * is IDisposable and also offers CleanUp.
 */
using System;

namespace ValvoVex.DMZ.Application.Contracts.Infrastructure.Data
{
    public interface IRecordset : IDisposable
    {
        string Query { get; }

        bool BOF { get; }

        bool EOF { get; }

        int RecordCount { get; }

        bool HasRecordCount { get; }

        IDataFieldCollection Fields { get; }

        DataField this[string FieldName] { get; }

        void MoveFirst();

        void MoveNext();

        void MovePrevious();

        void MoveLast();

        void CleanUp();
    }
}
