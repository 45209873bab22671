/*
 * Returns a page of folder summaries filtered by name, path and the contacts they are shared to.
 * Handle clamps and validates paging, and returns an empty result when a SharedTo filter names
 * anyone outside the user's contact list. Otherwise it calls the folder engine, which fills an
 * OutCollectionInfo through ref; that object supplies the page-size check and the actual paging
 * and sort fields. A null list from the engine becomes an error taken from the global engine.
 */
namespace ValvoVex.DMZ.Application.Folders
{
    using System.Collections.Generic;
    using System.Linq;
    using AutoMapper;
    using ValvoVex.DMZ.Application.Contracts.Contacts;
    using ValvoVex.DMZ.Application.Contracts.Folders;
    using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
    using ValvoVex.DMZ.Application.Contracts.Request;
    using ValvoVex.DMZ.Application.Contracts.Result;
    using ValvoVex.DMZ.Application.Contracts.Result.Errors;
    using ValvoVex.DMZ.ClassLib;

    public class GetFolderListHandler : IRequestHandler<GetFolderListRequest, GetFolderListResult>
    {
        private readonly IFolderEngine _folderEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly IRequestHandler<ContactListRequest, ContactListResult> _contactListHandler;

        /// <summary>
        /// Only engine error 2020 is given ErrorType.Forbidden here.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2020, ErrorType.Forbidden },
        };

        public GetFolderListHandler(IFolderEngine folderEngine, IGlobalEngine globalEngine, IRequestHandler<ContactListRequest, ContactListResult> contactListHandler)
        {
            this._folderEngine = folderEngine;
            this._globalEngine = globalEngine;
            this._contactListHandler = contactListHandler;
        }

        public GetFolderListResult Handle(GetFolderListRequest request)
        {
            var result = new GetFolderListResult();

            // The page size is clamped before IsPagingValid runs; an invalid request returns with
            // whatever IsPagingValid recorded in result.
            request.ClampPageSize();
            if (!request.IsPagingValid(result))
            {
                return result;
            }

            var outCollectionInfo = new OutCollectionInfo();
            if (request.SharedTo.Length > 0)
            {
                ContactListResult contacts = this._contactListHandler.Handle(new ContactListRequest());
                // Any requested id missing from the contacts ends the request. For example,
                // SharedTo [5, 9] with only contact 5 returns no folders and no error, with paging
                // and sort fields taken from an empty OutCollectionInfo.
                if (request.SharedTo.Any(sharedToId => contacts.Contacts.All(contact => contact.Identifier != sharedToId)))
                {
                    result.SetActualPaging(outCollectionInfo);
                    result.SetActualSortedFields(outCollectionInfo);
                    return result;
                }
            }

            IEnumerable<SILFolder>? folderList = this.InvokeEngineFolderListSummary(request, ref outCollectionInfo);
            if (folderList != null)
            {
                // The page size is checked against the OutCollectionInfo the engine filled; on
                // failure the result is returned without folders.
                if (!request.IsPageSizeValid(outCollectionInfo, result))
                {
                    return result;
                }

                result.Folders = Mapper.Map<List<SILFolder>, List<FolderDto>>(folderList.ToList());
                result.SetActualPaging(outCollectionInfo);
                result.SetActualSortedFields(outCollectionInfo);
            }
            else
            {
                result.SetError(this._globalEngine.ErrorCode, this._globalEngine.ErrorDescription, this._errorCodeMap);
            }

            return result;
        }

        private IEnumerable<SILFolder>? InvokeEngineFolderListSummary(GetFolderListRequest message, ref OutCollectionInfo outCollectionInfo)
        {
            // Passes the page, per-page count, sort field and direction, name, path and SharedTo
            // filters; the engine writes totals and sorting back into outCollectionInfo.
            return this._folderEngine.FolderListSummary(
                ref outCollectionInfo,
                message.Page,
                message.PerPage,
                message.SortField,
                message.IsSortAscending(),
                string.Empty,
                message.Name,
                message.Path,
                message.SharedTo,
                true,
                true);
        }
    }
}
