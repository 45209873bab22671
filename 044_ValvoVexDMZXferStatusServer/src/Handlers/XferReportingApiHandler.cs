/*
 * Answers transfer-status report requests by merging live transfers with historical ones, when a
 * positive time window is asked for, then filtering, summarising, sorting and paging them in
 * memory. GetStatus drives the pipeline. Org, per-field wildcard, IP and free-text search filters
 * run first. The narrowed set is then materialised and tallied into a status distribution. The
 * recently-completed window and the status filter apply next, before multi-key sorting and paging.
 * The response echoes the sort fields and directions actually used, along with the total count and
 * a page number clamped to the pages that exist.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using System.Linq.Expressions;
using System.Text.RegularExpressions;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.XferStatusServer.Contracts;
using ValvoVex.DMZ.XferStatusServer.Infrastructure;
using ValvoVex.XferStatusServer.StatusApi;
 
namespace ValvoVex.DMZ.XferStatusServer.Handlers
{
    /// <summary>
    /// Both public calls share GetStatus; the only instance state is the injected collaborators, so
    /// everything about a request lives in locals and the response object.
    /// </summary>
    public class XferReportingApiHandler : XferStatusReportingAPI.Iface, XferStatusReportingAPI.ISync
    {
        private readonly ITransfersManager _transfersManager;
        private readonly IClock _clock;

        private readonly ILogger _logger;

        /// <summary>
        /// Upper bound, in seconds, for both RecentlyCompletedPeriod and StatusDistributionPeriod;
        /// larger requested windows are cut down to 3600 before anything else uses them.
        /// </summary>
        private const int MAX_HISTORICAL_DATA_SECONDS = 3600;
        /// <summary>
        /// Window, in seconds, for counting finished transfers that ended very recently; it feeds
        /// LingeringTransfers whatever distribution period was requested.
        /// </summary>
        private const int LINGERING_TRANSFERS_PERIOD = 30;
        /// <summary>
        /// A filter value of exactly this means match-all for the field filters and search; at
        /// either end of a term it turns the term into a prefix, suffix or contains match.
        /// </summary>
        private const string WILDCARD = "*";

        /// <summary>
        /// Maps a case-insensitive field name to its selector; used to build sort keys and, once
        /// compiled, to read string fields for the per-field filters. A requested sort field
        /// missing from this table is ignored.
        /// </summary>
        private static readonly Dictionary<string, Expression<Func<XferStatusThrift, object>>> SupportedSortFields = new Dictionary<string, Expression<Func<XferStatusThrift, object>>>(StringComparer.InvariantCultureIgnoreCase)
        {
            { "UserLoginName", s => s.UserLoginName },
            { "UserRealName", s => s.UserRealName },
            { "UserIp", s => s.UserIp },
            { "FolderName", s => s.FolderName },
            { "FileName", s => s.FileName },
            { "Direction", s => s.Direction },
            { "TransferStatus", s => s.TransferStatus },
            { "ModuleName", s => s.ModuleName },
            { "CurrentBytes", s => s.CurrentBytes },
            { "TotalBytes", s => s.TotalBytes },
            { "TimeStarted", s => s.TimeStarted },
            { "TimeEnded", s => s.TimeEnded },
            { "TransferRate", s => s.TransferRate },
        };

        /// <summary>
        /// Fields that need a non-default ordering; any other sort field falls back to
        /// Comparer&lt;object&gt;.Default. Keys must match the member names GetPropertyName
        /// returns.
        /// </summary>
        private static readonly Dictionary<string, IComparer<object>> SortComparers = new Dictionary<string, IComparer<object>>(StringComparer.InvariantCultureIgnoreCase)
        {
            { "UserIp", new IPStringComparer()},
            { "TotalBytes", new NullableLongComparer() },
            { "TimeEnded", new NullableLongComparer() },
        };

        /// <summary>
        /// Compared case-sensitively against whole search terms, so "OR" or "Or" is treated as an
        /// ordinary term.
        /// </summary>
        private const string orSeparator = "or";
        private const string andSeparator = " ";
        /// <summary>
        /// Marks the start and end of a multi-word search term such as "john smith".
        /// </summary>
        private const string quotesSeparator = "\"";

        /// <summary>
        /// The clock supplies the "now" that every time-window filter measures back from.
        /// </summary>
        public XferReportingApiHandler(ITransfersManager transfersManager, ILogger logger, IClock clock)
        {
            _transfersManager = transfersManager;
            _logger = logger;
            _clock = clock;
        }

        /// <summary>
        /// Passing null as the org id skips the org filter, so transfers from every org are
        /// reported.
        /// </summary>
        public XferStatusResponse GetXferStatusAll(XferStatusRequest request)
        {
            return GetStatus(null, request);
        }

        public XferStatusResponse GetXferStatusForOrg(int orgId, XferStatusRequest request)
        {
            return GetStatus(orgId, request);
        }

        private XferStatusResponse GetStatus(int? orgId, XferStatusRequest request)
        {
            _logger.Debug("GetStatus: beginning org transfer status request..");
            //set up response
            var response = new XferStatusResponse();

            //collect live transfer data
            List<XferStatusThrift> queryResult = _transfersManager.GetLiveTransferData().Cast<XferStatusThrift>().ToList();
            // Clamps both windows in place on the request object, so later steps and the caller
            // see the clamped values. Example: 7200 becomes 3600, while 0 or a negative value is
            // left unchanged.
            request.RecentlyCompletedPeriod = Math.Min(request.RecentlyCompletedPeriod, MAX_HISTORICAL_DATA_SECONDS);
            request.StatusDistributionPeriod = Math.Min(request.StatusDistributionPeriod, MAX_HISTORICAL_DATA_SECONDS);

            //collect historic data
            if (ShouldQueryHistoricalData(Math.Max(request.RecentlyCompletedPeriod, request.StatusDistributionPeriod)))
            {
                queryResult.AddRange(GetHistoricalTransferData());
            }

            // Every filter below runs in memory over this combined list.
            var query = queryResult.AsQueryable();

            query = ApplyOrgIdFilter(orgId, query);
            query = ApplyStringFilter("UserLoginName", request.UserLoginName, query);
            query = ApplyStringFilter("UserRealName", request.UserRealName, query);
            query = ApplyStringFilter("FolderName", request.FolderName, query);
            query = ApplyStringFilter("FileName", request.FileName, query);
            query = ApplyUserIpFilter(request.UserIp, query);
            // Search runs last among the early filters and, when it applies, enumerates its input
            // straight away rather than adding a deferred predicate.
            query = ApplySearchFilter(request.Search, query);

            // evaluate query for distributions in next step
            query = query.ToList().AsQueryable();
            // Taken before the recently-completed and status filters, so its counts reflect the
            // org, field, IP and search filters but not the requested status list. The list built
            // just above lets its two counting passes reuse one evaluated set instead of
            // re-running every predicate.
            CalculateDistribution(query, request.StatusDistributionPeriod, response);

            // Keeps transfers that are still active plus those that ended within
            // RecentlyCompletedPeriod seconds.
            query = ApplyRecentlyCompletedFilter(request.RecentlyCompletedPeriod, query);
            query = ApplyStatusFilter(request.TransferStatus, query);

            // Also fills response.SortedFields with the keys actually applied.
            query = ApplySorting(request, query, response);

            //evaluate query
            query = query.ToList().AsQueryable();

            // 7) Prepare total count for paging and apply paging
            var totalItem = query.LongCount();
            // totalItem is counted before paging, so TotalItems reflects every match rather than
            // just this page.
            query = ApplyPaging(request, query);

            //query will be enumerated here
            response.Statuses = query.ToList();
            // Runs after enumeration and reports the clamped page number alongside the total.
            SetActualPaging(request, response, totalItem);

            return response;
        }

        private IQueryable<XferStatusThrift> ApplyRecentlyCompletedFilter(int requestRecentlyCompletedPeriod,
            IQueryable<XferStatusThrift> query)
        {
            return ApplyTimeFilter(requestRecentlyCompletedPeriod, query);
        }

        private IQueryable<XferStatusThrift> ApplyStatusDistributionPeriodFilter(int statusDistributionPeriod,
            IQueryable<XferStatusThrift> query)
        {
            return ApplyTimeFilter(statusDistributionPeriod, query);
        }

        /// <summary>
        /// A transfer passes if it still counts as active or if its TimeEnded, read as a DateTime
        /// binary value, is at or after now minus period. Example: with period 30 at 12:00:30,
        /// anything that ended from 12:00:00 on is kept.
        /// </summary>
        private IQueryable<XferStatusThrift> ApplyTimeFilter(int period, IQueryable<XferStatusThrift> query)
        {
            var cutOffTime = _clock.Now.AddSeconds(-period);
            return query.Where(s => IsActiveTransfer(s) || (DateTime.FromBinary(s.TimeEnded)) >= cutOffTime);
        }

        /// <summary>
        /// A Completed status without a positive TimeEnded is reported complete but has no end time
        /// yet; the time filters and the distribution both treat it as still active.
        /// </summary>
        private static bool IsActiveCompletedTransfer(XferStatusThrift s)
        {
            return s.TransferStatus == TransferStatusEnum.Completed && !(s.TimeEnded > 0);
        }

        /// <summary>
        /// Active, Stalled and completed-but-not-ended transfers pass the time filters whatever
        /// their TimeEnded; Failed and ended Completed transfers must fall inside the window.
        /// </summary>
        private static bool IsActiveTransfer(XferStatusThrift s)
        {
            return s.TransferStatus == TransferStatusEnum.Active || s.TransferStatus == TransferStatusEnum.Stalled ||
                   IsActiveCompletedTransfer(s);
        }

        /// <summary>
        /// Makes two passes over the already-filtered set. The first counts finished transfers
        /// inside the fixed 30-second window. The second tallies every transfer in the requested
        /// window by status.
        /// </summary>
        private void CalculateDistribution(IQueryable<XferStatusThrift> query, int statusDistributionPeriod, XferStatusResponse result)
        {
           // Only non-active transfers count as lingering. Example: a Failed transfer that ended
           // 10 seconds ago counts, while an Active one does not.
           var lingeringTransfers = ApplyStatusDistributionPeriodFilter(LINGERING_TRANSFERS_PERIOD, query)
                .Count(t => !IsActiveTransfer(t));

           var filtered = ApplyStatusDistributionPeriodFilter(statusDistributionPeriod, query).ToList();
           var distribution = new XferStatusDistribution();

            foreach (var status in filtered)
            {
                switch (status.TransferStatus)
                {
                    case TransferStatusEnum.Failed:
                        distribution.Failed ++;
                        break;
                    case TransferStatusEnum.Stalled:
                        distribution.Stalled++;
                        break;
                    case TransferStatusEnum.Active:
                        distribution.Active++;
                        break;
                    case TransferStatusEnum.Completed:
                        // A completed transfer without an end time is counted as Active, matching
                        // IsActiveTransfer.
                        if (IsActiveCompletedTransfer(status))
                        {
                            distribution.Active++;
                        }
                        else
                        {
                            distribution.Completed++;
                        }
                        break;
                    default:
                        // Any status value outside these four aborts the whole request with an
                        // exception.
                        throw new ArgumentOutOfRangeException();
                }
            }

            distribution.LingeringTransfers = lingeringTransfers;

            result.StatusDistribution = distribution;
        }


        /// <summary>
        /// The single direction chosen for the request is used for every key, primary and
        /// tie-breakers alike.
        /// </summary>
        private static IQueryable<XferStatusThrift> ApplySorting(XferStatusRequest request,
            IQueryable<XferStatusThrift> query, XferStatusResponse result)
        {
            result.SortedFields = new List<SortField>();

            // 8) Collect all the keys we want to sort by
            var sortKeys = new List<Expression<Func<XferStatusThrift, object>>>();
            var direction = GetSortDirection(request);

            // GetAllSortKeys always yields at least one key, which PerformSorting relies on when
            // it reads sortKeys[0].
            GetAllSortKeys(request, sortKeys);
            return PerformSorting(query, result, direction, sortKeys);
        }

        /// <summary>
        /// The first key sets the order, and each later key only orders items that tie on all
        /// earlier keys. Every key applied is appended to SortedFields in the same order.
        /// </summary>
        private static IOrderedQueryable<XferStatusThrift> PerformSorting(IQueryable<XferStatusThrift> query,
            XferStatusResponse result, SortDirectionEnum direction,
            List<Expression<Func<XferStatusThrift, object>>> sortKeys)
        {
            // 9) Sub-sort
            var sorter = GetSorter(direction);
            var sortField = GetPropertyName(sortKeys[0]);
            var comparer = GetComparer(sortField);
            // The field's comparer is passed here, so UserIp, TotalBytes and TimeEnded use their
            // custom comparers when they are the primary key.
            var result2 = sorter(query, sortKeys[0], comparer);

            SetActualSortField(result, sortField, direction);

            // 10) Apply sorting keys
            for (int index = 1; index < sortKeys.Count; index++)
            {
                var thenSorter = GetThenSorter(direction);
                sortField = GetPropertyName(sortKeys[index]);
                comparer = GetComparer(sortField);
                result2 = thenSorter(result2, sortKeys[index], comparer);

                SetActualSortField(result, sortField, direction);
            }

            return result2;
        }

        /// <summary>
        /// Adds the requested field when it is a supported name, then TimeStarted as a tie-breaker
        /// unless TimeStarted is itself the requested field. Example: "FileName" gives FileName
        /// then TimeStarted; "timestarted" gives only TimeStarted; an unknown name such as "Foo"
        /// gives only TimeStarted.
        /// </summary>
        private static void GetAllSortKeys(XferStatusRequest request, List<Expression<Func<XferStatusThrift, object>>> sortKeys)
        {
            if (!string.IsNullOrEmpty(request.SortField))
            {
                var selector = GetSortProperty(request.SortField);
                if (selector != null)
                {
                    sortKeys.Add(selector);
                }
            }

            if (string.IsNullOrEmpty(request.SortField) || string.Compare(request.SortField, "TimeStarted", StringComparison.InvariantCultureIgnoreCase) != 0)
            {
                sortKeys.Add(s => s.TimeStarted);
            }
        }

        private static IComparer<object> GetComparer(string sortField)
        {
            return SortComparers.TryGetValue(sortField, out var comparer) ? comparer : Comparer<object>.Default;
        }

        private static Expression<Func<XferStatusThrift, object>> GetSortProperty(string sortField)
        {
            return SupportedSortFields.TryGetValue(sortField, out var result) ? result : null;
        }

        /// <summary>
        /// Value-type properties such as TimeEnded are boxed to object in the lambda, which wraps
        /// the member access in a conversion node that the UnaryExpression case unwraps. String
        /// properties such as FileName appear as a bare MemberExpression.
        /// </summary>
        private static string GetPropertyName(Expression<Func<XferStatusThrift, object>> keySelector)
        {
            switch (keySelector.Body)
            {
                case MemberExpression memberExpression:
                    return memberExpression.Member.Name;

                case UnaryExpression unaryExpression:
                    return ((MemberExpression)unaryExpression.Operand).Member.Name;
                    
                default:
                    throw new NotSupportedException("This code is not supported");
            }
        }
        
        private static void SetActualSortField(XferStatusResponse result, string field, SortDirectionEnum direction)
        {
            result.SortedFields.Add(new SortField(field, direction));
        }

        /// <summary>
        /// Descending is the default. Only a case-insensitive "asc" switches to Ascending, so
        /// "ascending" or any other text stays Descending.
        /// </summary>
        private static SortDirectionEnum GetSortDirection(XferStatusRequest request)
        {
            var direction = SortDirectionEnum.Descending;
            if (!string.IsNullOrEmpty(request.SortDirection) && request.SortDirection.ToLower() == "asc")
            {
                direction = SortDirectionEnum.Ascending;
            }

            return direction;
        }

        /// <summary>
        /// Returns the delegate for the first ordering step; a direction outside the two defined
        /// values throws.
        /// </summary>
        private static Func<IQueryable<XferStatusThrift>, Expression<Func<XferStatusThrift, object>>,
                IComparer<object>, IOrderedQueryable<XferStatusThrift>>
            GetSorter(SortDirectionEnum direction)
        {
            switch (direction)
            {
                case SortDirectionEnum.Ascending:
                    return (q, selector, comparer) => q.OrderBy(selector, comparer);
                case SortDirectionEnum.Descending:
                    return (q, selector, comparer) => q.OrderByDescending(selector, comparer);
                default:
                    throw new ArgumentOutOfRangeException(nameof(direction), direction, null);
            }
        }

        /// <summary>
        /// Counterpart for the tie-breaking keys, chaining onto the ordered query produced by the
        /// first step.
        /// </summary>
        private static Func<IOrderedQueryable<XferStatusThrift>, Expression<Func<XferStatusThrift, object>>,
                IComparer<object>
                , IOrderedQueryable<XferStatusThrift>> GetThenSorter(SortDirectionEnum direction)
        {
            switch (direction)
            {
                case SortDirectionEnum.Ascending:
                    return (q, selector, comparer) => q.ThenBy(selector);
                case SortDirectionEnum.Descending:
                    return (q, selector, comparer) => q.ThenByDescending(selector);
                default:
                    throw new ArgumentOutOfRangeException(nameof(direction), direction, null);
            }
        }

        /// <summary>
        /// A null orgId leaves the query unfiltered; otherwise only transfers whose OrgId equals it
        /// remain.
        /// </summary>
        private static IQueryable<XferStatusThrift> ApplyOrgIdFilter(int? orgId,
            IQueryable<XferStatusThrift> result)
        {
            if (orgId.HasValue)
            {
                result = result.Where(l => l.OrgId == orgId);
            }
            return result;
        }

        /// <summary>
        /// propertyName must be a key of SupportedSortFields that selects a string, because the
        /// selector is looked up there, compiled once and its result cast to string. Empty text,
        /// whitespace or a lone * skips the filter.
        /// </summary>
        private IQueryable<XferStatusThrift> ApplyStringFilter(string propertyName, string querystring, IQueryable<XferStatusThrift> query)
        {
            if (!ShouldFilter(querystring))
            {
                return query;
            }

            var propertySelector = GetSortProperty(propertyName).Compile();

            var predicate = GetWildcardStringPredicate(querystring);
            return query.Where(s => predicate((string)propertySelector(s)));
        }

        /// <summary>
        /// A transfer matches a term if its login name, real name, folder or file name matches the
        /// term as a wildcard pattern, or if its IP matches the IP predicate. The result is the
        /// union of the or-separated groups.
        /// </summary>
        private IQueryable<XferStatusThrift> ApplySearchFilter(string querystring, IQueryable<XferStatusThrift> query)
        {
            if (!ShouldFilter(querystring))
            {
                return query;
            }

            var stringQueryWithoutWildCards = RemoveWildCards(querystring);
            // Built once from the whole search text, with its outer wildcards stripped for range
            // parsing. If that text does not parse as a range, the raw text is used as a wildcard
            // pattern against the IP.
            var ipPredicate = GetIpStringPredicate(stringQueryWithoutWildCards, querystring);
            // Splits after each space and keeps the space on the preceding piece. Example: alice
            // "john smith" or bob gives 'alice ', '"john ', 'smith" ', 'or ', 'bob'.
            var splitQuery = Regex.Split(querystring, @"(?<=[ ])");

            var listOfUsersToBeFiltered = new List<string>();
            var concatenatedUsersList = "";
            var isSearchingForUserInQuotes = false;

            // A piece ending in a quote closes a phrase, a piece starting with one opens it, and
            // pieces in between are appended. The example above yields alice, john smith, or and
            // bob. A single quoted word like "x" closes on its own piece and becomes x.
            for (int i = 0; i < splitQuery.Length; i++)
            {
                if (splitQuery[i].Trim().EndsWith(quotesSeparator))
                {
                    concatenatedUsersList += splitQuery[i];
                    splitQuery[i] = concatenatedUsersList.Replace(quotesSeparator, "");
                    concatenatedUsersList = "";
                    listOfUsersToBeFiltered.Add(splitQuery[i].Trim());
                    isSearchingForUserInQuotes = false;
                }
                else if (isSearchingForUserInQuotes || splitQuery[i].Trim().StartsWith(quotesSeparator))
                {
                    concatenatedUsersList += splitQuery[i];
                    isSearchingForUserInQuotes = true;

                }
                else if (!string.IsNullOrWhiteSpace(splitQuery[i]))
                {
                    listOfUsersToBeFiltered.Add(splitQuery[i].Trim());
                }
            }

            var searchResults = new List<XferStatusThrift>();
            var searchQuery = query;

            // Build the query
            foreach (var user in listOfUsersToBeFiltered)
            {
                // Terms between "or" words are ANDed; each "or" closes the current group and
                // starts a new one from the unfiltered query. For "a b or c" the results are
                // matches for a and b plus matches for c, with duplicates removed. Only a term that
                // is exactly "or" acts as a separator.
                if (user != orSeparator)
                {
                    var userWildCardPrediction = GetWildcardStringPredicate(user);

                    searchQuery = searchQuery.Where(s =>
                        userWildCardPrediction(s.UserLoginName) ||
                        userWildCardPrediction(s.UserRealName) ||
                        ipPredicate(s.UserIp) ||
                        userWildCardPrediction(s.FolderName) ||
                        userWildCardPrediction(s.FileName));
                }
                else
                {
                    searchResults.AddRange(searchQuery);
                    searchQuery = query;
                }
            }

            // Adds the last group, which has no trailing or; with no or at all, this is the only
            // group.
            searchResults.AddRange(searchQuery);

            query = searchResults.Distinct().AsQueryable();

            return query;

        }

        /// <summary>
        /// Unlike the string filters, only empty or whitespace text skips this filter; a lone * is
        /// passed on to GetIpStringPredicate.
        /// </summary>
        private IQueryable<XferStatusThrift> ApplyUserIpFilter(string querystring, IQueryable<XferStatusThrift> query)
        {
            if (string.IsNullOrWhiteSpace(querystring))
            {
                return query;
            }

            var predicate = GetIpStringPredicate(querystring, querystring);

            return query.Where(s => predicate(s.UserIp));
        }

        /// <summary>
        /// Tries querystring as an IP range and, failing that, uses rawQueryString as a wildcard
        /// pattern against the IP text. The two arguments differ only when the search filter has
        /// stripped wildcards first.
        /// </summary>
        private static Func<string, bool> GetIpStringPredicate(string querystring, string rawQueryString)
        {
            var ipRange = TryParseIpRange(querystring);
            if (ipRange != null)
                return s => ipRange.IsMatch(s);

            return GetWildcardStringPredicate(rawQueryString);
        }

        /// <summary>
        /// Only an ArgumentException counts as unparseable and becomes null; any other exception
        /// from parsing propagates.
        /// </summary>
        private static IPAddressRange TryParseIpRange(string querystring)
        {
            try
            {
                return IPAddressRange.Parse(querystring);
            }
            catch (ArgumentException)
            {
                return null;
            }
        }

        /// <summary>
        /// A null or empty list disables the filter. A Completed transfer passes only with a
        /// positive TimeEnded, so a completed-but-not-ended transfer is dropped even when Completed
        /// is listed. Listing Active does not bring it back, because its status value stays
        /// Completed.
        /// </summary>
        private IQueryable<XferStatusThrift> ApplyStatusFilter(List<TransferStatusEnum> statusFilter,
            IQueryable<XferStatusThrift> query)
        {
            if (!(statusFilter?.Count > 0))
            {
                return query;
            }

            Func<XferStatusThrift, bool> filterPredicate =
                s => statusFilter.Contains(s.TransferStatus) && (s.TransferStatus != TransferStatusEnum.Completed || s.TimeEnded > 0);

            return query.Where(s => filterPredicate(s));
        }

        /// <summary>
        /// False for null, empty, whitespace and a lone *, which all mean the filter is skipped.
        /// </summary>
        private static bool ShouldFilter(string querystring)
        {
            return !string.IsNullOrWhiteSpace(querystring) &&
                   string.Compare(querystring, WILDCARD, StringComparison.InvariantCultureIgnoreCase) != 0;
        }

        /// <summary>
        /// Picks the match by where * appears: '*abc*' checks contains, 'abc*' starts-with, '*abc'
        /// ends-with, and anything else whole-string equality, all current-culture and
        /// case-insensitive. A lone * reaches the starts-with branch with an empty prefix, and '**'
        /// reaches contains with an empty string, so both match every string.
        /// </summary>
        private static Func<string, bool> GetWildcardStringPredicate(string querystring)
        {
            bool startWith = querystring.StartsWith(WILDCARD);
            bool endsWith = querystring.EndsWith(WILDCARD);

            if (startWith && endsWith && querystring.Length > 1)
            {
                var queryStr = querystring.Substring(1, querystring.Length - 2);
                return s => s.IndexOf(queryStr, StringComparison.CurrentCultureIgnoreCase) != -1;
            }
            if (endsWith)
            {
                var queryStr = querystring.Substring(0, querystring.Length - 1);
                return s =>
                    s.StartsWith(queryStr, StringComparison.CurrentCultureIgnoreCase);
            }
            if (startWith)
            {
                var queryStr = querystring.Substring(1);
                return s =>
                    s.EndsWith(queryStr, StringComparison.CurrentCultureIgnoreCase);
            }
            return s =>
                StringComparer.CurrentCultureIgnoreCase.Equals(s, querystring);
        }

        /// <summary>
        /// Strips one leading and one trailing *. Its only caller has already passed the text
        /// through ShouldFilter, so a lone * never reaches here. Example: '*10.0.*' becomes
        /// '10.0.'.
        /// </summary>
        private static string RemoveWildCards(string querystring)
        {
            bool startWith = querystring.StartsWith(WILDCARD);
            bool endsWith = querystring.EndsWith(WILDCARD);

            if (startWith && endsWith)
            {
                return querystring.Substring(1, querystring.Length - 2);
            }
            else if (endsWith)
            {
                return querystring.Substring(0, querystring.Length - 1);
            }
            else if (startWith)
            {
                return querystring.Substring(1);
            }
            else
            {
                return querystring;
            }
        }

        /// <summary>
        /// Page is 1-based. Example: PerPage 20 and Page 3 skip 40 items and take the next 20.
        /// </summary>
        private static IQueryable<XferStatusThrift> ApplyPaging(XferStatusRequest request,
            IQueryable<XferStatusThrift> result)
        {
            return result.Skip(request.PerPage * (request.Page - 1)).Take(request.PerPage);
            
        }

        /// <summary>
        /// ActualPageNumber is clamped to the last page that exists; CalculatedPageSize echoes the
        /// requested page size.
        /// </summary>
        private static void SetActualPaging(XferStatusRequest request, XferStatusResponse result, long totalItems)
        {
            var maxPage = CalculateMaxPage(totalItems, request.PerPage);
            result.TotalItems = totalItems;
            result.ActualPageNumber = request.Page > maxPage ? maxPage : request.Page;
            result.CalculatedPageSize = request.PerPage;
        }

        /// <summary>
        /// Ceiling division with a minimum of 1. Example: 45 items at 20 per page gives 45 / 20 =
        /// 2, and since 2 * 20 = 40 &lt; 45 the result is 3; 40 items give exactly 2; 0 items give
        /// 1.
        /// </summary>
        private static int CalculateMaxPage(long totalCount, int perPage)
        {
            if (totalCount == 0)
            {
                return 1;
            }

            long maxPage = totalCount / perPage;
            if (maxPage * perPage < totalCount)
            {
                maxPage++;
            }

            return (int)maxPage;
        }

        /// <summary>
        /// Logs any failure and rethrows it, so a failed historical query fails the whole status
        /// request rather than falling back to live data only.
        /// </summary>
        private List<XferStatusThrift> GetHistoricalTransferData()
        {
            _logger.Debug("XferReportingApiHandler.GetHistoricalTransferData: Query for historical data started.");

            try
            {
                var historicalData = _transfersManager.GetHistTransferData();
                return historicalData.Cast<XferStatusThrift>().ToList();
            }
            catch (DbException ex)
            {
                _logger.Exception(nameof(GetHistoricalTransferData), ex);
                throw;
            }
            catch (Exception ex)
            {
                _logger.Exception(nameof(GetHistoricalTransferData), ex);
                throw;
            }
        }

        /// <summary>
        /// True only for a positive window; zero or a negative value means live data alone.
        /// </summary>
        private static bool ShouldQueryHistoricalData(int historicalDataWindow)
        {
            return historicalDataWindow > 0;
        }
    }
}
