/*
 * Returns one page of an org's SAML identity providers, with the paging and sort that were
 * actually applied. The page size is clamped and checked, then the org engine runs the query and
 * fills an OutCollectionInfo with collection details. The page is checked against that info before
 * the list, paging and sort fields are copied into the result.
 */
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.SingleSignon;
using ValvoVex.DMZ.ClassLib;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Auth
{
    public class GetIdentityListHandler : IRequestHandler<IdentityProvidersListRequest, IdentityProvidersListResult>
    {
        private readonly IGlobalEngine _globalEngine;
        private readonly IOrgEngine _orgEngine;

        /// <summary>
        /// Only engine code 2072 is classified here, as NotFound.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            {2072, ErrorType.NotFound},
        };

        public GetIdentityListHandler(IGlobalEngine globalEngine, IOrgEngine orgEngine)
        {
            _globalEngine = globalEngine;
            _orgEngine = orgEngine;
        }

        public IdentityProvidersListResult Handle(IdentityProvidersListRequest request)
        {
            var result = new IdentityProvidersListResult();
            // Clamping runs before IsPagingValid, so the check sees the adjusted page size.
            request.ClampPageSize();
            if (!request.IsPagingValid(result))
            {
                return result;
            }

            var outCollectionInfo = new OutCollectionInfo();
            // outCollectionInfo starts empty and is filled by this call; the later paging and sort
            // steps read it.
            var idpInformationDtos = _orgEngine.InstGetSAMLIdentityProviders(request.OrgId, outCollectionInfo, request.Page, request.PerPage, request.SortField, request.IsSortAscending(), true);

            if (idpInformationDtos != null)
            {
                // This check needs the collection details from the query, so it cannot run before
                // the query.
                if (!request.IsPageSizeValid(outCollectionInfo, result))
                {
                    return result;
                }

                result.IdentityProviders = idpInformationDtos;
                result.SetActualPaging(outCollectionInfo);
                result.SetActualSortedFields(outCollectionInfo);
            }
            else
            {
                // A null list counts as failure, and its code and text are read from the global
                // engine, not the org engine.
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }

            return result;
        }
    }
}
