/*
 * Paging and sorting request for expiration policies; sort field and direction start as name and
 * asc unless the caller sets them.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.UserAuth;

public class ExpirationPoliciesListRequest : IPagingRequest, IRequest, ISortingRequest
{
    private const string DEFAULT_SORT_FIELD = "name";
    private const string DEFAULT_SORT_DIRECTION = "asc";     

    public string SortField { get; set;  } = DEFAULT_SORT_FIELD;
    public string SortDirection { get; set;  } = DEFAULT_SORT_DIRECTION;
    public ExpirationPoliciesListRequest() => this.SetPaging();
    /// <summary>
    /// Used only when an argument is passed, since a bare new binds to the parameterless overload.
    /// </summary>
    public ExpirationPoliciesListRequest(int page = 1, int perPage = 25) : this() => this.SetPaging(page, perPage);

    public int Page { get; set; }
    public int PerPage { get; set; }
}
