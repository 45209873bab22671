/*
 * Input for a new password aging policy; the three age values default to -1 when the caller does
 * not supply them.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.Password
{
    public class PasswordAgingPolicyAddRequest : IRequest
    {
        public string Name { get; set; }
        public string Description { get; set; }
        public int PasswordAgeTime { get; set; } = -1;
        public int PasswordAgeWarn { get; set; } = -1;
        public int PasswordAgeGrace { get; set; } = -1;
    }
}
