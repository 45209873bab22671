namespace ValvoVex.DMZ.Application.Contracts.Packages
{
    /// <summary>
    /// Package area send request
    /// </summary>
    public class PackageSendRequest : BasePackageRequest
    {
    }
}
