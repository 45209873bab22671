/*
 * Declares a per-organization contract for listing the table columns that hold encrypted fields
 * and for counting those fields through a given data connection, with optional cancellation.
 */
using System.Threading;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using System.Collections.Generic;

namespace ValvoVex.DMZ.KeyManagementService.Common
{
    public interface IEncryptedDatabaseFieldsService
    {
        IEnumerable<EncryptedDatabaseFieldTableColumn> GetEncryptedDatabaseFields(int orgId);
        int CountEncryptedDatabaseFields(int orgId, IDataConnection dataConnection, CancellationToken? cancelToken);
    }
}
