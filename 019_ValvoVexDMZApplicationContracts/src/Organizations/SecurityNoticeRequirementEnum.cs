/*
 * When a security notice is required: not required (0), when new (1) or always (2).
 */
namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    public enum SecurityNoticeRequirementEnum
    {
        NotRequired = 0,
        WhenNew = 1,
        Always = 2
    }
}
