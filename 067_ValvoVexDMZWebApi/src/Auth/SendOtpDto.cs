namespace ValvoVex.DMZ.WebApi.Auth
{
    /// <summary>
    /// Left in the OWIN context by MatchEndpoint for the session step to send the code.
    /// </summary>
    public class SendOtpDto
    {
        public string MfaAccessToken { get; set; }
    }
}
