using ValvoVex.DMZ.Core.Session;

namespace ValvoVex.DMZ.WebApi.Auth
{
    /// <summary>
    /// What a token grant signs on with. The otp grant keeps it with the mfa access token between
    /// requests.
    /// </summary>
    public class SignonInfoDto
    {
        public string LoginName { get; set; }
        public string Password { get; set; }
        public string OrgId { get; set; }
        public string Language { get; set; }
        public ISession SessionId { get; set; }
        public bool AcceptSecurityNotice { get; set; }
        public string MfaTrustDeviceToken { get; set; }
        public bool SkipMfaCheck { get; set; }
    }
}
