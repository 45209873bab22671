namespace ValvoVex.DMZ.ClassLib.Authentication.Federated
{
    /// <summary>SAML 2.0 values the sign-on page compares endpoints with.</summary>
    public static class Saml20Constants
    {
        public static class ProtocolBinding
        {
            public const int HttpPost = (int)EndpointInformation.SamlMessageBinding.HTTPPOST;
            public const int HttpRedirect = (int)EndpointInformation.SamlMessageBinding.HTTPREDIRECT;
        }
    }
}
