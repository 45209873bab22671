/*
 * Values are explicit; NotRequired is zero, so it is the default.
 */
namespace ValvoVex.DMZ.Application.Contracts.Org
{
    public enum SecurityNoticeRequirementEnum
    {
        NotRequired = 0,

        WhenNew = 1,
        Always = 2
    }
}
