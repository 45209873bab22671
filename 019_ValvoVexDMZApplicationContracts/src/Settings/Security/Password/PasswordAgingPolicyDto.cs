/*
 * Stored password aging policy with its Id and a NumUsing count. The ages default to -1, and
 * separate flags mark whether warn and grace are enabled.
 */
namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.Password
{
    public class PasswordAgingPolicyDto
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public int PasswordAgeTime { get; set; } = -1;
        public int PasswordAgeWarn { get; set; } = -1;
        public int PasswordAgeGrace { get; set; } = -1;
        public bool PasswordAgeWarnEnabled { get; set; }
        public bool PasswordAgeGraceEnabled { get; set; }
        public int NumUsing { get; set; }
    }
}
