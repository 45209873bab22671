namespace ValvoVex.DMZ.ClassLib.Authentication.Federated.SAML
{
    /// <summary>A sign-on by something other than a password (SAML assertion, password change code).</summary>
    public interface IAuthenticator
    {
        /// <summary>The user (users.Username) the sign-on proves, or "" when it proves none.</summary>
        string Username { get; }

        /// <summary>Why the sign-on proves no user.</summary>
        string FailureReason { get; }

        /// <summary>Success when the sign-on proves a user.</summary>
        AuthStatus StatusCode { get; }

        /// <summary>Why the sign-on proves no user (as FailureReason).</summary>
        string StatusDescription { get; }

        public enum AuthStatus
        {
            Success = 0,
            Failure = 1
        }
    }

    /// <summary>
    /// Sign-on with a SAML assertion (machine.aspx samlsignon). Accepting one needs the SAML library
    /// of the single sign-on service to verify the identity provider's signature, and that service
    /// stands in plainly here: every assertion is refused with that reason (the sign-on answers 2025).
    /// </summary>
    public class SAMLAuthenticator : IAuthenticator
    {
        public SAMLAuthenticator(SILGlobals globs, System.Xml.XmlElement assertion, bool reserved)
        {
            string issuer = assertion?.GetElementsByTagName("Issuer", "urn:oasis:names:tc:SAML:2.0:assertion").Count > 0
                ? assertion.GetElementsByTagName("Issuer", "urn:oasis:names:tc:SAML:2.0:assertion")[0].InnerText : string.Empty;
            FailureReason = "SAML assertion" + (issuer.Length > 0 ? " of " + issuer : string.Empty) +
                            " refused: SAML single sign-on is not available (the SAML service stands in plainly)";
        }

        /// <summary>As the SAML handlers make it (with the parties and whether the signature was verified): refused as well.</summary>
        public SAMLAuthenticator(SILGlobals globs, System.Xml.XmlElement assertion, SPInformation sp, IdPInformation idp, bool signatureVerified)
            : this(globs, assertion, signatureVerified)
        {
        }

        private SAMLAuthenticator(string reason) { FailureReason = reason ?? string.Empty; }

        /// <summary>A refused sign-on with the handler's reason.</summary>
        public static SAMLAuthenticator MakeFailureAuthenticator(string reason) => new SAMLAuthenticator(reason);

        public string Username => string.Empty;

        public string LoginName => string.Empty;

        /// <summary>When the assertion stops being valid; none is accepted, so never.</summary>
        public System.DateTime GetAssertionExpiration() => System.DateTime.MinValue;

        public string FailureReason { get; }

        public IAuthenticator.AuthStatus StatusCode => IAuthenticator.AuthStatus.Failure;

        public string StatusDescription => FailureReason;
    }

    /// <summary>
    /// Sign-on with a password change code: the pendingrequests row of that code in the
    /// organization, not older than the organization's PassChangeRequestMaxAge (minutes, 0 = no
    /// limit), names the user.
    /// </summary>
    public class PasswordChangeAuthenticator : IAuthenticator
    {
        public PasswordChangeAuthenticator(SILGlobals globs, string orgId, string code)
        {
            Username = string.Empty;
            FailureReason = "Unknown or expired password change code";
            if (string.IsNullOrEmpty(code) || globs.objWrap.Connection == null)
                return;
            System.Data.DataSet ds = globs.objWrap.Connection.DoRead_DS(
                "SELECT pendingrequests.Username, pendingrequests.RequestStamp, institutions.PassChangeRequestMaxAge FROM pendingrequests " +
                "INNER JOIN institutions ON institutions.ID=pendingrequests.InstID WHERE pendingrequests.Code=@c AND pendingrequests.InstID=@i",
                new System.Collections.Generic.Dictionary<string, object> { { "@c", code }, { "@i", orgId ?? string.Empty } }, out string reason);
            if (ds == null || ds.Tables.Count == 0 || ds.Tables[0].Rows.Count == 0)
                return;
            System.Data.DataRow r = ds.Tables[0].Rows[0];
            int.TryParse(SILDBWrap.MakeNonNull(r["PassChangeRequestMaxAge"]), out int maxAge);
            if (maxAge > 0 && (r["RequestStamp"] is System.DBNull || ((System.DateTime)r["RequestStamp"]).AddMinutes(maxAge) < System.DateTime.Now))
                return;
            Username = SILDBWrap.MakeNonNull(r["Username"]);
            FailureReason = string.Empty;
        }

        public string Username { get; }

        public string FailureReason { get; }

        public IAuthenticator.AuthStatus StatusCode => Username.Length > 0 ? IAuthenticator.AuthStatus.Success : IAuthenticator.AuthStatus.Failure;

        public string StatusDescription => FailureReason;
    }
}

namespace ValvoVex.DMZ.ClassLib.Authentication
{
    /// <summary>Challenges of the file transfer servers' sign-on.</summary>
    public static class ServiceAuthenticator
    {
        /// <summary>
        /// A new challenge for the session: 32 random hex digits, which the caller keeps in that
        /// session (MyChallenge) for the server's answer.
        /// </summary>
        public static string CreateChallenge(string sessionId)
        {
            var bytes = new byte[16];
            using (var rng = System.Security.Cryptography.RandomNumberGenerator.Create())
                rng.GetBytes(bytes);
            return System.BitConverter.ToString(bytes).Replace("-", string.Empty);
        }
    }
}
