/*
 * Re-encrypts the stored encrypted database fields for one org. It walks the field catalogue from
 * IEncryptedDatabaseFieldsService and queries each table's non-empty values. Each value is
 * decrypted, re-encrypted and written back through a SqlUpdateBuilder matched on the row's ID
 * columns. Progress callbacks carry a running count and the last converted row, which a later
 * DoRotation call uses to skip finished fields and resume inside the current one. Failed rows go
 * to errorCallback, and a follow-up run retries only those rows, matched by an ID string,
 * reporting each success through errorResolvedCallback. One data connection is taken in the
 * constructor, shared by every count, query and update, and released in Dispose.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Cryptography;
using ValvoVex.DMZ.Cryptography.Contracts;
using ValvoVex.DMZ.KeyManagementService.Common;
using ValvoVex.DMZ.KeyManagementService.State;

namespace ValvoVex.DMZ.KeyManagementService.Rotation
{
    /// <summary>
    /// Implement the logic for rotating all chunks of data from the encrypted_fields
    /// table. 
    /// </summary>
    public class EncryptedDatabaseFieldsRotator : BaseRotationAction
    {
        private readonly IEncryptedDatabaseFieldsService _encryptedDatabaseFieldsService;
        /// <summary>
        /// Obtained once in the constructor and used by every count, select, update and name
        /// formatting call in this class.
        /// </summary>
        private readonly IDataConnection _dataConnection;
        private readonly OrgKey _newOrgKey;

        /// <summary>
        /// The connection and org key are fetched here, so each instance holds the connection from
        /// construction until Dispose is called.
        /// </summary>
        public EncryptedDatabaseFieldsRotator(
            int orgId,
            ILogger logger,
            IEncryptedDatabaseFieldsService encryptedDatabaseFieldsService, 
            IDataConnectionFactory dataConnectionFactory,
            IOrgKeyProvider orgKeyProvider) : base(orgId, logger)
        {
            _encryptedDatabaseFieldsService = encryptedDatabaseFieldsService;
            _dataConnection = dataConnectionFactory.GetConnection();
            _newOrgKey = orgKeyProvider.GetOrgKey(orgId);
        }

        public override bool HasMoreWork(KeyRotationRotationState currentRotationState)
        {
            // A null failure list gives a null count, which compares as false, so only a non-empty
            // list means more work.
            return currentRotationState.FailedEncryptedFields?.Count > 0;
        }

        public override void Dispose()
        {
            // Releases the connection taken in the constructor.
            _dataConnection.Dispose();
        }

        /// <summary>
        /// Runs an initial pass, or a retry pass over previously failed rows when IsFollowUp is
        /// set. Counts, the resume point and the failure list all come from startingRotationState,
        /// so a call after an interruption continues from the last reported progress.
        /// </summary>
        protected override void DoRotation(KeyRotationRotationState startingRotationState, Action<RotationProgressInfo> progressCallback, Action<FailedEncryptedData> errorCallback, Action<FailedEncryptedData> errorResolvedCallback, CancellationToken cancelToken)
        {
            var isFollowUp = startingRotationState.IsFollowUp;
            cancelToken.ThrowIfCancellationRequested();
            Logger.Info(isFollowUp 
                ? $"{nameof(EncryptedDatabaseFieldsRotator)}.{nameof(DoRotation)}: starting/continuing follow-up rotation of encrypted database fields" 
                : $"{nameof(EncryptedDatabaseFieldsRotator)}.{nameof(DoRotation)}: starting/continuing initial rotation of encrypted database fields");
            // Keep track of how many total records were converted
            var completedEncryptedDatabaseFields = startingRotationState.CompletedEncryptedDatabaseFields;
            // Get the number of fields we are expect to rotate, just in case this thread quit before it finished counting
            var totalEncryptedDatabaseFields = startingRotationState.TotalEncryptedDatabaseFields;
            // Starts from the stored failure count. It goes up for each new failure and down for
            // each resolved one, so the final log shows the failures still outstanding.
            var failedToRotateCount = startingRotationState.FailedEncryptedFields?.Count ?? 0;
            // Keyed by the same Table.Column;Key=Value string that GetEncryptedColumnIdString
            // builds for each row, so follow-up can find a row's earlier failure by its IDs. Two
            // stored failures with the same key would make ToDictionary throw.
            var previousErrors = startingRotationState.FailedEncryptedFields?.ToDictionary(GetFailedEncryptedFieldIdString, error => error) ?? new Dictionary<string, FailedEncryptedField>();
            if (startingRotationState.TotalEncryptedDatabaseFields <= 0)
            {
                // Counted only when no positive total was stored, so a resumed run keeps its
                // earlier total instead of recounting.
                totalEncryptedDatabaseFields = _encryptedDatabaseFieldsService.CountEncryptedDatabaseFields(OrgId, _dataConnection, cancelToken);
            }
            // SkipWhile drops catalogue entries from the start only until FieldAlreadyConverted
            // first returns false. Every entry after that is processed.
            foreach (var encryptedField in _encryptedDatabaseFieldsService.GetEncryptedDatabaseFields(OrgId)
                .SkipWhile(f => FieldAlreadyConverted(f, startingRotationState.LastConvertedEncryptedDatabaseField)))
            {
                cancelToken.ThrowIfCancellationRequested();
                var lastField = startingRotationState.LastConvertedEncryptedDatabaseField;
                // Only the field that the last converted row belongs to is resumed partway through
                // its table. Every other field is read from its first row.
                var isResuming = lastField != null
                    && encryptedField.TableName == lastField.TableName
                    && encryptedField.EncryptedColumn == lastField.EncryptedColumn;
                var tableName = encryptedField.TableName.GetTableNameAttribute();
                var tableNameForQuery = _dataConnection.FormatName(tableName);
                var encryptedColumn = encryptedField.EncryptedColumn;
                var encryptedColumnforQuery = _dataConnection.FormatName(encryptedColumn);
                Logger.Debug(isFollowUp
                    ? $"{nameof(EncryptedDatabaseFieldsRotator)}.{nameof(DoRotation)}: checking {tableName}.{encryptedColumn}"
                    : $"{nameof(EncryptedDatabaseFieldsRotator)}.{nameof(DoRotation)}: rotating {tableName}.{encryptedColumn}");
                // We want to make sure we get all our records back in a specific order, just in case we are resuming from a previous point in time
                var selectFields = GetSelectColumns(encryptedField);
                var orderBy = GetOrderByColumns(encryptedField);
                // Null and empty values are filtered out in SQL, so rows that hold nothing are
                // never decrypted.
                var queryText = $@"SELECT {selectFields} FROM {tableNameForQuery} WHERE {encryptedColumnforQuery} IS NOT NULL AND {encryptedColumnforQuery} <> '' ";
                var parameters = new Dictionary<string, object>();
                if (encryptedField.EncryptedByOrg)
                {
                    // Org-scoped fields are narrowed to this org's rows through an InstID
                    // parameter.
                    queryText += $@"AND InstID={_dataConnection.FormatParameterName("InstID")} ";
                    parameters.Add("InstID", OrgId);
                }
                if (!string.IsNullOrEmpty(encryptedField.TimestampColumn))
                {
                    // Only rotate fields that were created before we started the rotation
                    queryText += $@"AND {_dataConnection.FormatName(encryptedField.TimestampColumn)} <= {_dataConnection.FormatParameterName(encryptedField.TimestampColumn)} ";
                    parameters.Add(encryptedField.TimestampColumn, startingRotationState.TimeStarted);
                }
                if (isResuming)
                {
                    // This adds parameters named after the last row's ID columns. If InstID is
                    // among them, it replaces the OrgId value bound above, so that filter then
                    // uses the last row's InstID.
                    queryText += GetIdFieldsWhereClause(lastField, parameters);
                }

                // Sorting by the same ID columns, in the same order that the resume clause
                // compares, makes resuming pick up right after the last converted row.
                queryText += orderBy;
                // Built once per field and reused for every row. Each row sets its ID and value
                // parameters again before Execute.
                var updateBuilder = CreateUpdateBuilder(encryptedField);
                // A null recordset means the query failed. The else branch below logs errorString,
                // and the field is skipped without recording any failure.
                var recordset = _dataConnection.GetRecordset(queryText, parameters, true, out var errorString, false);
                try
                {
                    if (recordset != null)
                    {
                        if (!isFollowUp)
                        {
                            Logger.Debug($"{nameof(EncryptedDatabaseFieldsRotator)}.{nameof(DoRotation)}:   found {recordset.RecordCount} records to rotate");
                        }
                        // Announces the current step before any row is processed, with no counts
                        // set.
                        progressCallback(new RotationProgressInfo
                        {
                            CurrentStep = isFollowUp ? RotationStep.PreviousPublicKeyUpdateFollowUp : RotationStep.PreviousPublicKeyUpdate,
                        });

                        // Loop through each encrypted value in this field that has not yet been converted
                        while (!recordset.EOF)
                        {
                            EncryptedDatabaseFieldTableRow updatedRecord = null;
                            // Any throw from one row is caught below, so the loop moves on to the
                            // next row. The finally always advances the recordset, including when
                            // a continue inside this try skips a row.
                            try
                            {
                                var idColumnStrings = new List<string>();
                                updatedRecord = new EncryptedDatabaseFieldTableRow()
                                {
                                    TableName = encryptedField.TableName,
                                    EncryptedColumn = encryptedField.EncryptedColumn,
                                    IdColumnValues = new List<KeyValuePair<string, object>>()
                                };
                                // ID values are collected in IdColumns order, the same order that
                                // GetOrderByColumns and GetIdFieldsWhereClause use. They are also
                                // bound as the update's WHERE parameters.
                                foreach (var idColumn in encryptedField.IdColumns)
                                {
                                    var value = recordset[idColumn].Value;
                                    idColumnStrings.Add($"{idColumn}='{value}'");
                                    updatedRecord.IdColumnValues.Add(new KeyValuePair<string, object>(idColumn, value));
                                    updateBuilder.WithParameter(idColumn, value);
                                }

                                var idString = GetEncryptedColumnIdString(updatedRecord);
                                var value1 = recordset[encryptedField.EncryptedColumn].Value.ToString();
                                // The prefix picks the mode. "@%!" and "#@%" set useMit512, while
                                // "#%" and "#@%" mark a per-org value. A null prefix fails the
                                // row.
                                var prefix = Encryption.GetPrefixForEncryptedDatabaseValue(value1);
                                if (prefix == null)
                                {
                                    throw new ApplicationException("Unrecognized encrypted value format");
                                }
                                var useMit512 = prefix == "@%!" || prefix == "#@%";
                                var shouldBeByOrg = prefix == "#%" || prefix == "#@%";
                                // A non-org prefix is only rotated when running for org 0. For any
                                // other org, the row is removed from the expected total and
                                // skipped without being reported as a failure.
                                if (!shouldBeByOrg && OrgId != 0)
                                {
                                    Logger.Error($"{nameof(EncryptedDatabaseFieldsRotator)}.{nameof(DoRotation)}: encrypted field has a non-byOrg prefix but we are not rotating for org 0; skipping this field");
                                    totalEncryptedDatabaseFields -= 1;
                                    continue;
                                }
                                
                                // Non-org values use -1 instead of an org ID. For example, prefix
                                // "#%" on org 5 uses 5, while prefix "@%!" on org 0 uses -1 with
                                // useMit512 true.
                                var orgId = shouldBeByOrg ? OrgId : -1;

                                // In follow-up mode only the fields that previously failed are retried
                                if (isFollowUp && !previousErrors.ContainsKey(idString))
                                    continue;

                                // Decrypt and encrypt use the same orgId, and the encrypt step
                                // takes the prefix's useMit512 flag, so a value keeps its org
                                // scope and mode.
                                var converted =
                                    Encryption.EncryptBytesForDatabase(Encryption.DecryptBytesForDatabase(value1, orgId), orgId, useMit512);

                                updateBuilder.WithParameter(encryptedField.EncryptedColumn, converted);
                                Logger.Debug($"{nameof(EncryptedDatabaseFieldsRotator)}.{nameof(DoRotation)}:   rotating value for {string.Join(";",idColumnStrings)}");
                                string errorMessage = null;
                                // Execute returns false with errorMessage filled in when the
                                // update fails. That result is turned into an exception so the
                                // catch records it like any other row failure.
                                if (updateBuilder.Execute(ref errorMessage))
                                {
                                    Logger.Debug($"{nameof(EncryptedDatabaseFieldsRotator)}.{nameof(DoRotation)}:   record updated");
                                    // The count is pre-incremented, so the callback sees a total
                                    // that includes this row. In follow-up mode, null is sent as
                                    // the last converted row.
                                    var progress = new RotationProgressInfo
                                    {
                                        CompletedEncryptedDatabaseFields = 
                                            ++completedEncryptedDatabaseFields,
                                        TotalEncryptedDatabaseFields = totalEncryptedDatabaseFields,
                                        LastConvertedEncryptedDatabaseField = isFollowUp ? null : updatedRecord,
                                        CurrentStep = isFollowUp
                                            ? RotationStep.PreviousPublicKeyUpdateFollowUp
                                            : RotationStep.PreviousPublicKeyUpdate,
                                    };
                                    progressCallback(progress);
                                    if (isFollowUp)
                                    {
                                        // A previously failed field has now been rotated, so report that its error is resolved
                                        if (previousErrors.TryGetValue(idString, out var errorObj))
                                        {
                                            // Decrementing here keeps failedToRotateCount equal to
                                            // the failures still outstanding when the final
                                            // message is logged.
                                            errorResolvedCallback(errorObj);
                                            failedToRotateCount--;
                                        }
                                        else
                                        {
                                            Logger.Warning($"{nameof(EncryptedDatabaseFieldsRotator)}.{nameof(DoRotation)}: Could not find associated error object for field {idString}");
                                        }
                                    }
                                }
                                else
                                {
                                    throw new ApplicationException($"Error updating encrypted value in database: {errorMessage}");
                                }
                            }
                            catch (Exception ex)
                            {
                                Logger.Error($"{nameof(EncryptedDatabaseFieldsRotator)}.{nameof(DoRotation)}: Caught exception while rotating {tableName}.{encryptedColumn} for org {OrgId}");
                                Logger.Exception($"{nameof(EncryptedDatabaseFieldsRotator)}.{nameof(DoRotation)}", ex);
                                // In follow-up mode a row that fails again is only logged. Its
                                // earlier failure record is left as it was and is not reported a
                                // second time.
                                if (isFollowUp)
                                {
                                    // We'll try again if we are in follow up mode;
                                    continue;
                                }
                                // The failure carries the attribute table name, the column and the
                                // row's ID values. GetFailedEncryptedFieldIdString later turns
                                // these into the same key as this row's idString.
                                errorCallback(new FailedEncryptedField()
                                {
                                    TableName = tableName,
                                    EncryptedColumn = encryptedColumn,
                                    IdColumnValues = updatedRecord.IdColumnValues,
                                    ErrorMessage = ex.Message
                                });
                                failedToRotateCount++;
                            }
                            finally
                            {
                                recordset.MoveNext();
                            }
                        }
                    }
                    else
                    {
                        Logger.Error(
                            $"{nameof(EncryptedDatabaseFieldsRotator)}.{nameof(DoRotation)}: error quering for encrypted values: {errorString}");
                    }
                }
                finally
                {
                    // Disposed after each field, whether the row loop ends normally or something
                    // outside the per-row try throws.
                    recordset?.Dispose();
                }
            }
            Logger.Info(isFollowUp 
                ? $"{nameof(EncryptedDatabaseFieldsRotator)}.{nameof(DoRotation)}: completed follow-up of X files ({failedToRotateCount} errors remain)"
                : $"{nameof(EncryptedDatabaseFieldsRotator)}.{nameof(DoRotation)}: completed rotating {totalEncryptedDatabaseFields} total fields ({failedToRotateCount} errors)");
        }

        /// <summary>
        /// Returns true when the field's table sorts ordinally before the last converted row's
        /// table. Otherwise it compares only the column names the same way. A null last row means
        /// nothing has been converted yet.
        /// </summary>
        private static bool FieldAlreadyConverted(EncryptedDatabaseFieldTableColumn encryptedField,
            EncryptedDatabaseFieldTableRow lastConvertedFieldValue)
        {
            if (lastConvertedFieldValue == null)
                return false;
            if (string.Compare(encryptedField.TableName.ToString(), lastConvertedFieldValue.TableName.ToString(),
                    StringComparison.Ordinal) < 0)
                return true;
            return string.Compare(encryptedField.EncryptedColumn, lastConvertedFieldValue.EncryptedColumn,
                StringComparison.Ordinal) < 0;
        }

        /// <summary>
        /// Selects the ID columns followed by the encrypted column, each formatted for the
        /// connection. The row loop reads both sets back by name.
        /// </summary>
        private string GetSelectColumns(EncryptedDatabaseFieldTableColumn encryptedField)
        {
            var columns = new List<string>();
            columns.AddRange(encryptedField.IdColumns);
            columns.Add(encryptedField.EncryptedColumn);
            return string.Join(",", columns.Select(c => _dataConnection.FormatName(c)));
        }

        /// <summary>
        /// Sorts ascending over the ID columns in IdColumns order, matching the column-by-column
        /// comparison the resume clause builds.
        /// </summary>
        private string GetOrderByColumns(EncryptedDatabaseFieldTableColumn encryptedField)
        {
            return $"ORDER BY " + string.Join(",",
                encryptedField.IdColumns.Select(c => $"{_dataConnection.FormatName(c)} ASC"));
        }

        /// <summary>
        /// Adds one parameter per ID column, named after the column. A parameter already held under
        /// one of those names is overwritten.
        /// </summary>
        private string GetIdFieldsWhereClause(EncryptedDatabaseFieldTableRow lastConvertedField,
            Dictionary<string, object> parameters)
        {
            var idColumnsWhereParts = new List<string>();
            // The where clause we add is actually somewhat complicated, but logically it's quite straightforward.
            // We've got a list of the ID column values for the last record we converted.  Usually there will usually
            // only be two ID columns; the InstID (0, 1, or 2) and a second column like EventID or UserID.  We want to
            // get records where:
            // [InstID] is greater than the last record's InstID
            // OR ([InstID] = the last record's InstID AND [EventID or UserID] is greater than the last record's EventID/UserID)
            for (var idFieldWritten = 0; idFieldWritten < lastConvertedField.IdColumnValues.Count; idFieldWritten++)
            {
                // Each outer pass binds one more ID value, so by pass n the parameters for columns
                // 0 through n all exist.
                parameters[lastConvertedField.IdColumnValues[idFieldWritten].Key] =
                    lastConvertedField.IdColumnValues[idFieldWritten].Value;
                var idSubWhereParts = new List<string>();
                // The inner loop builds the X > LastValue as well as the X = LastValue AND Y > LastValue parts of the query,
                // where X and Y are ID fields, and LastValues are query parameters
                for (var idField = idFieldWritten; idField >= 0; idField--)
                {
                    var idFieldName = _dataConnection.FormatName(lastConvertedField.IdColumnValues[idField].Key);
                    var idFieldParamNum =
                        _dataConnection.FormatParameterName(lastConvertedField.IdColumnValues[idField].Key);
                    // For IDs InstID=0 and UserID=17, pass 0 yields (InstID > p) and pass 1 yields
                    // (UserID > p AND InstID = p), with names and parameters formatted by the
                    // connection. ORed together, these select rows after the last one in ORDER BY
                    // order.
                    idSubWhereParts.Add($"{idFieldName}{(idField == idFieldWritten ? " > " : " = ")}{idFieldParamNum}");
                }

                idColumnsWhereParts.Add($"({string.Join(" AND ", idSubWhereParts)})");
            }

            // The second part of the generated query will be:
            // AND (([InstID] > 0) OR ([InstID] = 0 AND [UserID] > '17'))
            return $"AND ({string.Join(" OR ", idColumnsWhereParts)}) ";
        }

        private SqlUpdateBuilder CreateUpdateBuilder(EncryptedDatabaseFieldTableColumn encryptedField)
        {
            // The encrypted column is set from a parameter of the same name, and the row is
            // matched on every ID column. DoRotation supplies all these parameters per row through
            // WithParameter.
            var builder = new SqlUpdateBuilder(_dataConnection, _dataConnection, encryptedField.TableName)
                .AddRawColumnValue(encryptedField.EncryptedColumn,
                    _dataConnection.FormatParameterName(encryptedField.EncryptedColumn));
            foreach (var idColumn in encryptedField.IdColumns)
            {
                builder.AddAndToWhere(
                    $"{_dataConnection.FormatName(idColumn)}={_dataConnection.FormatParameterName(idColumn)}");
            }

            return builder;
        }

        /// <summary>
        /// Builds Table.Column;Key=Value;... from a stored failure, the same layout
        /// GetEncryptedColumnIdString produces, so keys from both can be compared during follow-up.
        /// </summary>
        private static string GetFailedEncryptedFieldIdString(FailedEncryptedField failedEncryptedField)
        {
            return $"{failedEncryptedField.TableName}.{failedEncryptedField.EncryptedColumn};" +
                   $"{string.Join(";", failedEncryptedField.IdColumnValues.Select(kvp => $"{kvp.Key}={kvp.Value}"))}";
        }

        /// <summary>
        /// For example, table attribute Users, column Email and IDs InstID=0 and UserID=17 give
        /// Users.Email;InstID=0;UserID=17, with each value rendered by string interpolation.
        /// </summary>
        public static string GetEncryptedColumnIdString(EncryptedDatabaseFieldTableRow columnRow)
        {
            var tableName = columnRow.TableName.GetTableNameAttribute();
            return $"{tableName}.{columnRow.EncryptedColumn};" +
                   $"{string.Join(";", columnRow.IdColumnValues.Select(v => $"{v.Key}={v.Value}"))}";
        }
    }
}
