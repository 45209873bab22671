namespace ValvoVex.DMZ.WebApi.Auth
{
    /// <summary>
    /// Left in the OWIN context by MatchEndpoint for the session step to revoke.
    /// </summary>
    public class RevokeTokenDto
    {
        public string TokenToRevoke { get; set; }
        public bool RefreshTokenRevokeRequired { get; set; }
        public bool AccessTokenRevokeRequired { get; set; }
    }
}
