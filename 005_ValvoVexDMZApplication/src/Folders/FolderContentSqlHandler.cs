/*
 * Lists one folder's direct subfolders and files as a single paged, sorted and name-filtered list
 * for the current user. Handle validates paging, resolves the user's listing rights on the folder,
 * and builds two row-compatible subqueries, one for child folders and one for files. It then wraps
 * them in an outer builder that carries the filter, sort and paging. The outer query runs as a
 * UNION ALL, and each row is mapped by column name onto FolderContentItemDto before the paging
 * totals are copied into the result.
 */
using System;
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Folders.Content;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Users;
using ValvoVex.DMZ.ClassLib;
using System.Reflection;
using System.ComponentModel;

namespace ValvoVex.DMZ.Application.Folders
{
    public class FolderContentSqlHandler :
        IRequestHandler<FolderContentSqlRequest, GetFolderContentResult>
    {
        private readonly SILDBWrap _dbwrap;
        private readonly SILUtility _silUtility;
        private readonly SILCurrentUser _currentUser;
        private readonly SILGetMsg _i18N;

        public FolderContentSqlHandler(
            SILDBWrap dbwrap,
            SILUtility silUtility,
            SILCurrentUser currentUser,
            SILGetMsg i18n)
        {
            _dbwrap = dbwrap;
            _silUtility = silUtility;
            _currentUser = currentUser;
            _i18N = i18n;
        }

        /// <summary>
        /// When set, a request with PerPage of 0 skips paging validation, and ApplyPaging then
        /// leaves the outer query unpaged, so every row is returned.
        /// </summary>
        public bool AllowNoPaging { get; set; }

        /// <summary>
        /// Returns null for a null folder. A virtual folder is replaced by the folder its LinkID
        /// points to. A folder with a non-empty PathHash is reloaded by its own ID, and any other
        /// folder is returned unchanged. The result supplies the parent ID for the subfolder query.
        /// </summary>
        public SILFolder FolderGetFunctional(ref SILFolder folder)
        {
            if (folder == null)
                return null;
            // Return the target if specified folder is a virtual folder.
            if (folder.IsVirtual())
                return SILFolder.FromID(_dbwrap, folder.LinkID.ToString());

            return folder.PathHash != string.Empty
                ? SILFolder.FromID(_dbwrap, folder.ID.ToString())
                : folder;
        }

        public GetFolderContentResult Handle(FolderContentSqlRequest message)
        {
            var result = new GetFolderContentResult();

            // Clamping happens before validation, so an oversized page size is reduced rather than
            // rejected.
            message.ClampPageSize();

            if (!(AllowNoPaging && message.PerPage == 0) && !message.IsPagingValid(result))
                return result;

            var folder = SILFolder.FromID(_dbwrap, message.Id.ToString());
            // A missing folder or any rights lookup runs before an SQL query is built, so a user
            // with neither listing right gets only the localized error.
            var currentUserPermission = GetUserPermission(folder);

            if (currentUserPermission == FolderContentUserPermission.CanNotList)
            {
                result.Error = new Contracts.Result.Errors.Error
                {
                    Description = _i18N.GetMsg(30164),
                    ErrorType = ErrorType.Logical
                };
                return result;
            }

            var foldersSql = GetFoldersSqlBuilder(folder);
            var filesSql = GetFilesSqlBuilder(folder, currentUserPermission);
            var folderContentSql = new SQLBasicBuilder(_dbwrap);

            // Filter, sort and paging go on the outer builder so they apply across the combined
            // folder and file rows rather than to each half separately.
            ApplyFilter(folderContentSql, message);
            ApplySort(folderContentSql, message, message, result);
            ApplyPaging(folderContentSql, message);
            // Permissions are applied to the inner builders after they are built, so a denied half
            // is emptied rather than left out, which keeps the union's shape intact.
            ApplyPermissions(currentUserPermission, foldersSql, filesSql);

            var folderContentResults =
                folderContentSql.SelectUnionAllQuery(foldersSql.GetQuery(), filesSql.GetQuery());
            var content = MapAdoRecordSetToModel<FolderContentItemDto>(folderContentResults);
            // The recordset is cleaned up only after mapping and after RecordCount has been read
            // from it when paging is off.
            SetPagingResult(result, folderContentSql, folderContentResults, message);
            folderContentResults.CleanUp();

            // Page size is checked again after the query, so a failure here returns the paging
            // totals but no Content.
            if (!message.IsPageSizeValid(result, result)) return result;

            result.Content = content;
            return result;
        }

        /// <summary>
        /// With paging on, the total comes from the builder's CachedCount and the page number from
        /// the builder. Without paging, the total is the number of rows the recordset returned, and
        /// the page echoes the request. It must run before the recordset's CleanUp.
        /// </summary>
        private void SetPagingResult(GetFolderContentResult result, SQLBasicBuilder folderContentSql,
            IRecordset folderContentResults, FolderContentSqlRequest message)
        {
            result.TotalItems = folderContentSql.Paging
                ? folderContentSql.CachedCount
                : folderContentResults.RecordCount;
            result.ActualPageNumber = folderContentSql.Paging ? folderContentSql.PageNumber : message.Page;
            result.CalculatedPageSize = message.PerPage;
        }

        /// <summary>
        /// Adding "1=2" makes a subquery return no rows. Files-only users get no folder rows, and
        /// folders-only users get no file rows. CanListAll adds nothing.
        /// </summary>
        private void ApplyPermissions(FolderContentUserPermission userPermission, SQLBasicBuilder foldersSql,
            SQLBasicBuilder filesSql)
        {
            if (userPermission  == FolderContentUserPermission.CanListFiles &&
                userPermission  != FolderContentUserPermission.CanListFolders)
            {
                foldersSql.AddAndToWhere("1=2");
            }

            if (userPermission  == FolderContentUserPermission.CanListFolders &&
                userPermission  != FolderContentUserPermission.CanListFiles)
            {
                filesSql.AddAndToWhere("1=2");
            }
        }

        /// <summary>
        /// Two rights checks give four outcomes. Example: "listfiles" true and "viewsubfolders"
        /// false gives CanListFiles, and both false gives CanNotList.
        /// </summary>
        private FolderContentUserPermission GetUserPermission(SILFolder folder)
        {
            var canListFolders = _currentUser.MayXF(ref folder, "viewsubfolders");
            var canListFiles = _currentUser.MayXF(ref folder, "listfiles");

            if (canListFiles && canListFolders)
            {
                return FolderContentUserPermission.CanListAll;
            }
            else if (canListFiles)
            {
                return FolderContentUserPermission.CanListFiles;
            }
            else if (canListFolders)
            {
                return FolderContentUserPermission.CanListFolders;
            }
            return FolderContentUserPermission.CanNotList;
        }

        private void ApplyFilter(SQLBasicBuilder folderContentSql, FolderContentSqlRequest message)
        {
            // Wrapping the LIKE expression in parentheses keeps any OR inside it from mixing with
            // other AND conditions.
            const string filterWhereClauseFormat = "({0})";
            if (!string.IsNullOrEmpty(message.Name))
            {
                folderContentSql.AddAndToWhere(filterWhereClauseFormat,
                    _silUtility.BuildLikeForSQL("Name", message.Name ?? "", true, true, true, false));
            }
        }

        /// <summary>
        /// Rows are always ordered by type first and by Name last, all in one direction. Example:
        /// SortField "time" with ascending sort gives ORDER BY type, LastUpdateTime, Name, all Asc.
        /// Any unrecognized field gives just type, then Name. Each column is also recorded in the
        /// result's sorting fields.
        /// </summary>
        private void ApplySort(SQLBasicBuilder folderContentSql, FolderContentSqlRequest message,
            ISortingRequest request, ISortedResult result)
        {
            var sortOrder = request.IsSortAscending()
                ? SQLBasicBuilder.OrderDirection.Asc
                : SQLBasicBuilder.OrderDirection.Desc;

            folderContentSql.AddColumnToOrderBy("type", sortOrder);
            result.AddSortingField("type", request.IsSortAscending());

            switch (message.SortField.ToLower())
            {
                case "size":
                    folderContentSql.AddColumnToOrderBy("Size", sortOrder);
                    result.AddSortingField("Size", request.IsSortAscending());
                    break;
                case "time":
                case "lastupdatetime":
                    folderContentSql.AddColumnToOrderBy("LastUpdateTime", sortOrder);
                    result.AddSortingField("LastUpdateTime", request.IsSortAscending());
                    break;
            }

            folderContentSql.AddColumnToOrderBy("Name", sortOrder);
            result.AddSortingField("Name", request.IsSortAscending());
        }

        private void ApplyPaging(SQLBasicBuilder folderContentSql, FolderContentSqlRequest message)
        {
            // Paging is enabled only for a positive page size. A PerPage of 0, accepted only under
            // AllowNoPaging, leaves the query unpaged.
            if (message.PerPage > 0)
            {
                folderContentSql.Paging = true;
                folderContentSql.Limit = message.PerPage;
                folderContentSql.PageNumber = message.Page;
            }
        }

        private SQLBasicBuilder GetFoldersSqlBuilder(SILFolder folder)
        {
            // Backslashes are doubled and single quotes doubled before the username is placed
            // inside a quoted SQL literal in the subquery below.
            var username = (((UserDto)_currentUser).Username ?? "")
                .Replace("\\", "\\\\")
                .Replace("'", "''");

            // Correlated subquery, tied to the outer row through folders.ID=folderperms.ID. It
            // finds folderuser entries on the folder, or on the folder named by
            // ParentInheritRights when that is non-zero. These are group entries or entries for
            // other users whose Relationship has none of the bits in the mask. Its existence sets
            // IsShared to 1.
            var folderSubqueryFormat = new SQLBasicBuilder(_dbwrap, "folders")
                .AddLiteralToSelect("1")
                .AddInnerJoin(
                    "folderuser", "folderuser.FolderID=CASE WHEN folders.ParentInheritRights=0 THEN folders.ID ELSE folders.ParentInheritRights END")
                .AddAndToWhere("folders.ID=folderperms.ID")
                .AddAndToWhere(string.Format(
                    "(folderuser.GroupID != 0 OR (folderuser.Username != '{0}' AND (folderuser.Relationship & {1}) = 0))",
                    username, 26))
                .GetQuery();

            // Columns here must match GetFilesSqlBuilder in count and order (Id, ParentId, Type,
            // Name, Path, LastUpdateTime, Size, FolderType, IsShared), because the two queries are
            // combined with UNION ALL. Folders fill Size with NULL.
            var folderContentSql = new SQLBasicBuilder(_dbwrap, "folderperms FORCE INDEX(Entry)", false)
                .AddColumnToSelect("folderperms", "Id")
                .AddColumnToSelect("folders", "ParentId")
                .AddComputedColumnToSelect($"{(int) FolderContentItemType.Folder}", "Type")
                .AddColumnToSelect("folders", "Name")
                .AddAliasColumnToSelect("folderperms", "FolderPath", "Path")
                .AddAliasColumnToSelect("folders", "LastContentActivityStamp", "LastUpdateTime")
                .AddComputedColumnToSelect("NULL", "Size")
                .AddColumnToSelect("folders", "FolderType")
                .AddComputedColumnToSelect(_currentUser.HasAccessToFolders() ? "CASE WHEN EXISTS(" + folderSubqueryFormat + ") THEN 1 ELSE 0 END" : "NULL",
                    "IsShared")
                .AddLeftJoin("folders", "folderperms.ID=folders.ID")
                .AddLeftJoin("folders", "targetfolder", "folders.LinkID=targetfolder.ID")
                .AddAndToWhere(_currentUser.GetMyUsernameWHEREClauseForFolderPerms("folderperms"))
                .AddAndToWhere("folders.ParentID={0}", FolderGetFunctional(ref folder).ID)
                .AddAndToWhere("folders.FolderType NOT IN ({0})",
                    SILUtility.MakeDelimString(",", ((int) SILFolder.FolderTypes.CorporateStorage).ToString(),
                        ((int) SILFolder.FolderTypes.MCLEJobInboxFolder).ToString(),
                        ((int) SILFolder.FolderTypes.CareUploadTargetFolder).ToString(),
                        ((int) SILFolder.FolderTypes.BackgroundUserFolder).ToString()
                    )
                );

            return folderContentSql;
        }

        private SQLBasicBuilder GetFilesSqlBuilder(SILFolder folder, FolderContentUserPermission userPermission)
        {
            // Starts from the folder's own folderperms row and left-joins its files, so ParentId
            // is the requested folder's ID even when the files live in a virtual folder's target.
            var folderContentSql = new SQLBasicBuilder(_dbwrap, "folderperms")
                .AddColumnToSelect("files", "Id")
                .AddAliasColumnToSelect("folderperms", "ID", "ParentId")
                .AddComputedColumnToSelect($"{(int) FolderContentItemType.File}", "Type")
                .AddColumnToSelect("files", "Name")
                .AddComputedColumnToSelect("CONCAT(folderperms.FolderPath,'/',files.Name)", "Path")
                .AddAliasColumnToSelect("files", "UploadStamp", "LastUpdateTime")
                .AddAliasColumnToSelect("files", "FileSize", "Size")
                .AddComputedColumnToSelect("NULL", "FolderType")
                .AddComputedColumnToSelect("NULL", "IsShared")
                .AddLeftJoin("folders", "folderperms.ID=folders.ID")
                .AddLeftJoin("files",
                    $"{(folder.IsVirtual() ? "folders.LinkID" : "folders.ID")}=files.FolderID")
                .AddLeftJoin("users", "files.UploadUsername=users.Username")
                .AddAndToWhere(_currentUser.GetMyUsernameWHEREClauseForFolderPerms("folderperms"))
                .AddAndToWhere("folderperms.ID={0}", folder.ID)
                .AddAndToWhere("files.ID IS NOT NULL");

            // Users with both rights see only active files. Files-only users see every file that
            // is not obliterated, including deleted ones.
            if (userPermission != FolderContentUserPermission.CanListFiles)
            {
                folderContentSql.AddAndToWhere("files.Deleted={0}", (int) FileState.active);
            }
            else
            {
                folderContentSql.AddAndToWhere("files.Deleted<>{0}", (int) FileState.Obliterated);
            }


            return folderContentSql;
        }

        /// <summary>
        /// Walks the recordset until EOF, creating one T per row. Each public property of T is
        /// filled from the field with the same name, converted to the property's type with Nullable
        /// unwrapped, or set to null when the field value is null. Any exception for one property
        /// is caught and skipped, so properties with no matching column keep their default value.
        /// </summary>
        private List<T> MapAdoRecordSetToModel<T>(IRecordset recordset) where T : class, new()
        {
            try
            {
                var results = new List<T>();

                while (!recordset.EOF)
                {
                    var item = new T();
                    foreach (var propertyInfo in item.GetType().GetProperties())
                    {
                        try
                        {
                            var itemProperty = item.GetType().GetProperty(propertyInfo.Name);
                            if (itemProperty == null) continue;

                            var type = Nullable.GetUnderlyingType(itemProperty.PropertyType) ??
                                       itemProperty.PropertyType;


                            var value = recordset.Fields[propertyInfo.Name].Value == null
                                ? null
                                : Convert(recordset.Fields[propertyInfo.Name].Value, type);

                            itemProperty.SetValue(item, value, null);
                        }
                        catch (Exception ex)
                        {
                            //this isn't so nice to do, but there is no other way to know if a field doesn't exist 
                            //in the database result to only set supported fields
                        }
                    }

                    results.Add(item);
                    recordset.MoveNext();
                }

                return results;
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Enums are parsed from the value's string form, which accepts a name or a number.
        /// Example: a stored 2 becomes "2" and then the enum member with value 2. Other types go
        /// through Convert.ChangeType.
        /// </summary>
        private object Convert(object value, Type t)
        {
            if (!t.IsEnum)
            {
                return System.Convert.ChangeType(value, t);
            }

            return Enum.Parse(t, value.ToString());
        }
    }
}
