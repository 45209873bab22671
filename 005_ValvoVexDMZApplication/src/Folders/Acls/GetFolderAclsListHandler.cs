/*
 * Returns one sorted page of a folder's access list, with users and groups merged into one list.
 * Handle clamps and checks the paging arguments, then loads the user list and the group list from
 * the folder engine and concatenates them. It fills pagination info from the merged count, sorts
 * by Name, slices out the requested page and gives each entry on it a prefixed id. If either
 * engine list comes back null, the whole request fails with the global engine's error mapped
 * through _errorCodeMap.
 */
using ValvoVex.DMZ.Application.Contracts.Folders.Acls;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using System.Linq;
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Folders;

namespace ValvoVex.DMZ.Application.Folders.Acls
{
    public class GetFolderAclsListHandler : IRequestHandler<FolderAclListRequest, GetFolderAclListResult>
    {
        private readonly IFolderEngine _folderEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly IFolderAclsIdManager _folderAclsIdManager;

        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2056, ErrorType.NotFound },
            { 2020, ErrorType.NotFound }
        };

        public GetFolderAclsListHandler(IFolderEngine folderEngine, IGlobalEngine globalEngine, IFolderAclsIdManager folderAclsIdManager)
        {
            _folderEngine = folderEngine;
            _globalEngine = globalEngine;
            _folderAclsIdManager = folderAclsIdManager;
        }

        public GetFolderAclListResult Handle(FolderAclListRequest request)
        {
            var globalResult = new GetFolderAclListResult();

            // Clamping runs first so that the validity check sees the adjusted page size.
            request.ClampPageSize();

            if (!request.IsPagingValid(globalResult))
            {
                return globalResult;
            }

            var folderUsers = _folderEngine.FolderUserList(request.Id);
            var folderGroups = _folderEngine.FolderGroupList(request.Id);

            // Both lists must load; a failure on either one discards the other.
            if (folderUsers != null && folderGroups != null)
            {
                var folderAclEntries = folderUsers.Concat(folderGroups).ToList();
                var paginationInfo = new OutCollectionInfo();
                paginationInfo.AddSortingField(request.SortField, request.IsSortAscending());
                // TotalItems counts all merged entries, before the page is cut out.
                paginationInfo.TotalItems = folderAclEntries.Count;
                paginationInfo.ActualPageNumber = request.Page;
                paginationInfo.CalculatedPageSize = request.PerPage;
                // When this check fails, globalResult is returned as it stands, without any
                // entries.
                if (!request.IsPageSizeValid(paginationInfo, globalResult))
                {
                    return globalResult;
                }

                // Paging is done in memory on the merged list. With Page 3 and PerPage 25,
                // Skip(50) then Take(25) yields entries 51 to 75 in Name order. The direction
                // comes from the request, but the sort key is always Name.
                folderAclEntries = (request.IsSortAscending()
                        ? folderAclEntries.OrderBy(o => o.Name)
                        : folderAclEntries.OrderByDescending(o => o.Name))
                    .Skip(request.PerPage * (request.Page - 1))
                    .Take(request.PerPage)
                    .ToList();

                // Ids are assigned only to the entries on the returned page.
                folderAclEntries.ForEach(x => x.EntryId = _folderAclsIdManager.GetNewId(x));

                globalResult.FolderAcls = folderAclEntries;
                globalResult.SetActualPaging(paginationInfo);
                globalResult.SetActualSortedFields(paginationInfo);
            }
            else
            {
                globalResult.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }

            return globalResult;
        }
    }
}
