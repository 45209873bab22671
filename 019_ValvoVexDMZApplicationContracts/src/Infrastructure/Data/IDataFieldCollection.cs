/*
 * Read-only list of DataField values that can also look fields up by name, with HasField to test
 * for a name first.
 */
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.Infrastructure.Data
{
    public interface IDataFieldCollection
        : IReadOnlyList<DataField>
    {
        DataField this[string FieldName] { get; }

        bool HasField(string FieldName);
    }
}
