/*
 * Filter, paging and sorting request for transfer status lists, sorting by timeStarted descending
 * unless set.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.TransferStatus;

public class GetTransferStatusListRequest: IPagingRequest, IRequest, ISortingRequest
{
    private const string DEFAULT_SORT_FIELD = "timeStarted";
    private const string DEFAULT_SORT_DIRECTION = "desc";
    
    /// <summary>
    /// Starts as an empty array rather than null, so it can be enumerated without a null check.
    /// </summary>
    public TransferStatusEnum[] TransferStatus { get; set; } = new TransferStatusEnum[]{};
    public int Page { get; set; } = 25;
    
    public string SortField { get; set; } = DEFAULT_SORT_FIELD;
    
    public string SortDirection { get; set; } = DEFAULT_SORT_DIRECTION;
    
    public GetTransferStatusListRequest() => this.SetPaging();
    
    /// <summary>
    /// Runs the parameterless constructor first, then SetPaging with the given values; only reached
    /// when an argument is supplied.
    /// </summary>
    public GetTransferStatusListRequest(int page = 1, int perPage = 25) : this() => this.SetPaging(page, perPage);

    /// <summary>
    /// Both periods are nullable, so null is their state when no period is given.
    /// </summary>
    public int? RecentlyCompletedPeriod { get; set; }
    public int? StatusDistributionPeriod { get; set; }
    public string UserLoginName { get; set; }
    public string UserFullName { get; set; }
    public string UserIp { get; set; }
    public string FolderName { get; set; }
    public string FileName { get; set; }
    public string Search { get; set; }
    public int PerPage { get; set; }
}
