/*
 * Four expiration policy ids, one per user class named in its property; each defaults to 0.
 */
namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.UserAuth;

public class UserClassExpirationPolicyDto
{
    public int AdminExpirationPolicyId { get; set; }
    public int FileAdminExpirationPolicyId { get; set; }
    public int UserExpirationPolicyId { get; set; }
    public int TempUserExpirationPolicyId { get; set; }
}
