/*
 * Ad hoc transfer aging and expiration settings, with durations as whole hours and a package
 * archiving flag.
 */
namespace ValvoVex.DMZ.Application.Contracts.Settings.AdHocTransfer
{
    public class AdHocTransferAgingExpirationDto
    {
        public int PackageRemainsNewForHours { get; set; }
        public bool ArchivePackages { get; set; }
        public int MaxUserPackageExpirationHours { get; set; }
        public int DefaultUserPackageExpirationHours { get; set; }
    }
}
