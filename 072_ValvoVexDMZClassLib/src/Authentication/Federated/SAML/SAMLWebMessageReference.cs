namespace ValvoVex.DMZ.ClassLib.Authentication.Federated.SAML
{
    /// <summary>An outstanding SAML message this site sent (samlmsgs), answered at most once.</summary>
    public class SAMLWebMessageReference
    {
        public enum SAMLMessageReferenceType
        {
            OutstandingLoginRequest = 1,
            OutstandingLogoutRequest = 3
        }
    }
}
