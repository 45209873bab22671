namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Multi-factor sign-on of the current user, as the REST API's token grants ask for it. The
    /// schema keeps no multi-factor settings of users or organizations (only userusedmfacodes), so
    /// no user has multi-factor sign-on set up.
    /// </summary>
    public partial class SILCurrentUser
    {
        public bool IsMFAEnabled() => false;

        public bool IsMFAAuthenticatorEnabled() => false;

        public bool IsMFAEmailEnabled() => false;

        public bool IsMFAEmailAllowedByInst() => false;

        public bool IsMFAEmailSetupCompleted() => false;

        public bool HasEmail() => !string.IsNullOrEmpty(Email);
    }
}
