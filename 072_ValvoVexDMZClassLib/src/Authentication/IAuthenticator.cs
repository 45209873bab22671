namespace ValvoVex.DMZ.ClassLib.Authentication.Federated.SAML
{
    /// <summary>A sign-on by something other than a password (SAML assertion, password change code).</summary>
    public interface IAuthenticator
    {
    }

    /// <summary>
    /// Sign-on with a SAML assertion. Not built yet: SAML single sign-on comes with the sign-in
    /// stand-ins of the browser interface; making one fails plainly.
    /// </summary>
    public class SAMLAuthenticator : IAuthenticator
    {
        public SAMLAuthenticator(SILGlobals globs, System.Xml.XmlElement assertion, bool reserved)
        {
            throw new System.NotSupportedException("SAMLAuthenticator is not built yet");
        }
    }

    /// <summary>Sign-on with a password change code. Not built yet; making one fails plainly.</summary>
    public class PasswordChangeAuthenticator : IAuthenticator
    {
        public PasswordChangeAuthenticator(SILGlobals globs, string orgId, string code)
        {
            throw new System.NotSupportedException("PasswordChangeAuthenticator is not built yet");
        }
    }
}

namespace ValvoVex.DMZ.ClassLib.Authentication
{
    /// <summary>Challenges of the file transfer servers' sign-on. Not built yet; each member fails plainly.</summary>
    public static class ServiceAuthenticator
    {
        public static string CreateChallenge(string sessionId) => throw new System.NotSupportedException("ServiceAuthenticator.CreateChallenge is not built yet");
    }
}
