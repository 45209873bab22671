/*
 * Unit for a quota figure: KB is 0 and MB is 1.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public enum QuotaLevel
    {
        KB,
        MB
    }
}
