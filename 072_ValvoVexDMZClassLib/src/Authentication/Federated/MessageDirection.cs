namespace ValvoVex.DMZ.ClassLib.Authentication.Federated
{
    /// <summary>The direction of a SAML message; an outbound one is an outstanding sign-on request.</summary>
    public enum MessageDirection
    {
        Inbound = 0,
        Outbound = SAML.SAMLWebMessageReference.SAMLMessageReferenceType.OutstandingLoginRequest
    }
}
