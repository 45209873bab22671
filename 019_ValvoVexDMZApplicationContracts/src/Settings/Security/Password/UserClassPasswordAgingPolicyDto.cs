/*
 * Password aging policy Id assigned to each of four user classes: admin, file admin, user and
 * temporary user.
 */
namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.Password
{
    public class UserClassPasswordAgingPolicyDto
    {
        public int AdminPasswordAgingPolicyId { get; set; }
        public int FileAdminPasswordAgingPolicyId { get; set; }
        public int UserPasswordAgingPolicyId { get; set; }
        public int TempUserPasswordAgingPolicyId { get; set; }
    }
}
