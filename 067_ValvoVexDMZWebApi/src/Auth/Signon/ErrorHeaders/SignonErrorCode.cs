namespace ValvoVex.DMZ.WebApi.Auth.Signon.ErrorHeaders
{
    /// <summary>
    /// Error codes of the sign-on failures answered with their own headers (the user object's
    /// ErrorCode values the provider checks for them).
    /// </summary>
    public static class SignonErrorCode
    {
        public const int FourFactorAuthorizationRequired = 2028;
        public const int MfaSetupRequired = 2029;
        public const int SignonWithSecurityNoticeRequired = 3985;
    }
}
