/*
 * Input for adding an expiration policy; the four integer limits start at -1 and ExpireDate at
 * null, which are the values kept when a caller leaves them out.
 */
using System;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.UserAuth;

public class ExpirationPolicyAddRequest : IRequest
{
    public int CreationExpireTime { get; set; } = -1;
    public int ActivityExpireTime { get; set; } = -1;
    public int SignonExpireNumber { get; set; } = -1;
    public int ExpireWarnTime { get; set; } = -1;
    public string Name { get; set; }
    public string Description { get; set; }
    public DateTime? ExpireDate { get; set; }
    public bool ExpireAfterActivityIncludesPkgs { get; set; }
    public bool ExpirationNotice { get; set; }
}
