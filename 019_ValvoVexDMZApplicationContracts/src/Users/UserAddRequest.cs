/*
 * Input for creating a user. Email starts empty rather than null, Permission may be null, OrgID
 * starts at 0, and HomeFolderInUseOption holds the enum's zero value unless set.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.Application.Contracts.Users;

public class UserAddRequest : IRequest
{
    public string SourceUserId { get; set; }
    public string FullName { get; set; }
    public string Username { get; set; }
    public string Password { get; set; }
    public UserPermissionType? Permission { get; set; }
    
    public bool ForceChangePassword { get; set; }
    
    public string Email { get; set; } = string.Empty;
    public int OrgID { get; set; }
    public string? Notes { get; set; }
    
    public string? HomeFolderPath { get; set; }
    public UserAddHomeFolderOptionsEnum HomeFolderInUseOption { get; set; }
}
