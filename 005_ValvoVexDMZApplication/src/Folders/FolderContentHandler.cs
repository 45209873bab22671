/*
 * Lists one folder's subfolders and files as a single sorted, optionally paged set of
 * FolderContentItemDto rows. Handle validates paging, loads the folder, and uses two folder rights
 * to decide whether the user may list subfolders, files, both or neither. It builds a subfolder
 * query and a file query that return the same nine columns in the same order. An outer builder
 * joins them with UNION ALL and carries the name filter, sort and paging. Rows are mapped to DTOs
 * by reflection, and paging totals come from the outer builder or from the row count.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Folders.Content;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using FolderType = ValvoVex.DMZ.ClassLib.FolderType;

namespace ValvoVex.DMZ.Application.Folders
{
    public class FolderContentHandler : IRequestHandler<FolderContentRequest, GetFolderContentResult>
    {

        public FolderContentHandler(IRecordsetFactory recordsetFactory,
                                    IQueryFormatter    queryFormatter,
                                    IFolderEngine      folderEngine,
                                    ICurrentUser       currentUser,
                                    ISILGetMsg         i18n,
                                    ILogger            logger)
        {
            _recordsetFactory = recordsetFactory;
            _queryFormatter   = queryFormatter;
            _folderEngine     = folderEngine;
            _currentUser      = currentUser;
            _i18N             = i18n;
            _logger           = logger;
        }

        /// <summary>
        /// Only when this is true can a request with PerPage 0 skip paging and return every row.
        /// </summary>
        public bool AllowNoPaging { get; set; }

        /// <summary>
        /// Gets SILFolder, enumerating virtual folder if it is necessary. 
        /// Based on VB 'folderGetFunctional' method.
        /// </summary>
        public SILFolder FolderGetFunctional(ref SILFolder folder)
        {
            if (folder == null)
            {
                return null;
            }

            // A virtual folder is replaced by the details of the folder it links to, so its
            // contents are those of the target. The ref parameter itself is never reassigned.
            if (folder.IsVirtual())
            {
                return _folderEngine.FolderGetDetails(folder.LinkID);
            }
            
            // A non-empty PathHash causes a fresh load of the same folder by ID; otherwise the
            // passed object is returned as is.
            if (folder.PathHash != String.Empty)
            {
                return _folderEngine.FolderGetDetails(folder.ID);
            }
            
            return folder;
        }

        public GetFolderContentResult Handle(FolderContentRequest request)
        {
            GetFolderContentResult result = new GetFolderContentResult();

            // The page size is clamped before noPaging is computed, so the PerPage == 0 test sees
            // the clamped value.
            request.ClampPageSize();

            bool noPaging = AllowNoPaging && request.PerPage == 0;

            if (!noPaging && !request.IsPagingValid(result))
            {
                return result;
            }

            // A null folder becomes CanNotList in GetUserPermission. A missing folder therefore
            // gets the same NoFolderAccess Unauthorized error as a denied one, and past that check
            // folder is non-null.
            SILFolder folder = _folderEngine.FolderGetDetails(request.Id);

             var userPermission = GetUserPermission(folder);
            if (userPermission == FolderContentUserPermission.CanNotList)
            {
                result.Error = new Error
                               {
                                   ErrorCode    = (int)ValvoVexErrorCode.NoFolderAccess,
                                   Description  = _i18N.GetMsg(30164),
                                   ErrorType   = ErrorType.Unauthorized
                               };
                return result;
            }
            
            // Both inner queries are built first. Filter, sort and paging go only on the outer
            // builder, so they act on folders and files together.
            SQLBasicBuilder foldersSql = GetFoldersSqlBuilder(folder);
            SQLBasicBuilder filesSql = GetFilesSqlBuilder(folder, userPermission);

            SQLBasicBuilder folderContentSql = new SQLBasicBuilder(_queryFormatter, _recordsetFactory);

            ApplyFilter(folderContentSql, request);
            ApplySort(folderContentSql, request, request, result);
            
            if(!noPaging)
            {
                ApplyPaging(folderContentSql, request);
            }
            
            // Permissions are applied before GetQuery is called on the inner builders, because the
            // added WHERE clause must already be in their SQL text.
            ApplyPermissions(userPermission, foldersSql, filesSql);

            List<FolderContentItemDto> folderContent;
            using (IRecordset rs = folderContentSql.SelectUnionAllQuery(foldersSql.GetQuery(), filesSql.GetQuery()))
            {
                folderContent = this.MapAdoRecordSetToModel<FolderContentItemDto>(rs);
            }
            
            // Paging totals are set before the page size check, so they stay on the result even
            // when that check fails and Content is left unset.
            SetPagingResult(result, folderContentSql, folderContent.Count, request);

            if (!request.IsPageSizeValid(result, result))
            {
                return result;
            }

            result.Content = folderContent;

            return result;
        }

        private void SetPagingResult(GetFolderContentResult result, SQLBasicBuilder folderContentSql, 
            int folderContentResultsCount, FolderContentRequest message)
        {
            // With builder paging on, the totals and page number come from the builder. Without
            // it, the returned rows are the whole set: 37 rows give TotalItems 37,
            // CalculatedPageSize 37 and the requested page number.
            result.TotalItems = folderContentSql.Paging ? folderContentSql.CachedCount : folderContentResultsCount;
            result.ActualPageNumber = folderContentSql.Paging ? folderContentSql.PageNumber : message.Page;
            result.CalculatedPageSize = folderContentSql.Paging ? message.PerPage : folderContentResultsCount;
        }

        /// <summary>
        /// CanListFiles suppresses the folders branch and CanListFolders the files branch, each by
        /// a WHERE that is always false. CanListAll leaves both branches, and CanNotList never
        /// reaches this method.
        /// </summary>
        private void ApplyPermissions(FolderContentUserPermission userPermission, SQLBasicBuilder foldersSql, SQLBasicBuilder filesSql)
        {
            if (userPermission == FolderContentUserPermission.CanListFiles)
            {
                //do filter everything, return empty
                foldersSql.AddAndToWhere("1=2");
            }

            if (userPermission == FolderContentUserPermission.CanListFolders)
            {
                //do filter everything, return empty
                filesSql.AddAndToWhere("1=2");
            }
        }

        /// <summary>
        /// Two MayXF checks on the folder give four outcomes. Listfiles plus viewsubfolders gives
        /// CanListAll, listfiles alone CanListFiles, viewsubfolders alone CanListFolders, and
        /// neither CanNotList.
        /// </summary>
        private FolderContentUserPermission GetUserPermission(SILFolder folder)
        {
            if (folder == null)
            {
                return FolderContentUserPermission.CanNotList;
            }

            bool CanViewSubfolders = _currentUser.MayXF(folder.InstID, folder.ID.ToString(), 
                folder.FolderType, folder.SystemType,folder.Owner, "viewsubfolders");
            bool CanListFiles = _currentUser.MayXF(folder.InstID, folder.ID.ToString(), folder.FolderType, 
                folder.SystemType,folder.Owner, "listfiles");
            
            if (CanListFiles && CanViewSubfolders)
            {
                return FolderContentUserPermission.CanListAll;
            }
            
            if (CanListFiles)
            {
                return FolderContentUserPermission.CanListFiles;
            }
            
            if (!CanViewSubfolders)
            {
                return FolderContentUserPermission.CanNotList;
            }
            
            return FolderContentUserPermission.CanListFolders;
        }

        private void ApplyFilter(SQLBasicBuilder folderContentSql, FolderContentRequest message)
        {
            // From VB: For backward compatibility with the old UI: SP used to always apply
            // filtering to the Name, but that will be false if there is no name
            if (!string.IsNullOrEmpty(message.Name))
            {
                // The LIKE is added to the outer builder, so it filters folder and file names
                // alike.
                folderContentSql.AddAndToWhere("({0})",
                    _queryFormatter.BuildLikeForSQL("Name", message.Name ?? "", true, true, true, false));
            }
        }
        
        private void ApplySort(SQLBasicBuilder folderContentSql, FolderContentRequest message, ISortingRequest request, ISortedResult result)
        {
            // One direction is used for every sort column. Each column added to the SQL is
            // mirrored into result, so the response reports the sort actually applied.
            var direction = request.IsSortAscending() ? SQLBasicBuilder.OrderDirection.ASC : SQLBasicBuilder.OrderDirection.DESC;
            
            // From VB: ALWAYS NEED TO SORT ON Type FIRST
            folderContentSql.AddColumnToOrderBy("type", direction);
            result.AddSortingField("type", request.IsSortAscending());

            // Matching is case-insensitive. Both time and lastupdatetime sort on LastUpdateTime,
            // and any other value adds no middle key, leaving type then Name.
            switch (message.SortField.ToLower())
            {
                case "size":
                    folderContentSql.AddColumnToOrderBy("Size", direction);
                    result.AddSortingField("Size", request.IsSortAscending());
                    break;
                case "time":
                case "lastupdatetime":
                    folderContentSql.AddColumnToOrderBy("LastUpdateTime", direction);
                    result.AddSortingField("LastUpdateTime", request.IsSortAscending());
                    break;
            }
            
            // From VB: ALWAYS NEED TO SORT ON Name
            folderContentSql.AddColumnToOrderBy("Name", direction);
            result.AddSortingField("Name", request.IsSortAscending());
        }

        private void ApplyPaging(SQLBasicBuilder folderContentSql, FolderContentRequest message)
        {
            // page size was not zero
            if (message.PerPage > 0)
            {
                // With PerPage 0 the builder stays unpaged, and SetPagingResult then reports the
                // row count instead of builder values.
                folderContentSql.Paging = true;
                folderContentSql.Limit = message.PerPage;
                folderContentSql.PageNumber = message.Page;
            }
        }
        
        /// <summary>
        /// The subquery becomes a correlated EXISTS through folders.ID=folderperms.ID. A folder
        /// counts as shared when a folderuser row exists for it, or for the folder in
        /// ParentInheritRights when that is non-zero, and that row has a group or names another
        /// user without the ShareWith bit.
        /// </summary>
        private SQLBasicBuilder GetFoldersSqlBuilder(SILFolder folder)
        {
            var foldersExistUserDirectSharedSql = new SQLBasicBuilder(_queryFormatter, _recordsetFactory, SqlTable.Folders);

            foldersExistUserDirectSharedSql
                .AddLiteralToSelect("1")
                .AddInnerJoin("folderuser", "folderuser.FolderID=CASE WHEN folders.ParentInheritRights=0 THEN folders.ID ELSE folders.ParentInheritRights END")
                .AddAndToWhere("folders.ID=folderperms.ID").AddAndToWhere(
                    $"(folderuser.GroupID != 0 OR (folderuser.Username != '{EscapeSqlString(_currentUser.ID)}' AND (folderuser.Relationship & {(int)FolderShareRelationship.ShareWith}) = 0))");

            var foldersExistUserDirectSharedSqlGetQuery = foldersExistUserDirectSharedSql.GetQuery();
            
            // FORCE INDEX(Entry) is a MySQL index hint carried in the FROM text.
            SQLBasicBuilder foldersSql = new SQLBasicBuilder(_queryFormatter, _recordsetFactory,  "folderperms FORCE INDEX(Entry)", false);
            
            // Column order and count must match GetFilesSqlBuilder for the UNION ALL. Folders fill
            // Size with NULL, and files fill FolderType and IsShared with NULL.
            foldersSql.AddColumnToSelect("folderperms", "Id")
                .AddColumnToSelect("folders", "ParentId")
                .AddComputedColumnToSelect($"{(int)FolderContentItemType.Folder}", "Type")
                .AddColumnToSelect("folders", "Name")
                .AddAliasColumnToSelect("folderperms", "FolderPath", "Path")
                .AddAliasColumnToSelect("folders", "LastContentActivityStamp", "LastUpdateTime")
                .AddComputedColumnToSelect("NULL", "Size")
                .AddColumnToSelect("folders", "FolderType")
                .AddComputedColumnToSelect(_currentUser.HasAccessToFolders() 
                    ? "CASE WHEN EXISTS(" + foldersExistUserDirectSharedSqlGetQuery + ") THEN 1 ELSE 0 END" 
                    : "NULL", "IsShared")
                .AddLeftJoin("folders", "folderperms.ID=folders.ID")
                .AddLeftJoin("folders", "targetfolder", "folders.LinkID=targetfolder.ID")
                //Folder visibility by this user
                .AddAndToWhere(_currentUser.GetMyUsernameWHEREClauseForFolderPerms("folderperms"))
                .AddAndToWhere("folders.ParentID={0}", FolderGetFunctional(ref folder).ID)
                .AddAndToWhere("folders.FolderType NOT IN ({0})", 
                    SILUtility.MakeDelimString(",", ((int)FolderType.MyFolderBackupFolder).ToString(), ((int)FolderType.MyFolderAccountFolder).ToString(), ((int)FolderType.MyFolderFTPDefaultFolder).ToString(), ((int)FolderType.WorkspaceRecycleBin).ToString()));
            
            return foldersSql;
        }

        /// <summary>
        /// Doubles backslashes first, then single quotes, so the text can sit inside a quoted SQL
        /// literal; for example a'b\c becomes a''b\\c. A null value returns null.
        /// </summary>
        private static string EscapeSqlString(string value)
        {
            if (value == null)
            {
                return null;
            }

            return value.Replace("\\", "\\\\").Replace("'", "''");
        }

        private SQLBasicBuilder GetFilesSqlBuilder(SILFolder folder, FolderContentUserPermission userPermission)
        {
            SQLBasicBuilder filesSql = new SQLBasicBuilder(_queryFormatter, _recordsetFactory, "folderperms");
            
            filesSql.AddColumnToSelect("files", "Id")
                .AddAliasColumnToSelect("folderperms", "ID", "ParentId")
                .AddComputedColumnToSelect($"{(int)FolderContentItemType.File}", "Type")
                .AddColumnToSelect("files", "Name")
                .AddComputedColumnToSelect("CONCAT(folderperms.FolderPath,'/',files.Name)", "Path")
                .AddAliasColumnToSelect("files", "UploadStamp", "LastUpdateTime")
                .AddAliasColumnToSelect("files", "FileSize", "Size")
                .AddComputedColumnToSelect("NULL", "FolderType")
                .AddComputedColumnToSelect("NULL", "IsShared")
                .AddLeftJoin("folders", "folderperms.ID=folders.ID")
                .AddLeftJoin("files", (folder.IsVirtual() ? "folders.LinkID" : "folders.ID") + "=files.FolderID")
                .AddLeftJoin("users", "files.UploadUsername=users.Username")
                //Current user visibility to the folder(or its parents if they are shared)
                .AddAndToWhere(_currentUser.GetMyUsernameWHEREClauseForFolderPerms("folderperms"))
                .AddAndToWhere("folderperms.ID={0}", folder.ID)
                .AddAndToWhere("files.ID IS NOT NULL");

            // Users with only listfiles rights see files with any Deleted value other than
            // Offline; all other users see only NotDeleted files.
            if (userPermission != FolderContentUserPermission.CanListFiles)
            {
                filesSql.AddAndToWhere("files.Deleted={0}", (int)FileDeletedFlagEnum.NotDeleted);
            }
            else
            {
                filesSql.AddAndToWhere("files.Deleted<>{0}", (int)FileDeletedFlagEnum.Offline);
            }

            return filesSql;
        }

        /// <summary>
        /// Creates one T per row until EOF and sets each public property from the column of the
        /// same name. A property whose conversion throws is logged and left at its default. Any
        /// other exception discards all rows and returns null.
        /// </summary>
        private List<T> MapAdoRecordSetToModel<T>(IRecordset recordset) where T : class, new()
        {
            try
            {
                var data = new List<T>();
                while (!recordset.EOF)
                {
                    var item = new T();

                    foreach (PropertyInfo prop in item.GetType().GetProperties())
                    {
                        try
                        {
                            PropertyInfo propertyInfo = item.GetType().GetProperty(prop.Name);
                            if (propertyInfo == null)
                            {
                                continue;
                            }

                            // Nullable properties convert to their underlying type, so an int?
                            // property is converted as int.
                            Type t = Nullable.GetUnderlyingType(propertyInfo.PropertyType) ?? propertyInfo.PropertyType;

                            object safeValue = (recordset[prop.Name] == null) ? null : Convert(recordset[prop.Name].Value, t);

                            propertyInfo.SetValue(item, safeValue, null);
                        }
                        catch (Exception e)
                        {
                            _logger.LogMessage(LogLev.error, "Error converting " + prop.Name + ": " + e.Message);
                        }
                    }

                    data.Add(item);
                    recordset.MoveNext();
                }
                return data;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// DBNull gives null. Enums are parsed by name from strings or built from numbers, so a
        /// stored 1 becomes the member with value 1. Values not implementing IConvertible pass
        /// through unchanged, and everything else goes through Convert.ChangeType.
        /// </summary>
        public object Convert(object value, Type type)
        {

            if (value is DBNull)
            {
                return null;
            }

            if (type.IsEnum)
            {
                var stringValue = value as string;

                if (stringValue != null)
                {
                    return System.Enum.Parse(type, (string)value);
                }

                return System.Enum.ToObject(type, value);
            }

            if (!(value is IConvertible))
            {
                return value;
            }

            return System.Convert.ChangeType(value, type);
        }

        private readonly IRecordsetFactory _recordsetFactory;
        private readonly IQueryFormatter   _queryFormatter;
        private readonly IFolderEngine     _folderEngine;
        private readonly ICurrentUser      _currentUser;
        private readonly ISILGetMsg _i18N;
        private readonly ILogger           _logger;
    }
}
