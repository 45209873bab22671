/*
 * Serves the transfer status list query for organization administrators: it rejects other users,
 * then validates the two historical-period filters, paging, the sort field and the user IP filter,
 * and finally asks the transfer status service for a page limited to the caller's InstID. Each
 * check writes its error into the result and ends the call at the first failure, so later checks
 * never see rejected input. After a query succeeds, the handler asks again with a lower page
 * number whenever the requested page lies past the last page the service reports.
 */
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using System.Collections.Generic;
using ValvoVex.Crypto.Contracts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.TransferStatus;
using ValvoVex.DMZ.Application.Contracts.TransferStatus.Service;
using ValvoVex.DMZ.Application.TransferStatus.Service;
using ValvoVex.DMZ.Cryptography.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using ValvoVex.XferStatusServer.StatusApi;
using static ValvoVex.DMZ.Core.AddressMask;

namespace ValvoVex.DMZ.Application.TransferStatus
{
    public class GetTransferStatusListHandler : IRequestHandler<GetTransferStatusListRequest, GetTransferStatusListResult>
    {
        /// <summary>
        /// Upper bound in seconds for both period filters: 3600 passes and 3601 fails.
        /// </summary>
        private const int MAX_HISTORICAL_DATA_SECONDS = 60 * 60; // 1 hour
        private const int MIN_HISTORICAL_DATA_SECONDS = 0; // none
        private readonly ITransferStatusService _transferStatusService;
        private readonly ICurrentUser _user;
        private readonly ISILGetMsg _i18N;
        /// <summary>
        /// Handed to the request's sort-field check as the accepted sort names.
        /// </summary>
        private readonly List<string> _validSortFields = new List<string>
        {
            "CurrentBytes",
            "Direction",
            "FileName",
            "FolderName",
            "ModuleName",
            "TimeStarted",
            "TimeEnded",
            "TotalBytes",
            "TransferRate",
            "TransferStatus",
            "UserIp",
            "UserLoginName",
            "UserFullName"
        };

        public GetTransferStatusListHandler(
            ITransferStatusService transferStatusService,
            ICurrentUser user,
            ISILGetMsg i18N)
        {
            _transferStatusService = transferStatusService;
            _user = user;
            _i18N = i18N;
        }

        


        public GetTransferStatusListResult Handle(GetTransferStatusListRequest request)
        {
            var output = new GetTransferStatusListResult();

            // Authorization comes first, so a non-admin gets a security error even when the rest
            // of the request is malformed.
            if (!_user.IsOrgAdmin())
            {
                output.Error = new Error
                {
                    Description = _i18N.GetMsg(90502),
                    ErrorType = ErrorType.Security
                };

                return output;
            }

            //Check that given historical data values are between 0 and 1 hour
            if (!IsHistoricalDataValid(request, output))
            {
                return output;
            }

            // This runs after the range check, so a copied RecentlyCompletedPeriod is already
            // known to be in range; when both periods are null, the distribution period stays
            // null.
            request.StatusDistributionPeriod = request.StatusDistributionPeriod ?? request.RecentlyCompletedPeriod;

            // Page size is clamped before paging is checked. The output is passed to each check so
            // that it can record its error, and the || short-circuit skips the sort check once
            // paging has failed.
            request.ClampPageSize();
            if (!request.IsPagingValid(output) || !request.IsSortFieldValid(output, _validSortFields))
            {
                return output;
            }

            if (!ValidateUserIpFilter(request, output))
            {
                return output;
            }

            // Example: the request asks for page 5 but the service reports ActualPageNumber 3.
            // Page becomes 3 and the query repeats, and the second result is kept because 3 is not
            // greater than 3. Each pass replaces output, so only the last query's result is
            // returned.
            var adjustedForDbResults = false;
            while (!adjustedForDbResults)
            {
                output = _transferStatusService.Get(request, _user.InstID);

                if (request.Page > output.ActualPageNumber)
                {
                    request.Page = output.ActualPageNumber;
                }
                else
                {
                    adjustedForDbResults = true;
                }
            }



            return output;
        }

        /// <summary>
        /// Check that given historical data values are between accepted range
        /// </summary>
        /// <param name="request">User's filter</param>
        /// <param name="result">The result</param>
        /// <returns>true if values are valid</returns>
        private bool IsHistoricalDataValid(GetTransferStatusListRequest request, GetTransferStatusListResult result)
        {
            // Null means the filter was not given and counts as valid; otherwise the range is
            // inclusive at both ends, from 0 to 3600 seconds.
            bool isValidRange(int? value)
            {
                return value == null || (MIN_HISTORICAL_DATA_SECONDS <= value && value <= MAX_HISTORICAL_DATA_SECONDS);
            }

            var isRecentlyComletedValueValid = isValidRange(request.RecentlyCompletedPeriod);
            var isStatusDistributionValueValid = isValidRange(request.StatusDistributionPeriod);

            // Both periods are evaluated before anything is reported, so one
            // InvalidParametersError can carry an item for each bad field.
            if (!isRecentlyComletedValueValid || !isStatusDistributionValueValid)
            {
                var invalidParametersError = new InvalidParametersError
                {
                    Description = _i18N.GetMsg(90504)
                };

                if (!isRecentlyComletedValueValid)
                {
                    invalidParametersError.Errors.Add(
                        new ErrorItem { FieldName = "RecentlyCompletedPeriod",
                            FieldValue = request.RecentlyCompletedPeriod,
                            Message = _i18N.GetMsg(90503, MIN_HISTORICAL_DATA_SECONDS.ToString(), MAX_HISTORICAL_DATA_SECONDS.ToString()) });
                }

                if (!isStatusDistributionValueValid)
                {
                    invalidParametersError.Errors.Add(
                        new ErrorItem { FieldName = "StatusDistributionPeriod",
                            FieldValue = request.StatusDistributionPeriod,
                            Message = _i18N.GetMsg(90503, MIN_HISTORICAL_DATA_SECONDS.ToString(), MAX_HISTORICAL_DATA_SECONDS.ToString()) });
                }

                result.Error = invalidParametersError;

                return false;
            }

            return true;
        }

        private bool ValidateUserIpFilter(GetTransferStatusListRequest request, GetTransferStatusListResult result)
        {
            // A non-empty value is accepted only when AddressMask's Parse returns an
            // IPAddressRange; any other parse result produces a parameter error naming userIp.
            if (string.IsNullOrEmpty(request.UserIp) || Parse(request.UserIp) is IPAddressRange)
                // Spec: If userIp is null, it will use filter of InstID
                // matching user's current InstID.  Skip check
            {
                return true;
            }

            result.Error = new InvalidParametersError
            {
                Description = _i18N.GetMsg(90504),
                Errors = new List<ErrorItem>
                {
                    new ErrorItem
                    {
                        FieldName = "userIp", Message = _i18N.GetMsg(90505, "userIp"), FieldValue = request.UserIp
                    }
                }
            };

            return false;
        }
    }
}
