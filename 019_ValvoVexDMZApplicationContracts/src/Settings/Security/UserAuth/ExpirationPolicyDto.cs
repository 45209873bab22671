/*
 * Stored view of one expiration policy. Unlike the add request, ExpireDate is not nullable and
 * starts at DateTime.MinValue, and the integer counts, NumUsing included, start at -1 unless
 * filled in.
 */
using System;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.UserAuth;

public class ExpirationPolicyDto
{
    public int Id { get; set; }
    public int CreationExpireTime { get; set; } = -1;
    public int ActivityExpireTime { get; set; } = -1;
    public int SignonExpireNumber { get; set; } = -1;
    public int ExpireWarnTime { get; set; } = -1;
    public int NumUsing { get; set; } = -1;
    public string Name { get; set; }
    public string Description { get; set; }
    public long Opts { get; set; }
    public DateTime ExpireDate { get; set; } = DateTime.MinValue;

    public bool ExpireAfterActivityIncludesPkgs { get; set; }
    public bool ExpirationNotice { get; set; }
}
