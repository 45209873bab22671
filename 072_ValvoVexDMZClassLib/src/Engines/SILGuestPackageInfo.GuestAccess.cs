namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>The self-provisioning side of a guest's package, as the guest access page asks for it.</summary>
    public partial class SILGuestPackageInfo
    {
        /// <summary>
        /// Whether the package is a self-provisioning one (a guest's one-time upload template).
        /// A package is loaded only from its guestmsgaccess row, a real package sent to the guest,
        /// so a loaded package is never self-provisioned.
        /// </summary>
        public bool IsSelfProvisioned => false;

        /// <summary>The recipients a self-provisioned guest's upload goes to; none for a real package (see IsSelfProvisioned).</summary>
        public string SelfProvisionedRecips => string.Empty;
    }
}
