/*
 * Paging, sorting and filter request for listing users by permission, status, name, email and
 * organization.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.Application.Contracts.Users;

public class UserListRequest : IPagingRequest, IRequest, ISortingRequest
{
    private const string DEFAULT_SORT_FIELD = "username";
    private const string DEFAULT_SORT_DIRECTION = "asc";
    
    /// <summary>
    /// These literals match the DEFAULT constants, and each constructor then passes its sorting
    /// values through SetSorting as well.
    /// </summary>
    public string SortField { get; set;  } = "username";
    public string SortDirection { get; set;  } = "asc";
    public UserListRequest() 
    {
        this.SetPaging();
        this.SetSorting(DEFAULT_SORT_FIELD, DEFAULT_SORT_DIRECTION);
    }
    
    /// <summary>
    /// Reached only when an argument is passed; a bare new binds to the parameterless constructor,
    /// which passes the same default values.
    /// </summary>
    public UserListRequest(
        int page = 1,
        int perPage = 25,
        string sortField = "username",
        string sortDirection = "asc")
    {
        this.SetPaging(page, perPage);
        this.SetSorting(sortField, sortDirection);
    }

    public int Page { get; set; }
    public int PerPage { get; set; }
    public UserPermissionFilterEnum Permission { get; set; }
    public UserStatusFilterEnum Status { get; set; }
    public string? Username { get; set; }
    public string? FullName { get; set; }
    public string? Email { get; set; }
    public bool IsExactMatch { get; set; }
    public int OrgId { get; set; }
}
