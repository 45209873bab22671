/*
 * Package kind with explicit values: General 0 and Request 1.
 */
namespace ValvoVex.DMZ.Application.Contracts.Packages
{
    public enum ComposerPackageType
    {
        General = 0,
        Request = 1
    }
}
