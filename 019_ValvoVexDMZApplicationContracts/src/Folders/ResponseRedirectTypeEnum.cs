/*
 * Redirect timing: RedirectImmediately is 0, and RedirectAfter follows as 1.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public enum ResponseRedirectTypeEnum
    {
        RedirectImmediately = 0,
        RedirectAfter
    }
}
