/*
 * Returns a page of per-user "is new" records for one file, limited to organization admins or
 * higher. Handle runs in a fixed order: permission check, page-size clamping, paging validation,
 * engine fetch, then a page-size check against the collection info the engine filled in. It
 * finishes by mapping the list and copying the actual paging and sort fields from that same info.
 * Any failed step returns the result early with its error set.
 */
using System.Collections.Generic;
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Files
{
    public class GetFileIsNewForUsersHandler : IRequestHandler<FileIsNewForUserPagedRequest, FileIsNewForUsersResult>
    {
        private readonly IFileEngine fileEngine;
        private readonly IGlobalEngine globalEngine;
        private readonly ICurrentUser _currentUser;
        private readonly ISILGetMsg _i18N;

        /// <summary>
        /// Here 2020 maps to Forbidden, which is what the permission check relies on when it passes
        /// 2020 through this table.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodesToErrorTypes = new Dictionary<int, ErrorType>
        {
            {2058, ErrorType.NotFound},
            {2020, ErrorType.Forbidden},
        };

        public GetFileIsNewForUsersHandler(
            IFileEngine fileEngine, IGlobalEngine globalEngine, ICurrentUser currentUser, ISILGetMsg i18N)
        {
            this.fileEngine = fileEngine;
            this.globalEngine = globalEngine;
            _currentUser = currentUser;
            _i18N = i18N;

            // Files are never owned by folders, and API returns detail need sense of folder context
            currentUser.ResetFolderState();
        }

        public FileIsNewForUsersResult Handle(FileIsNewForUserPagedRequest request)
        {
            var result = new FileIsNewForUsersResult();

            if (!_currentUser.IsOrgAdminOrHigher())
            {
                result.SetError(2020, _i18N.GetMsg(90517), _errorCodesToErrorTypes);
                return result;
            }

            // Clamping runs before IsPagingValid, so validation sees the adjusted page size.
            request.ClampPageSize();

            if (!request.IsPagingValid(result))
            {
                return result;
            }

            // The engine fills this through ref; the later page-size check and the paging and sort
            // metadata all read from it, so it must come from this fetch.
            OutCollectionInfo info = new OutCollectionInfo();
            var list = fileEngine.FileGetPagedRenewInfo(request.Id, ref info, request.Page, request.PerPage,
                request.SortField, request.IsSortAscending());

            if (list is null)
            {
                result.SetError(globalEngine.ErrorCode, globalEngine.ErrorDescription, _errorCodesToErrorTypes);
            }
            else
            {
                // This check needs the info returned by the fetch, which is why it comes after the
                // engine call rather than with the earlier paging checks.
                if (!request.IsPageSizeValid(info, result))
                {
                    return result;
                }

                result.FileIsNewForUsers = Mapper.Map<List<FileIsNewForUserDto>>(list);
                result.SetActualPaging(info);
                result.SetActualSortedFields(info);
            }

            return result;
        }
    }
}
