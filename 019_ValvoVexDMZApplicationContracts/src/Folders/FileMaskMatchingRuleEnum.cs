/*
 * Picks whether files matching a mask are the ones denied or the ones allowed.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public enum FileMaskMatchingRuleEnum
    {
        AllowExceptMatching,
        DenyExceptMatching
    }
}
