/*
 * Three access levels with fixed values 0, 1 and 2.
 */
namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    public enum AdminPackageAccessType
    {
        None = 0,
        AdminOnly = 1,
        AdminAndGroupAdmin = 2
    }
}
