/*
 * Lists the table columns that hold encrypted values and counts how many of them are non-empty.
 * The system-org list and the per-org list are given to the service, which flattens each table
 * into one entry per encrypted column. Org 0 gets the system-org entries and then the per-org
 * entries, and any other org gets only the per-org entries. The entries are sorted by table and
 * column, and CountEncryptedDatabaseFields runs one COUNT query per entry and adds up the results.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading;

using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Data;

namespace ValvoVex.DMZ.KeyManagementService.Common
{
    public static class EncryptedDatabaseFields
    {
        /// <summary>
        /// Entries from these tables are produced only for org 0, and they are counted across the
        /// whole table with no InstID filter.
        /// </summary>
        public static readonly List<EncryptedDatabaseFieldTable> SystemOrgFields = new List<EncryptedDatabaseFieldTable>{
            new EncryptedDatabaseFieldTable
            {
                // Tables that set no TimestampColumn, such as the workflow history entry below,
                // leave it null.
                TableName = SqlTable.SAVED_SETTINGS,
                IdColumns = new [] {"ID" },
                TimestampColumn = "UploadStamp",
                EncryptedColumns = new [] { "UploadComment" }
            },
            new EncryptedDatabaseFieldTable
            {
                TableName = SqlTable.WORKFLOW_HISTORY,
                IdColumns = new [] {"FileID", "XferID" },
                EncryptedColumns = new [] { "Comment", "State" }
            }
        };

        /// <summary>
        /// Entries from these tables are produced for every orgId and marked EncryptedByOrg, so
        /// counting limits them to rows whose InstID matches the org.
        /// </summary>
        public static readonly List<EncryptedDatabaseFieldTable> ByOrgFields = new List<EncryptedDatabaseFieldTable>{
            new EncryptedDatabaseFieldTable
            {
                TableName = SqlTable.AUTOMATION,
                IdColumns = new [] {"ID" },
                EncryptedColumns = new [] { "PrimaryAdminLogin", "PrimaryAdminPassword", "PrimarySecret", "BackupAdminLogin", "BackupAdminPassword", "BackupSecret" }
            },
            new EncryptedDatabaseFieldTable
            {
                TableName = SqlTable.CERTIFICATES,
                IdColumns = new[] {"ID" },
                TimestampColumn = "Timestamp",
                EncryptedColumns = new [] { "CertData" }
            },
            new EncryptedDatabaseFieldTable
            {
                TableName = SqlTable.ENTITLEMENTS,
                IdColumns = new [] { "ID" },
                EncryptedColumns = new [] { "Password" }
            },
            new EncryptedDatabaseFieldTable
            {
                TableName = SqlTable.LPC_STORAGE,
                IdColumns = new [] { "SessionID", "Name" },
                TimestampColumn = "LastTouchedStamp",
                EncryptedColumns = new [] { "Value" }
            },
            new EncryptedDatabaseFieldTable
            {
                TableName = SqlTable.LPC_USER,
                IdColumns = new [] { "Username" },
                TimestampColumn = "CreateStamp",
                EncryptedColumns = new [] { "MFAAuthenticatorSS", "TempPassword" }
            },
            new EncryptedDatabaseFieldTable
            {
                TableName = SqlTable.SETTINGS,
                IdColumns = new [] { "ID" },
                EncryptedColumns = new [] { "GUID" },
            },
            new EncryptedDatabaseFieldTable
            {
                TableName = SqlTable.USED_CODES,
                TimestampColumn = "UsedStamp",
                IdColumns = new [] { "Username", "UsedStamp" },
                EncryptedColumns = new [] { "MFACode" }
            }
        };
    }

    public class EncryptedDatabaseFieldsService : IEncryptedDatabaseFieldsService
    {
        private readonly ILogger _logger;
        /// <summary>
        /// The lists are stored as passed and not copied, so changes the caller later makes to them
        /// show up in later enumerations.
        /// </summary>
        private readonly List<EncryptedDatabaseFieldTable> _systemOrgFields;
        private readonly List<EncryptedDatabaseFieldTable> _byOrgFields;

        public EncryptedDatabaseFieldsService(
            ILogger logger,
            List<EncryptedDatabaseFieldTable> systemOrgFields,
            List<EncryptedDatabaseFieldTable> byOrgFields)
        {
            _logger = logger;
            _systemOrgFields = systemOrgFields;
            _byOrgFields = byOrgFields;
        }

        /// <summary>
        /// Sorting by the text of TableName and then by column name keeps the output order
        /// independent of the order of the lists.
        /// </summary>
        public IEnumerable<EncryptedDatabaseFieldTableColumn> GetEncryptedDatabaseFields(int orgId)
        {
            return GetEncryptedDatabaseFieldsUnsorted(orgId)
                .OrderBy((f => f.TableName.ToString()))
                .ThenBy((f => f.EncryptedColumn));
        }

        /// <summary>
        /// Returns the sum of per-column counts. A failed query or a non-numeric count adds
        /// nothing, and the loop goes on to the next column.
        /// </summary>
        public int CountEncryptedDatabaseFields(
            int orgId,
            IDataConnection dataConnection,
            CancellationToken? cancelToken)
        {
            int fields = 0;

            foreach (var field in GetEncryptedDatabaseFields(orgId))
            {
                // A null token skips this check. Otherwise cancellation throws only between
                // queries, and the counts already summed are discarded.
                cancelToken?.ThrowIfCancellationRequested();

                // The table name comes from the attribute on TableName and passes through the
                // connection's FormatName, as the column name does, before it is put into the SQL
                // text.
                string tableName = field.TableName.GetTableNameAttribute();

                string table = dataConnection.FormatName(tableName),
                    encryptedColumn = dataConnection.FormatName(field.EncryptedColumn);

                // Counts rows where the column is neither NULL nor an empty string.
                string sql = $"SELECT COUNT(*) AS FieldCount FROM {table}"
                    + $" WHERE {encryptedColumn} IS NOT NULL"
                    + $" AND {encryptedColumn} <> ''";

                var dynParams = new Dictionary<string, object>();

                // For org 0, per-org entries count only rows with InstID 0, while system-org
                // entries count every row in their table.
                if (field.EncryptedByOrg)
                {
                    sql += " AND InstID=" + dataConnection.FormatParameterName("InstID");
                    dynParams.Add("InstID", orgId);
                }

                using (var rs = dataConnection.GetRecordset(sql, dynParams, false, out string err))
                {
                    // A null recordset or a result with no row is logged with the error text from
                    // GetRecordset and counts as zero.
                    if (rs != null && !rs.EOF)
                    {
                        // A count that can't be parsed as an int becomes 0.
                        if (!int.TryParse(rs.GetNonNull("FieldCount"), out int count))
                        {
                            count = 0;
                        }

                        _logger.Debug($"{nameof(EncryptedDatabaseFieldsService)}.{nameof(CountEncryptedDatabaseFields)}: counted {count} total non-empty encrypted values in {tableName}.{field.EncryptedColumn}");

                        // return number conversions
                        fields += count;
                    }
                    else
                    {
                        _logger.Error($"{nameof(EncryptedDatabaseFieldsService)}.{nameof(CountEncryptedDatabaseFields)}: encountered an issue quering for encrypted values: {err}");
                    }
                }
            }

            // For example, counts of 3 and 4 from two columns return 7. With no entries, or if
            // every query fails, the result is 0.
            return fields;
        }

        /// <summary>
        /// The entries are yielded lazily, so the lists are read only when the caller enumerates
        /// them. Any orgId other than 0, including a negative one, skips the system-org block. With
        /// the two static lists above, org 0 yields 3 + 13 = 16 entries and any other org yields
        /// 13.
        /// </summary>
        private IEnumerable<EncryptedDatabaseFieldTableColumn> GetEncryptedDatabaseFieldsUnsorted(int orgId)
        {
            if (orgId == 0)
            {
                foreach (var table in _systemOrgFields)
                {
                    foreach (string column in table.EncryptedColumns)
                    {
                        yield return new EncryptedDatabaseFieldTableColumn
                        {
                            TableName = table.TableName,
                            IdColumns = table.IdColumns,
                            TimestampColumn = table.TimestampColumn,
                            EncryptedColumn = column,
                            EncryptedByOrg = false
                        };
                    }
                }
            }

            foreach (var table in _byOrgFields)
            {
                foreach (string column in table.EncryptedColumns)
                {
                    yield return new EncryptedDatabaseFieldTableColumn
                    {
                        TableName = table.TableName,
                        IdColumns = table.IdColumns,
                        TimestampColumn = table.TimestampColumn,
                        EncryptedColumn = column,
                        EncryptedByOrg = true
                    };
                }
            }
        }
    }

    /// <summary>
    /// Describes one table: the columns that identify a row, an optional timestamp column, and the
    /// columns that hold encrypted values.
    /// </summary>
    public class EncryptedDatabaseFieldTable
    {
        public SqlTable TableName { get; set; }

        public string[] IdColumns { get; set; }

        public string TimestampColumn { get; set; }

        public string[] EncryptedColumns { get; set; }
    }

    /// <summary>
    /// One encrypted column flattened out of its table. Entries from the same table share that
    /// table's IdColumns array instance.
    /// </summary>
    public class EncryptedDatabaseFieldTableColumn
    {
        public SqlTable TableName { get; set; }

        public string[] IdColumns { get; set; }

        public string TimestampColumn { get; set; }

        public string EncryptedColumn { get; set; }

        /// <summary>
        /// True for entries from the per-org list. CountEncryptedDatabaseFields uses it to decide
        /// whether to add the InstID filter.
        /// </summary>
        public bool EncryptedByOrg { get; set; }
    }
}
